using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ObjectSelectorComponent;
using ObjectSelectorComponent.Project;
using ObjectSelectorComponent.SqlObjects;
using ObjectSelectorComponent.TreeView;
using TestSwiches;
using Xunit;

namespace SqlDoc.Tests
{
    [Collection("Server")]
    public class SelectorTests
    {
        private static ObjectSelectorStorage Storage
        {
            get { return ObjectSelectorStorage.Instance; }
        }

        internal static ObjectTreeView OpenTree(ProjectEventArgs project)
        {
            TestServer.UseSampleLogin();
            ObjectTreeView.ProjectData = project;
            ObjectTreeViewControl control = new ObjectTreeViewControl(new ImageList());
            control.InitilizeTree();
            return control.Controls.OfType<ObjectTreeView>().Single();
        }

        internal static SqlObjectNode Child(TreeNode parent, string text)
        {
            parent.Expand();
            return parent.Nodes.Cast<SqlObjectNode>().Single(node => node.Text == text);
        }

        private static SqlObjectNode SampleTables(ObjectTreeView tree)
        {
            SqlObjectNode tables = Child(Child(Child(tree.Nodes[0], "Databases"), TestServer.SampleDatabase), "Tables");
            tables.Expand();
            return tables;
        }

        internal static List<SqlObjectNode> TickTwoSampleTables(ObjectTreeView tree)
        {
            List<SqlObjectNode> two = SampleTables(tree).Nodes.Cast<SqlObjectNode>()
                .Where(node => TestServer.SampleTables.Contains(node.Text)).Take(2).ToList();
            two.ForEach(node => node.Checked = true);
            return two;
        }

        [Fact]
        public void TickingTwoTablesPutsExactlyThoseTwoInTheSelection()
        {
            List<SqlObjectNode> two = TickTwoSampleTables(OpenTree(null));

            Assert.True(Storage.HasObjects());
            Assert.Equal(two.Select(node => node.object_id), Storage.GetSelectedObjectIds("[Tables]", TestServer.SampleDatabase));
            Assert.All(two, node => Assert.Matches("^[0-9]+$", node.object_id));
            Assert.Contains("Tables_Documentation", Storage.GetQueriesToExecute(true)[TestServer.SampleDatabase]);
        }

        [Fact]
        public void SavedProjectLoadsBackWithTheSameSelectionAndOptions()
        {
            List<SqlObjectNode> two = TickTwoSampleTables(OpenTree(null));
            DocumenterSwitches.DocumentStatistics = true;
            string file = Path.GetTempFileName();
            Storage.SaveProject(file);
            DocumenterSwitches.DocumentStatistics = false;

            ProjectEventArgs project = Storage.LoadProject(file);

            Assert.True(DocumenterSwitches.DocumentStatistics);
            Assert.Equal(two.Select(node => node.object_id), project.SelectedObjectsTreeData[TestServer.SampleDatabase]["[Tables]"]);
            SqlObjectNode tables = SampleTables(OpenTree(project));
            Assert.Equal(two.Select(node => node.Text), tables.Nodes.Cast<SqlObjectNode>().Where(node => node.Checked).Select(node => node.Text));
            DocumenterSwitches.DocumentStatistics = false;
        }

        [Fact]
        public void ProjectFileOverTheSizeLimitIsRefused()
        {
            string file = Path.GetTempFileName();
            File.WriteAllText(file, "<Project Name=\"x\">" + new string(' ', 5 * 1024 * 1024) + "</Project>");

            Assert.Null(Storage.LoadProjectConsole(file));
        }
    }
}
