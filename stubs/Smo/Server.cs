// Stand-in for SQL Server Management Objects (SMO), written for this project (see Common.cs).
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Sdk.Sfc;
using Microsoft.SqlServer.Management.Smo.Agent;
using Microsoft.SqlServer.Management.Smo.Broker;

namespace Microsoft.SqlServer.Management.Smo
{
    public class Server : NamedSmoObject
    {
        private readonly ServerConnection connectionContext;
        private string name;

        public Server()
        {
        }

        public Server(ServerConnection serverConnection)
        {
            connectionContext = serverConnection;
        }

        public ServerConnection ConnectionContext
        {
            get { return connectionContext; }
        }

        public new string Name
        {
            get { return name ?? (name = (string)ConnectionContext.ExecuteWithResults("master", "SELECT @@SERVERNAME").Rows[0][0]); }
        }

        internal override Server OwnerServer
        {
            get { return this; }
        }

        internal override Database OwnerDatabase
        {
            get { return null; }
        }

        internal override string UrnPath
        {
            get { return "Server[@Name='" + Urn.Quote(Name) + "']"; }
        }

        public SmoCollection<Database> Databases
        {
            get { return Collect<Database>("SELECT database_id AS id, name, CASE WHEN database_id <= 4 THEN 1 ELSE 0 END AS is_system FROM sys.databases"); }
        }

        public SmoCollection<Login> Logins
        {
            get { return Collect<Login>("SELECT principal_id AS id, name, type, default_database_name FROM sys.server_principals WHERE type IN ('S', 'U', 'G')"); }
        }

        public SmoCollection<Credential> Credentials
        {
            get { return Collect<Credential>("SELECT credential_id AS id, name, credential_identity FROM sys.credentials"); }
        }

        public JobServer JobServer
        {
            get { return new JobServer { ParentObject = this }; }
        }

        /// <summary>
        /// Finds an object again from its path, level by level, through the collections that
        /// hold its type.
        /// </summary>
        public SqlSmoObject GetSmoObject(Urn urn)
        {
            SqlSmoObject current = this;
            foreach (string[] segment in urn.Segments().Skip(1))
            {
                SqlSmoObject next = null;
                foreach (var property in current.GetType().GetProperties())
                {
                    Type type = property.PropertyType;
                    if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(SmoCollection<>) && type.GetGenericArguments()[0].Name == segment[0])
                    {
                        object collection = property.GetValue(current, null);
                        next = (SqlSmoObject)type.GetMethod("Find", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                            .Invoke(collection, new object[] { segment[1], segment[2] });
                    }
                    else if (type.Name == segment[0] && property.Name != "Parent")
                    {
                        next = (SqlSmoObject)property.GetValue(current, null);
                    }
                    if (next != null)
                    {
                        break;
                    }
                }
                if (next == null)
                {
                    throw new SmoException("No object at " + urn);
                }
                current = next;
            }
            return current;
        }
    }

    public class Database : NamedSmoObject
    {
        internal override Database OwnerDatabase
        {
            get { return this; }
        }

        internal override string[] Levels
        {
            get { return new string[0]; }
        }

        internal override IEnumerable<string> CreateScript()
        {
            yield return "CREATE DATABASE " + Bracket(Name);
        }

        private SmoCollection<T> Objects<T>(string types) where T : NamedSmoObject, new()
        {
            return Collect<T>("SELECT o.object_id AS id, o.name, SCHEMA_NAME(o.schema_id) AS [schema], o.type, o.is_ms_shipped AS is_system, " +
                "ISNULL(OBJECTPROPERTY(o.object_id, 'IsEncrypted'), 0) AS is_encrypted FROM sys.objects o WHERE o.type IN (" + types + ") AND o.parent_object_id = 0");
        }

        public SmoCollection<Table> Tables { get { return Objects<Table>("'U'"); } }
        public SmoCollection<View> Views { get { return Objects<View>("'V'"); } }
        public SmoCollection<StoredProcedure> StoredProcedures { get { return Objects<StoredProcedure>("'P', 'PC'"); } }
        public SmoCollection<UserDefinedFunction> UserDefinedFunctions { get { return Objects<UserDefinedFunction>("'FN', 'IF', 'TF', 'FS', 'FT'"); } }
        public SmoCollection<UserDefinedAggregate> UserDefinedAggregates { get { return Objects<UserDefinedAggregate>("'AF'"); } }
        public SmoCollection<Rule> Rules { get { return Objects<Rule>("'R'"); } }
        public SmoCollection<Default> Defaults { get { return Objects<Default>("'D'"); } }

        public SmoCollection<Synonym> Synonyms
        {
            get { return Collect<Synonym>("SELECT object_id AS id, name, SCHEMA_NAME(schema_id) AS [schema], base_object_name FROM sys.synonyms"); }
        }

