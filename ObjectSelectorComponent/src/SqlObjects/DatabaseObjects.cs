/*
 * Holds one optional tree node per category of SQL database object for a single named database,
 * and turns their check states into string-keyed selection dictionaries and back. FillObjectNames
 * turns each checked category into a fixed block of uppercase names. CollectCheckedObjects records
 * either a whole category under an "ALL ..." key or its checked child nodes grouped by
 * object_type, using the helper AddSelectedNodeToDictionary. RestoreCheckedObjects reads a
 * per-database dictionary keyed like CollectCheckedObjects' output and re-checks the matching
 * category nodes. Both collectors add at most one entry to the caller's outer dictionary, keyed by
 * DatabaseName, and only when something was selected.
 */
namespace ObjectSelectorComponent.SqlObjects
{
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// The database objects class. It holds all the SQL node objects for a given database.
    /// </summary>
    public class DatabaseObjects
    {
        // The database name
        private string databaseName;

        // The database properties
        private SqlObjectNode databaseProperties;

        // Assemblies
        private SqlObjectNode assemblies;
        /// <summary>
        /// One node per object category, each null until assigned through its property. Every
        /// method below tests a category for null before reading it. A category that is never set
        /// is therefore skipped: FillObjectNames and CollectCheckedObjects add nothing for it, and
        /// RestoreCheckedObjects passes over its key without setting the result.
        /// </summary>
        private SqlObjectNode asymmetricKeys;
        private SqlObjectNode certificates;
        private SqlObjectNode contracts;
        private SqlObjectNode ddlTriggers;
        private SqlObjectNode datatypes;
        private SqlObjectNode defaults;
        private SqlObjectNode eventNotifications;
        private SqlObjectNode fullTextCatalogs;
        private SqlObjectNode fullTextStoplists;
        private SqlObjectNode functions;
        private SqlObjectNode messageTypes;
        private SqlObjectNode partitionFunctions;
        private SqlObjectNode partitionSchemes;
        private SqlObjectNode queues;
        private SqlObjectNode remoteServiceBindings;
        private SqlObjectNode roles;
        private SqlObjectNode routes;
        private SqlObjectNode rules;
        private SqlObjectNode schemas;
        private SqlObjectNode services;
        private SqlObjectNode storedProcedures;
        private SqlObjectNode symmetricKeys;
        private SqlObjectNode synonyms;
        private SqlObjectNode tables;
        private SqlObjectNode triggers;
        private SqlObjectNode users;
        private SqlObjectNode views;
        private SqlObjectNode xmlSchemaCollections;

        /// <summary>
        /// Initializes a new instance of the DatabaseObjects class.
        /// </summary>
        /// <param name="databaseName">the database name</param>
        public DatabaseObjects(string databaseName)
        {
            // Only the name is set here, and every category node starts null. Until the category
            // properties are assigned, both collectors add nothing and RestoreCheckedObjects
            // returns false for any input.
            this.DatabaseName = databaseName;
        }

        /// <summary>
        /// Gets or sets the database name.
        /// </summary>
        public string DatabaseName
        {
            get
            {
                return this.databaseName;
            }

            // No validation is done, so null or empty names are accepted. The name later becomes
            // the key in the caller's dictionary in FillObjectNames and CollectCheckedObjects.
            // There Dictionary.Add throws ArgumentNullException for a null key, and
            // ArgumentException if a database with the same name was already added.
            set
            {
                this.databaseName = value;
            }
        }

        /// <summary>
        /// Gets or sets the properties SQL node.
        /// </summary>
        public SqlObjectNode DatabaseProperties
        {
            get
            {
                return this.databaseProperties;
            }

            // This category is handled unlike the others. CollectCheckedObjects writes "ALL
            // DATABASEPROPERTIES" without looking at its child nodes, and RestoreCheckedObjects
            // re-checks it without passing any ids down. FillObjectNames adds ten names for it,
            // none of which is that key.
            set
            {
                this.databaseProperties = value;
            }
        }

        /// <summary>
        /// Gets or sets the assemblies SQL node.
        /// </summary>
        public SqlObjectNode Assemblies
        {
            get
            {
                return this.assemblies;
            }

            // Like most categories, Checked decides whether it is included at all. In
            // CollectCheckedObjects, a non-empty Nodes collection replaces the single "ALL
            // ASSEMBLIES" key with per-child entries.
            set
            {
                this.assemblies = value;
            }
        }

        /// <summary>
        /// Gets or sets the asymmetric info keys SQL node.
        /// </summary>
        public SqlObjectNode AsymmetricKeys
        {
            get
            {
                return this.asymmetricKeys;
            }

            // All three methods spell this category's key "ALL ASYMMETRIC KEYS", with a space. The
            // symmetric-key category uses "ALL SYMMETRICKEYS" in CollectCheckedObjects and
            // RestoreCheckedObjects, so the two must not be assumed to follow one pattern.
            set
            {
                this.asymmetricKeys = value;
            }
        }

        /// <summary>
        /// Gets or sets the certificates SQL node.
        /// </summary>
        public SqlObjectNode Certificates
        {
            get
            {
                return this.certificates;
            }

            set
            {
                this.certificates = value;
            }
        }

