using System.Collections.Generic;
using System.IO;
using System.Linq;
using ErrorLibrary;
using SqlDocQueries;
using SqlDocQueries.Query.Executors;
using SqlDocQueries.Query.Parsers;
using SqlDocQueries.Query.Queries;
using SqlTools;
using TestSwiches;
using Xunit;

namespace SqlDoc.Tests
{
    [Collection("Server")]
    public class QueryTests
    {
        private static QueryList RunTestDefinitions()
        {
            TestServer.UseSampleLogin();
            QueryList queries;
            using (Stream stream = File.OpenRead(Path.Combine(TestServer.DataDirectory, "Queries.xml")))
            {
                queries = QueryParser.ProceedAllQueries2(new List<Stream> { stream }, new List<string> { "Queries.xml" });
            }
            QueryExecutor.ExecuteAllQueries(queries, SqlHelper.ServerObjectsDatabaseName, new Dictionary<string, List<string>>
            {
                { SqlHelper.ServerObjectsDatabaseName, new List<string> { "ServerDatabases" } },
                { TestServer.SampleDatabase, new List<string> { "Procedures", "ProcedureParameters" } }
            });
            return queries;
        }

        [Fact]
        public void ResultsAreStoredPerDatabaseAndDependentResultsByParentRow()
        {
            QueryList queries = RunTestDefinitions();

            var server = queries.QueryDictionary["ServerDatabases"].QueryAs<SimpleResultQuery>().Results;
            Assert.Equal(new[] { SqlHelper.ServerObjectsDatabaseName }, server.Keys);
            Assert.Equal(TestServer.SampleDatabase, server[SqlHelper.ServerObjectsDatabaseName].Single().Value.GetColumnByName("name").Value);

            var procedures = queries.QueryDictionary["Procedures"].QueryAs<SimpleResultQuery>().Results;
            Assert.Equal(new[] { TestServer.SampleDatabase }, procedures.Keys);
            var procedureIds = procedures[TestServer.SampleDatabase].Values.Select(row => row.GetColumnByName("object_id").Value).ToList();
            Assert.NotEmpty(procedureIds);

            var parameters = queries.QueryDictionary["ProcedureParameters"].QueryAs<ComplexResultQuery>().Results[TestServer.SampleDatabase];
            Assert.Equal(procedureIds.OrderBy(id => id), parameters.Keys.OrderBy(id => id));
            Assert.Contains(parameters.Values, rows => rows.Values.Any(row => row.GetColumnByName("name").Value.StartsWith("@")));
        }

        [Fact]
        public void RunScripterColumnHoldsTheProcedureCreateText()
        {
            ExecutorSwitches.DocumentSql = true;
            QueryList queries = RunTestDefinitions();

            var rows = queries.QueryDictionary["Procedures"].QueryAs<SimpleResultQuery>().Results[TestServer.SampleDatabase].Values;
            Assert.All(rows, row => Assert.Contains("CREATE PROCEDURE", row.GetColumnByName("Script").Value.ToUpperInvariant()));
            // A banner comment in the procedure's text keeps its single closing slash.
            string script = rows.Single(row => row.GetColumnByName("name").Value == "GetCustomerOrders").GetColumnByName("Script").Value;
            Assert.Contains("/****** The customer's orders, oldest first ******/", script);
            Assert.DoesNotContain("******//", script);
        }

        [Fact]
        public void DefinitionWithoutKeyIsDroppedAndLoggedWhileTheOthersRun()
        {
            QueryList queries = RunTestDefinitions();

            Assert.Equal(new[] { "ServerDatabases", "Procedures", "ProcedureParameters" }, queries.QueryDictionary.Keys);
            Assert.Contains("Could not extract key for query Without a key", File.ReadAllText(ErrorLogger.LogFilePath));
        }
    }
}
