/*
 * Keeps one shared record of what the user chose to document and turns it into named documentation
 * queries. The record maps a database name to a bracketed type name such as "[Tables]", and that
 * to object ids. ProcessDocumentRequested rebuilds it from the Root tree; the click handler,
 * HasObjects and SaveProject reach that path. LoadProjectConsole replaces it from a project XML
 * file instead. CalculateQueriesToExecuteFromProjectFile maps each database's types to fixed
 * query-name lists, and GetQueries cuts a supplied QueryList down to one type. These tables share
 * bracketed names and query names, so they must change together.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Collections;
using ObjectSelectorComponent.SqlObjects;
using ObjectSelectorComponent.Project;
using System.Xml.Linq;
using SqlDocQueries;
using ErrorLibrary;

namespace ObjectSelectorComponent
{
    /// <summary>
    /// Implements IObjectSelectorStorage over two dictionaries that every caller shares through
    /// Instance. Most reads reflect whatever the last refresh, load or recalculation left behind.
    /// Callers therefore need to run ProcessDocumentRequested, LoadProjectConsole or
    /// CalculateQueriesToExecuteFromProjectFile before asking CheckIfDocumentObject, GetQueries or
    /// the id lookups.
    /// </summary>
    public sealed class ObjectSelectorStorage : IObjectSelectorStorage
    {
        #region Singleton

        /// <summary>
        /// Created once when the type is initialized. The readonly modifier keeps it from being
        /// replaced, so every caller of Instance gets this same object and sees the same selection.
        /// </summary>
        private static readonly ObjectSelectorStorage _instance = new ObjectSelectorStorage();

        /// <summary>
        /// Single access point to the shared storage: anything one caller stores, clears or loads
        /// through it is visible to every other caller in the process.
        /// </summary>
        public static ObjectSelectorStorage Instance
        {
            get
            {
                return ObjectSelectorStorage._instance;
            }
        }

        /// <summary>
        /// Private so no other instance can be created outside this class; the field initializers
        /// below set up the dictionaries.
        /// </summary>
        private ObjectSelectorStorage()
        {
        }
        #endregion
        #region Fields
        /// <summary>
        /// Outer key is a database name, inner key a bracketed type name such as "[Tables]" or
        /// "[Scalar Functions]", and the value is the list of selected object ids of that type. A
        /// type key can be present with an empty or null list, and several methods treat presence
        /// of the key alone as selected. Not readonly because LoadProjectConsole swaps in the
        /// parsed dictionary wholesale.
        /// </summary>
        private Dictionary<string, Dictionary<string, List<string>>> mySelectedObjects =
            new Dictionary<string, Dictionary<string, List<string>>>();
        /// <summary>
        /// Query names to run, per database name, kept in the order they were added. Readonly, so
        /// it is only ever cleared and refilled in place. Any reference handed out by
        /// GetQueriesToExecute stays the same object and sees those changes.
        /// </summary>
        private readonly Dictionary<string, List<string>> myQueriesToExecute = new Dictionary<string, List<string>>();
        /// <summary>
        /// Tree of selectable SQL objects, assigned from outside through Root; null until then.
        /// </summary>
        private ObjectSelectorComponent.SqlObjects.Root myRoot;

        #endregion

        #region Properties
        #region Root

        /// <summary>
        /// Plain accessor with no side effects. Setting it does not refresh the selection. The
        /// dictionaries change only when ProcessDocumentRequested runs, through the click handler,
        /// HasObjects or SaveProject.
        /// </summary>
        public ObjectSelectorComponent.SqlObjects.Root Root
        {
            get { return myRoot; }
            set { myRoot = value; }
        }
        #endregion
        #endregion
        #region Public Methods

        /// <summary>
        /// Empties both dictionaries in place rather than allocating new ones. References already
        /// given out, for example by GetQueriesToExecute or GetSelectedObjectIds, show empty
        /// contents afterwards. The null check on mySelectedObjects matters because
        /// LoadProjectConsole assigns that field from parsed data.
        /// </summary>
        public void Clean()
        {
            if (this.mySelectedObjects != null)
            {
                this.mySelectedObjects.Clear();
            }
            if (this.myQueriesToExecute != null)
            {
                this.myQueriesToExecute.Clear();
            }
        }

        /// <summary>
        /// Returns the queries for one type on one database, or null when that database has none of
        /// the type's bracketed names selected. Example: with database "Sales" holding only
        /// "[Views]", DocumentedTypes.Tables returns null. DocumentedTypes.Views returns a new
        /// QueryList with the thirteen view-related queries taken from originalList. Callers must
        /// therefore test for null before using the result.
        /// </summary>
        public QueryList GetQueries(string database, DocumentedTypes type, QueryList originalList)
        {
            // Unknown is rejected here before DictionaryContainsType repeats the same check, so
            // the caller gets this ArgumentException rather than a null result.
            if (type == DocumentedTypes.Unknown) { throw new ArgumentException("Type could not be undefined when checking if contains objects"); }
            // Any one of the type's bracketed names being a key under the database is enough; the
            // object id lists are not inspected.
            bool found = this.DictionaryContainsType(database, type);
            if (!found) { return null; }
            return ObjectSelectorStorage.FilterQueriesForDatabase(type, originalList);
        }

        /// <summary>
        /// Answers at three depths, chosen by which arguments are non-empty: database only,
        /// database and type, or all three. Example: with "Sales" → "[Tables]" → ["12"], ("Sales",
        /// null, null) and ("Sales", "[Tables]", "") return true, while ("Sales", "[Tables]", "7")
        /// returns false. Any other pattern, such as an empty databaseName or an id without a type,
        /// reaches the final else and returns false. The type is the bracketed string itself, so no
        /// group mapping such as Functions to "[Scalar Functions]" is applied.
        /// </summary>
        public bool CheckIfDocumentObject(string databaseName, string type, string objectId)
        {
            // Raised only if mySelectedObjects has become null; within this class only the
            // assignment in LoadProjectConsole can make that happen.
            if (this.mySelectedObjects == null) { throw new NullReferenceException("Instance of dictionary of Strings and Lists of Strings was null when checking if contains database object"); }
            // have to find if databaseName was checked
            if (!String.IsNullOrEmpty(databaseName) && String.IsNullOrEmpty(type) && String.IsNullOrEmpty(objectId))
            {
                // Presence of the database key alone counts, so a database entry with no type keys
                // under it still returns true.
                return this.mySelectedObjects.ContainsKey(databaseName);
            }

                // have to find if type was checked 
            else if (!String.IsNullOrEmpty(databaseName) && !String.IsNullOrEmpty(type) && String.IsNullOrEmpty(objectId))
            {
                // The first ContainsKey guards the indexer, which would throw KeyNotFoundException
                // for an absent database; && stops evaluation before the lookup.
                return this.mySelectedObjects.ContainsKey(databaseName) && this.mySelectedObjects[databaseName].ContainsKey(type);
            }

                //object was checked
            else if (!String.IsNullOrEmpty(databaseName) && !String.IsNullOrEmpty(type) && !String.IsNullOrEmpty(objectId))
            {
                // The same short-circuit guard runs at both levels before the id list is read.
                // That list must be non-null here, since Contains is called on it directly.
                return this.mySelectedObjects.ContainsKey(databaseName) && this.mySelectedObjects[databaseName].ContainsKey(type) &&
                       this.mySelectedObjects[databaseName][type].Contains(objectId);
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the shared query map itself, not a copy. With processQueries true,
        /// CalculateQueriesToExecuteFromProjectFile first clears the map and rebuilds it from
        /// mySelectedObjects. That replaces whatever Root.IterateSelectedQueries stored during the
        /// last refresh. With false the map is returned as last filled. After LoadProjectConsole
        /// only true yields queries matching the loaded selection, because loading touches only
        /// mySelectedObjects.
        /// </summary>
        public Dictionary<string, List<string>> GetQueriesToExecute(bool processQueries)
        {
            if (processQueries)
            {
                this.CalculateQueriesToExecuteFromProjectFile();
            }
            return this.myQueriesToExecute;
        }
        #endregion
        #region Event Handlers
        /// <summary>
        /// Event handler for the generate action; sender and e are ignored. It only refreshes the
        /// stored selection and queries from the current Root and returns nothing. Code that runs
        /// the documentation reads them afterwards through the storage methods.
        /// </summary>
        public void GenerateDocumentationClicked(object sender, EventArgs e)
        {
            ObjectSelectorComponent.SqlObjects.Root root = this.Root;
            this.ProcessDocumentRequested(root);
        }

        /// <summary>
        /// Rebuilds both dictionaries from the tree. With a null root it returns before Clean, so
        /// the previous selection and queries stay exactly as they were.
        /// </summary>
        private void ProcessDocumentRequested(ObjectSelectorComponent.SqlObjects.Root root)
        {
            if (root == null) { return; }
            // Clearing comes first because the tree methods below receive the existing
            // dictionaries rather than returning new ones; this way the tree writes into empty
            // dictionaries.
            this.Clean();
            // Queries and selection are both taken from the same root in one call, so together
            // they describe one state of the tree.
            root.IterateSelectedQueries(this.myQueriesToExecute);
            root.IterateSelectedObjects(this.mySelectedObjects);
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Derives the query-name list for every database from mySelectedObjects alone, without
        /// consulting Root. Each recognized type name appends its fixed group of query names in a
        /// set order; unrecognized names add nothing. Example: a database with "[Alerts]" and
        /// "[Credentials]" gets AlertsInfo, Alerts and Credentials_Documentation, three names.
        /// Grouped names such as the function variants add their shared queries only once per
        /// database.
        /// </summary>
        public void CalculateQueriesToExecuteFromProjectFile()
        {
            // Cleared first so that only databases still present in the selection keep an entry,
            // and so that the Add at the end of the loop starts from an empty map.
            myQueriesToExecute.Clear();
            foreach (var database in this.mySelectedObjects)
            {
                string db = database.Key;
                // A fresh list per database, so query names chosen for one database never appear
                // under another.
                List<string> queriesToRun = new List<string>();
                // Flags for the four groups where several bracketed type names share one query
                // set. They are declared inside the database loop, so each database starts with
                // all four false. Each shared set is therefore added at most once per database.
                bool datatypesAdded = false;
                bool usersAdded = false;
                bool functionsAdded = false;
                bool rolesAdded = false;
                if (database.Value == null) { return; }
                // Each inner key is a distinct type name. Apart from the grouped cases, no query
                // group can be added twice for the same database.
                foreach (var objectType in database.Value)
                {
                    string type = objectType.Key;
                    // Every branch ends in continue, which, for a switch inside foreach, moves on
                    // to the next type; it plays the role of break here and gives the same result.
                    switch (type)
                    {
                        // These bracketed labels must equal the type keys stored in
                        // mySelectedObjects and the strings in GetStringTypesForDocumentedTypes. A
                        // label that matches nothing falls to default and schedules no queries.
                        case "[Database Properties]":
                            // have to add database documenter queries
                            queriesToRun.Add("dbProperties_Tables");
                            queriesToRun.Add("dbProperties_Surrogate");
                            queriesToRun.Add("dbProperties_Master");
                            queriesToRun.Add("dbProperties_UserDefined");
                            queriesToRun.Add("dbProperties_DataTypes");
                            queriesToRun.Add("dbProperties_ForeignKeys");
                            queriesToRun.Add("dbProperties_Constraints");
                            queriesToRun.Add("dbProperties_IdentityConstraints");
                            queriesToRun.Add("dbProperties_AssemblyReferences");
                            queriesToRun.Add("dbProperties_Programmability");
                            continue;

                        case "[Alerts]":
                            // have to add alert document queries
                            queriesToRun.Add("AlertsInfo");
                            queriesToRun.Add("Alerts");
                            continue;

                        case "[Backup Devices]":
                            // have to add backup device queries
                            queriesToRun.Add("BackupDevices_Documentation");
                            queriesToRun.Add("BackupDevices_FilePaths");
                            queriesToRun.Add("BackupDevices_BackupHistoryInfo");
                            continue;

                        case "[Credentials]":
                            // have to add credentials queries
                            queriesToRun.Add("Credentials_Documentation");
                            continue;

                        case "[Jobs]":
                            // have to add jobs queries
                            queriesToRun.Add("Jobs_Documentation");
                            queriesToRun.Add("Jobs_Steps");
                            queriesToRun.Add("Jobs_Schedules");
                            queriesToRun.Add("Jobs_GeneralHistory");
                            continue;

                        case "[Linked Servers]":
                            //have to add linked servers
                            queriesToRun.Add("LinkedServers_Documentation");
                            continue;

                        case "[Logins]":
                            //have to add logins
                            queriesToRun.Add("Logins_Documentation");
                            queriesToRun.Add("Logins_Permissions");
                            queriesToRun.Add("Logins_ServerRoles");
                            queriesToRun.Add("Logins_AssociatedCredentials");
                            queriesToRun.Add("Logins_EndPoints");
                            queriesToRun.Add("Logins_ServerRolesUsers");
                            continue;

                        case "[Operators]":
                            // have to add operator queries
                            queriesToRun.Add("Operators_Documnetation");
                            continue;

                        case "[Server Parameters]":
                            // have to add server parameters
                            queriesToRun.Add("ServerParameters_Documentation");
                            continue;

                        case "[Server Properties]":
                            // have to add properties queries
                            queriesToRun.Add("ServerProperties_Main");
                            queriesToRun.Add("ServerProperties_Monitoring");
                            queriesToRun.Add("ServerProperties_Performance");
                            queriesToRun.Add("ServerProperties_Processors");
                            queriesToRun.Add("ServerProperties_Startup");
                            queriesToRun.Add("ServerProperties_Linked");
                            queriesToRun.Add("ServerProperties_AdvanceProperties");
                            queriesToRun.Add("ServerProperties_Connections");
                            queriesToRun.Add("ServerProperties_Security");
                            queriesToRun.Add("ServerProperties_SecurityServerRoles");
                            queriesToRun.Add("ServerProperties_EndpointsProperties");
                            queriesToRun.Add("ServerProperties_Databases");
                            continue;

                        case "[Server Roles]":
                            // have to add server roles queries
                            queriesToRun.Add("ServerRoles_Documentation");
                            queriesToRun.Add("ServerRoles_Permissions");
                            queriesToRun.Add("ServerRoles_Members");
                            queriesToRun.Add("srl_Count_1");
                            continue;

                        case "[Server Triggers]":
                            // have to add server triggers queries
                            queriesToRun.Add("ServerTriggers_Main");
                            queriesToRun.Add("ServerTriggers_Code");
                            continue;

                        case "[Assemblies]":
                            // have to add assemblies queries
                            queriesToRun.Add("Assemblies_Documentation");
                            queriesToRun.Add("Assemblies_Properties");
                            queriesToRun.Add("Assemblies_DependantObjects");
                            queriesToRun.Add("Assemblies_Permissions");
                            queriesToRun.Add("Assemblies_FilesFromClr");
                            queriesToRun.Add("Assemblies_FilesFromComputer");
                            queriesToRun.Add("Assemblies_LocalFilesLooq");
                            queriesToRun.Add("Assemblies_BinaryData");
                            continue;

                        case "[Asymmetric Keys]":
                            // have to add akeys queries
                            queriesToRun.Add("AsymmetricKeys_Documentation");
                            queriesToRun.Add("AsymmetricKeys_DependentObjects");
                            continue;

                        case "[Certificates]":
                            // have to add certificates queries
                            queriesToRun.Add("Certificates_Documentation");
                            queriesToRun.Add("Certificates_DigitalSigns");
                            continue;

                        case "[Contracts]":
                            // have to add contracts queries
                            queriesToRun.Add("Contracts_Documentation");
                            queriesToRun.Add("Contracts_DependantObjects");
                            queriesToRun.Add("Contracts_Messages");
                            continue;

                        case "[DDL Triggers]":
                            // have to add ddl triggers queries
                            queriesToRun.Add("DDLTriggers_Main");
                            queriesToRun.Add("DDLTriggers_Code");
                            queriesToRun.Add("DDLTriggers_Scripts");
                            queriesToRun.Add("DDLTriggers_References");
                            queriesToRun.Add("ReferencedBy");
                            continue;

                        // Three data type groups fall into one branch and share one query set.
                        // This matches the single DocumentedTypes.Datatypes value, which
                        // GetStringTypesForDocumentedTypes maps to these three names.
                        case "[User-defined Data Types]":
                        case "[User-defined System Data Types]":
                        case "[User-defined Table Types]":
                            // have to add datatypes queriees
                            if (datatypesAdded) { continue; }
                            queriesToRun.Add("AbstractDatabaseObjects");
                            queriesToRun.Add("AbstractDatabaseObjectsCode");
                            queriesToRun.Add("ExtendedProperties");
                            queriesToRun.Add("OwnedPermissions");
                            queriesToRun.Add("DependantObjects");
                            queriesToRun.Add("AllColumns");
                            queriesToRun.Add("AllColumnsCode");

                            datatypesAdded = true;
                            continue;

                        case "[Defaults]":
                            // have to add defaults stuff
                            queriesToRun.Add("Defaults_Documentation");
                            queriesToRun.Add("Defaults_Definition");
                            queriesToRun.Add("Defaults_DependentObjects");
                            queriesToRun.Add("Defaults_References");
                            continue;

                        case "[Event Notifications]":
                            // have to add event notifications queries
                            queriesToRun.Add("EventNotifications_Documentation");
                            queriesToRun.Add("EventNotifications_DDLEvents");
                            continue;

                        case "[FullText Catalogs]":
                            // have to add fulltextcatalogs queries
                            queriesToRun.Add("FullTextCatalogs_DocumentationAndGeneral");
                            queriesToRun.Add("FullTextCatalogs_PopulationSchedules");
                            queriesToRun.Add("FullTextCatalogs_AssosicatedTables");
                            queriesToRun.Add("FullTextCatalogs_Indexes");
                            queriesToRun.Add("FullTextCatalogs_DependentObjects");
                            queriesToRun.Add("FullTextCatalogs_Permissions");
                            continue;

                        case "[FullText Stoplists]":
                            //have to add ftstoplists
                            queriesToRun.Add("FullTextStopLists_Documentation");
                            queriesToRun.Add("FullTextStopLists_Associations");
                            queriesToRun.Add("FullTextStopLists_Words");
                            continue;

                        // Six function type names share one set. Example: selecting "[Scalar
                        // Functions]" and "[Table Functions]" on the same database adds the six
                        // Functions_ queries once. Whichever name is met first sets
                        // functionsAdded.
                        case "[Functions]":
                        case "[Inline Functions]":
                        case "[Scalar Functions]":
                        case "[Table-Valued Functions]":
                        case "[Table Functions]":
                        case "[Aggregate Functions]":
                            // have to add function queries
                            if (functionsAdded) { continue; }
                            queriesToRun.Add("Functions_Documentation");
                            queriesToRun.Add("Functions_LogicFlowLooq");
                            queriesToRun.Add("Functions_DefinitionLooq");
                            queriesToRun.Add("Functions_Code");
                            queriesToRun.Add("Functions_DependentObjects");
                            queriesToRun.Add("Functions_Parameters");
                            functionsAdded = true;
                            continue;

                        case "[Message Types]":
                            // have to add message type queries
                            queriesToRun.Add("MessageTypes_Documentation");
                            queriesToRun.Add("MessageTypes_DependentObjects");
                            queriesToRun.Add("MessageTypes_Languages");
                            continue;

                        case "[Partition Functions]":
                            // have to add partitionfunctions queries
                            queriesToRun.Add("PartitionFunctions_Documentation");
                            queriesToRun.Add("PartitionFunctions_Range");
                            queriesToRun.Add("PartitionFunctions_FileGroupMapping");
                            queriesToRun.Add("PartitionFunctions_DependentObjects");
                            queriesToRun.Add("PartitionFunctions_PartitionColumns");
                            continue;

                        case "[Partition Schemes]":
                            // have to add partition schemes queries
                            queriesToRun.Add("PartitionSchemes_Documentation");
                            queriesToRun.Add("PartitionSchemes_MovingData");
                            queriesToRun.Add("PartitionSchemes_Filegroups");
                            queriesToRun.Add("PartitionSchemes_DependentObjects");
                            continue;

                        case "[Queues]":
                            // have to add queues queries
                            queriesToRun.Add("Queues_Documentation");
                            queriesToRun.Add("Queues_DependentObjects");
                            queriesToRun.Add("Queues_Permissions");
                            continue;

                        case "[Remote Service Bindings]":
                            // have to add remote service bindings
                            queriesToRun.Add("RemoteServiceBindings_Documentation");
                            queriesToRun.Add("RemoteServiceBindings_DependentObjects");
                            continue;

                        // Database roles and application roles share the five Roles_ queries;
                        // rolesAdded keeps them to one copy per database.
                        case "[Roles]":
                        case "[Application Roles]":
                            // have to add roles queries
                            if (rolesAdded) { continue; }
                            queriesToRun.Add("Roles_Documentation");
                            queriesToRun.Add("Roles_ServiceContracts");
                            queriesToRun.Add("Roles_Prest");
                            queriesToRun.Add("Roles_Owns");
                            queriesToRun.Add("Roles_ExtendedProperties");
                            rolesAdded = true;
                            continue;

                        case "[Routes]":
                            // have to add routes queries
                            queriesToRun.Add("Routes_Documentation");
                            queriesToRun.Add("Routes_DependentObjects");
                            continue;

                        case "[Rules]":
                            // have to add rules queries
                            queriesToRun.Add("Rules_Documentation");
                            queriesToRun.Add("Rules_Definition");
                            queriesToRun.Add("Rules_Parameters");
                            queriesToRun.Add("Rules_References");
                            queriesToRun.Add("Rules_DependentObjects");
                            continue;

                        case "[Schemas]":
                            // have to add schemasqueries
                            queriesToRun.Add("Schemas_Main");
                            queriesToRun.Add("Schemas_Description");
                            queriesToRun.Add("Schemas_DependentObjects");
                            continue;

                        case "[Services]":
                            // have to add services query
                            queriesToRun.Add("Services_Documentation");
                            queriesToRun.Add("Services_ObjectReferences");
                            queriesToRun.Add("Services_Contracts");
                            queriesToRun.Add("GetServicePermissions");
                            continue;

                        case "[Procedures]":
                            // have to add procedures query
                            queriesToRun.Add("Procedures_Documnetation");
                            queriesToRun.Add("Procedures_LogicFlowLooq");
                            queriesToRun.Add("Procedures_DefinitionLooq");
                            queriesToRun.Add("Procedures_Code");
                            queriesToRun.Add("Procedures_DependantObjects");
                            continue;

                        case "[Symmetric Keys]":
                            // have to add symmetric key queries
                            queriesToRun.Add("SymmetricKey_Documentation");
                            queriesToRun.Add("SymmetricKey_DependentObject");
                            continue;

                        case "[Synonyms]":
                            // have to add synonym queries
                            queriesToRun.Add("Synonyms_Documentation");
                            queriesToRun.Add("Synonyms_DependentObjects");
                            queriesToRun.Add("GetSynonymPermissions");
                            continue;

                        case "[Tables]":
                            // have to add tables query
                            queriesToRun.Add("Tables_Documentation");
                            queriesToRun.Add("Tables_OutDependency");
                            queriesToRun.Add("Tables_InDependency");
                            queriesToRun.Add("Tables_Columns");
                            queriesToRun.Add("Tables_Code");
                            queriesToRun.Add("Tables_Indexes");
                            queriesToRun.Add("Tables_PrimaryKey");
                            queriesToRun.Add("Tables_UniqueKey");
                            queriesToRun.Add("Tables_ForeignKeyOutgoing");
                            queriesToRun.Add("Tables_ForeignKeyIncoming");
                            queriesToRun.Add("Tables_Tigger");
                            queriesToRun.Add("Tables_CheckConstraints");
                            queriesToRun.Add("Tables_Defaults");
                            queriesToRun.Add("Tables_DMLAll");
                            queriesToRun.Add("Tables_DMLUpdate");
                            queriesToRun.Add("Tables_DMLInsert");
                            queriesToRun.Add("Tables_DMLDelete");
                            queriesToRun.Add("Tables_DMLSelect");
                            queriesToRun.Add("Tables_Statistics");
                            queriesToRun.Add("Tables_UsedByQueries");
                            queriesToRun.Add("Tables_UsedByJobs");
                            queriesToRun.Add("Tables_UsedByStoredProcedures");
                            queriesToRun.Add("Tables_UsedByUserDefinedFunctions");
                            queriesToRun.Add("Tables_TableThroughChains");
                            continue;

                        // The five user type names map to one set of six Users_ queries, added
                        // once per database through usersAdded.
                        case "[Users]":
                        case "[Users without Login]":
                        case "[Users with Login]":
                        case "[Windows Users]":
                        case "[SQL Users]":
                            // have to add users queries
                            if (usersAdded) { continue; }
                            queriesToRun.Add("Users_Documentation");
                            queriesToRun.Add("Users_OwenedSchemas");
                            queriesToRun.Add("Users_OwnedObjects");
                            queriesToRun.Add("Users_OwnedRoles");
                            queriesToRun.Add("Users_Permissions");
                            queriesToRun.Add("Users_DependentObjects");
                            usersAdded = true;
                            continue;

                        // Programmability_DependantObjects is also added by "[Xml Schema
                        // Collections]", and no flag covers it. A database with both types
                        // selected therefore holds that name twice in its list.
                        case "[Views]":
                            // have to add view queries
                            queriesToRun.Add("Views_Documentation");
                            queriesToRun.Add("Views_LogicFlowLooq");
                            queriesToRun.Add("Views_Definition");
                            queriesToRun.Add("Views_Code");
                            queriesToRun.Add("Views_InDependency");
                            queriesToRun.Add("Views_OutDependency");
                            queriesToRun.Add("Views_Columns");
                            queriesToRun.Add("Views_AllColumns");
                            queriesToRun.Add("Views_AllColumnsCode");
                            queriesToRun.Add("Programmability_ExtendedProperties");
                            queriesToRun.Add("Programmability_OwnedPermissions");
                            queriesToRun.Add("Programmability_DependantObjects");
                            queriesToRun.Add("Views_Indexes");

                            continue;

                        // Eleven names; one of them, Programmability_DependantObjects, comes from
                        // the programmability set rather than carrying the XmlSchemaCollections_
                        // prefix.
                        case "[Xml Schema Collections]":
                            // have to add xml schema collection query
                            queriesToRun.Add("XmlSchemaCollections_Documentation");
                            queriesToRun.Add("XmlSchemaCollections_XmlSchemas");
                            queriesToRun.Add("XmlSchemaCollections_DependentObjects");
                            queriesToRun.Add("XmlSchemaCollections_OwnedPermissions");
                            queriesToRun.Add("XmlSchemaCollections_Prest");
                            queriesToRun.Add("Programmability_DependantObjects");
                            queriesToRun.Add("XmlSchemaCollections_ExtendedProperties");
                            queriesToRun.Add("XmlSchemaCollections_Columns");
                            queriesToRun.Add("XmlSchemaCollections_IndexColumns");
                            queriesToRun.Add("XmlSchemaCollections_RepresentsTableIndex");
                            queriesToRun.Add("XmlSchemaCollections_SuperiorObjects");
                            continue;

                        case "[Triggers]":
                            // have to add triggers queries
                            queriesToRun.Add("Triggers_Documentation");
                            queriesToRun.Add("Triggers_LogicFlowLooq");
                            queriesToRun.Add("Triggers_Code");
                            continue;

                        // Type names with no case here add no queries, but their database still
                        // gets an entry at the end of the loop.
                        default:
                            continue;
                    }
                }
                // Added even when queriesToRun is empty, so every enumerated database appears as a
                // key. Add cannot collide because the map was cleared at the start and the outer
                // dictionary's keys are unique.
                this.myQueriesToExecute.Add(db, queriesToRun);
            }
        }
        #endregion               

        /// <summary>
        /// Filters queries by type passed in as parameter from the list of queries passed in as parameter and returns them in a new query list
        /// </summary>
        /// <param name="type">documented type to filter the queries for</param>
        /// <param name="originalList">list of queries to take the queries from</param>
        private static QueryList FilterQueriesForDatabase(DocumentedTypes type, QueryList originalList)
        {
            // Builds a new QueryList holding just the queries of one type, each taken by name from
            // originalList. Because temp is new on every call, names shared between types never
            // clash here. Programmability_DependantObjects, used by both Views and
            // XmlSchemaCollections, is one such name. The names in each case match those in
            // CalculateQueriesToExecuteFromProjectFile, so the filtered list and the per-database
            // name list agree.
            QueryList temp = new QueryList();
            // Both checks run before any lookup, so a missing source list or dictionary fails with
            // its own message instead of failing inside the switch.
            if (originalList == null) { throw new NullReferenceException("Original list of queries was a null reference"); }
            if (originalList.QueryDictionary == null) { throw new NullReferenceException("Dictionary of queries was a null reference on a queryies object"); }
            // Each case reads every listed name from originalList.QueryDictionary by key, so every
            // name listed for the requested type is expected to be present in originalList.
            switch (type)
            {
                case DocumentedTypes.DatabaseProperties:
                    temp.QueryDictionary.Add("dbProperties_Tables", originalList.QueryDictionary["dbProperties_Tables"]);
                    temp.QueryDictionary.Add("dbProperties_Surrogate", originalList.QueryDictionary["dbProperties_Surrogate"]);
                    temp.QueryDictionary.Add("dbProperties_Master", originalList.QueryDictionary["dbProperties_Master"]);
                    temp.QueryDictionary.Add("dbProperties_UserDefined", originalList.QueryDictionary["dbProperties_UserDefined"]);
                    temp.QueryDictionary.Add("dbProperties_DataTypes", originalList.QueryDictionary["dbProperties_DataTypes"]);
                    temp.QueryDictionary.Add("dbProperties_ForeignKeys", originalList.QueryDictionary["dbProperties_ForeignKeys"]);
                    temp.QueryDictionary.Add("dbProperties_Constraints", originalList.QueryDictionary["dbProperties_Constraints"]);
                    temp.QueryDictionary.Add("dbProperties_IdentityConstraints", originalList.QueryDictionary["dbProperties_IdentityConstraints"]);
                    temp.QueryDictionary.Add("dbProperties_AssemblyReferences", originalList.QueryDictionary["dbProperties_AssemblyReferences"]);
                    temp.QueryDictionary.Add("dbProperties_Programmability", originalList.QueryDictionary["dbProperties_Programmability"]);
                    break;

                case DocumentedTypes.Alerts:
                    temp.QueryDictionary.Add("AlertsInfo", originalList.QueryDictionary["AlertsInfo"]);
                    temp.QueryDictionary.Add("Alerts", originalList.QueryDictionary["Alerts"]);
                    break;

                case DocumentedTypes.BackupDevices:
                    temp.QueryDictionary.Add("BackupDevices_Documentation", originalList.QueryDictionary["BackupDevices_Documentation"]);
                    temp.QueryDictionary.Add("BackupDevices_FilePaths", originalList.QueryDictionary["BackupDevices_FilePaths"]);
                    temp.QueryDictionary.Add("BackupDevices_BackupHistoryInfo", originalList.QueryDictionary["BackupDevices_BackupHistoryInfo"]);
                    break;

                case DocumentedTypes.Credentials:
                    temp.QueryDictionary.Add("Credentials_Documentation", originalList.QueryDictionary["Credentials_Documentation"]);
                    break;

                case DocumentedTypes.Jobs:
                    temp.QueryDictionary.Add("Jobs_Documentation", originalList.QueryDictionary["Jobs_Documentation"]);
                    temp.QueryDictionary.Add("Jobs_Steps", originalList.QueryDictionary["Jobs_Steps"]);
                    temp.QueryDictionary.Add("Jobs_Schedules", originalList.QueryDictionary["Jobs_Schedules"]);
                    temp.QueryDictionary.Add("Jobs_GeneralHistory", originalList.QueryDictionary["Jobs_GeneralHistory"]);
                    break;

                case DocumentedTypes.LinkedServers:
                    temp.QueryDictionary.Add("LinkedServers_Documentation", originalList.QueryDictionary["LinkedServers_Documentation"]);
                    break;

                case DocumentedTypes.Logins:
                    temp.QueryDictionary.Add("Logins_Documentation", originalList.QueryDictionary["Logins_Documentation"]);
                    temp.QueryDictionary.Add("Logins_Permissions", originalList.QueryDictionary["Logins_Permissions"]);
                    temp.QueryDictionary.Add("Logins_ServerRoles", originalList.QueryDictionary["Logins_ServerRoles"]);
                    temp.QueryDictionary.Add("Logins_AssociatedCredentials", originalList.QueryDictionary["Logins_AssociatedCredentials"]);
                    temp.QueryDictionary.Add("Logins_EndPoints", originalList.QueryDictionary["Logins_EndPoints"]);
                    temp.QueryDictionary.Add("Logins_ServerRolesUsers", originalList.QueryDictionary["Logins_ServerRolesUsers"]);
                    break;

                case DocumentedTypes.Operators:
                    temp.QueryDictionary.Add("Operators_Documnetation", originalList.QueryDictionary["Operators_Documnetation"]);
                    break;

                case DocumentedTypes.ServerParameters:
                    temp.QueryDictionary.Add("ServerParameters_Documentation", originalList.QueryDictionary["ServerParameters_Documentation"]);
                    break;

                case DocumentedTypes.ServerProperties:
                    temp.QueryDictionary.Add("ServerProperties_Main", originalList.QueryDictionary["ServerProperties_Main"]);
                    temp.QueryDictionary.Add("ServerProperties_Monitoring", originalList.QueryDictionary["ServerProperties_Monitoring"]);
                    temp.QueryDictionary.Add("ServerProperties_Performance", originalList.QueryDictionary["ServerProperties_Performance"]);
                    temp.QueryDictionary.Add("ServerProperties_Processors", originalList.QueryDictionary["ServerProperties_Processors"]);
                    temp.QueryDictionary.Add("ServerProperties_Startup", originalList.QueryDictionary["ServerProperties_Startup"]);
                    temp.QueryDictionary.Add("ServerProperties_Linked", originalList.QueryDictionary["ServerProperties_Linked"]);
                    temp.QueryDictionary.Add("ServerProperties_AdvanceProperties", originalList.QueryDictionary["ServerProperties_AdvanceProperties"]);
                    temp.QueryDictionary.Add("ServerProperties_Connections", originalList.QueryDictionary["ServerProperties_Connections"]);
                    temp.QueryDictionary.Add("ServerProperties_Security", originalList.QueryDictionary["ServerProperties_Security"]);
                    temp.QueryDictionary.Add("ServerProperties_SecurityServerRoles", originalList.QueryDictionary["ServerProperties_SecurityServerRoles"]);
                    temp.QueryDictionary.Add("ServerProperties_EndpointsProperties", originalList.QueryDictionary["ServerProperties_EndpointsProperties"]);
                    temp.QueryDictionary.Add("ServerProperties_Databases", originalList.QueryDictionary["ServerProperties_Databases"]);
                    break;

                case DocumentedTypes.ServerRoles:
                    temp.QueryDictionary.Add("ServerRoles_Documentation", originalList.QueryDictionary["ServerRoles_Documentation"]);
                    temp.QueryDictionary.Add("ServerRoles_Permissions", originalList.QueryDictionary["ServerRoles_Permissions"]);
                    temp.QueryDictionary.Add("ServerRoles_Members", originalList.QueryDictionary["ServerRoles_Members"]);
                    temp.QueryDictionary.Add("srl_Count_1", originalList.QueryDictionary["srl_Count_1"]);
                    break;

                case DocumentedTypes.ServerTriggers:
                    temp.QueryDictionary.Add("ServerTriggers_Main", originalList.QueryDictionary["ServerTriggers_Main"]);
                    temp.QueryDictionary.Add("ServerTriggers_Code", originalList.QueryDictionary["ServerTriggers_Code"]);
                    break;

                case DocumentedTypes.Assemblies:
                    temp.QueryDictionary.Add("Assemblies_Documentation", originalList.QueryDictionary["Assemblies_Documentation"]);
                    temp.QueryDictionary.Add("Assemblies_Properties", originalList.QueryDictionary["Assemblies_Properties"]);
                    temp.QueryDictionary.Add("Assemblies_DependantObjects", originalList.QueryDictionary["Assemblies_DependantObjects"]);
                    temp.QueryDictionary.Add("Assemblies_Permissions", originalList.QueryDictionary["Assemblies_Permissions"]);
                    temp.QueryDictionary.Add("Assemblies_FilesFromClr", originalList.QueryDictionary["Assemblies_FilesFromClr"]);
                    temp.QueryDictionary.Add("Assemblies_FilesFromComputer", originalList.QueryDictionary["Assemblies_FilesFromComputer"]);
                    temp.QueryDictionary.Add("Assemblies_LocalFilesLooq", originalList.QueryDictionary["Assemblies_LocalFilesLooq"]);
                    temp.QueryDictionary.Add("Assemblies_BinaryData", originalList.QueryDictionary["Assemblies_BinaryData"]);
                    break;

                case DocumentedTypes.AsymmetricKeys:
                    temp.QueryDictionary.Add("AsymmetricKeys_Documentation", originalList.QueryDictionary["AsymmetricKeys_Documentation"]);
                    temp.QueryDictionary.Add("AsymmetricKeys_DependentObjects", originalList.QueryDictionary["AsymmetricKeys_DependentObjects"]);
                    break;

                case DocumentedTypes.Certificates:
                    temp.QueryDictionary.Add("Certificates_Documentation", originalList.QueryDictionary["Certificates_Documentation"]);
                    temp.QueryDictionary.Add("Certificates_DigitalSigns", originalList.QueryDictionary["Certificates_DigitalSigns"]);
                    break;

                case DocumentedTypes.Contracts:
                    temp.QueryDictionary.Add("Contracts_Documentation", originalList.QueryDictionary["Contracts_Documentation"]);
                    temp.QueryDictionary.Add("Contracts_DependantObjects", originalList.QueryDictionary["Contracts_DependantObjects"]);
                    temp.QueryDictionary.Add("Contracts_Messages", originalList.QueryDictionary["Contracts_Messages"]);
                    break;

                case DocumentedTypes.DDLTriggers:
                    temp.QueryDictionary.Add("DDLTriggers_Main", originalList.QueryDictionary["DDLTriggers_Main"]);
                    temp.QueryDictionary.Add("DDLTriggers_Code", originalList.QueryDictionary["DDLTriggers_Code"]);
                    temp.QueryDictionary.Add("DDLTriggers_Scripts", originalList.QueryDictionary["DDLTriggers_Scripts"]);
                    temp.QueryDictionary.Add("DDLTriggers_References", originalList.QueryDictionary["DDLTriggers_References"]);
                    temp.QueryDictionary.Add("ReferencedBy", originalList.QueryDictionary["ReferencedBy"]);
                    break;

                // One enum value covers the three user-defined type groups, mirroring the shared
                // branch and the datatypesAdded flag in CalculateQueriesToExecuteFromProjectFile.
                case DocumentedTypes.Datatypes:
                    temp.QueryDictionary.Add("AbstractDatabaseObjects", originalList.QueryDictionary["AbstractDatabaseObjects"]);
                    temp.QueryDictionary.Add("AbstractDatabaseObjectsCode", originalList.QueryDictionary["AbstractDatabaseObjectsCode"]);
                    temp.QueryDictionary.Add("ExtendedProperties", originalList.QueryDictionary["ExtendedProperties"]);
                    temp.QueryDictionary.Add("OwnedPermissions", originalList.QueryDictionary["OwnedPermissions"]);
                    temp.QueryDictionary.Add("DependantObjects", originalList.QueryDictionary["DependantObjects"]);
                    temp.QueryDictionary.Add("AllColumns", originalList.QueryDictionary["AllColumns"]);
                    temp.QueryDictionary.Add("AllColumnsCode", originalList.QueryDictionary["AllColumnsCode"]);
                    break;

                case DocumentedTypes.Defaults:
                    temp.QueryDictionary.Add("Defaults_Documentation", originalList.QueryDictionary["Defaults_Documentation"]);
                    temp.QueryDictionary.Add("Defaults_Definition", originalList.QueryDictionary["Defaults_Definition"]);
                    temp.QueryDictionary.Add("Defaults_DependentObjects", originalList.QueryDictionary["Defaults_DependentObjects"]);
                    temp.QueryDictionary.Add("Defaults_References", originalList.QueryDictionary["Defaults_References"]);
                    break;

                case DocumentedTypes.EventNotifications:
                    temp.QueryDictionary.Add("EventNotifications_Documentation", originalList.QueryDictionary["EventNotifications_Documentation"]);
                    temp.QueryDictionary.Add("EventNotifications_DDLEvents", originalList.QueryDictionary["EventNotifications_DDLEvents"]);
                    break;

                case DocumentedTypes.FullTextCatalogs:
                    temp.QueryDictionary.Add("FullTextCatalogs_DocumentationAndGeneral", originalList.QueryDictionary["FullTextCatalogs_DocumentationAndGeneral"]);
                    temp.QueryDictionary.Add("FullTextCatalogs_PopulationSchedules", originalList.QueryDictionary["FullTextCatalogs_PopulationSchedules"]);
                    temp.QueryDictionary.Add("FullTextCatalogs_AssosicatedTables", originalList.QueryDictionary["FullTextCatalogs_AssosicatedTables"]);
                    temp.QueryDictionary.Add("FullTextCatalogs_Indexes", originalList.QueryDictionary["FullTextCatalogs_Indexes"]);
                    temp.QueryDictionary.Add("FullTextCatalogs_DependentObjects", originalList.QueryDictionary["FullTextCatalogs_DependentObjects"]);
                    temp.QueryDictionary.Add("FullTextCatalogs_Permissions", originalList.QueryDictionary["FullTextCatalogs_Permissions"]);
                    break;

                case DocumentedTypes.FullTextStopLists:
                    temp.QueryDictionary.Add("FullTextStopLists_Documentation", originalList.QueryDictionary["FullTextStopLists_Documentation"]);
                    temp.QueryDictionary.Add("FullTextStopLists_Associations", originalList.QueryDictionary["FullTextStopLists_Associations"]);
                    temp.QueryDictionary.Add("FullTextStopLists_Words", originalList.QueryDictionary["FullTextStopLists_Words"]);
                    break;

                // Functions, like Datatypes, Roles and Users, is a single enum value standing for
                // several bracketed type names. Its six queries match the shared branch covered by
                // functionsAdded.
                case DocumentedTypes.Functions:
                    temp.QueryDictionary.Add("Functions_Documentation", originalList.QueryDictionary["Functions_Documentation"]);
                    temp.QueryDictionary.Add("Functions_LogicFlowLooq", originalList.QueryDictionary["Functions_LogicFlowLooq"]);
                    temp.QueryDictionary.Add("Functions_DefinitionLooq", originalList.QueryDictionary["Functions_DefinitionLooq"]);
                    temp.QueryDictionary.Add("Functions_Code", originalList.QueryDictionary["Functions_Code"]);
                    temp.QueryDictionary.Add("Functions_DependentObjects", originalList.QueryDictionary["Functions_DependentObjects"]);
                    temp.QueryDictionary.Add("Functions_Parameters", originalList.QueryDictionary["Functions_Parameters"]);
                    break;

                case DocumentedTypes.MessageTypes:
                    temp.QueryDictionary.Add("MessageTypes_Documentation", originalList.QueryDictionary["MessageTypes_Documentation"]);
                    temp.QueryDictionary.Add("MessageTypes_DependentObjects", originalList.QueryDictionary["MessageTypes_DependentObjects"]);
                    temp.QueryDictionary.Add("MessageTypes_Languages", originalList.QueryDictionary["MessageTypes_Languages"]);
                    break;

                case DocumentedTypes.PartitionFunctions:
                    temp.QueryDictionary.Add("PartitionFunctions_Documentation", originalList.QueryDictionary["PartitionFunctions_Documentation"]);
                    temp.QueryDictionary.Add("PartitionFunctions_Range", originalList.QueryDictionary["PartitionFunctions_Range"]);
                    temp.QueryDictionary.Add("PartitionFunctions_FileGroupMapping", originalList.QueryDictionary["PartitionFunctions_FileGroupMapping"]);
                    temp.QueryDictionary.Add("PartitionFunctions_DependentObjects", originalList.QueryDictionary["PartitionFunctions_DependentObjects"]);
                    temp.QueryDictionary.Add("PartitionFunctions_PartitionColumns", originalList.QueryDictionary["PartitionFunctions_PartitionColumns"]);
                    break;

                case DocumentedTypes.PartitionSchemes:
                    temp.QueryDictionary.Add("PartitionSchemes_Documentation", originalList.QueryDictionary["PartitionSchemes_Documentation"]);
                    temp.QueryDictionary.Add("PartitionSchemes_MovingData", originalList.QueryDictionary["PartitionSchemes_MovingData"]);
                    temp.QueryDictionary.Add("PartitionSchemes_Filegroups", originalList.QueryDictionary["PartitionSchemes_Filegroups"]);
                    temp.QueryDictionary.Add("PartitionSchemes_DependentObjects", originalList.QueryDictionary["PartitionSchemes_DependentObjects"]);
                    break;

                case DocumentedTypes.Queues:
                    temp.QueryDictionary.Add("Queues_Documentation", originalList.QueryDictionary["Queues_Documentation"]);
                    temp.QueryDictionary.Add("Queues_DependentObjects", originalList.QueryDictionary["Queues_DependentObjects"]);
                    temp.QueryDictionary.Add("Queues_Permissions", originalList.QueryDictionary["Queues_Permissions"]);
                    break;

                case DocumentedTypes.RemoteServiceBindings:
                    temp.QueryDictionary.Add("RemoteServiceBindings_Documentation", originalList.QueryDictionary["RemoteServiceBindings_Documentation"]);
                    temp.QueryDictionary.Add("RemoteServiceBindings_DependentObjects", originalList.QueryDictionary["RemoteServiceBindings_DependentObjects"]);
                    break;

                case DocumentedTypes.Roles:
                    temp.QueryDictionary.Add("Roles_Documentation", originalList.QueryDictionary["Roles_Documentation"]);
                    temp.QueryDictionary.Add("Roles_ServiceContracts", originalList.QueryDictionary["Roles_ServiceContracts"]);
                    temp.QueryDictionary.Add("Roles_Prest", originalList.QueryDictionary["Roles_Prest"]);
                    temp.QueryDictionary.Add("Roles_Owns", originalList.QueryDictionary["Roles_Owns"]);
                    temp.QueryDictionary.Add("Roles_ExtendedProperties", originalList.QueryDictionary["Roles_ExtendedProperties"]);
                    break;

                case DocumentedTypes.Routes:
                    temp.QueryDictionary.Add("Routes_Documentation", originalList.QueryDictionary["Routes_Documentation"]);
                    temp.QueryDictionary.Add("Routes_DependentObjects", originalList.QueryDictionary["Routes_DependentObjects"]);
                    break;

                case DocumentedTypes.Rules:
                    temp.QueryDictionary.Add("Rules_Documentation", originalList.QueryDictionary["Rules_Documentation"]);
                    temp.QueryDictionary.Add("Rules_Definition", originalList.QueryDictionary["Rules_Definition"]);
                    temp.QueryDictionary.Add("Rules_Parameters", originalList.QueryDictionary["Rules_Parameters"]);
                    temp.QueryDictionary.Add("Rules_References", originalList.QueryDictionary["Rules_References"]);
                    temp.QueryDictionary.Add("Rules_DependentObjects", originalList.QueryDictionary["Rules_DependentObjects"]);
                    break;

                case DocumentedTypes.Schemas:
                    temp.QueryDictionary.Add("Schemas_Main", originalList.QueryDictionary["Schemas_Main"]);
                    temp.QueryDictionary.Add("Schemas_Description", originalList.QueryDictionary["Schemas_Description"]);
                    temp.QueryDictionary.Add("Schemas_DependentObjects", originalList.QueryDictionary["Schemas_DependentObjects"]);
                    break;

                case DocumentedTypes.Services:
                    temp.QueryDictionary.Add("Services_Documentation", originalList.QueryDictionary["Services_Documentation"]);
                    temp.QueryDictionary.Add("Services_ObjectReferences", originalList.QueryDictionary["Services_ObjectReferences"]);
                    temp.QueryDictionary.Add("Services_Contracts", originalList.QueryDictionary["Services_Contracts"]);
                    temp.QueryDictionary.Add("GetServicePermissions", originalList.QueryDictionary["GetServicePermissions"]);
                    break;

                case DocumentedTypes.Procedures:
                    temp.QueryDictionary.Add("Procedures_Documnetation", originalList.QueryDictionary["Procedures_Documnetation"]);
                    temp.QueryDictionary.Add("Procedures_LogicFlowLooq", originalList.QueryDictionary["Procedures_LogicFlowLooq"]);
                    temp.QueryDictionary.Add("Procedures_DefinitionLooq", originalList.QueryDictionary["Procedures_DefinitionLooq"]);
                    temp.QueryDictionary.Add("Procedures_Code", originalList.QueryDictionary["Procedures_Code"]);
                    temp.QueryDictionary.Add("Procedures_DependantObjects", originalList.QueryDictionary["Procedures_DependantObjects"]);
                    break;

                case DocumentedTypes.SymmetricKeys:
                    temp.QueryDictionary.Add("SymmetricKey_Documentation", originalList.QueryDictionary["SymmetricKey_Documentation"]);
                    temp.QueryDictionary.Add("SymmetricKey_DependentObject", originalList.QueryDictionary["SymmetricKey_DependentObject"]);
                    break;

                case DocumentedTypes.Synonyms:
                    temp.QueryDictionary.Add("Synonyms_Documentation", originalList.QueryDictionary["Synonyms_Documentation"]);
                    temp.QueryDictionary.Add("Synonyms_DependentObjects", originalList.QueryDictionary["Synonyms_DependentObjects"]);
                    temp.QueryDictionary.Add("GetSynonymPermissions", originalList.QueryDictionary["GetSynonymPermissions"]);
                    break;

                case DocumentedTypes.Tables:
                    temp.QueryDictionary.Add("Tables_Documentation", originalList.QueryDictionary["Tables_Documentation"]);
                    temp.QueryDictionary.Add("Tables_OutDependency", originalList.QueryDictionary["Tables_OutDependency"]);
                    temp.QueryDictionary.Add("Tables_InDependency", originalList.QueryDictionary["Tables_InDependency"]);
                    temp.QueryDictionary.Add("Tables_Columns", originalList.QueryDictionary["Tables_Columns"]);
                    temp.QueryDictionary.Add("Tables_Code", originalList.QueryDictionary["Tables_Code"]);
                    temp.QueryDictionary.Add("Tables_Indexes", originalList.QueryDictionary["Tables_Indexes"]);
                    temp.QueryDictionary.Add("Tables_PrimaryKey", originalList.QueryDictionary["Tables_PrimaryKey"]);
                    temp.QueryDictionary.Add("Tables_UniqueKey", originalList.QueryDictionary["Tables_UniqueKey"]);
                    temp.QueryDictionary.Add("Tables_ForeignKeyOutgoing", originalList.QueryDictionary["Tables_ForeignKeyOutgoing"]);
                    temp.QueryDictionary.Add("Tables_ForeignKeyIncoming", originalList.QueryDictionary["Tables_ForeignKeyIncoming"]);
                    temp.QueryDictionary.Add("Tables_Tigger", originalList.QueryDictionary["Tables_Tigger"]);
                    temp.QueryDictionary.Add("Tables_CheckConstraints", originalList.QueryDictionary["Tables_CheckConstraints"]);
                    temp.QueryDictionary.Add("Tables_Defaults", originalList.QueryDictionary["Tables_Defaults"]);
                    temp.QueryDictionary.Add("Tables_DMLAll", originalList.QueryDictionary["Tables_DMLAll"]);
                    temp.QueryDictionary.Add("Tables_DMLUpdate", originalList.QueryDictionary["Tables_DMLUpdate"]);
                    temp.QueryDictionary.Add("Tables_DMLInsert", originalList.QueryDictionary["Tables_DMLInsert"]);
                    temp.QueryDictionary.Add("Tables_DMLDelete", originalList.QueryDictionary["Tables_DMLDelete"]);
                    temp.QueryDictionary.Add("Tables_DMLSelect", originalList.QueryDictionary["Tables_DMLSelect"]);
                    temp.QueryDictionary.Add("Tables_Statistics", originalList.QueryDictionary["Tables_Statistics"]);
                    temp.QueryDictionary.Add("Tables_UsedByQueries", originalList.QueryDictionary["Tables_UsedByQueries"]);
                    temp.QueryDictionary.Add("Tables_UsedByJobs", originalList.QueryDictionary["Tables_UsedByJobs"]);
                    temp.QueryDictionary.Add("Tables_UsedByStoredProcedures", originalList.QueryDictionary["Tables_UsedByStoredProcedures"]);
                    temp.QueryDictionary.Add("Tables_UsedByUserDefinedFunctions", originalList.QueryDictionary["Tables_UsedByUserDefinedFunctions"]);
                    temp.QueryDictionary.Add("Tables_TableThroughChains", originalList.QueryDictionary["Tables_TableThroughChains"]);
                    break;

                case DocumentedTypes.Users:
                    temp.QueryDictionary.Add("Users_Documentation", originalList.QueryDictionary["Users_Documentation"]);
                    temp.QueryDictionary.Add("Users_OwenedSchemas", originalList.QueryDictionary["Users_OwenedSchemas"]);
                    temp.QueryDictionary.Add("Users_OwnedObjects", originalList.QueryDictionary["Users_OwnedObjects"]);
                    temp.QueryDictionary.Add("Users_OwnedRoles", originalList.QueryDictionary["Users_OwnedRoles"]);
                    temp.QueryDictionary.Add("Users_Permissions", originalList.QueryDictionary["Users_Permissions"]);
                    temp.QueryDictionary.Add("Users_DependentObjects", originalList.QueryDictionary["Users_DependentObjects"]);
                    break;

                case DocumentedTypes.Views:
                    temp.QueryDictionary.Add("Views_Documentation", originalList.QueryDictionary["Views_Documentation"]);
                    temp.QueryDictionary.Add("Views_LogicFlowLooq", originalList.QueryDictionary["Views_LogicFlowLooq"]);
                    temp.QueryDictionary.Add("Views_Definition", originalList.QueryDictionary["Views_Definition"]);
                    temp.QueryDictionary.Add("Views_Code", originalList.QueryDictionary["Views_Code"]);
                    temp.QueryDictionary.Add("Views_InDependency", originalList.QueryDictionary["Views_InDependency"]);
                    temp.QueryDictionary.Add("Views_OutDependency", originalList.QueryDictionary["Views_OutDependency"]);
                    temp.QueryDictionary.Add("Views_Columns", originalList.QueryDictionary["Views_Columns"]);
                    temp.QueryDictionary.Add("Views_AllColumns", originalList.QueryDictionary["Views_AllColumns"]);
                    temp.QueryDictionary.Add("Views_AllColumnsCode", originalList.QueryDictionary["Views_AllColumnsCode"]);
                    temp.QueryDictionary.Add("Programmability_ExtendedProperties", originalList.QueryDictionary["Programmability_ExtendedProperties"]);
                    temp.QueryDictionary.Add("Programmability_OwnedPermissions", originalList.QueryDictionary["Programmability_OwnedPermissions"]);
                    temp.QueryDictionary.Add("Programmability_DependantObjects", originalList.QueryDictionary["Programmability_DependantObjects"]);
                    temp.QueryDictionary.Add("Views_Indexes", originalList.QueryDictionary["Views_Indexes"]);
                    break;

                // Programmability_DependantObjects appears here and under Views; each call fills
                // its own temp, so the key is added only once per returned list.
                case DocumentedTypes.XmlSchemaCollections:
                    temp.QueryDictionary.Add("XmlSchemaCollections_Documentation", originalList.QueryDictionary["XmlSchemaCollections_Documentation"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_XmlSchemas", originalList.QueryDictionary["XmlSchemaCollections_XmlSchemas"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_DependentObjects", originalList.QueryDictionary["XmlSchemaCollections_DependentObjects"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_OwnedPermissions", originalList.QueryDictionary["XmlSchemaCollections_OwnedPermissions"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_Prest", originalList.QueryDictionary["XmlSchemaCollections_Prest"]);
                    temp.QueryDictionary.Add("Programmability_DependantObjects", originalList.QueryDictionary["Programmability_DependantObjects"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_ExtendedProperties", originalList.QueryDictionary["XmlSchemaCollections_ExtendedProperties"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_Columns", originalList.QueryDictionary["XmlSchemaCollections_Columns"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_IndexColumns", originalList.QueryDictionary["XmlSchemaCollections_IndexColumns"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_RepresentsTableIndex", originalList.QueryDictionary["XmlSchemaCollections_RepresentsTableIndex"]);
                    temp.QueryDictionary.Add("XmlSchemaCollections_SuperiorObjects", originalList.QueryDictionary["XmlSchemaCollections_SuperiorObjects"]);
                    break;

                case DocumentedTypes.Triggers:
                    temp.QueryDictionary.Add("Triggers_Documentation", originalList.QueryDictionary["Triggers_Documentation"]);
                    temp.QueryDictionary.Add("Triggers_LogicFlowLooq", originalList.QueryDictionary["Triggers_LogicFlowLooq"]);
                    temp.QueryDictionary.Add("Triggers_Code", originalList.QueryDictionary["Triggers_Code"]);
                    break;
                // Values without a case leave temp empty, so a caller would then receive an empty
                // list rather than null.
                default:
                    break;
            }
            return temp;
        }

        /// <summary>
        /// Checks if dictionary of database name as key and value is another dictionary where key is documentedtype of names and where value is a list of string
        /// contains at least one type name of the documented type for the database 
        /// </summary>
        /// <param name="database">database name to check</param>
        /// <param name="type">documented type to check</param>
        /// <returns>true if the database was found and holds at least one of the type names</returns>
        private bool DictionaryContainsType(string database, DocumentedTypes type)
        {
            // Repeats the Unknown check from GetQueries, so the method also rejects it when used
            // on its own. The null check covers a dictionary replaced by LoadProjectConsole.
            if (type == DocumentedTypes.Unknown) { throw new ArgumentException("Type could not be undefined when checking if contains objects"); }
            if (this.mySelectedObjects == null) { throw new NullReferenceException("Instance of dictionary of Strings and Lists of Strings was null when checking if contains database object"); }
            // A database with no entry at all returns false before any type-name mapping is done.
            if (!this.mySelectedObjects.ContainsKey(database)) { return false; }
            // Values outside the enum make GetStringTypesForDocumentedTypes throw
            // ArgumentOutOfRangeException, which is not caught here and reaches the caller.
            var acceptedTypeNames = GetStringTypesForDocumentedTypes(type);
            // True when any one mapped name is a type key of the database; the id lists are not
            // read. Example: for DocumentedTypes.Roles with keys {"[Application Roles]"}, the test
            // on "[Roles]" fails. The test on "[Application Roles]" succeeds, and Any stops there.
            return acceptedTypeNames != null && acceptedTypeNames.Any(stype => this.mySelectedObjects[database].ContainsKey(stype));
        }

        /// <summary>
        /// maps the passed in documented type to the type names used as keys in the dictionary of selected objects
        /// </summary>
        /// <param name="type">Documented type to use for checking</param>
        /// <returns>string values to use</returns>
        private static IEnumerable<string> GetStringTypesForDocumentedTypes(DocumentedTypes type)
        {
            // Maps each enum value to the bracketed names used as type keys. Most values map to
            // one name; Datatypes, Functions, Roles and Users map to several. These are the same
            // groups that share a branch in CalculateQueriesToExecuteFromProjectFile. A new array
            // is returned on each call.
            switch (type)
            {
                case DocumentedTypes.DatabaseProperties:
                    return (new[] { "[Database Properties]" });
                case DocumentedTypes.Alerts:
                    return (new[] { "[Alerts]" });
                case DocumentedTypes.BackupDevices:
                    return (new[] { "[Backup Devices]" });
                case DocumentedTypes.Credentials:
                    return (new[] { "[Credentials]" });
                case DocumentedTypes.Jobs:
                    return (new[] { "[Jobs]" });
                case DocumentedTypes.LinkedServers:
                    return (new[] { "[Linked Servers]" });
                case DocumentedTypes.Logins:
                    return (new[] { "[Logins]" });
                case DocumentedTypes.Operators:
                    return (new[] { "[Operators]" });
                case DocumentedTypes.ServerParameters:
                    return (new[] { "[Server Parameters]" });
                case DocumentedTypes.ServerProperties:
                    return (new[] { "[Server Properties]" });
                case DocumentedTypes.ServerRoles:
                    return (new[] { "[Server Roles]" });
                case DocumentedTypes.ServerTriggers:
                    return (new[] { "[Server Triggers]" });
                case DocumentedTypes.Assemblies:
                    return (new[] { "[Assemblies]" });
                case DocumentedTypes.AsymmetricKeys:
                    return (new[] { "[Asymmetric Keys]" });
                case DocumentedTypes.Certificates:
                    return (new[] { "[Certificates]" });
                case DocumentedTypes.Contracts:
                    return (new[] { "[Contracts]" });
                case DocumentedTypes.DDLTriggers:
                    return (new[] { "[DDL Triggers]" });
                case DocumentedTypes.Datatypes:
                    // Any of the three data type groups counts as the Datatypes type.
                    return (new[] { "[User-defined Data Types]", "[User-defined System Data Types]", "[User-defined Table Types]" });
                case DocumentedTypes.Defaults:
                    return (new[] { "[Defaults]" });
                case DocumentedTypes.EventNotifications:
                    return (new[] { "[Event Notifications]" });
                case DocumentedTypes.FullTextCatalogs:
                    return (new[] { "[FullText Catalogs]" });
                case DocumentedTypes.FullTextStopLists:
                    return (new[] { "[FullText Stoplists]" });
                case DocumentedTypes.Functions:
                    // Six function variants; the trailing comma in the array initializer is legal
                    // and adds no element.
                    return (new[] { "[Functions]", "[Inline Functions]", "[Scalar Functions]", "[Table-Valued Functions]", "[Table Functions]", "[Aggregate Functions]", });
                case DocumentedTypes.MessageTypes:
                    return (new[] { "[Message Types]" });
                case DocumentedTypes.PartitionFunctions:
                    return (new[] { "[Partition Functions]" });
                case DocumentedTypes.PartitionSchemes:
                    return (new[] { "[Partition Schemes]" });
                case DocumentedTypes.Queues:
                    return (new[] { "[Queues]" });
                case DocumentedTypes.RemoteServiceBindings:
                    return (new[] { "[Remote Service Bindings]" });
                case DocumentedTypes.Roles:
                    // Both role kinds count as DocumentedTypes.Roles, matching the shared Roles_
                    // branch.
                    return (new[] { "[Roles]", "[Application Roles]" });
                case DocumentedTypes.Routes:
                    return (new[] { "[Routes]" });
                case DocumentedTypes.Rules:
                    return (new[] { "[Rules]" });
                case DocumentedTypes.Schemas:
                    return (new[] { "[Schemas]" });
                case DocumentedTypes.Services:
                    return (new[] { "[Services]" });
                case DocumentedTypes.Procedures:
                    return (new[] { "[Procedures]" });
                case DocumentedTypes.SymmetricKeys:
                    return (new[] { "[Symmetric Keys]" });
                case DocumentedTypes.Synonyms:
                    return (new[] { "[Synonyms]" });
                case DocumentedTypes.Tables:
                    return (new[] { "[Tables]" });
                case DocumentedTypes.Users:
                    // Five user names, including the login-based variants, all count as
                    // DocumentedTypes.Users.
                    return (new[] { "[Users]", "[Users without Login]", "[Users with Login]", "[Windows Users]", "[SQL Users]" });
                case DocumentedTypes.Views:
                    return (new[] { "[Views]" });
                case DocumentedTypes.XmlSchemaCollections:
                    return (new[] { "[Xml Schema Collections]" });
                case DocumentedTypes.Triggers:
                    return (new[] { "[Triggers]" });
                // Values that match no case, for example an integer cast to DocumentedTypes, throw
                // here.
                default:
                    throw new ArgumentOutOfRangeException("Provided type was not part of enum");
                // Unknown has its own case, so it returns null rather than throwing. A case label
                // after default is legal in C# and is matched by value regardless of position.
                case DocumentedTypes.Unknown:
                    return null;
            }
        }

        #region DEBUG

        /// <summary>
        /// Refreshes the selection from the root and checks if any database has selected types
        /// </summary>
        /// <returns>true if at least one database has a selected type</returns>
        public bool HasObjects()
        {
            // Refreshes from Root before testing, which clears and refills both dictionaries.
            // Calling it with Root set therefore discards any selection loaded by
            // LoadProjectConsole. If Root is null the refresh returns early, and the existing
            // selection is tested unchanged.
            this.ProcessDocumentRequested(this.Root);
            // A database counts only when it has at least one type key; an empty inner dictionary
            // does not, and an empty outer dictionary gives false. Object id lists are not
            // inspected, so a type key with an empty list still counts.
            return this.mySelectedObjects.Any((a) => a.Value.Count() > 0);
        }

        /// <summary>
        /// Checks if any database has selected types without refreshing the selection
        /// </summary>
        /// <returns>true if at least one database has a selected type</returns>
        public bool HasObjectsNoSave()
        {
            // Same test without the refresh. It reports on whatever the last refresh or
            // LoadProjectConsole left, such as a selection loaded from a file while no Root is
            // set.
            return this.mySelectedObjects.Any((a) => a.Value.Count() > 0);
        }

        #endregion

        /// <summary>
        /// Writes the current tree selection to an XML project file; the refresh at the start makes
        /// the file reflect Root at save time. The layout is a Project element named after the
        /// server, then a ProjectOptions element with three switch attributes. One Database element
        /// per database follows, with Type children holding ObjectId elements. Any exception, such
        /// as an unwritable path, is shown in a message box and not rethrown, so callers get no
        /// failure signal.
        /// </summary>
        public void SaveProject(string fileName)
        {
            try
            {
                this.ProcessDocumentRequested(this.Root);
                // Read after the refresh. With Root null the refresh does nothing and this
                // dereference throws, which the catch turns into the error message box.
                XAttribute servernameAttribute = new XAttribute("Name", this.Root.ServerName);
                XElement elem = new XElement("Project", servernameAttribute);
                // The three option values are taken from TestSwiches.DocumenterSwitches at the
                // moment of saving.
                XAttribute dependsAttribute = new XAttribute("DocumentDependsOn", TestSwiches.DocumenterSwitches.DocumentDependencies); ;
                XAttribute sqlAttribute = new XAttribute("DocumentSql", TestSwiches.DocumenterSwitches.DocumentSql);
                XAttribute statsAttribute = new XAttribute("DocumentStatistics", TestSwiches.DocumenterSwitches.DocumentStatistics);
                // All three switches become attributes of one ProjectOptions element, placed
                // before any Database element.
                XElement optionsElement = new XElement("ProjectOptions", new[] { dependsAttribute, sqlAttribute, statsAttribute });
                elem.Add(optionsElement);
                // Iterates the dictionary just refreshed by ProcessDocumentRequested, so databases
                // and types are written in that dictionary's enumeration order.
                foreach (var database in this.mySelectedObjects)
                {
                    XElement databaseElement = new XElement("Database",
                                                            new XAttribute("Name", database.Key));
                    foreach (var type in database.Value)
                    {
                        XElement typeElement = new XElement("Type", new XAttribute("Name", type.Key));
                        // A type with a null id list still gets an empty Type element, so the type
                        // key itself is kept in the file.
                        if (type.Value != null)
                        {
                            foreach (string id in type.Value)
                            {
                                // Each id becomes the text of its own ObjectId element. Example:
                                // "[Tables]" with ids ["5","9"] produces a Type element named
                                // "[Tables]" with two ObjectId children, 5 and 9.
                                XElement currentElement = new XElement("ObjectId",
                                                                       id); ; ;
                                typeElement.Add(currentElement);
                            }
                        }

                        databaseElement.Add(typeElement);
                    }
                    elem.Add(databaseElement);
                }

                // Nothing is written until the whole tree is built in memory, so an exception
                // earlier leaves any existing file untouched. XElement.Save overwrites an existing
                // file at fileName.
                elem.Save(fileName);
            }
            catch (Exception e)
            {
                // Errors are reported only through the UI; the method returns normally either way.
                MessageBox.Show(e.Message, "Error Saving Project file", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

        }

        /// <summary>
        /// Reads a project file and returns the parsed result without storing it. Unlike
        /// LoadProjectConsole it leaves mySelectedObjects unchanged, so the caller must apply
        /// SelectedObjectsTreeData itself. It returns null, after showing a message box, if the
        /// file is missing, too large or malformed, or if parsing throws.
        /// </summary>
        public ProjectEventArgs LoadProject(string fileName)
        {
            try
            {
                FileInfo info = new FileInfo(fileName);
                // 5242880 bytes is 5 × 1024 × 1024, the 5mb named in the message. FileInfo.Length
                // throws FileNotFoundException for a missing file, which the same catch reports.
                if (info.Length > 5242880) { throw new Exception("Project file was larger than Maximum Size of 5mb"); }
                Project.Project project = new Project.Project();

                // XElement.Load reads the whole file into memory; malformed XML throws
                // XmlException and lands in the catch.
                XElement elem = XElement.Load(fileName);
                ProjectEventArgs projectArgs = project.Parse(elem);
                return projectArgs;
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Error Loading Project file", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            // Reached only after the catch; a null result means the load failed and the user has
            // already seen the error.
            return null;
        }

        /// <summary>
        /// Takes type first and database second, the reverse of GetObjectIdCount. When both keys
        /// exist it returns the stored id list itself, so changes the caller makes to it alter the
        /// shared selection. Otherwise it returns a new empty list that is not stored. A null db
        /// throws ArgumentNullException from ContainsKey.
        /// </summary>
        public List<string> GetSelectedObjectIds(string type, string db)
        {
            if (this.mySelectedObjects.ContainsKey(db))
            {
                Dictionary<string, List<string>> subdic = this.mySelectedObjects[db];
                if (subdic != null && subdic.ContainsKey(type))
                {
                    // A type key with a null list yields a fresh empty list, so the method never
                    // returns null.
                    return subdic[type] ?? new List<string>();
                }
            }
            return new List<string>();
        }

        /// <summary>
        /// Counts how many of the bracketed names mapped from documentedType are type keys of db
        /// whose id list contains id. Example: for Functions, with "[Scalar Functions]" → ["17"]
        /// and "[Inline Functions]" → ["17","18"], id "17" gives 2, "18" gives 1 and "3" gives 0. A
        /// missing database or Unknown gives 0.
        /// </summary>
        public int GetObjectIdCount(string db, DocumentedTypes documentedType, string id)
        {
            if (this.mySelectedObjects.ContainsKey(db))
            {
                // Called outside the try, so a value not in the enum throws
                // ArgumentOutOfRangeException to the caller rather than being logged. Unknown maps
                // to null and takes the else branch.
                IEnumerable<string> types = ObjectSelectorStorage.GetStringTypesForDocumentedTypes(documentedType);
                Dictionary<string, List<string>> subdic = this.mySelectedObjects[db];
                if (subdic != null && types != null)
                {
                    try
                    {
                        // Inner-joins the database's type entries with the mapped names on key
                        // equality. It keeps pairs whose id list is non-null and contains id, then
                        // counts them. Type keys outside the mapping, and mapped names with no
                        // entry, drop out of the join.
                        return subdic.Join(types, (a) => a.Key, b => b, (a, b) => new { KeyValue = a, Count = b }).Where
                            (
                            (a) => a.KeyValue.Value != null 
                                && (a.KeyValue.Value.Contains(id))
                       
                            )
                            .Select((a) => a.KeyValue).Count();
                    }
                    catch (Exception e)
                    {
                        // Exceptions raised while counting are logged through ErrorLogger and
                        // reported as 0, so the caller sees the same value as for no matches.
                        ErrorLogger.Log(e);
                        return 0;
                    }
                    
                }
                else
                {
                    return 0;
                }

            }
            return 0;
        }

        /// <summary>
        /// Console counterpart of LoadProject: it replaces the stored selection with
        /// SelectedObjectsTreeData and returns the server name, writing errors to the console and
        /// returning null. The query map is left as it was, so GetQueriesToExecute(true) is needed
        /// to derive queries from the loaded selection. With Root set, HasObjects and SaveProject
        /// would replace what was loaded, because their refresh clears both maps.
        /// </summary>
        public string LoadProjectConsole(string fileName)
        {
            try
            {
                FileInfo info = new FileInfo(fileName);
                // Same 5 × 1024 × 1024 byte limit and missing-file handling as LoadProject.
                if (info.Length > 5242880) { throw new Exception("Project file was larger than Maximum Size of 5mb"); }
                Project.Project project = new Project.Project();
                XElement elem = XElement.Load(fileName);
                ProjectEventArgs projectArgs = project.Parse(elem);
                // Assigns the parsed dictionary by reference. Every later lookup through this
                // storage reads it, and it becomes the dictionary that Clean empties in place.
                this.mySelectedObjects = projectArgs.SelectedObjectsTreeData;
                return projectArgs.ServerName;
            }
            catch (Exception e)
            {
                // Any failure before the assignment leaves the previous selection in place; the
                // null return tells the caller the load did not happen.
                Console.WriteLine(String.Format("Error Loading Project file\n{0}", e.Message));
            }
            return null;
        }
    }
}
