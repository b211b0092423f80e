using System.Collections.Generic;
using System.Data;

namespace SqlDocQueries
{
    /// <summary>
    /// Contains the details about Query Command Text , Type and Parameters
    /// </summary>
    public class QueryDetails
    {
        /// <summary>
        /// Properties start null; Parameters may stay null, meaning the command runs with no
        /// parameters.
        /// </summary>
        public QueryDetails()
        {
        }
        
        /// <summary>
        /// Text of the SqlCommand
        /// </summary>
        public string QueryText { get; set; }
        
        
        /// <summary>
        /// Type of the SqlCommand
        /// </summary>
        public CommandType QueryType { get; set; }
        
        /// <summary>
        /// Parameter List of the SqlCommand
        /// </summary>
        public List<Parameter> Parameters { get; set; }

        /// <summary>
        /// Contains the ResultSet expected as a result of query.
        /// </summary>
        public ResultSet ResultSet { get; set; }
    }
}
