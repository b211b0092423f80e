/*
 * Answers an object selector's requests for lists of SQL Server objects by handing fixed query
 * text to ObjectSelectorHelper and returning its DataTable unchanged. The server name comes from
 * the SqlConnectionInformation singleton and the database list from SqlHelper. Every other method
 * is a single helper call with no state of its own, so any instance can be reused for any number
 * of calls. Each query decides the shape of its table: some return a schema and a name, some only
 * a name, and the bare procedure calls return whatever columns those procedures produce.
 */
using System.Collections.Generic;
using System.Data;

namespace SqlTools
{
    /// <summary>
    /// Supplies object lists for a selector. Per-database methods pass a database name and query
    /// text to ObjectSelectorHelper.GetObjectFromDatabase. Server-level methods go through
    /// GetObjectFromMaster and use three-part names for msdb objects.
    /// </summary>
    public class ObjectSelectorExecutionContext : IObjectSelectorExecutionContext
    {
        /// <summary>
        /// The class has no fields, so construction does nothing and any instance behaves the same
        /// as another.
        /// </summary>
        public ObjectSelectorExecutionContext()
        {
        }

        public string GetServerName()
        {
            // Reads the server from the shared SqlConnectionInformation instance, not from any
            // ConnectionProperties object.
            return SqlConnectionInformation.Instance.ServerInstance.ToString();
        }

        /// <summary>
        /// Delegates entirely to SqlHelper.GetAvailableDatabases, with no filtering or sorting in
        /// this class.
        /// </summary>
        public IEnumerable<string> GetDatabaseList()
        {
            return SqlHelper.GetAvailableDatabases();
        }

