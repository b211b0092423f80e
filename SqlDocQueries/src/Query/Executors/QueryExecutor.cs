/*
 * Runs the selected queries against SQL Server in two phases. Server queries run over one
 * connection to the master database. Database queries then run over a new connection for each
 * other selected database. selectedQueries maps a database name to the keys of the queries chosen
 * for it, so a query runs only when its Key is listed under that database. Failures are logged and
 * recorded in HasErrors instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using ErrorLibrary;
using ScriptObject;
using SqlDocQueries.Query.Queries;
using SqlTools;
using TestSwiches;

namespace SqlDocQueries.Query.Executors
{
    public class QueryExecutor
    {
        /// <summary>
        /// Static, so it is shared by all callers. ExecuteAllQueries resets it to false on entry
        /// and sets it on any failure, which leaves the result of the last run readable afterwards.
        /// </summary>
        public static bool HasErrors{ get; set; }

        public static void ExecuteAllQueries(QueryList queries, string masterdbName, Dictionary<string, List<string>> selectedQueries)
        {
            ExecutionContext context;
            HasErrors = false;
            try
            {
                var serverQueries = queries.GetServerQueries();

                if (serverQueries != null)
                {
                    SqlConnection connection = null;
                    try
                    {
                        var connectionString= SqlHelper.GetConnectionStringForDatabase(masterdbName);
                        connection = new SqlConnection(connectionString);
                        connection.Open();

                        context = new ExecutionContext
                        {
                            Connection = connection,
                            CurrentDatabase = masterdbName,
                            DatabaseList = new List<string> {masterdbName}, 
                            Queries = queries
                        };
                        // Server queries run only if the master name itself is a key in
                        // selectedQueries. Otherwise serverQueryKeys is null and nothing executes,
                        // although the connection is still opened.
                        var serverQueryKeys = selectedQueries.ContainsKey(masterdbName) ? selectedQueries[masterdbName] : null;
                        foreach (var serverQuery in serverQueries.Where(query=> query != null))
                        {
                            if ( serverQueryKeys != null  &&serverQueryKeys.Contains(serverQuery.Key))
                            {
                                serverQuery.Execute(context);
                            }

                        }
                    }
                    catch (Exception ex)
                    {
                        // A failure to connect or in any server query ends the server phase, but
                        // the database phase below still runs.
                        ErrorLogger.Log(ex);
                        HasErrors = true;
                    }
                    finally
                    {
                        if (connection != null &&connection.State ==ConnectionState.Open)
                        {
                            connection.Close();
                        }
                    }
                }

                // Materialized once, so the same list is walked for every database.
                var dbQueries = queries.GetDatabaseQueries().ToList();
                // Each selected database except master gets its own connection. Its DatabaseList
                // holds all selected keys, including the master name when it is present.
                foreach (string dbName in selectedQueries.Keys.Where(displayDBName=> displayDBName != masterdbName ))
                {
                    SqlConnection connection = null;
                    try
                    {
                        var connectionString = SqlHelper.GetConnectionStringForDatabase(dbName);
                        connection = new SqlConnection(connectionString);
                        connection.Open();

                        context = new ExecutionContext
                        {
                            Connection = connection,
                            CurrentDatabase = dbName,
                            DatabaseList = selectedQueries.Keys,
                            Queries = queries
                        };
                        var dbQueryKeys = selectedQueries.ContainsKey(dbName) ? selectedQueries[dbName] : null;
                        foreach (var databaseQuery in dbQueries.Where(query=> query != null))
                        {
                            if (dbQueryKeys != null && dbQueryKeys.Contains(databaseQuery.Key))
                            {
                                // A query runs only if it is not a BuildTree query or dependency
                                // documentation is on, and also it is not a Statistics query or
                                // statistics documentation is on. A query with both flags needs
                                // both switches.
                                if (!databaseQuery.BuildTree || (databaseQuery.BuildTree && ExecutorSwitches.DocumentDependencies))
                                {
                                    if (!databaseQuery.Statistics || (databaseQuery.Statistics && ExecutorSwitches.DocumentStatistics))
                                    {
                                        databaseQuery.Execute(context);
                                    }
                                }
                            }
                        }
                        connection.Close();
                    }
                    catch (Exception ex)
                    {
                        // Logged, and the loop then moves on to the next database.
                        ErrorLogger.Log(ex);
                        HasErrors = true;
                    }
                    finally
                    {
                        if (connection != null && connection.State == ConnectionState.Open)
                        {
                            connection.Close();
                        }
                    }
                }

                // Reached only when nothing escapes the inner handlers. An exception from
                // GetServerQueries or GetDatabaseQueries jumps to the outer catch and skips this
                // call.
                ObjectScripter.Instance.Disconnect();
            }
            catch (Exception ex)
            {
                ErrorLogger.Log(new SqlDocException("QueryExecutor.ExecuteAllQueries"
                    , "Failed to run the queries", ex));
                HasErrors = true;
            }
        }
    }
}
