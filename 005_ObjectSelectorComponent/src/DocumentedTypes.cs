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
        /// Values are implicit and follow declaration order, so inserting, removing or reordering a
        /// member shifts every later value. Unknown must stay last; the grouping by line carries no
        /// meaning.
        /// </summary>
        DatabaseProperties, Alerts, BackupDevices, Credentials, Jobs, LinkedServers, Logins, Operators, ServerParameters, ServerProperties, ServerRoles, ServerTriggers,
        Assemblies, AsymmetricKeys, Certificates, Contracts, DDLTriggers, Datatypes, Defaults, EventNotifications, FullTextCatalogs, FullTextStopLists, Functions,
        MessageTypes, PartitionFunctions, PartitionSchemes, Queues, RemoteServiceBindings, Roles, Routes, Rules, Schemas, Services, Procedures, SymmetricKeys,
        Synonyms, Tables, Users, Views, XmlSchemaCollections, Triggers, Unknown
    }
}
