// Stand-in for SQL Server Management Objects (SMO), written for this project: the served SMO
// package takes Microsoft.Data.SqlClient connections, which do not run under Mono, so this holds
// only the members the project calls and does their work through the System.Data.SqlClient
// connection handed to ServerConnection. It is not Microsoft's SMO.
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.SqlClient;
using System.Text.RegularExpressions;

namespace Microsoft.SqlServer.Management.Common
{
    [Flags]
    public enum SqlExecutionModes
    {
        ExecuteSql = 1,
        CaptureSql = 2,
        ExecuteAndCaptureSql = ExecuteSql | CaptureSql
    }

    public class CapturedSql
    {
        private readonly StringCollection text = new StringCollection();

        public StringCollection Text
        {
            get { return text; }
        }
    }

    /// <summary>
    /// Runs the catalog reads and the changes of the SMO objects on one connection, which it opens
    /// when first needed. In capture mode changes are recorded instead of run.
    /// </summary>
    public class ServerConnection
    {
        private readonly SqlConnection connection;
        private readonly CapturedSql capturedSql = new CapturedSql();

        public ServerConnection(SqlConnection sqlConnection)
        {
            connection = sqlConnection;
            SqlExecutionModes = SqlExecutionModes.ExecuteSql;
        }

        public SqlExecutionModes SqlExecutionModes { get; set; }

        public CapturedSql CapturedSql
        {
            get { return capturedSql; }
        }

        public bool IsOpen
        {
            get { return connection.State == ConnectionState.Open; }
        }

        public SqlConnection SqlConnectionObject
        {
            get { return connection; }
        }

        public void Disconnect()
        {
            connection.Close();
        }

        /// <summary>
        /// Reads rows in the given database (null: the connection's own), with named parameters
        /// given as name, value pairs.
        /// </summary>
        public DataTable ExecuteWithResults(string database, string sql, params object[] parameters)
        {
            lock (connection)
            {
                using (SqlCommand command = Prepare(database, sql, parameters))
                using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                {
                    DataTable table = new DataTable();
                    adapter.Fill(table);
                    return table;
                }
            }
        }

        public void ExecuteNonQuery(string database, string sql, params object[] parameters)
        {
            if ((SqlExecutionModes & SqlExecutionModes.CaptureSql) != 0)
            {
                capturedSql.Text.Add(Render(sql, parameters));
            }
            if ((SqlExecutionModes & SqlExecutionModes.ExecuteSql) == 0)
            {
                return;
            }
            lock (connection)
            {
                using (SqlCommand command = Prepare(database, sql, parameters))
                {
                    command.ExecuteNonQuery();
                }
            }
        }

        private SqlCommand Prepare(string database, string sql, object[] parameters)
        {
            if (connection.State != ConnectionState.Open)
            {
                connection.Open();
            }
            if (!string.IsNullOrEmpty(database) && !string.Equals(connection.Database, database, StringComparison.OrdinalIgnoreCase))
            {
                connection.ChangeDatabase(database);
            }
            SqlCommand command = new SqlCommand(sql, connection);
            for (int i = 0; i + 1 < parameters.Length; i += 2)
            {
                command.Parameters.AddWithValue((string)parameters[i], parameters[i + 1] ?? DBNull.Value);
            }
            return command;
        }

        /// <summary>
        /// The statement as a script line: each parameter replaced by its value as a literal.
        /// </summary>
        internal static string Render(string sql, object[] parameters)
        {
            for (int i = 0; i + 1 < parameters.Length; i += 2)
            {
                object value = parameters[i + 1];
                string literal = value == null ? "NULL" : "N'" + value.ToString().Replace("'", "''") + "'";
                sql = Regex.Replace(sql, Regex.Escape((string)parameters[i]) + @"\b", literal.Replace("$", "$$"));
            }
            return sql;
        }
    }
}

namespace Microsoft.SqlServer.Management.Sdk.Sfc
{
    /// <summary>
    /// The path of an object from the server down, such as
    /// Server[@Name='s']/Database[@Name='d']/Table[@Name='t' and @Schema='dbo'].
    /// </summary>
    public class Urn
    {
        private static readonly Regex Segment = new Regex(@"(?<type>\w+)(\[@Name='(?<name>(''|[^'])*)'( and @Schema='(?<schema>(''|[^'])*)')?\])?");
        private readonly string value;

        public Urn(string value)
        {
            this.value = value;
        }

        public static implicit operator string(Urn urn)
        {
            return urn == null ? null : urn.value;
        }

        public static explicit operator Urn(string value)
        {
            return new Urn(value);
        }

        public override string ToString()
        {
            return value;
        }

        /// <summary>
        /// Each level of the path: the type, the name and the schema (null where none).
        /// </summary>
        public IEnumerable<string[]> Segments()
        {
            int position = 0;
            while (position < value.Length)
            {
                Match match = Segment.Match(value, position);
                if (!match.Success || match.Index != position)
                {
                    throw new FormatException("Not an object path: " + value);
                }
                yield return new[]
                {
                    match.Groups["type"].Value,
                    match.Groups["name"].Success ? match.Groups["name"].Value.Replace("''", "'") : null,
                    match.Groups["schema"].Success ? match.Groups["schema"].Value.Replace("''", "'") : null
                };
                position = match.Index + match.Length + 1;
            }
        }

        internal static string Quote(string text)
        {
            return text.Replace("'", "''");
        }
    }
}
