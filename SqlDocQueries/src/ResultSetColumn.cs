/*
 * Describes one result column by its name, type, header and value. Its static helpers accept a
 * null column: GetHeader returns fixed placeholder text and GetValue returns an empty string, so
 * callers can pass a failed lookup straight through.
 */
using System;
using DocumenterTypes;

namespace SqlDocQueries
{
    public class ResultSetColumn
    {
        #region Properties

        public string Name {get;set;}
        public string Type {get;set;}

        public string Header { get; set; }
        public string Value { get; set; }
        #endregion

        #region Static Methods

        public static string GetHeader(ResultSetColumn col)
        {
            if(col == null)
            {
                return "Missing Result Header";
            }
            return col.Header;
        }

        public static string GetValue(ResultSetColumn col, params DocumentationType[] type)
        {
            if(col == null)
            {
                return String.Empty;
            }
            return col.Value ?? String.Empty;
        }

        /// <summary>
        /// Only the values are compared, never the names. The result is true only when both columns
        /// exist and share the same non-empty value, so two columns with empty values count as
        /// unequal.
        /// </summary>
        public static bool Equals(ResultSetColumn col1, ResultSetColumn col2)
        {
            if(col1 == null || col2 == null)
                return false;
            
            return !String.IsNullOrEmpty(col1.Value) &&
                   !String.IsNullOrEmpty(col2.Value) &&
                   col1.Value.Equals(col2.Value);
        }

        #endregion
    }
}