        /// <summary>
        /// Gets or sets the contract SQL node.
        /// </summary>
        public SqlObjectNode Contracts
        {
            get
            {
                return this.contracts;
            }

            set
            {
                this.contracts = value;
            }
        }

        /// <summary>
        /// Gets or sets the ddl triggers SQL node.
        /// </summary>
        public SqlObjectNode DdlTriggers
        {
            get
            {
                return this.ddlTriggers;
            }

            // "ALL DDL TRIGGERS" is the key for this category in all three methods, so a name from
            // FillObjectNames and a key from CollectCheckedObjects coincide here.
            set
            {
                this.ddlTriggers = value;
            }
        }

        /// <summary>
        /// Gets or sets the data types SQL node.
        /// </summary>
        public SqlObjectNode Datatypes
        {
            get
            {
                return this.datatypes;
            }

            // FillObjectNames puts "ALL DATATYPES" second in its block, after "ALL CLR DATATYPES";
            // the collect and restore key is "ALL DATATYPES".
            set
            {
                this.datatypes = value;
            }
        }

        /// <summary>
        /// Gets or sets the defaults SQL node.
        /// </summary>
        public SqlObjectNode Defaults
        {
            get
            {
                return this.defaults;
            }

            set
            {
                this.defaults = value;
            }
        }

        /// <summary>
        /// Gets or sets the event notifications SQL node.
        /// </summary>
        public SqlObjectNode EventNotifications
        {
            get
            {
                return this.eventNotifications;
            }

            // CollectCheckedObjects and RestoreCheckedObjects name this category "ALL
            // EVENTNOTIFICATIONS" without a space, while FillObjectNames emits "ALL EVENT
            // NOTIFICATIONS". A saved key must use the first spelling to be restored.
            set
            {
                this.eventNotifications = value;
            }
        }

        /// <summary>
        /// Gets or sets the full text catalogs SQL node.
        /// </summary>
        public SqlObjectNode FullTextCatalogs
        {
            get
            {
                return this.fullTextCatalogs;
            }

            // The collect and restore key is "ALL FULLTEXTCATALOGS", while FillObjectNames writes
            // "ALL FULLTEXT CATALOGS"; the two strings are not interchangeable.
            set
            {
                this.fullTextCatalogs = value;
            }
        }

        /// <summary>
        /// Gets or sets the full text stoplists SQL node.
        /// </summary>
        public SqlObjectNode FullTextStoplists
        {
            get
            {
                return this.fullTextStoplists;
            }

            // The collect and restore key is "ALL FULLTEXTSTOPLISTS", while FillObjectNames writes
            // "ALL FULLTEXT STOPLISTS".
            set
            {
                this.fullTextStoplists = value;
            }
        }

        /// <summary>
        /// Gets or sets the functions SQL node.
        /// </summary>
        public SqlObjectNode Functions
        {
            get
            {
                return this.functions;
            }

            set
            {
                this.functions = value;
            }
        }

        /// <summary>
        /// Gets or sets the message types SQL node.
        /// </summary>
        public SqlObjectNode MessageTypes
        {
            get
            {
                return this.messageTypes;
            }

            set
            {
                this.messageTypes = value;
            }
        }

        /// <summary>
        /// Gets or sets the partition functions SQL node.
        /// </summary>
        public SqlObjectNode PartitionFunctions
        {
            get
            {
                return this.partitionFunctions;
            }

            // The collect and restore key is "ALL PARTITIONFUNCTIONS", while FillObjectNames uses
            // "ALL PARTITION FUNCTIONS" with a space.
            set
            {
                this.partitionFunctions = value;
            }
        }

        /// <summary>
        /// Gets or sets the partition schemes SQL node.
        /// </summary>
        public SqlObjectNode PartitionSchemes
        {
            get
            {
                return this.partitionSchemes;
            }

            // The collect and restore key is "ALL PARTITIONSCHEMES", while FillObjectNames uses
            // "ALL PARTITION SCHEMES".
            set
            {
                this.partitionSchemes = value;
            }
        }

        /// <summary>
        /// Gets or sets the queues SQL node.
        /// </summary>
        public SqlObjectNode Queues
        {
            get
            {
                return this.queues;
            }

            set
            {
                this.queues = value;
            }
        }

        /// <summary>
        /// Gets or sets the remote service bindings SQL node.
        /// </summary>
        public SqlObjectNode RemoteServiceBindings
        {
            get
            {
                return this.remoteServiceBindings;
            }

            // The collect and restore key is "ALL REMOTESERVICEBINDINGS", while FillObjectNames
            // writes the words separated: "ALL REMOTE SERVICE BINDINGS".
            set
            {
                this.remoteServiceBindings = value;
            }
        }

        /// <summary>
        /// Gets or sets the roles SQL node.
        /// </summary>
        public SqlObjectNode Roles
        {
            get
            {
                return this.roles;
            }

            set
            {
                this.roles = value;
            }
        }

        /// <summary>
        /// Gets or sets the routes SQL node.
        /// </summary>
        public SqlObjectNode Routes
        {
            get
            {
                return this.routes;
            }

            set
            {
                this.routes = value;
            }
        }