        public SmoCollection<DatabaseDdlTrigger> Triggers
        {
            get { return Collect<DatabaseDdlTrigger>("SELECT object_id AS id, name, is_ms_shipped AS is_system, ISNULL(OBJECTPROPERTY(object_id, 'IsEncrypted'), 0) AS is_encrypted FROM sys.triggers WHERE parent_class = 0"); }
        }

        public SmoCollection<SqlAssembly> Assemblies
        {
            get { return Collect<SqlAssembly>("SELECT assembly_id AS id, name, CASE WHEN is_user_defined = 1 THEN 0 ELSE 1 END AS is_system FROM sys.assemblies"); }
        }

        public SmoCollection<PlanGuide> PlanGuides
        {
            get { return Collect<PlanGuide>("SELECT plan_guide_id AS id, name FROM sys.plan_guides"); }
        }

        public SmoCollection<UserDefinedDataType> UserDefinedDataTypes
        {
            get { return Collect<UserDefinedDataType>("SELECT user_type_id AS id, name, SCHEMA_NAME(schema_id) AS [schema] FROM sys.types WHERE is_user_defined = 1 AND is_table_type = 0 AND is_assembly_type = 0"); }
        }

        public SmoCollection<UserDefinedTableType> UserDefinedTableTypes
        {
            get { return Collect<UserDefinedTableType>("SELECT user_type_id AS id, name, SCHEMA_NAME(schema_id) AS [schema] FROM sys.table_types"); }
        }

        public SmoCollection<UserDefinedType> UserDefinedTypes
        {
            get { return Collect<UserDefinedType>("SELECT user_type_id AS id, name, SCHEMA_NAME(schema_id) AS [schema] FROM sys.assembly_types WHERE is_user_defined = 1"); }
        }

        public SmoCollection<XmlSchemaCollection> XmlSchemaCollections
        {
            get { return Collect<XmlSchemaCollection>("SELECT xml_collection_id AS id, name, SCHEMA_NAME(schema_id) AS [schema] FROM sys.xml_schema_collections"); }
        }

        private SmoCollection<T> Principals<T>(string types) where T : NamedSmoObject, new()
        {
            return Collect<T>("SELECT p.principal_id AS id, p.name, p.type, p.default_schema_name, SUSER_SNAME(p.sid) AS login_name, USER_NAME(p.owning_principal_id) AS owner, " +
                "CASE WHEN p.principal_id < 5 OR p.is_fixed_role = 1 THEN 1 ELSE 0 END AS is_system FROM sys.database_principals p WHERE p.type IN (" + types + ")");
        }

        public SmoCollection<User> Users { get { return Principals<User>("'S', 'U', 'G'"); } }
        public SmoCollection<DatabaseRole> Roles { get { return Principals<DatabaseRole>("'R'"); } }
        public SmoCollection<ApplicationRole> ApplicationRoles { get { return Principals<ApplicationRole>("'A'"); } }

        public SmoCollection<Schema> Schemas
        {
            get { return Collect<Schema>("SELECT schema_id AS id, name, USER_NAME(principal_id) AS owner, CASE WHEN schema_id < 5 OR schema_id >= 16384 THEN 1 ELSE 0 END AS is_system FROM sys.schemas"); }
        }

        public SmoCollection<PartitionScheme> PartitionSchemes
        {
            get { return Collect<PartitionScheme>("SELECT data_space_id AS id, name FROM sys.partition_schemes"); }
        }

        public SmoCollection<PartitionFunction> PartitionFunctions
        {
            get { return Collect<PartitionFunction>("SELECT function_id AS id, name FROM sys.partition_functions"); }
        }

        public SmoCollection<FullTextCatalog> FullTextCatalogs
        {
            get { return Collect<FullTextCatalog>("SELECT fulltext_catalog_id AS id, name FROM sys.fulltext_catalogs"); }
        }

        public SmoCollection<FullTextStopList> FullTextStopLists
        {
            get { return Collect<FullTextStopList>("SELECT stoplist_id AS id, name FROM sys.fulltext_stoplists"); }
        }

        public SmoCollection<FileGroup> FileGroups
        {
            get { return Collect<FileGroup>("SELECT data_space_id AS id, name, type FROM sys.filegroups"); }
        }

        public SmoCollection<DatabaseAuditSpecification> DatabaseAuditSpecifications
        {
            get { return Collect<DatabaseAuditSpecification>("SELECT database_specification_id AS id, name FROM sys.database_audit_specifications"); }
        }

        public DatabaseEncryptionKey DatabaseEncryptionKey
        {
            get
            {
                DataTable keys = Connection.ExecuteWithResults(Name, "SELECT database_id AS id FROM sys.dm_database_encryption_keys WHERE database_id = DB_ID()");
                return keys.Rows.Count == 0 ? null : new DatabaseEncryptionKey { ParentObject = this, Row = keys.Rows[0] };
            }
        }

        public ServiceBroker ServiceBroker
        {
            get { return new ServiceBroker { ParentObject = this }; }
        }
    }
}
