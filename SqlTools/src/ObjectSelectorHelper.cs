using System;
using System.Data;
using System.Data.SqlClient;
using ErrorLibrary;

namespace SqlTools
{
    /// <summary>
    /// Runs the object-list queries of the selector and returns their rows; a query that fails is
    /// logged and gives null, so one missing list leaves the others.
    /// </summary>
    public static class ObjectSelectorHelper
    {
        /// <summary>
        /// storedProcedure runs the text as a procedure name. A query that needs a newer server
        /// than notBeforeVersion returns null on that version and older ones; Unknown runs
        /// everywhere.
        /// </summary>
        public static DataTable GetObjectFromDatabase(string databaseName, string sql, bool storedProcedure, SqlServerVersion notBeforeVersion)
        {
            if (notBeforeVersion != SqlServerVersion.Unknown && SqlConnectionInformation.Instance.ServerVersion <= notBeforeVersion)
            {
                return null;
            }
            return Fill(SqlHelper.GetConnectionStringForDatabase(databaseName), sql, storedProcedure ? CommandType.StoredProcedure : CommandType.Text);
        }

        public static DataTable GetObjectFromMaster(string sql)
        {
            return Fill(SqlHelper.GetConnectionStringForMasterDb(), sql, CommandType.Text);
        }

        private static DataTable Fill(string connectionString, string sql, CommandType commandType)
        {
            try
            {
                using (SqlConnection connection = new SqlConnection(connectionString))
                using (SqlCommand command = new SqlCommand(sql, connection) { CommandType = commandType })
                using (SqlDataAdapter adapter = new SqlDataAdapter(command))
                {
                    DataTable table = new DataTable();
                    adapter.Fill(table);
                    return table;
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException("ObjectSelectorHelper", sql, ex));
                return null;
            }
        }
    }
}
