using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using SqlTools;
using Xunit;

namespace SqlDoc.Tests
{
    [Collection("Server")]
    public class ServerTests
    {
        [Fact]
        public void SampleLoginReadsTheVersionAndTheDatabaseList()
        {
            TestServer.UseSampleLogin();

            Assert.Equal(SqlServerVersion.Sql2008, SqlHelper.GetServerVersion());
            Assert.Equal(SqlServerVersion.Sql2008, SqlHelper.GetServerVersionFromString(SqlHelper.GetServerVersionFull()));
            Assert.Contains(TestServer.SampleDatabase, SqlHelper.GetAvailableDatabases());
            Assert.Contains("master", SqlHelper.GetAvailableDatabases());
        }

        [Fact]
        public void WrongPasswordFailsWithTheServersMessage()
        {
            TestServer.UseSampleLogin();
            SqlConnectionInformation.Instance.Credentials.Password = "wrong";

            SqlException error = Assert.Throws<SqlException>(() => SqlHelper.GetServerVersion());
            Assert.Contains("Login failed for user 'sqldoc'", error.Message);
        }

        [Fact]
        public void TheTreesObjectListsHoldTheSampleObjects()
        {
            TestServer.UseSampleLogin();
            ObjectSelectorExecutionContext context = new ObjectSelectorExecutionContext();

            Assert.Subset(new HashSet<string>(context.GetTables(TestServer.SampleDatabase).Rows.Cast<DataRow>().Select(row => row["TABLE_OWNER"] + "." + row["TABLE_NAME"])),
                new HashSet<string>(TestServer.SampleTables));
            Assert.Equal(new[] { "dbo.vCustomerOrders", "Sales.vOrderTotals" },
                context.GetViews(TestServer.SampleDatabase).Rows.Cast<DataRow>().Select(row => row["TABLE_SCHEMA"] + "." + row["TABLE_NAME"]).OrderBy(name => name));
            Assert.Equal(new[] { "SALES.ADDORDER", "DBO.GETCUSTOMERORDERS" },
                context.GetProcedures(TestServer.SampleDatabase).Rows.Cast<DataRow>().Select(row => (string)row["SCHEMA.PROCEDURE"]));
        }
    }
}
