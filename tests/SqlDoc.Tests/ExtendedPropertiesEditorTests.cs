using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ExtendedPropertiesEditor;
using ExtendedPropertiesEditor.ServerNodes.Databases.Programmability;
using ExtendedPropertiesEditor.ServerNodes.Databases.Tables;
using SqlTools;
using Xunit;

namespace SqlDoc.Tests
{
    /// <summary>
    /// The description editor opened as the program opens it: over an unopened connection to the
    /// stand-in, its tree filled by the nodes' own worker threads.
    /// </summary>
    [Collection("Server")]
    public class ExtendedPropertiesEditorTests : IDisposable
    {
        private readonly SqlConnection connection;
        private readonly EditorForm form;
        private readonly TreeView tree;
        private readonly List<string> messages = new List<string>();
        private readonly System.Windows.Forms.Timer messageCloser = new System.Windows.Forms.Timer { Interval = 100 };

        public ExtendedPropertiesEditorTests()
        {
            TestServer.UseSampleLogin();
            connection = new SqlConnection(SqlHelper.GetConnectionStringForMasterDb());
            form = new EditorForm(connection, new ImageList());
            tree = form.Controls.OfType<SplitContainer>().Single().Panel1.Controls.OfType<TreeView>().Single();
            // A message box of the editor would wait for a click: it is noted and closed.
            messageCloser.Tick += (sender, args) =>
            {
                foreach (Form other in Application.OpenForms.Cast<Form>().Where(open => open != form).ToList())
                {
                    messages.Add(string.Join(" ", other.Controls.Cast<Control>().Select(control => control.Text)));
                    other.Close();
                }
            };
            messageCloser.Start();
            form.Show();
            WaitFor(() => tree.Nodes.Count > 0);
        }

        public void Dispose()
        {
            WaitFor(() => tree.Enabled);
            messageCloser.Dispose();
            form.Dispose();
            connection.Dispose();
        }

        private static void WaitFor(Func<bool> done)
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            while (!done() && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        private static TreeNode Child(TreeNode parent, Func<TreeNode, bool> match)
        {
            parent.Expand();
            TreeNode child = null;
            WaitFor(() => (child = parent.Nodes.Cast<TreeNode>().FirstOrDefault(match)) != null);
            Assert.NotNull(child);
            return child;
        }

        private TreeNode SampleTables()
        {
            TreeNode databases = Child(tree.Nodes[0], node => node.Text == "Databases");
            return Child(Child(databases, node => node.Text == TestServer.SampleDatabase), node => node.Text == "Tables");
        }

        /// <summary>
        /// What clicking the node does: an edit control over the node's object, its description
        /// loaded; then the text is typed and Save pressed.
        /// </summary>
        private void SaveDescription(TreeNode node, string text)
        {
            IEditable editable = (IEditable)node;
            EditControl editor = new EditControl
            {
                SmoName = editable.GetSmoName(),
                SmoFullName = editable.GetSmoFullName(),
                SmoText = editable.GetSmoText(),
                Dock = DockStyle.Fill,
                Connection = connection
            };
            editor.LoadDescription();
            form.Controls.OfType<SplitContainer>().Single().Panel2.Controls.Add(editor);
            editor.Controls.OfType<TextBox>().Single().Text = text;
            editor.Controls.OfType<Button>().Single().PerformClick();
            Application.DoEvents();
        }

        private static object Query(string sql, object value = null)
        {
            using (SqlConnection sample = new SqlConnection(SqlHelper.GetConnectionStringForDatabase(TestServer.SampleDatabase)))
            using (SqlCommand command = new SqlCommand(sql, sample))
            {
                command.Parameters.AddWithValue("@value", value ?? DBNull.Value);
                sample.Open();
                return command.ExecuteScalar();
            }
        }

        private static object StoredDescription(string minorId, string table)
        {
            return Query("SELECT CAST(value AS nvarchar(4000)) FROM sys.extended_properties WHERE class = 1 AND name = N'MS_Description' " +
                "AND major_id = OBJECT_ID(N'" + table + "') AND minor_id = " + minorId);
        }

        [Fact]
        public void ExpandingTheSampleDatabasesTablesListsItsTables()
        {
            TreeNode tables = SampleTables();
            string[] expected = TestServer.SampleTables.Select(table => table.Split('.')[1]).OrderBy(name => name).ToArray();
            tables.Expand();
            WaitFor(() => tree.Enabled && tables.Nodes.Count == expected.Length && tables.Nodes[0].Text.Length > 0);

            Assert.Equal(expected, tables.Nodes.Cast<TreeNode>().Select(node => node.Text).OrderBy(name => name));
            Assert.All(tables.Nodes.Cast<TreeNode>(), node => Assert.IsType<TableNode>(node));
        }

        [Fact]
        public void InlineFunctionStandsUnderTableValuedFunctionsAndNotUnderAggregates()
        {
            TreeNode databases = Child(tree.Nodes[0], node => node.Text == "Databases");
            TreeNode programmability = Child(Child(databases, node => node.Text == TestServer.SampleDatabase), node => node.Text == "Programmability");
            TreeNode functions = Child(programmability, node => node is FunctionsNode);
            TreeNode aggregates = Child(functions, node => node.Text == "Aggregate Functions");
            aggregates.Expand();
            Child(Child(functions, node => node.Text == "Table-valued Functions"), node => node.Text == "dbo.fnCustomerOrders");
            WaitFor(() => tree.Enabled);

            Assert.Empty(aggregates.Nodes);
        }

        [Fact]
        public void SavingAColumnsDescriptionPutsItIntoTheServersExtendedProperties()
        {
            const string column = "COLUMNPROPERTY(OBJECT_ID(N'dbo.Customers'), N'Name', 'ColumnId')";
            object original = StoredDescription(column, "dbo.Customers");
            TreeNode columns = Child(Child(SampleTables(), node => node.Text == "Customers"), node => node is ColumnsNode);
            try
            {
                SaveDescription(Child(columns, node => node.Text == "Name"), "Name as printed on invoices.");

                Assert.Empty(messages);
                Assert.Equal("Name as printed on invoices.", StoredDescription(column, "dbo.Customers"));
            }
            finally
            {
                Query("EXEC sp_updateextendedproperty N'MS_Description', @value, N'SCHEMA', N'dbo', N'TABLE', N'Customers', N'COLUMN', N'Name'", original);
            }
        }

        [Fact]
        public void SavingOnATableWithoutADescriptionAddsIt()
        {
            object original = StoredDescription("0", "Sales.OrderLines");
            Query("EXEC sp_dropextendedproperty N'MS_Description', N'SCHEMA', N'Sales', N'TABLE', N'OrderLines'");
            try
            {
                Assert.Null(StoredDescription("0", "Sales.OrderLines"));
                SaveDescription(Child(SampleTables(), node => node.Text == "OrderLines"), "One row per ordered product.");

                Assert.Empty(messages);
                Assert.Equal("One row per ordered product.", StoredDescription("0", "Sales.OrderLines"));
            }
            finally
            {
                Query("IF EXISTS (SELECT * FROM sys.extended_properties WHERE class = 1 AND major_id = OBJECT_ID(N'Sales.OrderLines') AND minor_id = 0 AND name = N'MS_Description') " +
                    "EXEC sp_dropextendedproperty N'MS_Description', N'SCHEMA', N'Sales', N'TABLE', N'OrderLines'");
                Query("EXEC sp_addextendedproperty N'MS_Description', @value, N'SCHEMA', N'Sales', N'TABLE', N'OrderLines'", original);
            }
        }
    }
}
