using System;
using System.Dynamic;
using System.Linq;
using DocumenterTypes;
using SqlDocQueries.Query.Queries;

#pragma warning disable 0168

namespace SqlDocQueries.Query
{
    /// <summary>
    /// Stores information the the Queries file.
    /// </summary>
    /// <remarks>Type is a String, not an Enum because Enum can't have a blank value</remarks>
    public class QueryInfo 
    {
        /// <summary>
        /// A pascal cased name of the query.
        /// Internally, should always be in pascal case.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Name to be used while looking up the dictionary for queries.
        /// </summary>
        public string Key { get; set; }

        /// <summary>
        /// A description about what this query does.
        /// </summary>
        public string Description { get; set; }

        /// <summary>
        /// Used by the scripter, to denote with type of database query we are scripting
        /// </summary>
        public string DatabaseObjectTypes { get; set; }

        /// <summary>
        /// Used by the object scripter, to find which column is the DatabaseObjectTypes column.
        /// </summary>
        public string DatabaseObjectTypesColumnName { get; set; }

        /// <summary>
        /// Used by the object scripter, to find which column is the RealDatabaseObjectTypes column.
        /// </summary>
        public string RealDatabaseObjectTypesColumnName { get; set; }

        /// <summary>
        /// tells if the current query is a server level query. This means that the query can be run on the master
        /// database to retrieve the results.
        /// </summary>
        public bool IsServerQuery { get; set; }

        /// <summary>
        /// Denotes if the SQL from the result set containing this query needs to be documented or not.
        /// </summary>
        public bool RunScripter { get; set; }

        /// <summary>
        /// Denotes if we build XML that is nested.
        /// </summary>
        public bool BuildTree { get; set; }

        /// <summary>
        /// Carries no summary of its own; only the flag itself is shown here.
        /// </summary>
        public bool Statistics { get; set; }

        /// <summary>
        /// Used by the XML builder add the duplicate rows to the duplicate node under the selected parent node.
        /// </summary>
        public string ParentObjectIdColumnName { get; set; }

        /// <summary>
        /// A dependency on any other query
        /// </summary>
        public QueryDependency Dependency { get; set; }

        /// <summary>
        /// Query version 2000
        /// </summary>
        public QueryDetails Version2000 { get; set; }

        /// <summary>
        /// Query version 2005
        /// </summary>
        public QueryDetails Version2005 { get; set; }

        /// <summary>
        /// Query version 2008
        /// </summary>
        public QueryDetails Version2008 { get; set; }
    }
}
