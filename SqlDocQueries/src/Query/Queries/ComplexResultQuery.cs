/*
 * Runs one parameterized query once for each row of another query's stored results for the current
 * database, and collects each run's rows under a key made from that row's parameter values.
 * Execute finds the named SimpleResultQuery in context.Queries and takes its rows for
 * context.CurrentDatabase. For each row it binds the Dependency.ColumnNames values as parameters
 * through AddParameters, then reads the returned rows into a ComplexResult that is stored in
 * Results by database name. The dependent query must therefore have executed for the same database
 * first. Failures are logged through ErrorLogger and set QueryExecutor.HasErrors instead of being
 * thrown.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using ErrorLibrary;
using SqlDocQueries.Extensions;
using SqlDocQueries.Query.Executors;
using TestSwiches;

namespace SqlDocQueries.Query.Queries
{
    /// <summary>
    /// Results maps a database name to the ComplexResult gathered for it, and ClearResults empties
    /// it between runs.
    /// </summary>
    public class ComplexResultQuery : AbstractQuery
    {
        private Dictionary<string, ComplexResult> _results;

        /// <summary>
        /// Initializes a new instance of the ComplexResultQuery class.
        /// </summary>
        public ComplexResultQuery()
        {
            Results = new Dictionary<string, ComplexResult>();
        }

        public Dictionary<string, ComplexResult> Results { 
            get { return _results; } 
            set { _results = value; } 
        }

        /// <summary>
        /// Executes the query itself.
        /// </summary>
        /// <param name="context">any context information</param>
        public override void Execute(ExecutionContext context)
        {

            // Holds text built from the previous dependent row's parameter values, so an execution
            // error message names the last finished run; it stays empty if the first run fails.
            string lastQuery = string.Empty;

            // Declared outside the loops so the outer finally can dispose the last reader and
            // command; each pass of the loop replaces them.
            SqlDataReader reader = null;
            SqlCommand command = null;


            var queryDetails = QueryDetails;
            if (queryDetails == null)
            {
                var errorMessage = string.Format(Messages.ComplexResultQueryNoQueryDetails, Name);
                ErrorLogger.Log(new SqlDocException(Messages.ErrorsSource, errorMessage, null));
                QueryExecutor.HasErrors = true;
                return;
            }

            // Only a dependency on another query's results is supported; any other DependsOn value
            // stops here and adds nothing to Results.
            if(Dependency.DependsOn != QueryDependencyEnum.Query)
            {
                var errorMessage = string.Format(Messages.ComplexResultQueryOnlyWorksWithResultQueries, Name);
                ErrorLogger.Log(new SqlDocException(Messages.ErrorsSource, errorMessage, null));
                QueryExecutor.HasErrors = true;
                return;
            }

            SimpleResultQuery dependentQuery = null;
            try
            {
                // Any exception from the lookup or the cast, such as an unknown QueryName, is
                // logged and ends the call.
                dependentQuery = context.Queries.QueryDictionary[Dependency.QueryName].QueryAs<SimpleResultQuery>();
            }
            catch(Exception ex)
            {
                var errorMessage = string.Format(Messages.ComplexResultQueryDependencyNotFound, Name);
                ErrorLogger.Log(new SqlDocException(Messages.ErrorsSource, errorMessage, ex));
                QueryExecutor.HasErrors = true;
                return;
            }

            // A null from QueryAs is handled separately from a thrown lookup error.
            if (dependentQuery == null)
            {
                var errorMessage = string.Format(Messages.ComplexResultQueryDependencyIsEmpty, Name);
                ErrorLogger.Log(new SqlDocException(Messages.ErrorsSource, errorMessage, null));
                QueryExecutor.HasErrors = true;
                return;
            }

            var complexResult = new ComplexResult();
            IEnumerable<ResultSet> resultSets = null;

            try
            {
                if (dependentQuery.Results != null)
                {                    
                    // Indexing by CurrentDatabase throws when the dependent query has no results
                    // for this database, for example when it has not run yet, and the catch below
                    // logs it. Each ResultSet in the list is one row of the dependent query.
                    resultSets = dependentQuery.Results[context.CurrentDatabase].Values.ToList();
                }
            }
            catch (Exception exception)
            {
                var errorMessage = string.Format(Messages.ComplexResultQuerySimpleResultsEmptyException, Name);
                ErrorLogger.Log(new SqlDocException(Messages.ErrorsSource, errorMessage, exception));
                QueryExecutor.HasErrors = true;
                return;
            }

            // Reached when the dependent query's Results is null.
            if (resultSets == null)
            {
                var errorMessage = string.Format(Messages.ComplexResultQuerySimpleResultsEmpty, Name);
                ErrorLogger.Log(new SqlDocException(Messages.ErrorsSource, errorMessage, null));
                QueryExecutor.HasErrors = true;
                return;
            }

            try
            {
                foreach (var resultSet in resultSets)
                {
                    // Holds the rows returned for this dependent row, numbered from 0 in read
                    // order.
                    var complexResultSet = new Dictionary<int, ResultSet>();
                    var rowId = 0;
                    var parameterDictionary = new Dictionary<string, string>();
                    // Keys are the configured column names, and values come from the dependent
                    // row's column of the same name with the '@' removed. For example, "@ObjectId"
                    // reads column ObjectId, and a value "42" is later bound to a parameter named
                    // "@ObjectId". A repeated column name makes Add throw; the outer catch logs it
                    // and ends the loop.
                    Dependency.ColumnNames.ForAll(columnName => parameterDictionary.Add(columnName, ResultSetColumn.GetValue(resultSet.GetColumnByName(columnName.Trim('@'))))); 

                    try
                    {
                        // The connection is shared through the context. If opening it fails, the
                        // method returns at once: the outer finally still disposes, but
                        // complexResult is not added to Results.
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

                    // Declared parameters whose names match a key take that row's value; the rest
                    // keep their configured Value.
                    AddParameters(command, queryDetails, parameterDictionary);

                    try
                    {
                        reader = command.ExecuteReader();
                        while (reader.Read())
                        {
                            var row = new ResultSet { QueryName = Name };

                            foreach (var column in queryDetails.ResultSet)
                            {
                                // A failing column is logged and left out, but the row is still
                                // added with its other columns.
                                try
                                {
                                    var resultSetColumn = new ResultSetColumn
                                                              {
                                                                  Header = column.Header,
                                                                  Name = column.Name,
                                                                  Value = reader[column.Name].ToString()
                                                              };
                                    row.ResultSetColumns.Add(resultSetColumn);
                                }
                                catch(Exception exception)
                                {
                                    var errorMessage = string.Format(Messages.ComplexQueryErrors, Name);
                                    ErrorLogger.Log(new SqlDocException(Messages.ResultColumnErrorsSource, errorMessage, exception));
                                    QueryExecutor.HasErrors = true;
                                }
                            }

                            complexResultSet.Add(rowId, row);
                            rowId++;
                        }
                        reader.Close();
                    }
                    catch(Exception exception)
                    {
                        // An execution or read failure is logged, and the loop moves on to the
                        // next dependent row.
                        var errorMessage = string.Format(Messages.ComplexQueryExecutionErrors, Name, lastQuery);
                        ErrorLogger.Log(new SqlDocException(Messages.QueryErrorsSource, errorMessage, exception));
                        QueryExecutor.HasErrors = true;
                    }
                    finally
                    {
                        // Runs even after a failure, so every dependent row gets an entry,
                        // possibly with no rows. The key joins the parameter values in dictionary
                        // order using the ComplexQueryKeyNameOut format, with commas trimmed from
                        // both ends, while lastQuery keeps the untrimmed text.
                        var newKey = new StringBuilder();
                        parameterDictionary.ForAll(parameter => newKey.AppendFormat(Messages.ComplexQueryKeyNameOut, parameter.Value));
                        var key = newKey.ToString().Trim(',');
                        lastQuery = string.Format(Messages.ComplexResultQueryExecutionFinished, newKey.ToString(), Name);
                        complexResult.Add(key, complexResultSet);
                    }
                }
            }
            catch(Exception exception)
            {
                // Errors outside the per-row handling, such as a failing column lookup for
                // parameters, stop the loop, but the rows gathered so far are still stored below.
                var errorMessage = string.Format(Messages.ComplexQueryExecutionErrors, Name, lastQuery);
                ErrorLogger.Log(new SqlDocException(Messages.QueryErrorsSource, errorMessage, exception));
                QueryExecutor.HasErrors = true;
            }
            finally
            {
                if (reader != null)
                    reader.Dispose();

                if (command != null)
                    command.Dispose();
            }

            // Reached after the loop whether or not it completed. Dictionary.Add throws if this
            // database already has an entry, so ClearResults must run before executing again for
            // the same database.
            Results.Add(context.CurrentDatabase, complexResult);
        }

        /// <summary>
        /// Adds the required parameters to the selected SqlCommand.
        /// </summary>
        /// <param name="command">update this command with parameters, if required.
        /// the SqlCommand to which parameters need to be added. 
        /// </param>
        /// <param name="queryDetails">the details of the query</param>
        /// <param name="parameterList"></param>
        private static void AddParameters(SqlCommand command, QueryDetails queryDetails, IDictionary<string, string> parameterList)
        {
            // With no declared parameters the command runs without any, even when the dependent
            // row supplied values.
            if (queryDetails.Parameters == null || queryDetails.Parameters.Count <= 0)
                return;

            foreach (var parameter in queryDetails.Parameters)
            {
                var newParameter = new SqlParameter
                {
                    SqlDbType = parameter.GetDbType(),
                    Direction = parameter.GetDirection(),
                    ParameterName = parameter.Name,
                    Value = parameterList.ContainsKey(parameter.Name) ? parameterList[parameter.Name] : parameter.Value
                };
                command.Parameters.Add(newParameter);
            }
        }

        /// <summary>
        /// Clears all the results.
        /// </summary>
        public override void ClearResults()
        {
            // Results can be replaced through its setter, so it is checked for null.
            if (Results != null)
                Results.Clear();
        }
    }
}