        /// <summary>
        /// Gets or sets the rules SQL node.
        /// </summary>
        public SqlObjectNode Rules
        {
            get
            {
                return this.rules;
            }

            set
            {
                this.rules = value;
            }
        }

        /// <summary>
        /// Gets or sets the schemas SQL node.
        /// </summary>
        public SqlObjectNode Schemas
        {
            get
            {
                return this.schemas;
            }

            set
            {
                this.schemas = value;
            }
        }

        /// <summary>
        /// Gets or sets the services SQL node.
        /// </summary>
        public SqlObjectNode Services
        {
            get
            {
                return this.services;
            }

            set
            {
                this.services = value;
            }
        }

        /// <summary>
        /// Gets or sets the stored procedures SQL node.
        /// </summary>
        public SqlObjectNode StoredProcedures
        {
            get
            {
                return this.storedProcedures;
            }

            // Every method names this category "ALL PROCEDURES", not by the words of the property
            // name. Saved keys must use that exact string.
            set
            {
                this.storedProcedures = value;
            }
        }

        /// <summary>
        /// Gets or sets the symmetric keys SQL node.
        /// </summary>
        public SqlObjectNode SymmetricKeys
        {
            get
            {
                return this.symmetricKeys;
            }

            // The collect and restore key is "ALL SYMMETRICKEYS", while FillObjectNames writes
            // "ALL SYMMETRIC KEYS".
            set
            {
                this.symmetricKeys = value;
            }
        }

        /// <summary>
        /// Gets or sets the synonyms SQL node.
        /// </summary>
        public SqlObjectNode Synonyms
        {
            get
            {
                return this.synonyms;
            }

            set
            {
                this.synonyms = value;
            }
        }

        /// <summary>
        /// Gets or sets the tables SQL node.
        /// </summary>
        public SqlObjectNode Tables
        {
            get
            {
                return this.tables;
            }

            set
            {
                this.tables = value;
            }
        }

        /// <summary>
        /// Gets or sets the triggers SQL node.
        /// </summary>
        public SqlObjectNode Triggers
        {
            get
            {
                return this.triggers;
            }

            set
            {
                this.triggers = value;
            }
        }

        /// <summary>
        /// Gets or sets the users SQL node.
        /// </summary>
        public SqlObjectNode Users
        {
            get
            {
                return this.users;
            }

            set
            {
                this.users = value;
            }
        }

        /// <summary>
        /// Gets or sets the views SQL node.
        /// </summary>
        public SqlObjectNode Views
        {
            get
            {
                return this.views;
            }

            set
            {
                this.views = value;
            }
        }

        /// <summary>
        /// Gets or sets the XML schema collections SQL node.
        /// </summary>
        public SqlObjectNode XmlSchemaCollections
        {
            get
            {
                return this.xmlSchemaCollections;
            }

            // The collect and restore key is "ALL XMLSCHEMAS", while FillObjectNames writes "ALL
            // XMLSCHEMA COLLECTIONS"; only the former is recognised when restoring.
            set
            {
                this.xmlSchemaCollections = value;
            }
        }

