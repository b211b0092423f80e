/*
 * Describes which earlier query, and which of its result columns, a query takes its parameter
 * values from.
 */
using System.Collections.Generic;

namespace SqlDocQueries.Query
{
    public class QueryDependency
    {
        public QueryDependencyEnum DependsOn { get; set; }
        public string QueryName { get; set; }
        public List<string> ColumnNames { get; set; }

        public QueryDependency()
        {

        }
    }
}