        /// <summary>
        /// The query text is just the procedure name sp_tables, run with no parameters, so the
        /// table holds whatever columns that procedure returns rather than a select list chosen
        /// here.
        /// </summary>
        public DataTable GetTables(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "sp_tables", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Selects TABLE_SCHEMA and TABLE_NAME, the same column names GetTriggers produces through
        /// its aliases.
        /// </summary>
        public DataTable GetViews(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT TABLE_SCHEMA, TABLE_NAME FROM INFORMATION_SCHEMA.VIEWS", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// parent_class = 1 keeps triggers that belong to a table or view, and the aliases give the
        /// result the same TABLE_SCHEMA and TABLE_NAME columns as GetViews. Triggers with
        /// parent_class 0 come from GetDdlTriggers instead.
        /// </summary>
        public DataTable GetTriggers(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT OBJECT_SCHEMA_NAME(object_id) AS TABLE_SCHEMA, name AS TABLE_NAME FROM sys.triggers WHERE parent_class = 1", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Like GetTables, this runs a bare procedure name, here sp_helpuser with no user argument,
        /// so its columns are those the procedure returns.
        /// </summary>
        public DataTable GetUsers(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "sp_helpuser", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// The inner join on schema_id supplies each collection's schema name as SchemaName.
        /// </summary>
        public DataTable GetXmlSchemaCollections(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT s.name AS [SchemaName], xsc.name AS [XmlSchemaCollectionName] FROM sys.xml_schema_collections xsc INNER JOIN sys.schemas s ON xsc.schema_id = s.schema_id", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Most schema-scoped lists here return SCHEMA_NAME(schema_id) as SchemaName plus a name
        /// alias for the object type, as this one does with AssemblyName.
        /// </summary>
        public DataTable GetAssemblies(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As AssemblyName FROM sys.Assemblies", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Asymmetric keys, certificates and symmetric keys follow the same two-column pattern,
        /// each with its own name alias.
        /// </summary>
        public DataTable GetAsymmetricKeys(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As AsymmetricKeyName FROM sys.asymmetric_keys", false, SqlServerVersion.Unknown);
        }

        public DataTable GetCertificates(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As CertificateName FROM sys.certificates", false, SqlServerVersion.Unknown);
        }

        public DataTable GetContracts(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As ContractName FROM sys.service_contracts", false, SqlServerVersion.Unknown);
        }

        public DataTable GetDdlTriggers(string databaseName)
        {
            // parent_class 0 selects database-level DDL triggers, not triggers on tables or views.
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name FROM sys.triggers WHERE parent_class = 0", false, SqlServerVersion.Unknown);
        }

        public DataTable GetDatatypes(string databaseName)
        {
            // The only per-database call here that passes true as the third argument.
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "sp_datatype_info", true, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Filters sys.objects on the type_desc text rather than the short type code. GetRules and
        /// GetSynonyms use the same pattern with 'RULE' and 'SYNONYM'.
        /// </summary>
        public DataTable GetDefaults(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As DefaultName FROM sys.objects WHERE type_desc = 'DEFAULT_CONSTRAINT'", false, SqlServerVersion.Unknown);
        }

        public DataTable GetEventNotifications(string databaseName)
        {
            // Limited to notifications scoped to the database.
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name AS EventNotificationName FROM sys.event_notifications WHERE parent_class_desc = 'DATABASE'", false, SqlServerVersion.Unknown);
        }

        public DataTable GetFullTextCatalogs(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name FrOM sys.fulltext_catalogs", false, SqlServerVersion.Unknown);
        }

        public DataTable GetFullTextStopLists(string databaseName)
        {
            // The only call here that passes SqlServerVersion.Sql2005 instead of Unknown.
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As FullTextStopListName FROM sys.fulltext_stoplists", false, SqlServerVersion.Sql2005);
        }

        /// <summary>
        /// Uses SPECIFIC_SCHEMA and SPECIFIC_NAME, so its columns differ from the TABLE_SCHEMA and
        /// TABLE_NAME of views and triggers. GetProcedures reads the same view with ROUTINE_TYPE
        /// 'PROCEDURE'.
        /// </summary>
        public DataTable GetFunctions(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SPECIFIC_SCHEMA, SPECIFIC_NAME FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_TYPE = 'FUNCTION'", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Message types, remote service bindings, routes, services, roles and schemas all come
        /// back as a single name column with no schema.
        /// </summary>
        public DataTable GetMessageTypes(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name FROM sys.service_message_types", false, SqlServerVersion.Unknown);
        }

        public DataTable GetPartitionFunctions(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As PartitionFunctionName FROM sys.partition_functions", false, SqlServerVersion.Unknown);
        }

        public DataTable GetPartitionSchemes(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As PartitionSchemeName FROM sys.partition_schemes", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Queue names come with their schema, through SCHEMA_NAME(schema_id) as SchemaName, next
        /// to the QueueName alias.
        /// </summary>
        public DataTable GetQueues(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "select SCHEMA_NAME(schema_id) SchemaName, name as QueueName from sys.service_queues", false, SqlServerVersion.Unknown);
        }

        public DataTable GetRemoteServiceBindings(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name FROM sys.remote_service_bindings", false, SqlServerVersion.Unknown);
        }

        public DataTable GetRoles(string databaseName)
        {
            // type 'R' limits the principals to database roles.
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name FROM sys.database_principals WHERE type = 'R'", false, SqlServerVersion.Unknown);
        }

        public DataTable GetRoutes(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name FROM sys.routes", false, SqlServerVersion.Unknown);
        }

        public DataTable GetRules(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As RuleName FROM sys.objects WHERE type_desc = 'RULE'", false, SqlServerVersion.Unknown);
        }

        public DataTable GetSchemas(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name FROM sys.schemas", false, SqlServerVersion.Unknown);
        }

        public DataTable GetServices(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT name FROM sys.services", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Adds a third column that joins the upper-cased schema and name with a dot, so
        /// dbo.GetOrders appears as DBO.GETORDERS, and orders the rows by ROUTINE_NAME.
        /// </summary>
        public DataTable GetProcedures(string databaseName)
        {
            // Excludes names starting dt_, DT_ or SP_, and replication procedures shaped MSxxRepl.
            // Each pattern needs at least one character after the prefix. Whether LIKE also
            // matches other letter cases depends on the database collation.
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, @"SELECT SPECIFIC_SCHEMA, SPECIFIC_NAME, UPPER(Specific_Schema) + '.' + UPPER(Specific_Name) AS [SCHEMA.PROCEDURE]
					FROM INFORMATION_SCHEMA.ROUTINES
					WHERE ROUTINE_TYPE = 'PROCEDURE' 
					AND SPECIFIC_NAME
					NOT LIKE 'DT_[_a-zA-Z]%'
					AND SPECIFIC_NAME
					NOT LIKE 'dt_[_a-zA-Z]%'
					AND SPECIFIC_NAME
					NOT LIKE 'SP_[_a-zA-Z]%'
					AND SPECIFIC_NAME
					NOT LIKE 'MS[A-Za-z][A-Za-z]Repl[_a-zA-Z]%'
					ORDER BY ROUTINE_NAME", false, SqlServerVersion.Unknown);
        }

        public DataTable GetSymmetricKeys(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name As SymmetricKeyName FROM sys.symmetric_keys", false, SqlServerVersion.Unknown);
        }

        public DataTable GetSynonyms(string databaseName)
        {
            return ObjectSelectorHelper.GetObjectFromDatabase(databaseName, "SELECT SCHEMA_NAME(schema_id) SchemaName, name AS SynonymName FROM sys.objects WHERE type_desc = 'SYNONYM'", false, SqlServerVersion.Unknown);
        }

        /// <summary>
        /// Server-level lists take no database name. The msdb queries name the database explicitly.
        /// </summary>
        public DataTable GetAlerts()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("SELECT name FROM msdb.dbo.sysalerts");
        }

        /// <summary>
        /// sp_helpdevice, sp_help_credential, sp_linkedservers, sp_helplogins and sp_helpsrvrole
        /// are each called by their three-part master name, so each table has whatever columns its
        /// procedure returns.
        /// </summary>
        public DataTable GetBackupDevices()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("EXECUTE master.dbo.sp_helpdevice");
        }

        public DataTable GetCredentials()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("EXECUTE master.dbo.sp_help_credential");
        }

        /// <summary>
        /// Job names are read straight from the msdb table as a single name column, the same way
        /// GetAlerts and GetOperators read theirs.
        /// </summary>
        public DataTable GetJobs()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("SELECT name FROM msdb.dbo.sysjobs");
        }

        public DataTable GetLinkedServers()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("EXECUTE master.dbo.sp_linkedservers");
        }

        public DataTable GetLogins()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("EXECUTE master.dbo.sp_helplogins");
        }

        public DataTable GetOperators()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("SELECT name FROM msdb.dbo.sysoperators");
        }

        public DataTable GetServerRoles()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("EXECUTE master.dbo.sp_helpsrvrole");
        }

        /// <summary>
        /// sys.server_triggers is a server-wide catalog view, so no database prefix is written
        /// here, unlike the msdb queries.
        /// </summary>
        public DataTable GetServerTriggers()
        {
            return ObjectSelectorHelper.GetObjectFromMaster("SELECT name FROM sys.server_triggers");
        }
    }
}
