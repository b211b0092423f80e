namespace ObjectSelectorComponent.SqlObjects
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.SqlClient;
    using System.Linq;
    using System.Windows.Forms;
    using SqlTools;

    /// <summary>
    /// A node of the object tree: the server, a folder, a database or one object. An object node
    /// knows its selection key (object_type) and its id in the catalog (object_id).
    /// </summary>
    public class SqlObjectNode : TreeNode
    {
        private const string SchemaObjectId = "SELECT object_id FROM sys.objects WHERE name = @name AND (@schema IS NULL OR schema_id = SCHEMA_ID(@schema))";

        /// <summary>
        /// For each kind of object, the catalog query that finds its id from its name (and schema).
        /// </summary>
        private static readonly Dictionary<ObjectType, string> IdQueries = new Dictionary<ObjectType, string>
        {
            { ObjectType.Table, SchemaObjectId },
            { ObjectType.View, SchemaObjectId },
            { ObjectType.Procedure, SchemaObjectId },
            { ObjectType.Function, SchemaObjectId },
            { ObjectType.Synonym, SchemaObjectId },
            { ObjectType.Default, SchemaObjectId },
            { ObjectType.Rule, SchemaObjectId },
            { ObjectType.Queue, SchemaObjectId },
            { ObjectType.Trigger, SchemaObjectId },
            { ObjectType.DDLTrigger, "SELECT object_id FROM sys.triggers WHERE parent_class = 0 AND name = @name" },
            { ObjectType.EventNotification, "SELECT object_id FROM sys.event_notifications WHERE name = @name" },
            { ObjectType.Schema, "SELECT schema_id FROM sys.schemas WHERE name = @name" },
            { ObjectType.User, "SELECT principal_id FROM sys.database_principals WHERE name = @name" },
            { ObjectType.Role, "SELECT principal_id FROM sys.database_principals WHERE name = @name" },
            { ObjectType.Assembly, "SELECT assembly_id FROM sys.assemblies WHERE name = @name" },
            { ObjectType.AsymmetricKey, "SELECT asymmetric_key_id FROM sys.asymmetric_keys WHERE name = @name" },
            { ObjectType.Certificate, "SELECT certificate_id FROM sys.certificates WHERE name = @name" },
            { ObjectType.SymmetricKey, "SELECT symmetric_key_id FROM sys.symmetric_keys WHERE name = @name" },
            { ObjectType.Contract, "SELECT service_contract_id FROM sys.service_contracts WHERE name = @name" },
            { ObjectType.MessageType, "SELECT message_type_id FROM sys.service_message_types WHERE name = @name" },
            { ObjectType.Service, "SELECT service_id FROM sys.services WHERE name = @name" },
            { ObjectType.Route, "SELECT route_id FROM sys.routes WHERE name = @name" },
            { ObjectType.RemoteServiceBinding, "SELECT remote_service_binding_id FROM sys.remote_service_bindings WHERE name = @name" },
            { ObjectType.FullTextCatalog, "SELECT fulltext_catalog_id FROM sys.fulltext_catalogs WHERE name = @name" },
            { ObjectType.FullTextStopList, "SELECT stoplist_id FROM sys.fulltext_stoplists WHERE name = @name" },
            { ObjectType.PartitionFunction, "SELECT function_id FROM sys.partition_functions WHERE name = @name" },
            { ObjectType.PartitionScheme, "SELECT data_space_id FROM sys.partition_schemes WHERE name = @name" },
            { ObjectType.XmlSchemaCollection, "SELECT xml_collection_id FROM sys.xml_schema_collections WHERE name = @name AND (@schema IS NULL OR schema_id = SCHEMA_ID(@schema))" },
            { ObjectType.Datatype, "SELECT user_type_id FROM sys.types WHERE name = @name" },
            { ObjectType.Alert, "SELECT id FROM msdb.dbo.sysalerts WHERE name = @name" },
            { ObjectType.Job, "SELECT job_id FROM msdb.dbo.sysjobs WHERE name = @name" },
            { ObjectType.Operator, "SELECT id FROM msdb.dbo.sysoperators WHERE name = @name" },
            { ObjectType.Login, "SELECT principal_id FROM sys.server_principals WHERE name = @name" },
            { ObjectType.ServerRole, "SELECT principal_id FROM sys.server_principals WHERE name = @name" },
            { ObjectType.Credential, "SELECT credential_id FROM sys.credentials WHERE name = @name" },
            { ObjectType.LinkedServer, "SELECT server_id FROM sys.servers WHERE name = @name" },
            { ObjectType.ServerTrigger, "SELECT object_id FROM sys.server_triggers WHERE name = @name" },
        };

        /// <summary>
        /// The columns of the object lists that hold the schema, and those that hold the name, in
        /// the order they are looked for.
        /// </summary>
        private static readonly string[] SchemaColumns = { "SchemaName", "TABLE_SCHEMA", "TABLE_OWNER", "SPECIFIC_SCHEMA" };
        private static readonly string[] NameColumns = { "TABLE_NAME", "SPECIFIC_NAME", "TYPE_NAME", "UserName", "LoginName", "ServerRole", "SRV_NAME", "device_name", "name" };

        public SqlObjectNode(string text, ObjectType type, string kind)
            : this(text, type, kind, true)
        {
        }

        /// <summary>
        /// An expandable node shows a placeholder child until its children are loaded; one that
        /// is not expandable is never loaded.
        /// </summary>
        public SqlObjectNode(string text, ObjectType type, string kind, bool expandable)
            : base(text)
        {
            Type = type;
            ImageKey = SelectedImageKey = kind;
            FirstTimeExpand = expandable;
            if (expandable)
            {
                Nodes.Add(new SqlObjectNode(type, kind));
            }
        }

        /// <summary>
        /// An object node; UpdateObject gives it its name and id.
        /// </summary>
        public SqlObjectNode(ObjectType type, string kind)
        {
            Type = type;
            ImageKey = SelectedImageKey = kind;
            FirstTimeExpand = false;
        }

        public ObjectType Type { get; private set; }

        public bool FirstTimeExpand { get; set; }

        public string object_type { get; private set; }

        private string objectName;
        private string objectSchema;
        private string objectId;

        /// <summary>
        /// The object's id in the catalog, looked up once the node stands in its database; an
        /// object the catalog does not number keeps its name as id.
        /// </summary>
        public string object_id
        {
            get
            {
                if (objectId == null && objectName != null)
                {
                    objectId = FindId(objectName, objectSchema) ?? objectName;
                }
                return objectId;
            }
        }

        /// <summary>
        /// The database the node belongs to: the text of its database node.
        /// </summary>
        public string database
        {
            get
            {
                for (TreeNode node = this; node != null; node = node.Parent)
                {
                    SqlObjectNode sqlNode = node as SqlObjectNode;
                    if (sqlNode != null && sqlNode.Type == ObjectType.Database)
                    {
                        return sqlNode.Text;
                    }
                }
                return null;
            }
        }

        /// <summary>
        /// Takes the name (with its schema) from a row of the object list.
        /// </summary>
        public void UpdateObject(DataRow row)
        {
            string schemaColumn = SchemaColumns.FirstOrDefault(row.Table.Columns.Contains);
            string nameColumn = NameColumns.FirstOrDefault(row.Table.Columns.Contains) ?? row.Table.Columns[row.Table.Columns.Count - 1].ColumnName;
            objectSchema = schemaColumn == null || row.IsNull(schemaColumn) ? null : row[schemaColumn].ToString();
            objectName = row[nameColumn].ToString();
            Text = objectSchema == null ? objectName : objectSchema + "." + objectName;
            object_type = Root.StorageKey(Type);
        }

        private string FindId(string name, string schema)
        {
            string sql;
            if (!IdQueries.TryGetValue(Type, out sql))
            {
                return null;
            }
            string databaseName = database;
            string connectionString = databaseName == null ? SqlHelper.GetConnectionStringForMasterDb() : SqlHelper.GetConnectionStringForDatabase(databaseName);
            using (SqlConnection connection = new SqlConnection(connectionString))
            using (SqlCommand command = new SqlCommand(sql, connection))
            {
                command.Parameters.AddWithValue("@name", name);
                command.Parameters.AddWithValue("@schema", (object)schema ?? DBNull.Value);
                connection.Open();
                object id = command.ExecuteScalar();
                return id == null || id == DBNull.Value ? null : id.ToString();
            }
        }

        /// <summary>
        /// Ticks the children whose ids were saved; all of them when no ids were saved.
        /// </summary>
        public void RestoreChecked(List<string> ids)
        {
            foreach (SqlObjectNode child in Nodes)
            {
                if (ids == null || ids.Contains(child.object_id))
                {
                    child.Checked = true;
                }
            }
        }
    }
}
