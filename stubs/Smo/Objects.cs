// Stand-in for SQL Server Management Objects (SMO), written for this project (see Common.cs).
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Microsoft.SqlServer.Management.Common;

namespace Microsoft.SqlServer.Management.Smo
{
    public enum IndexKeyType
    {
        None,
        DriPrimaryKey,
        DriUniqueKey
    }

    public enum UserDefinedFunctionType
    {
        Unknown,
        Scalar,
        Table,
        Inline
    }

    [System.Flags]
    public enum DatabaseObjectTypes : long
    {
        ApplicationRole = 1,
        ServiceBroker = 2,
        Default = 4,
        ExtendedStoredProcedure = 8,
        FullTextCatalog = 16,
        MessageType = 32,
        PartitionFunction = 64,
        PartitionScheme = 128,
        DatabaseRole = 256,
        RemoteServiceBinding = 512,
        Rule = 1024,
        Schema = 2048,
        ServiceContract = 4096,
        ServiceQueue = 8192,
        ServiceRoute = 16384,
        SqlAssembly = 32768,
        StoredProcedure = 65536,
        Synonym = 131072,
        Table = 262144,
        User = 524288,
        UserDefinedAggregate = 1048576,
        UserDefinedDataType = 2097152,
        UserDefinedFunction = 4194304,
        UserDefinedType = 8388608,
        View = 16777216,
        XmlSchemaCollection = 33554432,
        Certificate = 67108864,
        SymmetricKey = 134217728,
        AsymmetricKey = 268435456,
        PlanGuide = 536870912,
        DatabaseEncryptionKey = 1073741824,
        DatabaseAuditSpecification = 2147483648,
        FullTextStopList = 4294967296,
        UserDefinedTableTypes = 8589934592,
        All = 17179869183
    }

    public class Table : TableViewBase
    {
        internal override string LevelType { get { return "TABLE"; } }

        public SmoCollection<ForeignKey> ForeignKeys
        {
            get { return Collect<ForeignKey>("SELECT object_id AS id, name, OBJECT_SCHEMA_NAME(referenced_object_id) AS referenced_schema, OBJECT_NAME(referenced_object_id) AS referenced_table FROM sys.foreign_keys WHERE parent_object_id = @parent"); }
        }

        public SmoCollection<Check> Checks
        {
            get { return Collect<Check>("SELECT object_id AS id, name, definition FROM sys.check_constraints WHERE parent_object_id = @parent"); }
        }

        /// <summary>
        /// CREATE TABLE from the columns, their identity and defaults and the keys, then the
        /// foreign keys and checks.
        /// </summary>
        internal override IEnumerable<string> CreateScript()
        {
            List<string> lines = Columns.Select(column => "\t" + column.Definition()).ToList();
            DataTable keys = Connection.ExecuteWithResults(OwnerDatabase.Name,
                "SELECT k.name, k.type, i.type_desc, COL_NAME(ic.object_id, ic.column_id) AS column_name FROM sys.key_constraints k " +
                "INNER JOIN sys.index_columns ic ON ic.object_id = k.parent_object_id AND ic.index_id = k.unique_index_id " +
                "INNER JOIN sys.indexes i ON i.object_id = ic.object_id AND i.index_id = ic.index_id " +
                "WHERE k.parent_object_id = @id ORDER BY k.name, ic.key_ordinal", "@id", ID);
            foreach (var key in keys.Rows.Cast<DataRow>().GroupBy(row => (string)row["name"]))
            {
                DataRow first = key.First();
                lines.Add(string.Format("\tCONSTRAINT {0} {1} {2} ({3})", Bracket(key.Key), (string)first["type"] == "PK" ? "PRIMARY KEY" : "UNIQUE",
                    first["type_desc"], string.Join(", ", key.Select(row => Bracket((string)row["column_name"]) + " ASC"))));
            }
            yield return "CREATE TABLE " + FullName + "(\n" + string.Join(",\n", lines) + "\n)";
            foreach (ForeignKey foreignKey in ForeignKeys)
            {
                DataTable columns = Connection.ExecuteWithResults(OwnerDatabase.Name,
                    "SELECT COL_NAME(parent_object_id, parent_column_id) AS parent_column, COL_NAME(referenced_object_id, referenced_column_id) AS referenced_column " +
                    "FROM sys.foreign_key_columns WHERE constraint_object_id = @id ORDER BY constraint_column_id", "@id", foreignKey.ID);
                yield return string.Format("ALTER TABLE {0} ADD CONSTRAINT {1} FOREIGN KEY({2}) REFERENCES {3}.{4} ({5})", FullName, Bracket(foreignKey.Name),
                    string.Join(", ", columns.Rows.Cast<DataRow>().Select(row => Bracket((string)row["parent_column"]))),
                    Bracket(foreignKey.Get<string>("referenced_schema")), Bracket(foreignKey.Get<string>("referenced_table")),
                    string.Join(", ", columns.Rows.Cast<DataRow>().Select(row => Bracket((string)row["referenced_column"]))));
            }
            foreach (Check check in Checks)
            {
                yield return string.Format("ALTER TABLE {0} ADD CONSTRAINT {1} CHECK {2}", FullName, Bracket(check.Name), check.Get<string>("definition"));
            }
        }
    }

