/*
 * Builds query objects from QueryInfo settings and exposes the SQL definition that fits the
 * connected server. CreateQuery copies the same settings into one of two subclasses, chosen by the
 * dependency kind. Callers then run the query through Execute and reset it with ClearResults.
 * QueryDetails reads the shared connection singleton each time it is read, so it follows whatever
 * server version is current.
 */
using System;
using SqlDocQueries.Query.Executors;
using SqlTools;

namespace SqlDocQueries.Query.Queries
{
    /// <summary>
    /// Base for executable queries: it holds the configuration shared by both result styles and
    /// leaves execution and result storage to subclasses.
    /// </summary>
    public abstract class AbstractQuery
    {
        /// <summary>
        /// Protected, so instances come only from subclasses, such as those built by CreateQuery.
        /// </summary>
        protected AbstractQuery(){}

        /// <summary>
        /// Each subclass decides how it runs against the given context and where it keeps its
        /// results.
        /// </summary>
        public abstract void Execute(ExecutionContext context);

        /// <summary>
        /// Clears the stored results so the query can be run again.
        /// </summary>
        public abstract void ClearResults();

        #region Static Members

        /// <summary>
        /// Queries that depend on another query's results become ComplexResultQuery, and all others
        /// become SimpleResultQuery.
        /// </summary>
        public static AbstractQuery CreateQuery(QueryInfo info)
        {
            // Only a dependency of kind Query takes this branch; every other DependsOn value falls
            // through to the simple query.
            if (info.Dependency.DependsOn == QueryDependencyEnum.Query)
            {
                // Both initializers copy the same set of settings, so a new QueryInfo setting must
                // be added to both branches, or one query type will silently lose it.
                return new ComplexResultQuery
                {
                    Name = info.Name,
                    Key = info.Key,
                    IsServerQuery = info.IsServerQuery,
                    Dependency = info.Dependency,
                    Description = info.Description,

                    Sql2005Query = info.Version2005,
                    Sql2008Query = info.Version2008,
                    RunScripter = info.RunScripter,
                    BuildTree = info.BuildTree,
                    Statistics = info.Statistics,
                    DatabaseObjectTypes = info.DatabaseObjectTypes,
                    DatabaseObjectTypesColumnName = info.DatabaseObjectTypesColumnName,
                    RealDatabaseObjectTypesColumnName = info.RealDatabaseObjectTypesColumnName,
                    ParentObjectIdColumnName = info.ParentObjectIdColumnName
                };
            }
            // Statistics is copied on this path as well, so simple queries keep the configured
            // Statistics flag.
            return new SimpleResultQuery
            {
                Name = info.Name,
                Key = info.Key,
                IsServerQuery = info.IsServerQuery,
                Dependency = info.Dependency,
                Description = info.Description,

                Sql2005Query = info.Version2005,
                Sql2008Query = info.Version2008,
                BuildTree = info.BuildTree,
                RunScripter = info.RunScripter,
                Statistics = info.Statistics,
                DatabaseObjectTypes = info.DatabaseObjectTypes,
                DatabaseObjectTypesColumnName = info.DatabaseObjectTypesColumnName,
                RealDatabaseObjectTypesColumnName = info.RealDatabaseObjectTypesColumnName,
                ParentObjectIdColumnName = info.ParentObjectIdColumnName
            };
        }

        #endregion

        #region Properties

        public bool RunScripter { get; set;}
        public bool BuildTree { get; set; }
        public bool Statistics { get; set; }
        public string DatabaseObjectTypes{ get; set;}
        public string DatabaseObjectTypesColumnName{ get; set;}
        public string RealDatabaseObjectTypesColumnName{ get; set;}
        public string ParentObjectIdColumnName { get; set;}
        /// <summary>
        /// CreateQuery never sets this, so new queries start unchecked (false).
        /// </summary>
        public bool IsChecked { get; set; }
        public bool IsServerQuery { get; set; }
        public string Description { get; set; }
        public string Key { get; set; }
        public string Name { get; set; }
        public QueryDependency Dependency { get; set; }
        public QueryDetails Sql2005Query { get; set; }
        public QueryDetails Sql2008Query { get; set; }
        /// <summary>
        /// Picks the definition that matches the connected server version; for SQL Server 2012 it
        /// returns null, so callers must handle a missing definition, and any unlisted version
        /// throws.
        /// </summary>
        public QueryDetails QueryDetails
        {
            get 
            {
                // The version is read from the singleton on every get, not cached, so two reads
                // can differ if the connection changes in between.
                switch (SqlConnectionInformation.Instance.ServerVersion)
                {
                    case SqlServerVersion.Sql2005:
                        return Sql2005Query;

                    case SqlServerVersion.Sql2008:
                        return Sql2008Query;

                    case SqlServerVersion.Sql2012:
                        return null;

                    default:
                        // Any server version not listed here, such as a newly added enum member,
                        // ends up in this throw.
                        throw new ArgumentOutOfRangeException();
                }
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Returns null, not an exception, when this query is not of type T.
        /// </summary>
        public T QueryAs<T>() where T : class
        {
            // For example, QueryAs<ComplexResultQuery>() on a SimpleResultQuery returns null, so
            // callers must test the result before using it.
            return this as T;
        }

        #endregion
    }
}
