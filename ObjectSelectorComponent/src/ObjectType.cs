using System.Collections.Generic;
using System.Windows.Forms;
using ObjectSelectorComponent.TreeView;

namespace ObjectSelectorComponent
{
    /// <summary>
    /// Possible types of objects.
    /// Code execution is depends on this enum.
    /// DO NOT use it for saving ordering of objects.
    /// </summary>
    public enum ObjectType { Server = 0, 
        /// <summary>
        /// The first ten members carry explicit values; later members continue implicitly from
        /// Certificate = 9, so Contract is 10 and ServerTrigger is 43.
        /// </summary>
        Databases = 1, Database = 2, DatabaseProperties = 3,
        ServerParameters = 4, ServerObjects = 5,
    ServerProperties = 6, Assembly =7,
    AsymmetricKey = 8, 
    Certificate = 9,
    /// <summary>
    /// Adding or moving a member here renumbers every member after it, changing any stored or
    /// compared integer value.
    /// </summary>
    Contract,
    DDLTrigger,
    Datatype,
    Default,
    EventNotification,
    FullTextCatalog,
    FullTextStopList,
    Function,
    MessageType,
    PartitionFunction,
    PartitionScheme,
    Queue,
    RemoteServiceBinding,
    Role,
    Route,
    Rule,
    Schema,
    Service,
    Procedure,
    SymmetricKey,
    Synonym,
    Table,
    User,
    View,
    XmlSchemaCollection,
    Trigger,
    Alert,
    BackupDevice,
    Credential,
    Job,
    LinkedServer,
    Login,
    Operator,
    ServerRole,
    ServerTrigger
    }
}