    public class View : TableViewBase
    {
        internal override string LevelType { get { return "VIEW"; } }
    }

    public class StoredProcedure : ModuleObject
    {
        internal override string LevelType { get { return "PROCEDURE"; } }

        public SmoCollection<StoredProcedureParameter> Parameters
        {
            get { return Collect<StoredProcedureParameter>("SELECT parameter_id AS id, name, is_output FROM sys.parameters WHERE object_id = @parent AND parameter_id > 0 ORDER BY parameter_id"); }
        }
    }

    public class UserDefinedFunction : ModuleObject
    {
        internal override string LevelType { get { return "FUNCTION"; } }

        public UserDefinedFunctionType FunctionType
        {
            get
            {
                switch (Get<string>("type").Trim())
                {
                    case "FN":
                    case "FS":
                        return UserDefinedFunctionType.Scalar;
                    case "IF":
                        return UserDefinedFunctionType.Inline;
                    default:
                        return UserDefinedFunctionType.Table;
                }
            }
        }

        public SmoCollection<UserDefinedFunctionParameter> Parameters
        {
            get { return Collect<UserDefinedFunctionParameter>("SELECT parameter_id AS id, name, is_output FROM sys.parameters WHERE object_id = @parent AND parameter_id > 0 ORDER BY parameter_id"); }
        }
    }

    public class Parameter : NamedSmoObject
    {
        internal override string LevelType { get { return "PARAMETER"; } }

        public bool IsOutputParameter
        {
            get { return Flag("is_output"); }
        }
    }

    public class StoredProcedureParameter : Parameter
    {
    }

    public class UserDefinedFunctionParameter : Parameter
    {
    }

    public class ExtendedStoredProcedure : ScriptSchemaObjectBase
    {
        internal override string LevelType { get { return "PROCEDURE"; } }
    }

    public class UserDefinedAggregate : ModuleObject
    {
        internal override string LevelType { get { return "AGGREGATE"; } }
    }

    public class Rule : ModuleObject
    {
        internal override string LevelType { get { return "RULE"; } }
    }

    /// <summary>
    /// The name SMO gives a database's collection of rules (the editor names it in an alias).
    /// </summary>
    public class RuleCollection : SmoCollection<Rule>
    {
        internal RuleCollection(SqlSmoObject parent, DataTable rows) : base(parent, rows)
        {
        }
    }

    public class Default : ModuleObject
    {
        internal override string LevelType { get { return "DEFAULT"; } }
    }

    public class Synonym : ScriptSchemaObjectBase
    {
        internal override string LevelType { get { return "SYNONYM"; } }

        internal override IEnumerable<string> CreateScript()
        {
            yield return "CREATE SYNONYM " + FullName + " FOR " + Get<string>("base_object_name");
        }
    }

    public class Column : NamedSmoObject
    {
        internal override string LevelType { get { return "COLUMN"; } }

