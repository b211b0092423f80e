/*
 * Holds the named columns returned for one query and looks up their values by name. The string
 * indexer goes through GetColumnByName and then ResultSetColumn.GetValue, so a missing column or a
 * null value reads as an empty string.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DocumenterTypes;

namespace SqlDocQueries
{
    public class ResultSet : IEnumerable<ResultSetColumn>
    {
        #region member vars

        private List<ResultSetColumn> m_resultSetColumns;
        private string m_queryName;

        #endregion

        public List<ResultSetColumn> ResultSetColumns
        {
            get { return m_resultSetColumns; }
            set { m_resultSetColumns = value; }
        }

        public string QueryName
        {
            get { return m_queryName; }
            set { m_queryName = value; }
        }

        public ResultSet()
        {
            ResultSetColumns = new List<ResultSetColumn>();
        }

        public IEnumerator<ResultSetColumn> GetEnumerator()
        {
            var list = ResultSetColumns;
            // If ResultSetColumns has been set to null, a null enumerator is returned rather than
            // an empty one.
            return list == null ? null : (list.GetEnumerator());
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public ResultSetColumn GetColumnByName(string name)
        {
            if (ResultSetColumns == null)
                return null;
            // The first column whose name matches exactly, with case counted, wins. With two
            // columns named "Size", the second can never be reached through the indexer.
            return ResultSetColumns.FirstOrDefault(rsc => rsc.Name.Equals(name)); 
        }

        public string this[string columnName]
        {
            get
            {
                var col = GetColumnByName(columnName);
                return ResultSetColumn.GetValue(col);
            }
        }
    }
}
