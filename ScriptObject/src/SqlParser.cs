namespace ScriptObject
{
    /// <summary>
    /// The type names by which a query definition asks ObjectScripter for an object that is found
    /// through its parent, and the lines written in place of a script.
    /// </summary>
    public static class SqlParser
    {
        public const string SQLOBJ_JOB = "Job";
        public const string SQLOBJ_DATABASEDDLTRI = "DatabaseDdlTrigger";
        public const string SQLOBJ_TRIGGER = "Trigger";
        public const string SQLOBJ_DATABASE = "Database";
        public const string SQLOBJ_ROLE = "Role";
        public const string SQLOBJ_LOGIN = "Login";
        public const string SQLOBJ_CREDENTIAL = "Credential";

        public const string SQLJOB_ENCRYPTED = "-- The object is encrypted; its script is not available.";
        public const string SQLJOB_UNAVAILABLE = "-- The script of the object is not available.";
    }
}