        public DefaultConstraint DefaultConstraint
        {
            get
            {
                if (Get<int>("default_object_id") == 0)
                {
                    return null;
                }
                DataTable row = Connection.ExecuteWithResults(OwnerDatabase.Name, "SELECT object_id AS id, name, definition FROM sys.default_constraints WHERE object_id = @id", "@id", Get<int>("default_object_id"));
                return row.Rows.Count == 0 ? null : new DefaultConstraint { ParentObject = this, Row = row.Rows[0] };
            }
        }

        /// <summary>
        /// The column as CREATE TABLE writes it.
        /// </summary>
        internal string Definition()
        {
            string type = Get<string>("type_name");
            int length = Get<int>("max_length");
            string definition = Bracket(Name) + " " + Bracket(type);
            switch (type.ToLowerInvariant())
            {
                case "varchar":
                case "char":
                case "varbinary":
                case "binary":
                    definition += "(" + (length == -1 ? "max" : length.ToString()) + ")";
                    break;
                case "nvarchar":
                case "nchar":
                    definition += "(" + (length == -1 ? "max" : (length / 2).ToString()) + ")";
                    break;
                case "decimal":
                case "numeric":
                    definition += "(" + Get<int>("precision") + ", " + Get<int>("scale") + ")";
                    break;
            }
            if (Flag("is_identity"))
            {
                DataTable identity = Connection.ExecuteWithResults(OwnerDatabase.Name,
                    "SELECT seed_value, increment_value FROM sys.identity_columns WHERE object_id = @table AND column_id = @column", "@table", ((NamedSmoObject)ParentObject).ID, "@column", ID);
                definition += identity.Rows.Count == 0 ? " IDENTITY" : string.Format(" IDENTITY({0},{1})", identity.Rows[0][0], identity.Rows[0][1]);
            }
            definition += Flag("is_nullable") ? " NULL" : " NOT NULL";
            DefaultConstraint defaultConstraint = DefaultConstraint;
            if (defaultConstraint != null)
            {
                definition += " CONSTRAINT " + Bracket(defaultConstraint.Name) + " DEFAULT " + defaultConstraint.Get<string>("definition");
            }
            return definition;
        }
    }

    public class DefaultConstraint : NamedSmoObject
    {
        internal override string[] Levels
        {
            get { return ParentObject.ParentObject.Levels.Concat(new[] { "CONSTRAINT", Name }).ToArray(); }
        }
    }

    public class Index : NamedSmoObject
    {
        public IndexKeyType IndexKeyType
        {
            get { return Flag("is_primary_key") ? IndexKeyType.DriPrimaryKey : Flag("is_unique_constraint") ? IndexKeyType.DriUniqueKey : IndexKeyType.None; }
        }

        internal override string[] Levels
        {
            get { return ParentObject.Levels.Concat(new[] { IndexKeyType == IndexKeyType.None ? "INDEX" : "CONSTRAINT", Name }).ToArray(); }
        }
    }

    public class ForeignKey : NamedSmoObject
    {
        internal override string LevelType { get { return "CONSTRAINT"; } }
    }

    public class Check : NamedSmoObject
    {
        internal override string LevelType { get { return "CONSTRAINT"; } }
    }

    public class Trigger : NamedSmoObject
    {
        internal override string LevelType { get { return "TRIGGER"; } }

        public bool IsEncrypted
        {
            get { return Flag("is_encrypted"); }
        }

        internal override IEnumerable<string> CreateScript()
        {
            return ModuleObject.ModuleScript(this);
        }
    }

    public class DatabaseDdlTrigger : NamedSmoObject
    {
        internal override string LevelType { get { return "TRIGGER"; } }

        public bool IsEncrypted
        {
            get { return Flag("is_encrypted"); }
        }

        internal override IEnumerable<string> CreateScript()
        {
            return ModuleObject.ModuleScript(this);
        }
    }

    public class SqlAssembly : NamedSmoObject
    {
        internal override string LevelType { get { return "ASSEMBLY"; } }
    }

    public class PlanGuide : NamedSmoObject
    {
        internal override string LevelType { get { return "PLAN GUIDE"; } }
    }

    public class UserDefinedDataType : ScriptSchemaObjectBase
    {
        internal override string LevelType { get { return "TYPE"; } }
    }