        /// <summary>
        /// Adds the currently selected database objects to the selected database objects dictionary.
        /// </summary>
        /// <param name="selectedDatabaseObjects">the already selected database objects</param>
        internal void FillObjectNames(Dictionary<string, List<string>> selectedDatabaseObjects)
        {
            // Guarded first, so a null argument fails with ArgumentNullException naming the
            // parameter, before any list is built.
            if (selectedDatabaseObjects == null)
            {
                throw new ArgumentNullException("selectedDatabaseObjects");
            }

            // Flat list of names for this database. Each checked category appends its whole fixed
            // block with AddRange, in the order of the if statements below. Nothing is
            // de-duplicated or sorted afterwards.
            List<string> selectedObjects = new List<string>();

            // Only the category's own Checked flag is read here; child nodes are never examined. A
            // checked category therefore always contributes its full block, whatever its
            // children's states. The left operand of && skips null categories before Checked is
            // read.
            if (this.DatabaseProperties != null && this.DatabaseProperties.Checked == true)
            {
                // Ten names are added for database properties; none of them matches the "ALL
                // DATABASEPROPERTIES" key used by the other two methods.
                selectedObjects.AddRange(new string[] { "ALL DATA SOURCES", "ALL FILEGROUPS", "ALL LOGFILES", "ALL FILES", "FILEGROUP PARTITIONSCHEMES", "FILEGROUP PARTITIONFUNCTIONS", "FILEGROUP STORAGE", "SELECTED DATA SOURCES", "SELECTED FILEGROUPS", "SELECTED LOGFILES" });
            }

            if (this.Assemblies != null && this.Assemblies.Checked == true)
            {
                // Eight names for assemblies. The first, "ALL ASSEMBLIES", is also the key
                // CollectCheckedObjects writes for this category.
                selectedObjects.AddRange(new string[] { "ALL ASSEMBLIES", "ASSEMBLY CLASSES", "ASSEMBLY FILES", "ASSEMBLY REFERENCES", "SELECTED ASSEMBLIES", "SELECTED ASSEMBLY CLASSES", "SELECTED ASSEMBLY FILES", "SELECTED ASSEMBLY REFERENCES" });
            }

            if (this.AsymmetricKeys != null && this.AsymmetricKeys.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL ASYMMETRIC KEYS", "SELECTED ASYMMETRIC KEYS" });
            }

            if (this.Certificates != null && this.Certificates.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL CERTIFICATES", "SELECTED CERTIFICATES" });
            }

            if (this.Contracts != null && this.Contracts.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL CONTRACTS", "CONTRACT MESSAGES", "SELECTED CONTRACTS" });
            }

            if (this.DdlTriggers != null && this.DdlTriggers.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL DDL TRIGGERS", "ALL SERVER DDL TRIGGERS", "SELECTED DDL TRIGGERS", "SELECTED SERVER DDL TRIGGERS" });
            }

            if (this.Datatypes != null && this.Datatypes.Checked == true)
            {
                // Eight names, covering both CLR and ordinary data types and their columns. These
                // come from a single Checked flag, since the node has no separate flags for those
                // kinds.
                selectedObjects.AddRange(new string[] { "ALL CLR DATATYPES", "ALL DATATYPES", "ALL TABLETYPES", "CLR DATATYPE COLUMNS", "DATATYPE COLUMNS", "SELECTED CLR DATATYPES", "SELECTED DATATYPES", "SELECTED TABLETYPES" });
            }

            if (this.Defaults != null && this.Defaults.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL DEFAULTS", "ALL TABLE DEFAULTS", "DEFAULT DATATYPES", "SELECTED DEFAULTS", });
            }

            if (this.EventNotifications != null && this.EventNotifications.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL EVENT NOTIFICATIONS", "SELECTED EVENT NOTIFICATIONS" });
            }

            if (this.FullTextCatalogs != null && this.FullTextCatalogs.Checked == true)
            {
                // Four names, including index-related ones, come from the catalog category alone;
                // the stoplist category adds its own separate block just below.
                selectedObjects.AddRange(new string[] { "ALL FULLTEXT CATALOGS", "FULLTEXT INDEXES", "STOPLIST INDEXES", "SELECTED FULLTEXT CATALOGS" });
            }

            if (this.FullTextStoplists != null && this.FullTextStoplists.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL FULLTEXT STOPLISTS", "STOPWORDS", "SELECTED FULLTEXT STOPLISTS" });
            }

            if (this.Functions != null && this.Functions.Checked == true)
            {
                // Seven names for functions; "ALL FUNCTIONS" is also the key shared with the other
                // two methods.
                selectedObjects.AddRange(new string[] { "ALL FUNCTIONS", "ALL TABLE FUNCTIONS", "FUNCTION ASSEMBLIES", "FUNCTION ASSEMBLY REFERENCES", "FUNCTION SCHEMABINDINGS", "SELECTED FUNCTIONS", "SELECTED TABLE FUNCTIONS" });
            }

            if (this.MessageTypes != null && this.MessageTypes.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL MESSAGETYPES", "SELECTED MESSAGETYPES" });
            }

            if (this.PartitionFunctions != null && this.PartitionFunctions.Checked == true)
            {
                // Four names for partition functions. None is "ALL PARTITIONFUNCTIONS", the
                // spelling the restore path expects.
                selectedObjects.AddRange(new string[] { "ALL PARTITION FUNCTIONS", "PARTITION FUNCTION BOUNDARYVALUES", "PARTITION FUNCTION FILEGROUP PARTITIONSCHEMES", "SELECTED PARTITION FUNCTIONS" });
            }

            if (this.PartitionSchemes != null && this.PartitionSchemes.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL PARTITION SCHEMES", "PARTITION SCHEME FILEGROUPS", "SELECTED PARTITION SCHEMES" });
            }

            if (this.Queues != null && this.Queues.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL QUEUES", "SELECTED QUEUES" });
            }

            if (this.RemoteServiceBindings != null && this.RemoteServiceBindings.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL REMOTE SERVICE BINDINGS", "SELECTED REMOTE SERVICE BINDINGS" });
            }

            if (this.Roles != null && this.Roles.Checked == true)
            {
                // Four names for roles, including membership entries; "ALL ROLES" is also the
                // collect and restore key.
                selectedObjects.AddRange(new string[] { "ALL ROLES", "ROLE MEMBERSHIPS", "SELECTED ROLES", "SELECTED ROLE MEMBERSHIPS" });
            }

            if (this.Routes != null && this.Routes.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL ROUTES", "SELECTED ROUTES" });
            }

            if (this.Rules != null && this.Rules.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL RULES", "ALL TABLE RULES", "RULE DATATYPES", "SELECTED RULES" });
            }

            if (this.Schemas != null && this.Schemas.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL SCHEMAS", "ALL SCHEMA OWNERS", "SELECTED SCHEMAS" });
            }

            if (this.Services != null && this.Services.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL SERVICES", "SERVICE QUEUES", "SELECTED SERVICES" });
            }

            if (this.StoredProcedures != null && this.StoredProcedures.Checked == true)
            {
                // Five names for stored procedures; "ALL PROCEDURES" is the same string the other
                // methods use as the key.
                selectedObjects.AddRange(new string[] { "ALL PROCEDURES", "ALL SYSTEM PROCEDURES", "PROCEDURE ASSEMBLIES", "PROCEDURE ASSEMBLY REFERENCES", "SELECTED PROCEDURES" });
            }

            if (this.SymmetricKeys != null && this.SymmetricKeys.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL SYMMETRIC KEYS", "SELECTED SYMMETRIC KEYS" });
            }

            if (this.Synonyms != null && this.Synonyms.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL SYNONYMS", "SELECTED SYNONYMS"});
            }

            if (this.Tables != null && this.Tables.Checked == true)
            {
                // Worked example: with only Synonyms and Tables checked, the list gets the 2
                // synonym names first and then these 14 table names, 16 entries in all. Blocks are
                // appended in the order the checks appear, not in the order categories were
                // checked.
                selectedObjects.AddRange(new string[] { "ALL TABLES", "ALL SYSTEM TABLES", "ALL VIEW INDEXES", "TABLE CONSTRAINTS", "TABLE DATACOMPRESSIONS", "TABLE DEFAULTS", "TABLE FOREIGNKEYS", "TABLE INDEXES", "TABLE RULES", "TABLE TABLETYPEINDEXES", "TABLE TRIGGERS", "SELECTED TABLES", "SELECTED SYSTEM TABLES", "SELECTED VIEW INDEXES" });
            }

            if (this.Triggers != null && this.Triggers.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL TRIGGERS", "ALL SYSTEM TRIGGERS", "SELECTED TRIGGERS" });
            }

            if (this.Users != null && this.Users.Checked == true)
            {
                // Five names for users, including system users and memberships; "ALL USERS"
                // matches the collect and restore key.
                selectedObjects.AddRange(new string[] { "ALL USERS", "ALL SYSTEM USERS", "SELECTED USERS", "SELECTED SYSTEM USERS", "USER MEMBERSHIPS" });
            }

            if (this.Views != null && this.Views.Checked == true)
            {
                selectedObjects.AddRange(new string[] { "ALL VIEWS", "ALL SYSTEM VIEWS", "ALL VIEW STATISTICS", "ALL VIEW STATISTICS", "VIEW DATACOMPRESSION", "VIEW INDEXES", "VIEW SCHEMABINDINGS", "VIEW STATISTICS", "VIEW TRIGGERS", "SELECTED VIEWS", "SELECTED SYSTEM VIEWS" });
            }

            if (this.XmlSchemaCollections != null && this.XmlSchemaCollections.Checked == true)
            {
                // Four names for XML schema collections, the last category appended, so these
                // always end the list when present.
                selectedObjects.AddRange(new string[] { "ALL XMLSCHEMA COLLECTIONS", "XMLSCHEMA COLLECTION SELECTORITEMS", "XMLSCHEMA COLLECTION OWNERS", "SELECTED XMLSCHEMA COLLECTIONS" });
            }

            // There is at least one object selected
            if (selectedObjects.Count > 0)
            {
                // Reached only when at least one category added names, so a database with nothing
                // checked leaves no key in the caller's dictionary. Add throws ArgumentException
                // if the same DatabaseName is already present, for example when this method runs
                // twice on one dictionary.
                selectedDatabaseObjects.Add(this.DatabaseName, selectedObjects);
            }
        }

