/*
 * Presents a SQL Server instance as a lazily filled checkbox tree. A server node holds a folder of
 * server-level object types and a folder listing each database, and each database holds one folder
 * per object type. ExpandSelectedNode is the single place that builds children, and it fetches
 * rows through the execution context. It runs from BeforeExpand, from the check cascade, and
 * recursively from InitializeTree. Each object-type folder it creates is also stored in the
 * ObjectSelectorStorage singleton under Root, so the storage and the tree share the same node
 * instances. InitializeTree must run first, because it sets _objects and Root; when the static
 * ProjectData names the same server, it builds the saved branches eagerly and re-checks them.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using ErrorLibrary;
using ObjectSelectorComponent.Project;
using ObjectSelectorComponent.SqlObjects;
using SqlTools;
using SqlDocQueries.Extensions;
using System.Linq;

namespace ObjectSelectorComponent.TreeView
{
    /// <summary>
    /// TreeView subclass whose check state drives the object selection. Checking a node also checks
    /// its ancestors and loads and checks its descendants. Unchecking clears its descendants and
    /// walks up clearing ancestors that no longer have a checked descendant.
    /// </summary>
    public class ObjectTreeView : System.Windows.Forms.TreeView
    {
        #region Fields

        /// <summary>
        /// Every schema query in this control goes through this context, one instance per control.
        /// The server name it reports becomes the root node's text and the Root key.
        /// </summary>
        private readonly IObjectSelectorExecutionContext _context = new ObjectSelectorExecutionContext();
        /// <summary>
        /// Assigned from the singleton only in InitializeTree. The ServerObjects, Databases and
        /// Database cases of ExpandSelectedNode dereference it and its Root, so no node may be
        /// expanded or checked before InitializeTree has run.
        /// </summary>
        private ObjectSelectorStorage _objects;

        #endregion



        #region Constructors

        public ObjectTreeView()
        {
            // Both handlers are attached for the whole life of the control. ParseNodeCheckboxes
            // and TreeViewAfterCheckWork detach AfterCheck only around their own programmatic
            // check changes and attach it again afterwards.
            AfterCheck += TreeAfterCheck;
            BeforeExpand += TreeviewBeforeExpand;
        }

        #endregion



        #region Methods

        /// <summary>
        /// Filters two mouse messages before the native control sees them. Every other message,
        /// including a double-click that misses the checkbox image, falls through to the base
        /// implementation.
        /// </summary>
        protected override void WndProc(ref Message m)
        {
            if (m.Msg == 515) //WM_LBUTTONDBLCLK 
            {
                // Point(int) splits the packed lParam into x from the low 16 bits and y from the
                // high 16 bits. For example, 0x00140032 gives x = 50 and y = 20 in client
                // coordinates, which is what HitTest expects.
                var hitTestInfo = HitTest(new System.Drawing.Point((int)m.LParam));
                if (hitTestInfo.Location == TreeViewHitTestLocations.StateImage)
                {
                    // Returning here without calling base.WndProc keeps a double-click on the
                    // checkbox image away from the native control. Check state then changes only
                    // through the ordinary click path that raises AfterCheck.
                    m.Result = IntPtr.Zero;
                    return;
                }
            }

            else if (m.Msg == 516) //WM_RBUTTONDOWN 
            {
                // The node under the cursor becomes the selection before default processing, so
                // right-click actions apply to it. A right-click on empty space yields a null node
                // and clears the selection.
                var hitTestInfo = HitTest(new System.Drawing.Point((int)m.LParam));
                SelectedNode = hitTestInfo.Node;
            }
            // Reached for every message not swallowed above, including the right-click once the
            // selection has been moved.
            base.WndProc(ref m);
        }

        /// <summary>
        /// Rebuilds the tree from scratch for the current server. It clears the shared storage, so
        /// any DatabaseObjects or folder references from a previous run are dropped before new ones
        /// are added.
        /// </summary>
        public void InitializeTree()
        {
            // Reset on every call, so a previous project's server match never carries over to a
            // new initialization.
            _runFullLoad = false;
            Nodes.Clear();

            _objects = ObjectSelectorStorage.Instance;
            // The singleton is shared, so it is cleaned before Root is replaced, leaving no
            // entries from an earlier tree.
            _objects.Clean();

            var connString = _context.GetServerName();
            if (ProjectData != null)
            {
                // Plain string equality, so it is case-sensitive. A saved project for "SRV1" is
                // reloaded only when the context reports exactly "SRV1"; otherwise the tree starts
                // with just the unexpanded server node.
                if (ProjectData.ServerName == connString)
                    _runFullLoad = true;
            }

            // Root must exist before any expansion, because the folder cases below assign their
            // nodes into Root.ServerObjects and Root.DatabaseObjects.
            _objects.Root = new Root(connString);

            SqlObjectNode serverNode = new SqlObjectNode(connString, ObjectType.Server, "Server", true);
            serverNode.ImageKey = serverNode.SelectedImageKey = "Server";
            // The server node is the only node added directly to Nodes. Everything else hangs
            // beneath it, and ParseNodeCheckboxes expects exactly this node.
            Nodes.Add(serverNode);

            // Without a matching project, nothing is loaded yet. Children appear only when the
            // user expands or checks a node.
            if (!_runFullLoad) return;

            // With initializeChilds true, the server case builds both folders and expands every
            // server-object folder. Among the databases, it expands only those present in
            // ProjectData.SelectedObjectsTreeData, so the saved branches exist before their
            // checkboxes are restored.
            ExpandSelectedNode(serverNode, true);

            // check all checked nodes
            ParseNodeCheckboxes(serverNode);
        }

        /// <summary>
        /// Restores saved check marks after a full load. It needs the two server children created
        /// by ExpandSelectedNode, in the order ServerObjects at index 0 and Databases at index 1.
        /// </summary>
        private void ParseNodeCheckboxes(SqlObjectNode serverNode)
        {
            try
            {
                // With the handler detached, the Checked assignments below neither expand nodes
                // nor cascade to descendants; they only mark the saved nodes and their ancestors.
                AfterCheck -= TreeAfterCheck; // should stop this event because it does too much work

                // Any count other than two means the server node was not built by the Server case
                // of ExpandSelectedNode with full children, so the index lookups below would not
                // be meaningful.
                if (serverNode.Nodes.Count != 2)
                    throw new SqlDocException("invalid server TreeView node", "Check TreeView initial configureation");

                // server objects and databases were initialized in ExpandSelectedNode() already
                var serverObjectsNode = serverNode.Nodes[0];
                var databasesNode = serverNode.Nodes[1];

                // SelectNode checks the node and every ancestor, so restoring ServerObjects also
                // checks the server node. The query below then pairs each saved database whose
                // value is true with the database node of the same Text and checks it. For
                // example, {"Sales": true, "HR": false} checks only Sales, which also checks
                // Databases and the server node. Names without a matching node are ignored.
                if (_objects.Root.IsSrvObjChecked(ProjectData))
                    SelectNode(serverObjectsNode);


                // item1: database name
                // item2: all/some object types are checked
                var checkedDB = _objects.Root.GetCheckedSubTrees(ProjectData);

                // SelectNode() all database nodes with Checked == true
                (from cd in checkedDB
                 where cd.Value == true
                 from db in databasesNode.Nodes.Cast<TreeNode>()
                 select new { cd, db }
                     into node
                     where node.cd.Key.Equals(node.db.Text)
                 select node.db)
                    .Select(y => y)
                    .ToList()
                    .ForEach(a => SelectNode(a));
            }
            finally
            {
                // Runs even when the node-count check throws, so the tree never stays without its
                // AfterCheck handler after a failed restore.
                AfterCheck += TreeAfterCheck;
            }
        }

        /// <summary>
        /// Expands lazily, one level at a time: initializeChilds is false, so only the node being
        /// opened gets its children loaded.
        /// </summary>
        private void TreeviewBeforeExpand(object sender, TreeViewCancelEventArgs e)
        {

            // The delegate calls this same handler again, which then takes the ExpandSelectedNode
            // branch once it runs on the control's thread.
            MethodInvoker mi = delegate
            {
                TreeviewBeforeExpand(sender, e);
            };

            // BeginInvoke posts the call and returns at once. On that path, the children are added
            // after the native expand has already started, not before it.
            if (InvokeRequired)
                //control is owned by a different thread 
                this.BeginInvoke(mi);
            else
                ExpandSelectedNode(e.Node as SqlObjectNode, false);
        }



        /// <summary>
        /// Obtains the respective data list from SQL Schema and appends the child nodes to the tree view
        /// </summary>
        /// <param name="node">Currently selected node</param>
        /// <param name="initializeChilds">Used to keep the initialization within the nodes children</param>
        private void ExpandSelectedNode(SqlObjectNode node, bool initializeChilds)
        {
            // Each node is filled at most once; later expansions or check cascades return here and
            // keep the existing children. The flag is cleared only after the switch completes, so
            // a query that throws leaves it set, and the next expansion clears the node and
            // queries again.
            if (node.FirstTimeExpand == false) return;

            // Starts from an empty child collection, so the appends below never mix with whatever
            // the node held before its first fill.
            node.Nodes.Clear();

            // based on node type we need to invoke the proper method and populate the tree
            switch (node.Type)
            {
                // we get to this szenario only if we initially checked the server node as binary state saved
                case ObjectType.Server:
                    {
                        // The two top-level folders are created here and are not kept in storage;
                        // only the type folders beneath them are.
                        SqlObjectNode serverObjectsNode = new SqlObjectNode("ServerObjects", ObjectType.ServerObjects, "Folder");
                        SqlObjectNode databasesNode = new SqlObjectNode("Databases", ObjectType.Databases, "Folder");
                        // The folders are filled before they are attached to the server node, so a
                        // full load builds each subtree and then adds it in one step.
                        if (initializeChilds)
                        {
                            ExpandSelectedNode(serverObjectsNode, true);
                            ExpandSelectedNode(databasesNode, true);
                        }

                        // The add order fixes ServerObjects at index 0 and Databases at index 1,
                        // which is what ParseNodeCheckboxes reads.
                        node.Nodes.Add(serverObjectsNode);
                        node.Nodes.Add(databasesNode);
                        break;
                    }
                case ObjectType.ServerObjects:
                    // Server Properties and Server Parameters have no query case in this switch.
                    // Expanding them falls to default, so they never get children and are only
                    // marked as expanded.
                    _objects.Root.ServerObjects.ServerProperties = new SqlObjectNode("Server Properties", ObjectType.ServerProperties, "Folder", false);
                    // Each folder node is also assigned into Root.ServerObjects, so the storage
                    // holds the very node instances shown in the tree and can read their check
                    // state later.
                    node.Nodes.Add(_objects.Root.ServerObjects.ServerProperties);

                    {
                        var alert = new SqlObjectNode("Alerts", ObjectType.Alert, "Folder");
                        _objects.Root.ServerObjects.Alerts = alert;
                        node.Nodes.Add(alert);
                        if (initializeChilds)
                            ExpandSelectedNode(alert, true);
                    }

                    {
                        var backupDevice = new SqlObjectNode("Backup Devices", ObjectType.BackupDevice, "Folder");
                        _objects.Root.ServerObjects.BackupDevices = backupDevice;
                        node.Nodes.Add(backupDevice);
                        if (initializeChilds)
                            ExpandSelectedNode(backupDevice, true);
                    }

                    {
                        var credentials = new SqlObjectNode("Credentials", ObjectType.Credential, "Folder");
                        _objects.Root.ServerObjects.Credentials = credentials;
                        node.Nodes.Add(credentials);
                        if (initializeChilds)
                            ExpandSelectedNode(credentials, true);
                    }

                    {
                        var jobs = new SqlObjectNode("Jobs", ObjectType.Job, "Folder");
                        _objects.Root.ServerObjects.Jobs = jobs;
                        node.Nodes.Add(jobs);
                        if (initializeChilds)
                            ExpandSelectedNode(jobs, true);
                    }

                    {
                        var linkedServers = new SqlObjectNode("Linked Servers", ObjectType.LinkedServer, "Folder");
                        _objects.Root.ServerObjects.LinkedServers = linkedServers;
                        node.Nodes.Add(linkedServers);
                        if (initializeChilds)
                            ExpandSelectedNode(linkedServers, true);
                    }

                    {
                        var logins = new SqlObjectNode("Logins", ObjectType.Login, "Folder");
                        _objects.Root.ServerObjects.Logins = logins;
                        node.Nodes.Add(logins);
                        if (initializeChilds)
                            ExpandSelectedNode(logins, true);
                    }

                    {
                        var operators = new SqlObjectNode("Operators", ObjectType.Operator, "Folder");
                        _objects.Root.ServerObjects.Operators = operators;
                        node.Nodes.Add(operators);
                        if (initializeChilds)
                            ExpandSelectedNode(operators, true);
                    }

                    _objects.Root.ServerObjects.ServerParameters = new SqlObjectNode("Server Parameters", ObjectType.ServerParameters, "Folder", false);
                    node.Nodes.Add(_objects.Root.ServerObjects.ServerParameters);

                    {
                        var serverRoles = new SqlObjectNode("Server Roles", ObjectType.ServerRole, "Folder");
                        _objects.Root.ServerObjects.ServerRoles = serverRoles;
                        node.Nodes.Add(serverRoles);
                        if (initializeChilds)
                            ExpandSelectedNode(serverRoles, true);
                    }

                    {
                        var serverTrigger = new SqlObjectNode("Server Triggers", ObjectType.ServerTrigger, "Folder");
                        _objects.Root.ServerObjects.ServerTriggers = serverTrigger;
                        node.Nodes.Add(serverTrigger);
                        if (initializeChilds)
                            ExpandSelectedNode(serverTrigger, true);
                    }
                    break;
                // Each leaf-query case follows the same pattern: fetch rows, then append one child
                // per row. A null result adds nothing, but the node is still marked as expanded,
                // so it stays empty until the tree is rebuilt.
                case ObjectType.Alert:
                    {
                        var resultTable = _context.GetAlerts();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.BackupDevice:
                    {
                        var resultTable = _context.GetBackupDevices();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Credential:

                    {
                        var resultTable = _context.GetCredentials();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Job:
                    {
                        var resultTable = _context.GetJobs();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.LinkedServer:
                    {
                        var resultTable = _context.GetLinkedServers();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Login:
                    {
                        var resultTable = _context.GetLogins();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Operator:
                    {
                        var resultTable = _context.GetOperators();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.ServerRole:
                    {
                        var resultTable = _context.GetServerRoles();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.ServerTrigger:
                    {
                        var resultTable = _context.GetServerTriggers();
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }

                // Lists the databases and registers each one in storage before creating its node.
                // The Database case later finds that entry by name.
                case ObjectType.Databases:
                    var databases = _context.GetDatabaseList();

                    foreach (var database in databases)
                    {
                        // One DatabaseObjects entry per listed name. The Database case matches it
                        // with FirstOrDefault on DatabaseName, so with duplicate names only the
                        // first entry is used.
                        _objects.Root.DatabaseObjects.Add(new DatabaseObjects(database));

                        // create a node for each database
                        var dbNode = new SqlObjectNode(database, ObjectType.Database, "Database");
                        // The condition that follows reads ProjectData without a null check. It is
                        // reached only when initializeChilds is true, which comes only from
                        // InitializeTree after ProjectData was found non-null. If the saved data
                        // holds the key "Sales", only the Sales node is built out in full.
                        node.Nodes.Add(dbNode);

                        // childs are saved, so we need to initialize the checkboxes
                        if (initializeChilds && ProjectData.SelectedObjectsTreeData.ContainsKey(database))
                            ExpandSelectedNode(dbNode, true);
                    }
                    break;
                case ObjectType.Database:
                    {
                        // Looks up the storage entry registered by the Databases case, using the
                        // node's text as the name.
                        var databaseObject = _objects.Root.DatabaseObjects.FirstOrDefault(a => a.DatabaseName == node.Text);

                        // When no entry matches, no folders are added, yet the node is still
                        // marked as expanded and stays empty.
                        if (databaseObject != null)
                        {
                            // Like Server Properties, this folder has no query case, so it never
                            // gains children.
                            databaseObject.DatabaseProperties = new SqlObjectNode("Database Properties", ObjectType.DatabaseProperties, "Folder", false);
                            node.Nodes.Add(databaseObject.DatabaseProperties);

                            {
                                var assembly = new SqlObjectNode("Assemblies", ObjectType.Assembly, "Folder");
                                // Every folder below is stored on the same DatabaseObjects entry,
                                // so that entry refers to the tree's own folder nodes for this
                                // database.
                                databaseObject.Assemblies = assembly;
                                node.Nodes.Add(assembly);
                                if (initializeChilds)
                                    ExpandSelectedNode(assembly, true);

                            }

                            {
                                var asymetricKey = new SqlObjectNode("Asymmetric Keys", ObjectType.AsymmetricKey, "Folder");
                                databaseObject.AsymmetricKeys = asymetricKey;
                                node.Nodes.Add(asymetricKey);
                                if (initializeChilds)
                                    ExpandSelectedNode(asymetricKey, true);
                            }

                            {
                                var certificate = new SqlObjectNode("Certificates", ObjectType.Certificate, "Folder");
                                databaseObject.Certificates = certificate;
                                node.Nodes.Add(certificate);
                                if (initializeChilds)
                                    ExpandSelectedNode(certificate, true);
                            }

                            {
                                var contract = new SqlObjectNode("Contracts", ObjectType.Contract, "Folder");
                                databaseObject.Contracts = contract;
                                node.Nodes.Add(contract);
                                if (initializeChilds)
                                    ExpandSelectedNode(contract, true);
                            }

                            {
                                var ddlTrigger = new SqlObjectNode("DDL Triggers", ObjectType.DDLTrigger, "Folder");
                                databaseObject.DdlTriggers = ddlTrigger;
                                node.Nodes.Add(ddlTrigger);
                                if (initializeChilds)
                                    ExpandSelectedNode(ddlTrigger, true);
                            }

                            {
                                var datatype = new SqlObjectNode("Datatypes", ObjectType.Datatype, "Folder");
                                databaseObject.Datatypes = datatype;
                                node.Nodes.Add(datatype);
                                if (initializeChilds)
                                    ExpandSelectedNode(datatype, true);
                            }

                            {
                                var def = new SqlObjectNode("Defaults", ObjectType.Default, "Folder");
                                databaseObject.Defaults = def;
                                node.Nodes.Add(def);
                                if (initializeChilds)
                                    ExpandSelectedNode(def, true);

                            }

                            {
                                var eventNotification = new SqlObjectNode("Event Notifications", ObjectType.EventNotification, "Folder");
                                databaseObject.EventNotifications = eventNotification;
                                node.Nodes.Add(eventNotification);
                                if (initializeChilds)
                                    ExpandSelectedNode(eventNotification, true);
                            }

                            {
                                var fullTextCatalog = new SqlObjectNode("Full Text Catalogs", ObjectType.FullTextCatalog, "Folder");
                                databaseObject.FullTextCatalogs = fullTextCatalog;
                                node.Nodes.Add(fullTextCatalog);
                                if (initializeChilds)
                                    ExpandSelectedNode(fullTextCatalog, true);
                            }

                            // When the connection reports Ver80, the STOPLISTs folder is left out
                            // of the tree, and FullTextStoplists on this database's entry is not
                            // assigned here.
                            if (SqlConnectionInformation.Instance.ServerVersion != SqlServerVersion.Ver80)
                            {
                                var fullTextStoplist = new SqlObjectNode("Full Text STOPLISTs", ObjectType.FullTextStopList, "Folder");
                                databaseObject.FullTextStoplists = fullTextStoplist;
                                node.Nodes.Add(fullTextStoplist);
                                if (initializeChilds)
                                    ExpandSelectedNode(fullTextStoplist, true);
                            }

                            {
                                var function = new SqlObjectNode("Functions", ObjectType.Function, "Folder");
                                databaseObject.Functions = function;
                                node.Nodes.Add(function);
                                if (initializeChilds)
                                    ExpandSelectedNode(function, true);
                            }

                            {
                                var messageType = new SqlObjectNode("Message Types", ObjectType.MessageType, "Folder");
                                databaseObject.MessageTypes = messageType;
                                node.Nodes.Add(messageType);
                                if (initializeChilds)
                                    ExpandSelectedNode(messageType, true);
                            }

                            {
                                var partitionFunction = new SqlObjectNode("Partition Functions", ObjectType.PartitionFunction, "Folder");
                                databaseObject.PartitionFunctions = partitionFunction;
                                node.Nodes.Add(partitionFunction);
                                if (initializeChilds)
                                    ExpandSelectedNode(partitionFunction, true);
                            }

                            {
                                var partitionScheme = new SqlObjectNode("Partition Schemes", ObjectType.PartitionScheme, "Folder");
                                databaseObject.PartitionSchemes = partitionScheme;
                                node.Nodes.Add(partitionScheme);
                                if (initializeChilds)
                                    ExpandSelectedNode(partitionScheme, true);
                            }

                            {
                                var queue = new SqlObjectNode("Queues", ObjectType.Queue, "Folder");
                                databaseObject.Queues = queue;
                                node.Nodes.Add(queue);
                                if (initializeChilds)
                                    ExpandSelectedNode(queue, true);
                            }

                            {
                                var remoteBinding = new SqlObjectNode("Remote Service Bindings", ObjectType.RemoteServiceBinding, "Folder");
                                databaseObject.RemoteServiceBindings = remoteBinding;
                                node.Nodes.Add(remoteBinding);
                                if (initializeChilds)
                                    ExpandSelectedNode(remoteBinding, true);
                            }

                            {
                                var role = new SqlObjectNode("Roles", ObjectType.Role, "Folder");
                                databaseObject.Roles = role;
                                node.Nodes.Add(role);
                                if (initializeChilds)
                                    ExpandSelectedNode(role, true);
                            }

                            {
                                var route = new SqlObjectNode("Routes", ObjectType.Route, "Folder");
                                databaseObject.Routes = route;
                                node.Nodes.Add(route);
                                if (initializeChilds)
                                    ExpandSelectedNode(route, true);
                            }

                            {
                                var rule = new SqlObjectNode("Rules", ObjectType.Rule, "Folder");
                                databaseObject.Rules = rule;
                                node.Nodes.Add(rule);
                                if (initializeChilds)
                                    ExpandSelectedNode(rule, true);
                            }

                            {
                                var schema = new SqlObjectNode("Schemas", ObjectType.Schema, "Folder");
                                databaseObject.Schemas = schema;
                                node.Nodes.Add(schema);
                                if (initializeChilds)
                                    ExpandSelectedNode(schema, true);
                            }

                            {
                                var service = new SqlObjectNode("Services", ObjectType.Service, "Folder");
                                databaseObject.Services = service;
                                node.Nodes.Add(service);
                                if (initializeChilds)
                                    ExpandSelectedNode(service, true);
                            }

                            {
                                var proc = new SqlObjectNode("Stored Procedures", ObjectType.Procedure, "Folder");
                                databaseObject.StoredProcedures = proc;
                                node.Nodes.Add(proc);
                                if (initializeChilds)
                                    ExpandSelectedNode(proc, true);
                            }

                            {
                                var symmetricKey = new SqlObjectNode("Symmetric Keys", ObjectType.SymmetricKey, "Folder");
                                databaseObject.SymmetricKeys = symmetricKey;
                                node.Nodes.Add(symmetricKey);
                                if (initializeChilds)
                                    ExpandSelectedNode(symmetricKey, true);
                            }

                            {
                                var synonym = new SqlObjectNode("Synonyms", ObjectType.Synonym, "Folder");
                                databaseObject.Synonyms = synonym;
                                node.Nodes.Add(synonym);
                                if (initializeChilds)
                                    ExpandSelectedNode(synonym, true);
                            }

                            {
                                var table = new SqlObjectNode("Tables", ObjectType.Table, "Folder");
                                databaseObject.Tables = table;
                                node.Nodes.Add(table);
                                if (initializeChilds)
                                    ExpandSelectedNode(table, true);
                            }

                            {
                                var trigger = new SqlObjectNode("Triggers", ObjectType.Trigger, "Folder");
                                databaseObject.Triggers = trigger;
                                node.Nodes.Add(trigger);
                                if (initializeChilds)
                                    ExpandSelectedNode(trigger, true);
                            }

                            {
                                var user = new SqlObjectNode("Users", ObjectType.User, "Folder");
                                databaseObject.Users = user;
                                node.Nodes.Add(user);
                                if (initializeChilds)
                                    ExpandSelectedNode(user, true);
                            }

                            {
                                var view = new SqlObjectNode("Views", ObjectType.View, "Folder");
                                databaseObject.Views = view;
                                node.Nodes.Add(view);
                                if (initializeChilds)
                                    ExpandSelectedNode(view, true);
                            }

                            {
                                var xmlSchema = new SqlObjectNode("XML Schema Collections", ObjectType.XmlSchemaCollection, "Folder");
                                databaseObject.XmlSchemaCollections = xmlSchema;
                                node.Nodes.Add(xmlSchema);
                                if (initializeChilds)
                                    ExpandSelectedNode(xmlSchema, true);
                            }


                        }
                        break;

                    }
                case ObjectType.Assembly:
                    {
                        // Database-level queries are scoped by node.database on the folder node
                        // being expanded, rather than by the folder's text.
                        var resultTable = _context.GetAssemblies(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.AsymmetricKey:
                    {
                        var resultTable = _context.GetAsymmetricKeys(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Certificate:
                    {
                        var resultTable = _context.GetCertificates(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Contract:
                    {
                        var resultTable = _context.GetContracts(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.DDLTrigger:
                    {
                        var resultTable = _context.GetDdlTriggers(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Datatype:
                    {
                        var resultTable = _context.GetDatatypes(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Default:
                    {
                        var resultTable = _context.GetDefaults(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.EventNotification:
                    {
                        var resultTable = _context.GetEventNotifications(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.FullTextCatalog:
                    {
                        var resultTable = _context.GetFullTextCatalogs(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.FullTextStopList:
                    {
                        var resultTable = _context.GetFullTextStopLists(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Function:
                    {
                        var resultTable = _context.GetFunctions(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.MessageType:
                    {
                        var resultTable = _context.GetMessageTypes(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.PartitionFunction:
                    {
                        var resultTable = _context.GetPartitionFunctions(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.PartitionScheme:
                    {
                        var resultTable = _context.GetPartitionSchemes(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Queue:
                    {
                        var resultTable = _context.GetQueues(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.RemoteServiceBinding:
                    {
                        var resultTable = _context.GetRemoteServiceBindings(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Role:
                    {
                        var resultTable = _context.GetRoles(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Route:
                    {
                        var resultTable = _context.GetRoutes(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Rule:
                    {
                        var resultTable = _context.GetRules(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Schema:
                    {
                        var resultTable = _context.GetSchemas(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Service:
                    {
                        var resultTable = _context.GetServices(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Procedure:
                    {
                        var resultTable = _context.GetProcedures(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.SymmetricKey:
                    {
                        var resultTable = _context.GetSymmetricKeys(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Synonym:
                    {
                        var resultTable = _context.GetSynonyms(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Table:
                    {
                        var resultTable = _context.GetTables(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.Trigger:
                    {
                        var resultTable = _context.GetTriggers(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.User:
                    {
                        var resultTable = _context.GetUsers(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.View:
                    {
                        var resultTable = _context.GetViews(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                        break;
                    }
                case ObjectType.XmlSchemaCollection:
                    {
                        var resultTable = _context.GetXmlSchemaCollections(node.database);
                        resultTable?.ForAll(t => AppendChildNode(node, t));
                    }
                    break;
                // Covers the property and parameter folders and any other type without a query
                // case. Nothing is added, but the flag below still marks the node as expanded.
                default:
                    break;
            }

            // set it to false only finally if no exception has occured
            node.FirstTimeExpand = false;
        }

        /// <summary>
        /// appends new child node to currently selected node based on values from an datarow
        /// </summary>
        /// <param name="selectedNode">currently selected node</param>
        /// <param name="r">datarow with name that will be appended</param>
        void AppendChildNode(SqlObjectNode selectedNode, System.Data.DataRow r)
        {
            // The child gets its folder's ObjectType. If it is expanded or reached by a check
            // cascade while its FirstTimeExpand is still set, ExpandSelectedNode takes the same
            // case as its folder.
            SqlObjectNode childNode = new SqlObjectNode(selectedNode.Type, (selectedNode.Type).ToString());
            // The row is handed to the node itself, so how the name and other values are read from
            // it is decided by SqlObjectNode.UpdateObject.
            childNode.UpdateObject(r);
            selectedNode.Nodes.Add(childNode);
        }

        /// <summary>
        /// Runs after every check change, whether from a mouse click or from code that sets Checked
        /// while the handler is attached.
        /// </summary>
        private void TreeAfterCheck(object sender, TreeViewEventArgs e)
        {
            // Here the delegate runs the work method directly, unlike the expand handler, which
            // re-enters itself.
            MethodInvoker mi = delegate
            {
                TreeViewAfterCheckWork(sender, e);
            };

            if (InvokeRequired)
                //control is owned by a different thread then the code executing here 
                this.BeginInvoke(mi);
            else
                TreeViewAfterCheckWork(sender, e);
        }

        /// <summary>
        /// Applies the cascade for one changed node. BeginUpdate and the EndUpdate in finally
        /// bracket all the redraws, including those caused by loading children.
        /// </summary>
        void TreeViewAfterCheckWork(object sender, TreeViewEventArgs e)
        {
            try
            {
                BeginUpdate();
                // Check path: it checks the ancestors with the handler detached, so they do not
                // cascade. It then loads this node's children and checks every descendant, loading
                // each one as the cascade reaches it.
                if (e.Node.Checked)
                {
                    // While detached, checking the parent chain does not rerun this method for
                    // each ancestor and so does not check their other children.
                    AfterCheck -= TreeAfterCheck;
                    if (e.Node.Parent != null)
                        SelectNode(e.Node.Parent); // select the parent of newly checked node
                    AfterCheck += TreeAfterCheck;
                    // The node is loaded before the downward pass, so a freshly checked folder has
                    // its rows to check. Checking the server node therefore queries every folder
                    // of every database.
                    ExpandSelectedNode(e.Node as SqlObjectNode, false);
                    // The handler is attached again before this call, so setting Checked on the
                    // descendants can raise AfterCheck for them as well.
                    ConnectCheckboxesDownward(e.Node.Nodes, e.Node.Checked);
                }
                else
                {
                    // Uncheck path: the downward pass only clears the children already loaded and
                    // never queries the server.
                    ConnectCheckboxesDownward(e.Node.Nodes, e.Node.Checked);
                    AfterCheck -= TreeAfterCheck;
                    // With the handler detached, each ancestor that no longer has any checked
                    // descendant is unchecked without starting its own downward cascade.
                    if (e.Node.Parent != null)
                        ConnectCheckboxesUpward(e.Node.Parent);
                    AfterCheck += TreeAfterCheck;
                }
            }
            catch (Exception ex)
            {
                // Any failure during the cascade is logged and reported, then swallowed. The user
                // sees no exception, and EndUpdate still runs.
                ErrorLogger.LogAndSendFile(
                    new SqlDocException("TreeView node state change error is caused by a node without a recognised initialization type.",
                    "Cannot read the node which initialization causes trouble. Please create new issue report according to this bug exception.",
                    ex));
            }
            finally
            {
                EndUpdate();
            }
        }

        /// <summary>
        /// Walks toward the root and unchecks each ancestor with no checked descendant. It stops at
        /// the first ancestor that still has one, and leaves that ancestor and the nodes above it
        /// unchanged. Example: P has children A (checked) and B. Unchecking B keeps P checked
        /// because of A; unchecking A as well unchecks P and continues at P's parent.
        /// </summary>
        void ConnectCheckboxesUpward(TreeNode currentNode)
        {
            var allChildrenNodesChecked = AllChildrenNodesChecked(currentNode);
            if (!allChildrenNodesChecked)
            {
                currentNode.Checked = false;
                if (currentNode.Parent != null)
                    ConnectCheckboxesUpward(currentNode.Parent);
            }
        }

        private static bool AllChildrenNodesChecked(TreeNode currentNode)
        {
            // Returns true when any descendant at any depth is checked, not only when all children
            // are. A node with no children returns false, because Any over an empty collection is
            // false.
            return currentNode.Nodes.Cast<TreeNode>().Any(x => x.Checked || AllChildrenNodesChecked(x));
        }

        /// <summary>
        /// Checks this node and every ancestor up to the root. Siblings and children are left
        /// untouched, and ancestors that are already checked are simply set again.
        /// </summary>
        void SelectNode(TreeNode currentNode)
        {
            currentNode.Checked = true;
            if (currentNode.Parent != null)
                SelectNode(currentNode.Parent);
        }

        /// <summary>
        /// Depth-first over the given collection. When checking, each node is expanded before its
        /// own children are visited, so the recursion reaches rows that have only just been loaded.
        /// When unchecking, nothing is loaded and only existing nodes change.
        /// </summary>
        void ConnectCheckboxesDownward(TreeNodeCollection checkedNode, bool check)
        {
            foreach (TreeNode node in checkedNode)
            {
                node.Checked = check;
                if (check)
                    ExpandSelectedNode(node as SqlObjectNode, false);
                ConnectCheckboxesDownward(node.Nodes, check);
            }
        }

        #endregion



        #region Properties

        /// <summary>
        /// Written only by InitializeTree and read only there, to decide between a bare server node
        /// and a full restore of the saved selection.
        /// </summary>
        private bool _runFullLoad;

        #endregion

        /// <summary>
        /// Static, so every ObjectTreeView shares one value, and it has to be set before
        /// InitializeTree. Null means there is no saved selection: InitializeTree then skips the
        /// full load, and none of the null-unsafe reads of it below are reached.
        /// </summary>
        public static Project.ProjectEventArgs ProjectData { get; set; }
    }
}
