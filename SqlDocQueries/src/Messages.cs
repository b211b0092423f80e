namespace SqlDocQueries
{
    /// <summary>
    /// The texts the queries log, and the names and formats by which they read special columns.
    /// </summary>
    public static class Messages
    {
        public const string ErrorsSource = "SqlDocQueries";
        public const string QueryErrorsSource = "SqlDocQueries query";
        public const string ResultColumnErrorsSource = "SqlDocQueries result column";
        public const string SimpleResultQueryErrorsSource = "SqlDocQueries simple query";

        public const string ComplexResultQueryNoQueryDetails = "Query {0} has no text for this server version.";
        public const string ComplexResultQueryOnlyWorksWithResultQueries = "Query {0} can only depend on a query with simple results.";
        public const string ComplexResultQueryDependencyNotFound = "The query that query {0} depends on was not found.";
        public const string ComplexResultQueryDependencyIsEmpty = "Query {0} names no query it depends on.";
        public const string ComplexResultQuerySimpleResultsEmptyException = "The results that query {0} depends on could not be read.";
        public const string ComplexResultQuerySimpleResultsEmpty = "The query that query {0} depends on has no results for this database.";
        public const string ComplexQueryErrors = "Errors in query {0}.";
        public const string ComplexQueryExecutionErrors = "Errors running query {0}; the last finished run: {1}";
        public const string ComplexResultQueryExecutionFinished = "rows of {0} for query {1}";
        public const string NullSqlReaderWhileConvertingResult = "There is no reader to read the result from.";

        /// <summary>
        /// Each value of a parent row followed by a comma; the key is that text trimmed of commas.
        /// </summary>
        public const string ComplexQueryKeyNameOut = "{0},";
        public const string ByteType = "VarBinary";
        public const string XmlByteFormat = "X2";
        public const string XmlStartUnicodeKeyword = "0x";
        public const string ScriptColumnName = "Script";
        public const string RoutinesKey = "Routines";
        public const string RoutinesTextColumn = "RoutineText";
        public const string IndexKeyNameColumn = "index_id";

        public const string ReferenceUserTable = "USER_TABLE";
        public const string ReferenceView = "VIEW";
        public const string ReferenceStoredProcedure = "SQL_STORED_PROCEDURE";
    }
}
