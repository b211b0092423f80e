namespace ErrorLibrary
{
    /// <summary>
    /// Numbered error texts. The numbers are keys of a string table that is not part of the
    /// program; the look-up gives the number itself as text.
    /// </summary>
    public static class ErrorStrings
    {
        public static string Retrieve(int id)
        {
            return id.ToString(System.Globalization.CultureInfo.InvariantCulture);
        }

        public static string Text(int id)
        {
            return Retrieve(id);
        }
    }

    /// <summary>
    /// Error texts of the documenter. The format items are, in order: column, query, database,
    /// server version (or query, server version where no column is named).
    /// </summary>
    public static class ErrorMessages
    {
        public const string NullResultSet = "The query returned no result set.";
        public const string NullResultSetInCatch = "The result set of query {0} could not be read (server version {1}).";
        public const string NullResultSetColumn = "Column {0} of query {1} is missing (database {2}, server version {3}).";
        public const string NullResultSetColumnInCatch = "Column {0} of query {1} could not be read (database {2}, server version {3}).";
        public const string NullResultSetColumnHeader = "The header of query {0}, column {1} could not be read (database {2}, server version {3}).";
    }
}
