namespace DocumenterTypes
{
    /// <summary>An index as the index report lists it.</summary>
    public class IndexInfo
    {
        public string name { get; set; }
        public string Schema { get; set; }
        public string tableName { get; set; }
        public string database { get; set; }
        public string columnNames { get; set; }
    }

    /// <summary>A table's storage figures as the storage report lists them.</summary>
    public class TableStorageInfo
    {
        public string Name { get; set; }
        public string schema { get; set; }
        public string RowCount { get; set; }
        public string IndexSpaceUsed { get; set; }
        public string dataSpaceUsed { get; set; }
    }

    /// <summary>A table by name and schema.</summary>
    public class TableInfo
    {
        public string Name { get; set; }
        public string schema { get; set; }
    }
}

namespace DocumenterTypes.Azure
{
    /// <summary>A database's current collation.</summary>
    public class Collation
    {
        public string database { get; set; }
        public string CurrentCollation { get; set; }
    }
}

namespace DocumenterTypes.DocumenterTypes.ServerConfig
{
    public static class DocumenterConfig
    {
        /// <summary>
        /// Query keys (as ObjectSelectorStorage names them) and, for the XPerObject names and the
        /// role selections, the selection keys the object tree stores ticked objects under.
        /// </summary>
        public static class Queries
        {
            public const string FullText = "FullTextCatalogs_DocumentationAndGeneral";
            public const string FullTextXPerObject = "[FullText Catalogs]";
            public const string Stoplists = "FullTextStopLists_Documentation";
            public const string StoplistsXPerObject = "[FullText Stoplists]";
            public const string Functions = "Functions_Documentation";
            public const string ScalarFunctionsXPerObject = "[Scalar Functions]";
            public const string InlineFunctionsXPerObject = "[Inline Functions]";
            public const string TableFunctionsXPerObject = "[Table-Valued Functions]";
            public const string ClrScalarFunctionsXPerObject = "[Functions]";
            public const string ClrTableFunctionsXPerObject = "[Table Functions]";
            public const string AggregatesXPerObject = "[Aggregate Functions]";
            public const string RoleMembers = "[Application Roles]";
            public const string DatabaseRole = "[Roles]";
            public const string DatabaseRoles = "Roles_Documentation";
            public const string SymmetricKeys = "SymmetricKey_Documentation";
            public const string SymmetricKeysXPerObject = "[Symmetric Keys]";
            public const string Procedures = "Procedures_Documnetation";
            public const string ProceduresXPerObject = "[Procedures]";
        }
    }
}