    public class UserDefinedTableType : ScriptSchemaObjectBase
    {
        internal override string LevelType { get { return "TYPE"; } }
    }

    public class UserDefinedType : ScriptSchemaObjectBase
    {
        internal override string LevelType { get { return "TYPE"; } }
    }

    public class XmlSchemaCollection : ScriptSchemaObjectBase
    {
        internal override string LevelType { get { return "XML SCHEMA COLLECTION"; } }
    }

    public class User : NamedSmoObject
    {
        internal override string LevelType { get { return "USER"; } }

        internal override IEnumerable<string> CreateScript()
        {
            string login = Get<string>("login_name");
            string schema = Get<string>("default_schema_name");
            yield return "CREATE USER " + Bracket(Name) + (login == null ? " WITHOUT LOGIN" : " FOR LOGIN " + Bracket(login))
                + (schema == null ? string.Empty : " WITH DEFAULT_SCHEMA=" + Bracket(schema));
        }

        internal override IEnumerable<string> ScriptMemberships()
        {
            DataTable roles = Connection.ExecuteWithResults(OwnerDatabase.Name,
                "SELECT USER_NAME(role_principal_id) AS role_name FROM sys.database_role_members WHERE member_principal_id = @id", "@id", ID);
            return roles.Rows.Cast<DataRow>().Select(row => ServerConnection.Render("EXEC sp_addrolemember @role, @member", new object[] { "@role", row[0], "@member", Name }));
        }
    }

    public class DatabaseRole : NamedSmoObject
    {
        internal override string LevelType { get { return "USER"; } }

        internal override IEnumerable<string> CreateScript()
        {
            string owner = Get<string>("owner");
            yield return "CREATE ROLE " + Bracket(Name) + (owner == null ? string.Empty : " AUTHORIZATION " + Bracket(owner));
        }
    }

    public class ApplicationRole : NamedSmoObject
    {
        internal override string LevelType { get { return "USER"; } }
    }

    public class Schema : NamedSmoObject
    {
        internal override string LevelType { get { return "SCHEMA"; } }

        internal override IEnumerable<string> CreateScript()
        {
            yield return "CREATE SCHEMA " + Bracket(Name) + " AUTHORIZATION " + Bracket(Get<string>("owner"));
        }
    }

    public class PartitionScheme : NamedSmoObject
    {
        internal override string LevelType { get { return "PARTITION SCHEME"; } }
    }

    public class PartitionFunction : NamedSmoObject
    {
        internal override string LevelType { get { return "PARTITION FUNCTION"; } }
    }

    public class FullTextCatalog : NamedSmoObject
    {
    }

    public class FullTextStopList : NamedSmoObject
    {
    }

    public class DatabaseAuditSpecification : NamedSmoObject
    {
    }

    public class DatabaseEncryptionKey : NamedSmoObject
    {
    }

    public class FileGroup : NamedSmoObject
    {
        internal override string LevelType { get { return "FILEGROUP"; } }

        public bool IsFileStream
        {
            get { return Get<string>("type") == "FD"; }
        }

        public SmoCollection<DataFile> Files
        {
            get { return Collect<DataFile>("SELECT file_id AS id, name FROM sys.database_files WHERE data_space_id = @parent"); }
        }
    }

    public class DataFile : NamedSmoObject
    {
        internal override string LevelType { get { return "LOGICAL FILE NAME"; } }

        public FileGroup Parent
        {
            get { return (FileGroup)ParentObject; }
        }
    }

    public class Login : NamedSmoObject
    {
        internal override IEnumerable<string> CreateScript()
        {
            string type = Get<string>("type");
            yield return "CREATE LOGIN " + Bracket(Name) + (type == "S" ? string.Empty : " FROM WINDOWS") + " WITH DEFAULT_DATABASE=" + Bracket(Get<string>("default_database_name"));
        }
    }

    public class Credential : NamedSmoObject
    {
        public void Create()
        {
            Connection.ExecuteNonQuery("master", "CREATE CREDENTIAL " + Bracket(Name) + " WITH IDENTITY = @identity", "@identity", Get<string>("credential_identity"));
        }
    }
}
