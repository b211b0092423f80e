using System;
using System.IO;
using ErrorLibrary;
using SqlTools;
using Xunit;

namespace SqlDoc.Tests
{
    [Collection("Server")]
    public class SqlToolsTests
    {
        [Fact]
        public void ConnectionStringCarriesTheDatabaseAndTheChosenAuthentication()
        {
            var information = SqlConnectionInformation.Instance;
            information.ServerInstance = SqlHelper.GetServerInstanceByName(@"DBHOST\SQLEXPRESS");
            SqlHelper.ConnectionPropertiesElement = new ConnectionProperties();
            information.AuthenticationMode = SqlAuthentication.Sql;
            information.Credentials = new SqlCredentials { UserName = "reader", Password = "secret" };
            string sql = SqlHelper.GetConnectionStringForDatabase("Sales");
            Assert.Contains("Password=secret;User ID=reader;", sql);
            Assert.DoesNotContain("Integrated Security", sql);
            Assert.EndsWith(@"Data Source=DBHOST\SQLEXPRESS;Initial Catalog=Sales;", sql);
            information.Credentials = new SqlCredentials { UserName = "reader", Password = "se;cret=\"x" };
            Assert.Equal("se;cret=\"x", new System.Data.SqlClient.SqlConnectionStringBuilder(SqlHelper.GetConnectionStringForDatabase("Sales")).Password);

            information.AuthenticationMode = SqlAuthentication.Windows;
            string windows = SqlHelper.GetConnectionStringForDatabase("Sales");
            Assert.Contains("Integrated Security=SSPI;", windows);
            Assert.DoesNotContain("User ID", windows);
            Assert.EndsWith("Initial Catalog=Sales;", windows);
            Assert.EndsWith("Initial Catalog=master;", SqlHelper.GetConnectionStringForMasterDb());
        }

        [Fact]
        public void ErrorLoggerWritesTheExceptionAndItsInnerException()
        {
            string marker = Guid.NewGuid().ToString("N");
            ErrorLogger.Log(new SqlDocException("Header" + marker, "outer " + marker, new InvalidOperationException("inner " + marker)));
            string log = File.ReadAllText(ErrorLogger.LogFilePath);
            Assert.Contains("ErrorLibrary.SqlDocException: Header" + marker + ": outer " + marker, log);
            Assert.Contains("System.InvalidOperationException: inner " + marker, log);
        }
    }
}
