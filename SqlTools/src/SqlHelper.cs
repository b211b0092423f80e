using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Sql;
using System.Data.SqlClient;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;

namespace SqlTools
{
    /// <summary>
    /// Builds the connection strings of the chosen server from the connection properties the
    /// user edits and the server and authentication in SqlConnectionInformation, and reads what
    /// the program needs to know of that server.
    /// </summary>
    public static class SqlHelper
    {
        private const string MasterDatabaseName = "master";

        /// <summary>
        /// The name under which the selection keeps the server's own objects, and the program
        /// runs the server queries; it connects to master.
        /// </summary>
        public const string ServerObjectsDatabaseName = "SqlDocMaster";

        private static readonly object ConnectionStringLock = new object();

        /// <summary>
        /// The settings shown in the connection properties grid. A fresh one is used until a
        /// panel installs its own.
        /// </summary>
        public static ConnectionProperties ConnectionPropertiesElement { get; set; }

        /// <summary>
        /// The running program's name, sent to the server as the application name.
        /// </summary>
        public static string ExecutableName
        {
            get
            {
                Assembly entry = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
                return Path.GetFileNameWithoutExtension(entry.Location);
            }
        }

        public static string GetConnectionStringForMasterDb()
        {
            return GetConnectionStringForDatabase(MasterDatabaseName);
        }

        /// <summary>
        /// The string is built on the one shared ConnectionProperties, so concurrent callers (the
        /// tree's and the editor's worker threads) take turns: each gets its own database.
        /// </summary>
        public static string GetConnectionStringForDatabase(string databaseName)
        {
            lock (ConnectionStringLock)
            {
                if (ConnectionPropertiesElement == null)
                {
                    ConnectionPropertiesElement = new ConnectionProperties();
                }
                ConnectionProperties properties = ConnectionPropertiesElement;
                SqlConnectionInformation information = SqlConnectionInformation.Instance;
                properties.DataSource1 = information.ServerInstance == null ? null : information.ServerInstance.ToString();
                properties.InitialCatalog = databaseName == ServerObjectsDatabaseName ? MasterDatabaseName : databaseName;
                properties._integratedSecurity = information.AuthenticationMode == SqlAuthentication.Windows;
                if (!properties._integratedSecurity && information.Credentials != null)
                {
                    properties._userId = information.Credentials.UserName;
                    properties._password = information.Credentials.Password;
                }
                return properties.GetConnectionString();
            }
        }

        /// <summary>
        /// "SERVER" or "SERVER\INSTANCE" as typed; null when nothing is typed.
        /// </summary>
        public static SqlServerInstance GetServerInstanceByName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                return null;
            }
            string[] parts = name.Trim().Split(new[] { '\\' }, 2);
            return new SqlServerInstance(parts[0], parts.Length > 1 ? parts[1] : null);
        }

        /// <summary>
        /// Connects to the chosen server; the login's failure reaches the caller as the server's
        /// SqlException.
        /// </summary>
        public static SqlServerVersion GetServerVersion()
        {
            using (SqlConnection connection = new SqlConnection(GetConnectionStringForMasterDb()))
            {
                connection.Open();
                return GetServerVersionFromString(connection.ServerVersion);
            }
        }

        public static string GetServerVersionFull()
        {
            using (SqlConnection connection = new SqlConnection(GetConnectionStringForMasterDb()))
            using (SqlCommand command = new SqlCommand("SELECT @@VERSION", connection))
            {
                connection.Open();
                return (string)command.ExecuteScalar();
            }
        }

        /// <summary>
        /// Reads the major version from the first dotted number of a version text, "10.00.1600"
        /// or the whole @@VERSION text.
        /// </summary>
        public static SqlServerVersion GetServerVersionFromString(string version)
        {
            Match match = Regex.Match(version ?? string.Empty, @"(\d+)\.\d+\.\d+");
            if (!match.Success)
            {
                return SqlServerVersion.Unknown;
            }
            int major = int.Parse(match.Groups[1].Value);
            if (major >= (int)SqlServerVersion.Sql2012)
            {
                return SqlServerVersion.Sql2012;
            }
            return major < (int)SqlServerVersion.Sql2000 ? SqlServerVersion.Unknown : (SqlServerVersion)major;
        }

        public static IEnumerable<string> GetAvailableDatabases()
        {
            DataTable databases = ObjectSelectorHelper.GetObjectFromMaster("SELECT name FROM sys.databases ORDER BY name");
            List<string> names = new List<string>();
            if (databases != null)
            {
                foreach (DataRow row in databases.Rows)
                {
                    names.Add((string)row["name"]);
                }
            }
            return names;
        }

        /// <summary>
        /// The instances the framework's network enumerator finds; finding none is not an error,
        /// nor is a framework (such as Mono's) that has no enumerator.
        /// </summary>
        public static List<SqlServerInstance> GetAvailableNetworkInstances()
        {
            List<SqlServerInstance> instances = new List<SqlServerInstance>();
            DataTable sources;
            try
            {
                sources = SqlDataSourceEnumerator.Instance.GetDataSources();
            }
            catch (NotImplementedException)
            {
                return instances;
            }
            foreach (DataRow row in sources.Rows)
            {
                instances.Add(new SqlServerInstance(row["ServerName"].ToString(), row["InstanceName"].ToString()));
            }
            return instances;
        }
    }
}
