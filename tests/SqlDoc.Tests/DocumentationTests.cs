using System;
using System.IO;
using System.Linq;
using ObjectSelectorComponent;
using TestSwiches;
using Xunit;

namespace SqlDoc.Tests
{
    /// <summary>
    /// A documentation run of the whole sample database through the program's own query
    /// definitions (those embedded in SqlDoc.exe), by its command line from a saved project.
    /// </summary>
    [Collection("Server")]
    public class DocumentationTests
    {
        private static string DocumentSample(bool documentSql)
        {
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            var tree = SelectorTests.OpenTree(null);
            SelectorTests.Child(SelectorTests.Child(tree.Nodes[0], "Databases"), TestServer.SampleDatabase).Checked = true;
            DocumenterSwitches.DocumentSql = documentSql;
            string project = Path.GetTempFileName();
            ObjectSelectorStorage.Instance.SaveProject(project);
            DocumenterSwitches.DocumentSql = ExecutorSwitches.DocumentSql = true;
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

            ProgramTests.RunCommandLine("--input-project=" + project, "--output-path=" + folder, "--auth-mode=sql", "--user=sqldoc", "--password=sqldoc");

            return string.Join("\n", Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Select(File.ReadAllText));
        }

        [Fact]
        public void PagesShowTheSampleTablesAndTheProcedureScriptOnlyWithDocumentSql()
        {
            string withSql = DocumentSample(true);
            Assert.Contains("Customers", withSql);
            Assert.Contains("Customers who place orders.", withSql);
            Assert.Contains("CREATE PROCEDURE dbo.GetCustomerOrders", withSql);

            string withoutSql = DocumentSample(false);
            Assert.Contains("Customers who place orders.", withoutSql);
            Assert.DoesNotContain("CREATE PROCEDURE", withoutSql);
        }
    }
}
