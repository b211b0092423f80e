/*
 * Keeps AbstractQuery objects in a dictionary keyed by query name and lets callers enumerate them,
 * look them up, sort them into server and database groups, and reset them together. Each method
 * that reads the dictionary checks it for null first, because the public setter can replace it
 * with null. In that case enumeration hands back a null enumerator and the other methods return
 * false, return an empty list or do nothing.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using SqlDocQueries.Extensions;
using SqlDocQueries.Query.Queries;

namespace SqlDocQueries
{
    public class QueryList : IEnumerable<KeyValuePair<string, AbstractQuery>>
    {
        public Dictionary<string, AbstractQuery> QueryDictionary { get; set; }

        #region Constructors and Destructors

        public QueryList()
        {
            QueryDictionary = new Dictionary<string, AbstractQuery>();
        }

        #endregion

        public IEnumerator<KeyValuePair<string, AbstractQuery>> GetEnumerator()
        {
            // A null dictionary yields a null enumerator rather than an empty one, so only the
            // constructor's non-null dictionary makes this safe to use in a foreach.
            return QueryDictionary == null ? null : QueryDictionary.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public bool ContainsQuery(string queryName)
        {
            // This scans the keys one by one with case-sensitive string Equals instead of a
            // dictionary lookup. For example, "Users" does not match a key "users", and a null
            // queryName gives false.
            return QueryDictionary != null && QueryDictionary.Any(aq => aq.Key.Equals(queryName));
        }

        public void ChangeQueriesCheckState(bool newState)
        {
            if (QueryDictionary != null)
            {
                foreach (AbstractQuery aq in QueryDictionary.Values)
                {
                    aq.IsChecked = newState;
                }
            }
        }

        /// <summary>
        /// This and GetDatabaseQueries split the queries on IsServerQuery, so each query lands in
        /// exactly one of the two lists. Each call builds a new list, which is empty when the
        /// dictionary is null.
        /// </summary>
        public IEnumerable<AbstractQuery> GetServerQueries()
        {
            List<AbstractQuery> list = new List<AbstractQuery>();

            if (QueryDictionary != null)
            {
                QueryDictionary.Values.ForAll(aq =>
                {
                    if (aq.IsServerQuery)
                    {
                        list.Add(aq);
                    }
                });
            }

            return list;
        }

        public IEnumerable<AbstractQuery> GetDatabaseQueries()
        {
            List<AbstractQuery> list = new List<AbstractQuery>();

            if (QueryDictionary != null)
            {
                QueryDictionary.Values.ForAll(aq =>
                {
                    if (!aq.IsServerQuery)
                    {
                        list.Add(aq);
                    }
                });
            }

            return list;
        }

        /// <summary>
        /// The clearing itself is left to each query's own ClearResults; this method only visits
        /// every query in the dictionary.
        /// </summary>
        public void ClearResults()
        {
            if (QueryDictionary != null)
            {
                foreach (AbstractQuery aq in QueryDictionary.Values)
                {
                    aq.ClearResults();
                }
            }
        } 
    }
}
