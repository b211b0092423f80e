namespace ObjectSelectorComponent.SqlObjects
{
    using System.Collections.Generic;
    using System.Linq;
    using ObjectSelectorComponent.Project;
    using SqlTools;

    /// <summary>
    /// The selection tree of one server: its server-object folders and its databases. The tree
    /// keeps a folder ticked as a whole under "ALL …" keys; the selection, the project file and
    /// the queries use the bracketed keys such as "[Tables]". Root translates between the two.
    /// </summary>
    public class Root
    {
        /// <summary>
        /// The bracketed selection key of each kind of object.
        /// </summary>
        private static readonly Dictionary<ObjectType, string> StorageKeys = new Dictionary<ObjectType, string>
        {
            { ObjectType.DatabaseProperties, "[Database Properties]" }, { ObjectType.Assembly, "[Assemblies]" },
            { ObjectType.AsymmetricKey, "[Asymmetric Keys]" }, { ObjectType.Certificate, "[Certificates]" },
            { ObjectType.Contract, "[Contracts]" }, { ObjectType.DDLTrigger, "[DDL Triggers]" },
            { ObjectType.Datatype, "[User-defined Data Types]" }, { ObjectType.Default, "[Defaults]" },
            { ObjectType.EventNotification, "[Event Notifications]" }, { ObjectType.FullTextCatalog, "[FullText Catalogs]" },
            { ObjectType.FullTextStopList, "[FullText Stoplists]" }, { ObjectType.Function, "[Functions]" },
            { ObjectType.MessageType, "[Message Types]" }, { ObjectType.PartitionFunction, "[Partition Functions]" },
            { ObjectType.PartitionScheme, "[Partition Schemes]" }, { ObjectType.Queue, "[Queues]" },
            { ObjectType.RemoteServiceBinding, "[Remote Service Bindings]" }, { ObjectType.Role, "[Roles]" },
            { ObjectType.Route, "[Routes]" }, { ObjectType.Rule, "[Rules]" }, { ObjectType.Schema, "[Schemas]" },
            { ObjectType.Service, "[Services]" }, { ObjectType.Procedure, "[Procedures]" },
            { ObjectType.SymmetricKey, "[Symmetric Keys]" }, { ObjectType.Synonym, "[Synonyms]" },
            { ObjectType.Table, "[Tables]" }, { ObjectType.Trigger, "[Triggers]" }, { ObjectType.User, "[Users]" },
            { ObjectType.View, "[Views]" }, { ObjectType.XmlSchemaCollection, "[Xml Schema Collections]" },
            { ObjectType.ServerProperties, "[Server Properties]" }, { ObjectType.Alert, "[Alerts]" },
            { ObjectType.BackupDevice, "[Backup Devices]" }, { ObjectType.Credential, "[Credentials]" },
            { ObjectType.Job, "[Jobs]" }, { ObjectType.LinkedServer, "[Linked Servers]" }, { ObjectType.Login, "[Logins]" },
            { ObjectType.Operator, "[Operators]" }, { ObjectType.ServerParameters, "[Server Parameters]" },
            { ObjectType.ServerRole, "[Server Roles]" }, { ObjectType.ServerTrigger, "[Server Triggers]" },
        };

        /// <summary>
        /// The kind of object each whole-folder key of DatabaseObjects stands for.
        /// </summary>
        private static readonly Dictionary<string, ObjectType> FolderKeys = new Dictionary<string, ObjectType>
        {
            { "ALL DATABASEPROPERTIES", ObjectType.DatabaseProperties }, { "ALL ASSEMBLIES", ObjectType.Assembly },
            { "ALL ASYMMETRIC KEYS", ObjectType.AsymmetricKey }, { "ALL CERTIFICATES", ObjectType.Certificate },
            { "ALL CONTRACTS", ObjectType.Contract }, { "ALL DDL TRIGGERS", ObjectType.DDLTrigger },
            { "ALL DATATYPES", ObjectType.Datatype }, { "ALL DEFAULTS", ObjectType.Default },
            { "ALL EVENTNOTIFICATIONS", ObjectType.EventNotification }, { "ALL FULLTEXTCATALOGS", ObjectType.FullTextCatalog },
            { "ALL FULLTEXTSTOPLISTS", ObjectType.FullTextStopList }, { "ALL FUNCTIONS", ObjectType.Function },
            { "ALL MESSAGETYPES", ObjectType.MessageType }, { "ALL PARTITIONFUNCTIONS", ObjectType.PartitionFunction },
            { "ALL PARTITIONSCHEMES", ObjectType.PartitionScheme }, { "ALL QUEUES", ObjectType.Queue },
            { "ALL REMOTESERVICEBINDINGS", ObjectType.RemoteServiceBinding }, { "ALL ROLES", ObjectType.Role },
            { "ALL ROUTES", ObjectType.Route }, { "ALL RULES", ObjectType.Rule }, { "ALL SCHEMAS", ObjectType.Schema },
            { "ALL SERVICES", ObjectType.Service }, { "ALL PROCEDURES", ObjectType.Procedure },
            { "ALL SYMMETRICKEYS", ObjectType.SymmetricKey }, { "ALL SYNONYMS", ObjectType.Synonym },
            { "ALL TABLES", ObjectType.Table }, { "ALL TRIGGERS", ObjectType.Trigger }, { "ALL USERS", ObjectType.User },
            { "ALL VIEWS", ObjectType.View }, { "ALL XMLSCHEMAS", ObjectType.XmlSchemaCollection },
        };

        public Root(string serverName)
        {
            ServerName = serverName;
            ServerObjects = new ServerObjects();
            DatabaseObjects = new List<DatabaseObjects>();
        }

        public string ServerName { get; private set; }

        public ServerObjects ServerObjects { get; private set; }

        public List<DatabaseObjects> DatabaseObjects { get; private set; }

        public static string StorageKey(ObjectType type)
        {
            string key;
            return StorageKeys.TryGetValue(type, out key) ? key : "[" + type + "]";
        }

        /// <summary>
        /// The option names of each database's ticked folders.
        /// </summary>
        public void IterateSelectedQueries(Dictionary<string, List<string>> selectedQueries)
        {
            foreach (DatabaseObjects database in DatabaseObjects)
            {
                database.FillObjectNames(selectedQueries);
            }
        }

        /// <summary>
        /// The ticked server objects, under the server-objects database name, and the ticked
        /// objects of each database, by selection key and id.
        /// </summary>
        public void IterateSelectedObjects(Dictionary<string, Dictionary<string, List<string>>> selectedObjects)
        {
            Dictionary<string, List<string>> serverObjects = ServerObjects.CollectCheckedObjects();
            if (serverObjects.Count > 0)
            {
                selectedObjects[SqlHelper.ServerObjectsDatabaseName] = serverObjects;
            }
            Dictionary<string, Dictionary<string, List<string>>> databases = new Dictionary<string, Dictionary<string, List<string>>>();
            foreach (DatabaseObjects database in DatabaseObjects)
            {
                database.CollectCheckedObjects(databases);
            }
            foreach (var database in databases)
            {
                selectedObjects[database.Key] = database.Value.ToDictionary(
                    type => FolderKeys.ContainsKey(type.Key) ? StorageKey(FolderKeys[type.Key]) : type.Key, type => type.Value);
            }
        }

        /// <summary>
        /// Re-ticks the server-object folders saved in the project; true when any was saved.
        /// </summary>
        public bool IsSrvObjChecked(ProjectEventArgs project)
        {
            Dictionary<string, List<string>> serverObjects;
            return project.SelectedObjectsTreeData.TryGetValue(SqlHelper.ServerObjectsDatabaseName, out serverObjects)
                && ServerObjects.RestoreCheckedObjects(serverObjects);
        }

        /// <summary>
        /// Re-ticks the saved objects of each loaded database; for each saved database, whether
        /// anything of it was ticked again.
        /// </summary>
        public List<KeyValuePair<string, bool>> GetCheckedSubTrees(ProjectEventArgs project)
        {
            List<KeyValuePair<string, bool>> restored = new List<KeyValuePair<string, bool>>();
            foreach (var database in project.SelectedObjectsTreeData.Where(entry => entry.Key != SqlHelper.ServerObjectsDatabaseName))
            {
                DatabaseObjects objects = DatabaseObjects.FirstOrDefault(item => item.DatabaseName == database.Key);
                Dictionary<string, List<string>> folders = new Dictionary<string, List<string>>();
                foreach (var type in database.Value)
                {
                    string folderKey = FolderKeys.FirstOrDefault(folder => StorageKey(folder.Value) == type.Key).Key ?? type.Key;
                    folders[folderKey] = type.Value;
                }
                restored.Add(new KeyValuePair<string, bool>(database.Key, objects != null && objects.RestoreCheckedObjects(folders)));
            }
            return restored;
        }
    }
}
