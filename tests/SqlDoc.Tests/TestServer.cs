using System;
using System.IO;
using System.Text.RegularExpressions;
using SqlTools;
using Xunit;

namespace SqlDoc.Tests
{
    /// <summary>
    /// Points the program's shared connection at the stand-in SQL Server that the README's test
    /// command starts, on this machine at the port of its settings, with the sample login.
    /// </summary>
    public static class TestServer
    {
        public const string SampleDatabase = "SqlDocSample";

        /// <summary>
        /// The sample database's tables as the object tree names them (schema.name).
        /// </summary>
        public static readonly string[] SampleTables = { "dbo.Customers", "dbo.Products", "Sales.Orders", "Sales.OrderLines" };

        public static string RepositoryRoot
        {
            get
            {
                DirectoryInfo directory = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
                while (!File.Exists(Path.Combine(directory.FullName, "SqlDoc.sln")))
                {
                    directory = directory.Parent;
                }
                return directory.FullName;
            }
        }

        public static string DataDirectory
        {
            get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data"); }
        }

        public static string ServerName
        {
            get
            {
                string settings = File.ReadAllText(Path.Combine(RepositoryRoot, "stubs", "SqlServer", "settings.json"));
                return "127.0.0.1," + Regex.Match(settings, "\"Port\"\\s*:\\s*(\\d+)").Groups[1].Value;
            }
        }

        public static void UseSampleLogin()
        {
            SqlHelper.ConnectionPropertiesElement = new ConnectionProperties();
            SqlConnectionInformation.Instance.ServerInstance = SqlHelper.GetServerInstanceByName(ServerName);
            SqlConnectionInformation.Instance.AuthenticationMode = SqlAuthentication.Sql;
            SqlConnectionInformation.Instance.Credentials = new SqlCredentials { UserName = "sqldoc", Password = "sqldoc" };
            SqlConnectionInformation.Instance.ServerVersion = SqlServerVersion.Sql2008;
        }
    }

    /// <summary>
    /// The program keeps its connection and selection in process-wide singletons, so the tests
    /// that use them run one after another.
    /// </summary>
    [CollectionDefinition("Server")]
    public class ServerCollection
    {
    }
}