        /// <summary>
        /// Adds one child node to a type-to-ids map used by CollectCheckedObjects. Ids are grouped
        /// under the node's object_type, so checked children of the same type share one list in
        /// visiting order. Worked example: children of types "A", "A", "B" with ids "1", "2", "3"
        /// give {"A": ["1","2"], "B": ["3"]}. Only the node itself is inspected; its own children
        /// are not walked.
        /// </summary>
        private static void AddSelectedNodeToDictionary(SqlObjectNode node, IDictionary<string, List<string>> selectedObjects)
        {
            // Null or unchecked nodes contribute nothing, which keeps unselected children out of
            // the map.
            if (node == null || node.Checked == false)
            {
                return;
            }

            // Both values are read from the node's own fields; they determine the key and the
            // stored value below.
            string objectType = node.object_type;
            string objectId = node.object_id;

            // A node missing either its type or its id cannot form a key/value pair. It is dropped
            // without error instead of being stored under an empty key or with an empty id.
            if (String.IsNullOrEmpty(objectType) == true || String.IsNullOrEmpty(objectId) == true)
            {
                return;
            }

            // The first node of a type creates the list; later nodes of that type append to it.
            // Checking ContainsKey first avoids the KeyNotFoundException the indexer throws for a
            // missing key. It also avoids the ArgumentException Add throws for an existing one.
            if (selectedObjects.ContainsKey(objectType) == true)
            {
                selectedObjects[objectType].Add(objectId);
            }
            else
            {
                // A new single-element list is created for the first id of this type.
                selectedObjects.Add(objectType, new List<string>() { objectId });
            }
        }

