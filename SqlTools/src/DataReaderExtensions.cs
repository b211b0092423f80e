/*
 * Checks whether a SqlDataReader's result set has a named column.
 */
using System;
using System.Data.SqlClient;

namespace SqlTools
{
    public static class DataReaderExtensions
    {
        public static bool HasColumn(this SqlDataReader dataReader, string columnName)
        {
            for (int i = 0; i < dataReader.FieldCount; i++)
            {
                // Case-insensitive invariant match, so "ID" finds a column named "Id".
                if (dataReader.GetName(i).Equals(columnName, StringComparison.InvariantCultureIgnoreCase))
                {
                    return true;
                }
            }
            return false;
        }
    }
}
