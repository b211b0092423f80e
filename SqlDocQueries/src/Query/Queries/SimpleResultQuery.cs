/*
 * Runs one query for the current database and stores its rows as a SimpleResult, keyed by row
 * number, in Results under the database name. Execute opens the shared connection, binds
 * parameters from ParameterHelper, and turns each column of each row into text through GetValue.
 * GetValue passes an ordinary column value through as text, renders a byte column with the
 * XmlByteFormat format, or asks ObjectScripter for the object's script when the column is the
 * script column and RunScripter is set. Failures are logged through ErrorLogger and set
 * QueryExecutor.HasErrors rather than being thrown, and a ComplexResultQuery can later read the
 * stored rows.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Text;
using ErrorLibrary;
using ScriptObject;
using SqlDocQueries.Query.Executors;
using SqlTools;
using TestSwiches;
using SmoDatabaseObjectTypes = Microsoft.SqlServer.Management.Smo.DatabaseObjectTypes;

namespace SqlDocQueries.Query.Queries
{
    /// <summary>
    /// The query class helps execute a query and associate results with the query.
    /// </summary>
    public class SimpleResultQuery : AbstractQuery
    {
        /// <summary>
        /// Holds the stored query result.
        /// </summary>
        private Dictionary<string, SimpleResult> _results;

        /// <summary>
        /// Initializes a new instance of the SimpleResultQuery class.
        /// </summary>
        public SimpleResultQuery()
        {
            // Results starts empty and Execute adds one entry per database, so running again for
            // the same database needs ClearResults first; otherwise Dictionary.Add throws and the
            // failure is logged.
            Results = new Dictionary<string, SimpleResult>();
        }

        public Dictionary<string, SimpleResult> Results { 
            get { return _results; } 
            set { _results = value; } 
        }

        /// <summary>
        /// Executes the query itself.
        /// </summary>
        /// <param name="context">any context information</param>
        public override void Execute(ExecutionContext context)
        {

            // Declared before the try so the finally can dispose whatever was created before a
            // failure.
            SqlDataReader reader = null;
            SqlCommand command = null;
            
            var queryDetails = QueryDetails;
            // Without query details nothing runs and Results is left unchanged.
            if (queryDetails == null)
            {
                var errorMessage = string.Format(Messages.ComplexResultQueryNoQueryDetails, Name);
                ErrorLogger.Log(new SqlDocException(Messages.SimpleResultQueryErrorsSource, errorMessage, null));
                QueryExecutor.HasErrors = true;
                return;
            }

            try
            {
                // A failure to open the connection is logged as the raw exception, and the return
                // still passes through the outer finally.
                try
                {
                    if (context.Connection.State != System.Data.ConnectionState.Open)
                        context.Connection.Open();
                }
                catch (Exception exception)
                {
                    ErrorLogger.Log(exception);
                    QueryExecutor.HasErrors = true;
                    return;
                }

                command = new SqlCommand { Connection = context.Connection, CommandText = queryDetails.QueryText, CommandType = queryDetails.QueryType };

                // Parameters must be bound before ExecuteReader runs the command.
                AddParameters(command, queryDetails, context);
                reader = command.ExecuteReader();

                // Row numbers start at 0 and follow read order; they become the SimpleResult keys.
                var rowId = 0;
                var newResults = new SimpleResult();
                while (reader.Read())
                {
                    var row = new ResultSet {QueryName = Name};
                    // Columns come from the configured ResultSet, so reader columns not listed
                    // there are ignored, and a listed column missing from the reader throws and is
                    // logged for that column.
                    foreach (var column in queryDetails.ResultSet)
                    {
                        try
                        {
                            var resultSetColumn = new ResultSetColumn
                                                      {
                                                          Header = column.Header,
                                                          Name = column.Name,
                                                          Value = GetValue(column.Name, column.Type, reader, context)
                                                      };
                            row.ResultSetColumns.Add(resultSetColumn);

                            // For the routines query, reading the routine text column advances the
                            // reader to the next result set and its first row. Any later columns
                            // in this row, and the rows that follow, are then read from that
                            // result set.
                            if (Key == Messages.RoutinesKey && column.Name == Messages.RoutinesTextColumn)
                            {
                                reader.NextResult();
                                reader.Read();
                            }
                        }
                        catch(Exception exception)
                        {
                            // A column failure is logged and the column is left out, but the row
                            // itself is still stored.
                            var errorMessage = string.Format(Messages.ComplexQueryErrors, Name);
                            ErrorLogger.Log(new SqlDocException(Messages.ResultColumnErrorsSource, errorMessage, exception));
                            QueryExecutor.HasErrors = true;
                        }
                    }

                    newResults.Add(rowId, row);
                    rowId++;
                }

                // The null-conditional skips storing when Results was set to null. An existing
                // entry for this database makes Add throw into the catch below.
                Results?.Add(context.CurrentDatabase, newResults);

                reader.Close();
            }
            catch (Exception exception)
            {
                // Any failure outside a single column, including an error from ExecuteReader,
                // drops all rows read so far for this database.
                var errorMessage = string.Format(Messages.ComplexQueryErrors, Name);
                ErrorLogger.Log(new SqlDocException(Messages.QueryErrorsSource, errorMessage, exception));
                QueryExecutor.HasErrors = true;
            }
            finally
            {
                if(reader != null)
                    reader.Dispose();
                if (command != null)
                    command.Dispose();
            }
        }

        /// <summary>
        /// Gets the string value of the column.
        /// </summary>
        /// <param name="columnName">the column that needs to be found</param>
        /// <param name="columnType">the dbtype of the column</param>
        /// <param name="reader">the reader being read</param>
        /// <param name="context">the context containing details about the current database</param>
        /// <returns>the string value</returns>
        public string GetValue(string columnName, string columnType, SqlDataReader reader, ExecutionContext context)
        {
            // Thrown rather than logged; when GetValue is called from Execute, the per-column
            // catch handles it.
            if (reader == null)
            {
                throw new NullReferenceException(Messages.NullSqlReaderWhileConvertingResult);
            }

            // The script branch needs both the configured script column name and RunScripter;
            // otherwise the column is read below as a plain or byte value.
            if(!string.IsNullOrEmpty(columnName) && columnName.Equals(Messages.ScriptColumnName) && RunScripter)
            {
                // The object-type column holds the numeric object id passed to the scripter; for
                // example, a value "42" is parsed to 42. A non-numeric value makes int.Parse fail
                // both in the try and again in the catch, so the exception leaves GetValue.
                var databaseObjectType = reader[DatabaseObjectTypesColumnName].ToString();
                var realDatabaseObjectType = string.Empty;
                var parentId = 0;

                // Both extra columns are optional and are read only when their column names are
                // configured.
                if (!string.IsNullOrEmpty(RealDatabaseObjectTypesColumnName))
                {
                    realDatabaseObjectType = reader[RealDatabaseObjectTypesColumnName].ToString();
                }
                
                if (!string.IsNullOrEmpty(ParentObjectIdColumnName))
                {
                    // A parent id that is not an integer leaves parentId at 0.
                    int.TryParse(reader[ParentObjectIdColumnName].ToString(), out parentId);
                }
              
                // Stays 0 when no case below sets it, for example when the real type value matches
                // none of the three cases.
                SmoDatabaseObjectTypes objectType = 0;
                var databaseName = context.CurrentDatabase;

                try
                {
                    // The configured DatabaseObjectTypes string is compared with SMO enum member
                    // names. A match means the object is scripted by its SMO type and id, with no
                    // type name and no parent id.
                    if (DatabaseObjectTypes == SmoDatabaseObjectTypes.DatabaseAuditSpecification.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.DatabaseEncryptionKey.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.Default.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.FullTextCatalog.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.FullTextStopList.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.MessageType.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.PartitionFunction.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.PartitionScheme.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.PlanGuide.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.RemoteServiceBinding.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.Rule.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.Schema.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.ServiceBroker.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.ServiceContract.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.ServiceQueue.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.ServiceRoute.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.SqlAssembly.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.StoredProcedure.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.Synonym.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.Table.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.User.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.UserDefinedAggregate.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.UserDefinedDataType.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.UserDefinedFunction.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.UserDefinedTableTypes.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.UserDefinedType.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.View.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.XmlSchemaCollection.ToString() ||
                        DatabaseObjectTypes == SmoDatabaseObjectTypes.PartitionScheme.ToString())
                    {
                        // With no real type value, the configured name itself is parsed back to
                        // the enum, for example "View" to SmoDatabaseObjectTypes.View.
                        if (string.IsNullOrEmpty(realDatabaseObjectType))
                        {
                            objectType = (SmoDatabaseObjectTypes)Enum.Parse(typeof(SmoDatabaseObjectTypes), DatabaseObjectTypes);
                        }
                        else
                        {
                            switch (realDatabaseObjectType)
                            {
                                case Messages.ReferenceUserTable:
                                    objectType = SmoDatabaseObjectTypes.Table;
                                    // For tables, the id is replaced by the index key column's
                                    // value when the reader has that column, and that value is
                                    // then parsed as the id.
                                    if (reader.HasColumn(Messages.IndexKeyNameColumn))
                                    {
                                        databaseObjectType = reader[Messages.IndexKeyNameColumn].ToString();
                                    }
                                    break;
                                case Messages.ReferenceView:
                                    objectType = SmoDatabaseObjectTypes.View;
                                    break;
                                case Messages.ReferenceStoredProcedure:
                                    objectType = SmoDatabaseObjectTypes.StoredProcedure;
                                    break;
                            }
                        }
                        // When ExecutorSwitches.DocumentSql is off, no scripting happens and an
                        // empty string is stored.
                        return ExecutorSwitches.DocumentSql ? ObjectScripter.Instance.ScriptObject(databaseName, objectType, int.Parse(databaseObjectType), string.Empty, 0) : string.Empty;
                    }

                    // Types outside the list are scripted by type name, with SMO type 0 and the
                    // parent id read above.
                    return ExecutorSwitches.DocumentSql ? ObjectScripter.Instance.ScriptObject(databaseName, 0, int.Parse(databaseObjectType), DatabaseObjectTypes, parentId) : string.Empty;
                }
                catch(Exception)
                {
                    // Any failure above, including an enum parse error or a scripter exception, is
                    // retried with SmoDatabaseObjectTypes.All and no parent id. Exceptions from
                    // this retry propagate to the caller.
                    return ExecutorSwitches.DocumentSql ? ObjectScripter.Instance.ScriptObject(databaseName, SmoDatabaseObjectTypes.All, int.Parse(databaseObjectType), DatabaseObjectTypes, 0) : string.Empty;
                }
            }
            // Byte columns are rendered as text, and a null name yields an empty string before the
            // reader is indexed.
            if (columnType == Messages.ByteType)
            {
                if (columnName == null)
                    return string.Empty;
                // A database NULL arrives as DBNull, so the as cast yields null and the result is
                // an empty string.
                return GetStringValueFromByteArray(reader[columnName] as byte[]);
            }
            // Other values use ToString, so a DBNull becomes an empty string and an unknown column
            // name throws from the reader indexer.
            return string.IsNullOrEmpty(columnName) ? string.Empty : reader[columnName].ToString();
        }

        /// <summary>
        /// Adds the required parameters to the selected SqlCommand.
        /// </summary>
        /// <param name="command">update this command with parameters, if required.
        /// the SqlCommand to which parameters need to be added. 
        /// </param>
        /// <param name="queryDetails">the details of the query</param>
        /// <param name="context">any context details</param>
        private static void AddParameters(SqlCommand command, QueryDetails queryDetails, ExecutionContext context)
        {
            // Each configured parameter gets a value computed by ParameterHelper from the current
            // database and the database list. With no parameters, the command runs without any.
            if (queryDetails.Parameters != null && queryDetails.Parameters.Count > 0)
            {
                foreach (var parameter in queryDetails.Parameters)
                {
                    var newParameter = new SqlParameter
                                           {
                                               SqlDbType = parameter.GetDbType(),
                                               Direction = parameter.GetDirection(),
                                               ParameterName = parameter.Name,
                                               Value = parameter.ParameterHelper(context.CurrentDatabase, context.DatabaseList)
                                           };
                    command.Parameters.Add(newParameter);
                }
            }
        }

        /// <summary>
        /// Clears all the results.
        /// </summary>
        public override void ClearResults()
        {
            Results.Clear();
        }

        private static string GetStringValueFromByteArray(byte[] byteArray)
        {
            if (byteArray != null)
            {
                // The length is only an initial capacity; the builder grows as formatted bytes are
                // appended.
                var builder = new StringBuilder(byteArray.Length);

                for (var i = 0; i < byteArray.Length; i++)
                {
                    // Each byte is formatted on its own with XmlByteFormat and appended in array
                    // order; for a 3-byte array, three formatted bytes follow the prefix.
                    builder.Append(byteArray[i].ToString(Messages.XmlByteFormat));
                }

                // The XmlStartUnicodeKeyword prefix is added only when there is data; null input
                // yields an empty string without it.
                return Messages.XmlStartUnicodeKeyword + builder;
            }

            return string.Empty;
        }
    }
}