        /// <summary>
        /// Adds the currently selected database objects to the selected database objects dictionary.
        /// The key for each database is the database name. The database value is a dictionary of database object names and database object Ids.
        /// </summary>
        /// <param name="selectedDatabaseObjects">the already selected database objects</param>
        internal void CollectCheckedObjects(Dictionary<string, Dictionary<string, List<string>>> selectedDatabaseObjects)
        {
            // Same guard as in FillObjectNames: a null argument throws ArgumentNullException
            // before anything is collected.
            if (selectedDatabaseObjects == null)
            {
                throw new ArgumentNullException("selectedDatabaseObjects");
            }

            // Per-database map from a type key to a list of ids. A null list means the whole
            // category is selected; a non-null list holds the object_id values of checked
            // children.
            Dictionary<string, List<string>> selectedObjects = new Dictionary<string, List<string>>();

            if (this.DatabaseProperties != null && this.DatabaseProperties.Checked == true)
            {
                // Database properties are only ever recorded as a whole, with a null list; no
                // child ids are collected for them.
                selectedObjects.Add("ALL DATABASEPROPERTIES", null);
            }

            if (this.Assemblies != null && this.Assemblies.Checked == true)
            {
                // A checked category with no child nodes becomes one "ALL ..." key with a null
                // list. When children exist, the category key is not written; each checked child
                // is added under its own object_type instead. Worked example: Assemblies checked
                // with three children, two of them checked, gives two ids and no "ALL ASSEMBLIES"
                // key. If none of the three is checked, nothing is added for Assemblies.
                if (this.Assemblies.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL ASSEMBLIES", null);
                }
                else
                {
                    // Nodes is enumerated with an explicit SqlObjectNode element type, so each
                    // child is cast as it is read.
                    foreach (SqlObjectNode node in this.Assemblies.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.AsymmetricKeys != null && this.AsymmetricKeys.Checked == true)
            {
                if (this.AsymmetricKeys.Nodes.Count == 0)
                {
                    // Written with a space, as RestoreCheckedObjects expects for this category.
                    selectedObjects.Add("ALL ASYMMETRIC KEYS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.AsymmetricKeys.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Certificates != null && this.Certificates.Checked == true)
            {
                if (this.Certificates.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL CERTIFICATES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Certificates.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Contracts != null && this.Contracts.Checked == true)
            {
                if (this.Contracts.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL CONTRACTS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Contracts.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.DdlTriggers != null && this.DdlTriggers.Checked == true)
            {
                if (this.DdlTriggers.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL DDL TRIGGERS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.DdlTriggers.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Datatypes != null && this.Datatypes.Checked == true)
            {
                if (this.Datatypes.Nodes.Count == 0)
                {
                    // The key written here is "ALL DATATYPES", which RestoreCheckedObjects
                    // matches, not "ALL CLR DATATYPES".
                    selectedObjects.Add("ALL DATATYPES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Datatypes.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Defaults != null && this.Defaults.Checked == true)
            {
                if (this.Defaults.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL DEFAULTS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Defaults.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.EventNotifications != null && this.EventNotifications.Checked == true)
            {
                if (this.EventNotifications.Nodes.Count == 0)
                {
                    // Written without spaces; this is the form RestoreCheckedObjects matches,
                    // unlike the name in FillObjectNames.
                    selectedObjects.Add("ALL EVENTNOTIFICATIONS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.EventNotifications.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.FullTextCatalogs != null && this.FullTextCatalogs.Checked == true)
            {
                if (this.FullTextCatalogs.Nodes.Count == 0)
                {
                    // Again the unspaced form, which is the only one the restore switch recognises
                    // for this category.
                    selectedObjects.Add("ALL FULLTEXTCATALOGS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.FullTextCatalogs.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.FullTextStoplists != null && this.FullTextStoplists.Checked == true)
            {
                if (this.FullTextStoplists.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL FULLTEXTSTOPLISTS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.FullTextStoplists.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Functions != null && this.Functions.Checked == true)
            {
                if (this.Functions.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL FUNCTIONS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Functions.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.MessageTypes != null && this.MessageTypes.Checked == true)
            {
                if (this.MessageTypes.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL MESSAGETYPES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.MessageTypes.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.PartitionFunctions != null && this.PartitionFunctions.Checked == true)
            {
                if (this.PartitionFunctions.Nodes.Count == 0)
                {
                    // Unspaced key; the spaced name from FillObjectNames would fall to the default
                    // branch when restoring.
                    selectedObjects.Add("ALL PARTITIONFUNCTIONS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.PartitionFunctions.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.PartitionSchemes != null && this.PartitionSchemes.Checked == true)
            {
                if (this.PartitionSchemes.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL PARTITIONSCHEMES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.PartitionSchemes.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Queues != null && this.Queues.Checked == true)
            {
                if (this.Queues.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL QUEUES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Queues.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.RemoteServiceBindings != null && this.RemoteServiceBindings.Checked == true)
            {
                if (this.RemoteServiceBindings.Nodes.Count == 0)
                {
                    // Unspaced key matching the corresponding restore case.
                    selectedObjects.Add("ALL REMOTESERVICEBINDINGS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.RemoteServiceBindings.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Roles != null && this.Roles.Checked == true)
            {
                if (this.Roles.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL ROLES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Roles.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Routes != null && this.Routes.Checked == true)
            {
                if (this.Routes.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL ROUTES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Routes.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Rules != null && this.Rules.Checked == true)
            {
                if (this.Rules.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL RULES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Rules.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Schemas != null && this.Schemas.Checked == true)
            {
                if (this.Schemas.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL SCHEMAS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Schemas.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Services != null && this.Services.Checked == true)
            {
                if (this.Services.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL SERVICES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Services.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.StoredProcedures != null && this.StoredProcedures.Checked == true)
            {
                if (this.StoredProcedures.Nodes.Count == 0)
                {
                    // The stored-procedure category is recorded under "ALL PROCEDURES", the same
                    // string the restore switch tests.
                    selectedObjects.Add("ALL PROCEDURES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.StoredProcedures.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.SymmetricKeys != null && this.SymmetricKeys.Checked == true)
            {
                if (this.SymmetricKeys.Nodes.Count == 0)
                {
                    // Unspaced key, unlike the "ALL ASYMMETRIC KEYS" form used a few categories
                    // earlier.
                    selectedObjects.Add("ALL SYMMETRICKEYS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.SymmetricKeys.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Synonyms != null && this.Synonyms.Checked == true)
            {
                if (this.Synonyms.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL SYNONYMS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Synonyms.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Tables != null && this.Tables.Checked == true)
            {
                if (this.Tables.Nodes.Count == 0)
                {
                    // Only for a table category with no children; otherwise table selections are
                    // stored under each checked child's object_type.
                    selectedObjects.Add("ALL TABLES", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Tables.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Triggers != null && this.Triggers.Checked == true)
            {
                if (this.Triggers.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL TRIGGERS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Triggers.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Users != null && this.Users.Checked == true)
            {
                if (this.Users.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL USERS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Users.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.Views != null && this.Views.Checked == true)
            {
                if (this.Views.Nodes.Count == 0)
                {
                    selectedObjects.Add("ALL VIEWS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.Views.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            if (this.XmlSchemaCollections != null && this.XmlSchemaCollections.Checked == true)
            {
                if (this.XmlSchemaCollections.Nodes.Count == 0)
                {
                    // The key here is "ALL XMLSCHEMAS", the form the restore switch matches for
                    // this category.
                    selectedObjects.Add("ALL XMLSCHEMAS", null);
                }
                else
                {
                    foreach (SqlObjectNode node in this.XmlSchemaCollections.Nodes)
                    {
                        AddSelectedNodeToDictionary(node, selectedObjects);
                    }
                }
            }

            // There is at least one object selected
            if (selectedObjects.Count > 0)
            {
                // Same rule as in FillObjectNames: the entry is added only if any key was written,
                // and Add throws ArgumentException on a repeated DatabaseName.
                selectedDatabaseObjects.Add(this.DatabaseName, selectedObjects);
            }
        }

        /// <summary>
        /// Restores the selected database objects.
        /// </summary>
        /// <param name="selectedDatabaseObjects">the selected database objects to restore</param>
        /// <returns>true if the database objects where restored; otherwise, false</returns>
        internal bool RestoreCheckedObjects(Dictionary<string, List<string>> selectedDatabaseObjects)
        {
            // Set to true by the first matching category that exists, and never reset. It reports
            // whether anything was re-checked, not whether every entry matched. An empty
            // dictionary, or one whose keys match no non-null category, returns false.
            bool restored = false;

            // The argument is enumerated without a null check, so callers must pass a dictionary.
            // Each entry is handled on its own, in the dictionary's enumeration order.
            foreach (KeyValuePair<string, List<string>> kvp in selectedDatabaseObjects)
            {
                string selectedType = kvp.Key;
                // The id list may be null: CollectCheckedObjects stores null for every "ALL ..."
                // key it writes. That null is handed unchanged to RestoreChecked.
                List<string> selectedIds = kvp.Value;

                // Only these exact "ALL ..." spellings are matched, and a switch on strings
                // compares ordinally and case-sensitively. Keys holding a child's object_type,
                // which CollectCheckedObjects writes when a category has children, fall to the
                // default branch unless they equal one of these strings.
                switch (selectedType)
                {
                    case "ALL DATABASEPROPERTIES":
                        if (this.DatabaseProperties != null)
                        {
                            // The chained assignment sets both the node's Checked flag and the
                            // result flag to true. No ids are passed down for this category.
                            this.DatabaseProperties.Checked = restored = true;
                        }
                        else
                        {
                            // continue moves to the next dictionary entry. Nothing follows the
                            // switch in the loop body, so this has the same effect as break.
                            continue;
                        }

                        break;
                    case "ALL ASSEMBLIES":

                        if (this.Assemblies != null)
                        {
                            // The category is checked first, then its children are restored from
                            // the saved id list. No node is ever unchecked here, so categories
                            // absent from the dictionary keep their current state.
                            this.Assemblies.Checked = restored = true;
                            this.Assemblies.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL ASYMMETRIC KEYS":
                        if (this.AsymmetricKeys != null)
                        {
                            this.AsymmetricKeys.Checked = restored = true;
                            this.AsymmetricKeys.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL CERTIFICATES":
                        if (this.Certificates != null)
                        {
                            this.Certificates.Checked = restored = true;
                            this.Certificates.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL CONTRACTS":
                        if (this.Contracts != null)
                        {
                            this.Contracts.Checked = restored = true;
                            this.Contracts.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL DDL TRIGGERS":
                        if (this.DdlTriggers != null)
                        {
                            this.DdlTriggers.Checked = restored = true;
                            this.DdlTriggers.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL DATATYPES":
                        if (this.Datatypes != null)
                        {
                            this.Datatypes.Checked = restored = true;
                            this.Datatypes.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL DEFAULTS":
                        if (this.Defaults != null)
                        {
                            this.Defaults.Checked = restored = true;
                            this.Defaults.RestoreChecked(selectedIds);
                        }

                        break;
                    // Matches the unspaced key from CollectCheckedObjects; the spaced name from
                    // FillObjectNames would not reach this case.
                    case "ALL EVENTNOTIFICATIONS":
                        if (this.EventNotifications != null)
                        {
                            this.EventNotifications.Checked = restored = true;
                            this.EventNotifications.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL FULLTEXTCATALOGS":
                        if (this.FullTextCatalogs != null)
                        {
                            this.FullTextCatalogs.Checked = restored = true;
                            this.FullTextCatalogs.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL FULLTEXTSTOPLISTS":
                        if (this.FullTextStoplists != null)
                        {
                            this.FullTextStoplists.Checked = restored = true;
                            this.FullTextStoplists.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL FUNCTIONS":
                        if (this.Functions != null)
                        {
                            this.Functions.Checked = restored = true;
                            this.Functions.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL MESSAGETYPES":
                        if (this.MessageTypes != null)
                        {
                            this.MessageTypes.Checked = restored = true;
                            this.MessageTypes.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL PARTITIONFUNCTIONS":
                        if (this.PartitionFunctions != null)
                        {
                            this.PartitionFunctions.Checked = restored = true;
                            this.PartitionFunctions.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL PARTITIONSCHEMES":
                        if (this.PartitionSchemes != null)
                        {
                            this.PartitionSchemes.Checked = restored = true;
                            this.PartitionSchemes.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL QUEUES":
                        if (this.Queues != null)
                        {
                            this.Queues.Checked = restored = true;
                            this.Queues.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL REMOTESERVICEBINDINGS":
                        if (this.RemoteServiceBindings != null)
                        {
                            this.RemoteServiceBindings.Checked = restored = true;
                            this.RemoteServiceBindings.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL ROLES":
                        if (this.Roles != null)
                        {
                            this.Roles.Checked = restored = true;
                            this.Roles.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL ROUTES":
                        if (this.Routes != null)
                        {
                            this.Routes.Checked = restored = true;
                            this.Routes.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL RULES":
                        if (this.Rules != null)
                        {
                            this.Rules.Checked = restored = true;
                            this.Rules.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL SCHEMAS":
                        if (this.Schemas != null)
                        {
                            this.Schemas.Checked = restored = true;
                            this.Schemas.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL SERVICES":
                        if (this.Services != null)
                        {
                            this.Services.Checked = restored = true;
                            this.Services.RestoreChecked(selectedIds);
                        }

                        break;
                    // Restores the StoredProcedures category; the key does not follow the property
                    // name.
                    case "ALL PROCEDURES":
                        if (this.StoredProcedures != null)
                        {
                            this.StoredProcedures.Checked = restored = true;
                            this.StoredProcedures.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL SYMMETRICKEYS":
                        if (this.SymmetricKeys != null)
                        {
                            this.SymmetricKeys.Checked = restored = true;
                            this.SymmetricKeys.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL SYNONYMS":
                        if (this.Synonyms != null)
                        {
                            this.Synonyms.Checked = restored = true;
                            this.Synonyms.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL TABLES":
                        if (this.Tables != null)
                        {
                            this.Tables.Checked = restored = true;
                            this.Tables.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL TRIGGERS":
                        if (this.Triggers != null)
                        {
                            this.Triggers.Checked = restored = true;
                            this.Triggers.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL USERS":
                        if (this.Users != null)
                        {
                            this.Users.Checked = restored = true;
                            this.Users.RestoreChecked(selectedIds);
                        }

                        break;
                    case "ALL VIEWS":
                        if (this.Views != null)
                        {
                            this.Views.Checked = restored = true;
                            this.Views.RestoreChecked(selectedIds);
                        }

                        break;
                    // Matches "ALL XMLSCHEMAS" from CollectCheckedObjects, not the "ALL XMLSCHEMA
                    // COLLECTIONS" name from FillObjectNames.
                    case "ALL XMLSCHEMAS":
                        if (this.XmlSchemaCollections != null)
                        {
                            this.XmlSchemaCollections.Checked = restored = true;
                            this.XmlSchemaCollections.RestoreChecked(selectedIds);
                        }

                        break;
                    // Unknown keys are ignored rather than reported. A dictionary whose keys use
                    // other spellings restores nothing, and the method then returns false.
                    default:
                        break;
                }
            }

            // True if at least one entry matched a category that was not null, false otherwise.
            return restored;
        }
    }
}
