using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using ObjectSelectorComponent;
using ObjectSelectorComponent.SqlObjects;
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
        /// <summary>
        /// Ticks objects of the sample database in the object tree, saves the project (with the
        /// options' document SQL and dependencies) and documents it from the command line;
        /// returns the output folder.
        /// </summary>
        private static string Document(Action<SqlObjectNode> tickInSample, bool documentSql, Action<SqlObjectNode> tickInServerObjects = null, bool documentDependencies = false)
        {
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            var tree = SelectorTests.OpenTree(null);
            tickInSample(SelectorTests.Child(SelectorTests.Child(tree.Nodes[0], "Databases"), TestServer.SampleDatabase));
            tickInServerObjects?.Invoke(SelectorTests.Child(tree.Nodes[0], "ServerObjects"));
            DocumenterSwitches.DocumentSql = documentSql;
            DocumenterSwitches.DocumentDependencies = documentDependencies;
            string project = Path.GetTempFileName();
            ObjectSelectorStorage.Instance.SaveProject(project);
            DocumenterSwitches.DocumentSql = ExecutorSwitches.DocumentSql = true;
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());

            ProgramTests.RunCommandLine("--input-project=" + project, "--output-path=" + folder, "--auth-mode=sql", "--user=sqldoc", "--password=sqldoc");
            DocumenterSwitches.DocumentDependencies = ExecutorSwitches.DocumentDependencies = false;
            return folder;
        }

        private static string DocumentSample(bool documentSql)
        {
            string folder = Document(database => database.Checked = true, documentSql);
            return string.Join("\n", Directory.GetFiles(folder, "*", SearchOption.AllDirectories).Select(File.ReadAllText));
        }

        private static void Tick(SqlObjectNode database, string folder, string name)
        {
            SelectorTests.Child(SelectorTests.Child(database, folder), name).Checked = true;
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

        /// <summary>
        /// The database page's sections, and the server's login and role lists, join the selection
        /// on each row's object id: every ticked object stands in one section, and an unticked one
        /// of the same kind in none (a row number joined instead lists nothing, or another object
        /// whose id equals the number).
        /// </summary>
        [Fact]
        public void EachSectionListsTheTickedObjectsOfItsKindAndNoOthers()
        {
            const string echo = "http://schemas.microsoft.com/SQL/ServiceBroker/ServiceEcho/Echo";
            string folder = Document(database =>
            {
                Tick(database, "Roles", "SqlDocReaders");
                Tick(database, "Queues", "dbo.OrderQueue");
                Tick(database, "Synonyms", "dbo.Orders");
                Tick(database, "DDL Triggers", "trgNoTableDrop");
                Tick(database, "Triggers", "Sales.trgOrderLines_CheckPrice");
                Tick(database, "Event Notifications", "TableChanges");
                Tick(database, "Full Text Catalogs", "SqlDocCatalog");
                Tick(database, "Remote Service Bindings", "OrderBinding");
                Tick(database, "Message Types", echo);
            }, true, server =>
            {
                Tick(server, "Logins", "sqldoc");
                Tick(server, "Server Roles", "dbcreator");
            });

            var sections = XElement.Load(Path.Combine(folder, "Databases.xml")).Descendants("Group")
                .Single(group => (string)group.Element("Header") == TestServer.SampleDatabase).Element("Items").Elements()
                .Select(section => string.Join(" ", section.DescendantNodes().OfType<XText>().Select(text => text.Value))).ToList();
            // The queues section shows each queue's description.
            foreach (string shown in new[] { "SqlDocReaders", "Orders waiting to be shipped.", "[Sales].[Orders]", "trgNoTableDrop", "trgOrderLines_CheckPrice", "TableChanges", "SqlDocCatalog", "OrderBinding", echo })
            {
                Assert.Single(sections, section => section.Contains(shown));
            }
            foreach (string unticked in new[] { "db_denydatareader", "public", "http://schemas.microsoft.com/SQL/ServiceBroker/EndDialog" })
            {
                Assert.DoesNotContain(sections, section => section.Contains(unticked));
            }
            string logins = File.ReadAllText(Path.Combine(folder, "Logins.xml"));
            Assert.Contains(">sqldoc<", logins);
            Assert.DoesNotContain(">sa<", logins);
            // The member counts that follow the list are of every server role.
            string serverRoles = File.ReadAllText(Path.Combine(folder, "public", "serverroles.xhtml"));
            string listed = serverRoles.Substring(0, serverRoles.IndexOf("<Counts>"));
            Assert.Contains(">dbcreator<", listed);
            Assert.DoesNotContain(">sysadmin<", listed);
        }

        /// <summary>
        /// Each ticked object's detail page is written from the queries its writer reads, with the
        /// object's name and the grants of the sample (SELECT on the synonym, RECEIVE on the queue,
        /// SEND on the service, all to SqlDocReaders), not as the error page; with dependencies
        /// documented, the DDL trigger's page too, and the XML schema collections' overview links
        /// each collection to its page, which lists the column the collection types.
        /// </summary>
        [Fact]
        public void DetailPagesShowEachTickedObjectAndItsGrants()
        {
            const string service = "http://schemas.microsoft.com/SQL/ServiceBroker/ServiceBroker";
            const string echo = "http://schemas.microsoft.com/SQL/ServiceBroker/ServiceEcho/Echo";
            string folder = Document(database =>
            {
                Tick(database, "Roles", "SqlDocReaders");
                Tick(database, "Queues", "dbo.OrderQueue");
                Tick(database, "Message Types", echo);
                Tick(database, "Services", service);
                Tick(database, "Synonyms", "dbo.Orders");
                Tick(database, "Full Text Catalogs", "SqlDocCatalog");
                Tick(database, "DDL Triggers", "trgNoTableDrop");
                Tick(database, "XML Schema Collections", "Sales.OrderNotes");
                Tick(database, "XML Schema Collections", "sys.sys");
            }, true, null, true);

            var shown = new[]
            {
                new[] { "Role_*.html", "SqlDocReaders", "dbo.Orders (Synonym)", "dbo.OrderQueue (Service_Queue)" },
                new[] { "Queue_*.html", "OrderQueue", ">SqlDocReaders<" },
                new[] { Path.Combine("Messages", "*.html"), echo },
                new[] { Path.Combine("Services", "Service_*.html"), service, ">SqlDocReaders<" },
                new[] { "Synonym_*.xml", "Orders", ">SqlDocReaders<" },
                new[] { "FullTextCatalog_*.html", "SqlDocCatalog" },
                // overview#name: the page that the overview's link of that name opens.
                new[] { "DatabaseDdlTriggers.html#trgNoTableDrop", "trgNoTableDrop", "<ol id=\"referenced by\">", "<ol id=\"depends on\">" },
                new[] { "XmlSchemaCollections.html#OrderNotes", "<span>Orders</span>", "<span>Notes</span>", "<ol id=\"dependents\">", "<ol id=\"superiors\">" },
                new[] { "XmlSchemaCollections.html#sys", "No columns use this collection." },
            };
            Func<string, string> read = name => File.ReadAllText(Path.Combine(folder, TestServer.SampleDatabase, name));
            Func<string, string> single = pattern => pattern.Contains("#")
                ? read(Regex.Match(read(pattern.Split('#')[0]), "href=\"([^\"]+)\">" + pattern.Split('#')[1] + "<").Groups[1].Value)
                : File.ReadAllText(Assert.Single(Directory.GetFiles(
                    Path.Combine(folder, TestServer.SampleDatabase, Path.GetDirectoryName(pattern)), Path.GetFileName(pattern))));
            var pages = shown.ToDictionary(texts => texts[0], texts => single(texts[0]));
            foreach (string[] texts in shown)
            {
                Assert.DoesNotContain("An error occured", pages[texts[0]]);
                Assert.All(texts.Skip(1), text => Assert.Contains(text, pages[texts[0]]));
            }
            string role = pages["Role_*.html"];
            foreach (string permission in new[] { "SELECT", "RECEIVE", "SEND" })
            {
                Assert.Matches("<td>" + permission + @"</td>\s*<td>dbo</td>\s*<td>\s*<img[^>]*alt=""true""", role);
            }
        }
    }
}
