/*
 * Lists the kinds of objects the selector documents as a single enum. The primary members take
 * implicit values counting up from zero, and every later member is an alias set to one of them. An
 * alias and its target are the same value, so code that compares or switches on these values
 * cannot tell them apart, and Enum.Parse of an alias name yields the target's value. Turning a
 * value back into text is not stable, because ToString or Enum.GetName may return any name that
 * shares the value.
 */
using System.Windows.Forms;
using ObjectSelectorComponent.TreeView;

namespace ObjectSelectorComponent
{
    /// <summary>
    /// Possible types of objects.
    /// Code execution is depends on this enum.
    /// DO NOT use it for saving ordering of objects.
    /// </summary>
    public enum DocumentedTypes
    {
        /// <summary>
        /// Values start at 0 here, so DatabaseProperties is 0 and ServerTriggers is 11. Inserting
        /// or reordering a name on these four lines shifts every later value and every alias that
        /// follows it.
        /// </summary>
        DatabaseProperties, Alerts, BackupDevices, Credentials, Jobs, LinkedServers, Logins, Operators, ServerParameters, ServerProperties, ServerRoles, ServerTriggers,
        Assemblies, AsymmetricKeys, Certificates, Contracts, DDLTriggers, Datatypes, Defaults, EventNotifications, FullTextCatalogs, FullTextStopLists, Functions,
        MessageTypes, PartitionFunctions, PartitionSchemes, Queues, RemoteServiceBindings, Roles, Routes, Rules, Schemas, Services, Procedures, SymmetricKeys,
        /// <summary>
        /// Tables ends up as 36 and Unknown as 41, the highest value in the enum.
        /// </summary>
        Synonyms, Tables, Users, Views, XmlSchemaCollections, Triggers, Unknown,

        // Other names the HTML documenter (002) uses for the same types. Each is an alias with
        // the value of the type it names, so no value above moves and Unknown stays the last
        // value. VB ignores case, so no name here may differ from another only by case.
        Null = Unknown, Not_A_Documented_Type = Unknown,
        Database = DatabaseProperties, DatabaseLibrary = DatabaseProperties, DbFiles = DatabaseProperties,
        /// <summary>
        /// Five more names share ServerProperties' value, which is 9.
        /// </summary>
        Server = ServerProperties, psInformation = ServerProperties, ipList = ServerProperties, ResultSets = ServerProperties, Logistics = ServerProperties,
        Alert = Alerts, BackupDevice = BackupDevices, Credential = Credentials,
        Job = Jobs, SQL_Agent_Job = Jobs, Schedule = Jobs, SubSystem = Jobs, Actions = Jobs,
        LinkedServer = LinkedServers, ServerLevelQueries = LinkedServers,
        Login = Logins, ServerLogins = Logins, ServerUsers = Logins, Server_Principal = Logins, ServerLevelObjects = Logins,
        Operator = Operators, Parameters = ServerParameters, Definitions = ServerParameters,
        ServerRole = ServerRoles,
        Assembly = Assemblies, LoadedAssemblies = Assemblies,
        AsymmetricKey = AsymmetricKeys, Asymmetric_keys = AsymmetricKeys,
        Certificate = Certificates, CreateCertificate = Certificates,
        ServiceBrokerContracts = Contracts,
        DatabaseDdlTrigger = DDLTriggers, DatabaseTriggers = DDLTriggers,
        Table_Type = Datatypes, User_Defined_Type = Datatypes,
        Default_Or_Default_Constraint = Defaults,
        cEventNotification = EventNotifications,
        FullText = FullTextCatalogs, DatabaseOptionsFullText = FullTextCatalogs,
        StopLists = FullTextStopLists, DatabaseOptionsStoplists = FullTextStopLists,
        Aggregate_Function = Functions,
        Messages = MessageTypes, cMessageType = MessageTypes,
        PartitionFunction = PartitionFunctions, Extensions = PartitionFunctions,
        PartitionSchemas = PartitionSchemes, Partition_Schemes = PartitionSchemes,
        Service_Queue = Queues, DatabaseQueues = Queues,
        cRemoteServiceBinding = RemoteServiceBindings, Errors = RemoteServiceBindings,
        DatabaseRoles = Roles, Database_Role = Roles,
        cRoute = Routes, Audit = Routes,
        Rule = Rules, Rule_Or_Check_Constraint = Rules,
        Schema = Schemas,
        cService = Services,
        Stored_Procedure = Procedures, StoredProcedure = Procedures,
        SymmetricKey = SymmetricKeys,
        Synonym = Synonyms,
        /// <summary>
        /// Tables (36) takes the most aliases, spread over three lines, so table, column,
        /// constraint and row-count names all parse to 36.
        /// </summary>
        Table = Tables, User_Table = Tables, TableOnly = Tables, TableRowCount = Tables, TableColumn = Tables, Links = Tables,
        Column = Tables, PRIMARY_Column = Tables, Internal_Table = Tables,
        Primary_Key_Constraint = Tables, Unique_Constraint = Tables, Foreign_Key_Constraint = Tables, Edge_Constraint = Tables,
        /// <summary>
        /// CreateObject resolves to Users and has no value of its own.
        /// </summary>
        CreateObject = Users, Database_User = Users, Database_Principal = Users,
        View = Views, Views_Only = Views, CreateView = Views, All_Queries = Views,
        XmlSchemaCollection = XmlSchemaCollections, Xml_Schema_Collection = XmlSchemaCollections, CreateXmlCollection = XmlSchemaCollections,
        SchemaName = XmlSchemaCollections,
        /// <summary>
        /// Both names here equal Triggers (40), which is a different value from ServerTriggers
        /// (11).
        /// </summary>
        Trigger = Triggers, cTrigger = Triggers
    }
}
