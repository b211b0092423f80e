using Microsoft.SqlServer.Management.Common;
using Microsoft.SqlServer.Management.Smo;
using SqlTools;
using System.Collections.Specialized;
using System.Data.SqlClient;
using System.Text;

namespace ScriptObject
{
    public sealed class ObjectScripter
    {
        private static readonly ObjectScripter instance;

        private ServerConnection serverConnection;
        private Server server;

        private static readonly ScriptingOptions scriptingOptions;

        /// <summary>
        /// Runs once per AppDomain. It opens a connection to master, and every ScriptObject call
        /// reuses that connection. If opening fails, the type initializer fails and Instance can no
        /// longer be used.
        /// </summary>
        static ObjectScripter()
        {
            instance = new ObjectScripter();
            string connectionString = SqlHelper.GetConnectionStringForMasterDb();
            SqlConnection sqlConnection = new SqlConnection(connectionString);

            sqlConnection.Open();

            instance.serverConnection = new ServerConnection(sqlConnection);
            instance.server = new Server(instance.serverConnection);

            // These options are shared by all calls. Extended properties and role memberships are
            // added to the generated scripts.
            ScriptingOptions options = new ScriptingOptions();
            options.ExtendedProperties = true;
            options.IncludeDatabaseRoleMemberships = true;

            scriptingOptions = options;
        }

        public static ObjectScripter Instance
        {
            get
            {
                return instance;
            }
        }

        /// <summary>
        /// Only closes an open connection. Calling this more than once does nothing after the first
        /// call.
        /// </summary>
        public void Disconnect()
        {
            if (serverConnection != null && serverConnection.IsOpen)
            {
                serverConnection.Disconnect();
            }
        }

        /// <summary>
        /// Builds the creation script for one object. A non-empty typeName takes priority and
        /// selects the parent-dependent lookups; objectType is only used when typeName is null or
        /// empty. parentId is used only for table and view triggers.
        /// </summary>
        public string ScriptObject(string databaseName, DatabaseObjectTypes objectType, int objectId, string typeName = "", int parentId = 0)
        {
            StringCollection scriptLines = null;

            // A null result means the server or the database could not be reached. This is
            // different from the "unavailable" notice, which means the object was not found or
            // produced no script.
            if (server == null) return null;

            Database database = server.Databases[databaseName];

            if (database == null) return null;

            IScriptable scriptable = null;
            bool encryptedObj = false;
            bool isScriptable = true;

            if (!string.IsNullOrEmpty(typeName))
            {
                // deal with the objects that are dependant on a parent object for retrieval
                switch (typeName)
                {
                    case SqlParser.SQLOBJ_JOB:         //SQLAgent Job?
                        scriptable = server.JobServer.Alerts.ItemById(objectId);
                        break;
                    case SqlParser.SQLOBJ_DATABASEDDLTRI:     //Database DDL Trigger?
                        DatabaseDdlTrigger exDatabaseDdlTrigger = database.Triggers.ItemById(objectId);
                        scriptable = exDatabaseDdlTrigger;
                        // Encrypted objects are still found, but they get the encrypted notice
                        // instead of being passed to Script.
                        if (exDatabaseDdlTrigger != null && exDatabaseDdlTrigger.IsEncrypted) isScriptable = false;
                        break;
                    case SqlParser.SQLOBJ_TRIGGER:     //Table or View Trigger?
                        Table exTable = database.Tables.ItemById(parentId);
                        if (exTable != null)
                        {
                            Trigger exTableTrigger = exTable.Triggers.ItemById(objectId);
                            scriptable = exTableTrigger;
                            if (exTableTrigger != null && exTableTrigger.IsEncrypted) isScriptable = false;
                        }
                        // If no table trigger was found, parentId is tried as a view id, because a
                        // trigger can belong to either.
                        if (scriptable == null)
                        {
                            View exView = database.Views.ItemById(parentId);
                            if (exView != null)
                            {
                                Trigger exViewTrigger = exView.Triggers.ItemById(objectId);
                                scriptable = exViewTrigger;
                                if (exViewTrigger != null && exViewTrigger.IsEncrypted) isScriptable = false;
                            }
                        }
                        break;
                    case SqlParser.SQLOBJ_DATABASE:     //database object?
                        scriptable = database;
                        break;
                    case SqlParser.SQLOBJ_ROLE:     //Role Parent?
                        IScriptable appRole = database.ApplicationRoles.ItemById(objectId);
                        // The id is looked up as an application role first, then as a database
                        // role.
                        if (appRole == null)
                            appRole = database.Roles.ItemById(objectId);
                        scriptable = appRole;
                        break;
                    case SqlParser.SQLOBJ_LOGIN:     //Login Parent?
                        scriptable = server.Logins.ItemById(objectId);
                        break;
                    case SqlParser.SQLOBJ_CREDENTIAL:     //Credential?
                        try
                        {
                            Credential credential = server.Credentials.ItemById(objectId);
                            if (credential != null)
                            {
                                SqlExecutionModes newExecMode = server.ConnectionContext.SqlExecutionModes;
                                // With CaptureSql set, SMO records the statements Create would run
                                // instead of sending them to the server, so the credential is only
                                // scripted here and never actually created.
                                server.ConnectionContext.SqlExecutionModes = SqlExecutionModes.CaptureSql;
                                try
                                {
                                    credential.Create();
                                    scriptLines = new StringCollection();
                                    if (server.ConnectionContext.CapturedSql.Text.Count > 0)
                                    {
                                        // Only the last captured statement is kept; earlier
                                        // captured text, including statements from earlier calls on
                                        // the shared connection, is ignored.
                                        scriptLines.Add(server.ConnectionContext.CapturedSql.Text[server.ConnectionContext.CapturedSql.Text.Count - 1]);
                                    }
                                    else
                                    {
                                        // An empty line still counts as one entry, so the
                                        // "unavailable" notice below is not substituted for a
                                        // credential that captured nothing.
                                        scriptLines.Add(string.Empty);
                                    }
                                }
                                finally
                                {
                                    // The previous execution mode has to be restored, even when
                                    // Create throws, before any other object is scripted through
                                    // this shared connection.
                                    server.ConnectionContext.SqlExecutionModes = newExecMode;
                                }
                                // This flag makes the generic scripting step below leave the
                                // captured credential lines alone.
                                encryptedObj = true;
                            }
                        }
                        catch { }
                        break;
                }
            }
            else
            {
                // we don't know the underlying type but we have the generic type
                switch (objectType)
                {
                    case DatabaseObjectTypes.ServiceBroker:
                        scriptable = database.ServiceBroker.Services.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.DatabaseAuditSpecification:
                        scriptable = database.DatabaseAuditSpecifications.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.DatabaseEncryptionKey:
                        scriptable = database.DatabaseEncryptionKey;
                        break;
                    case DatabaseObjectTypes.Default:
                        scriptable = database.Defaults.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.FullTextCatalog:
                        scriptable = database.FullTextCatalogs.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.FullTextStopList:
                        scriptable = database.FullTextStopLists.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.MessageType:
                        scriptable = database.ServiceBroker.MessageTypes.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.PartitionFunction:
                        scriptable = database.PartitionFunctions.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.PartitionScheme:
                        scriptable = database.PartitionSchemes.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.PlanGuide:
                        scriptable = database.PlanGuides.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.RemoteServiceBinding:
                        scriptable = database.ServiceBroker.RemoteServiceBindings.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.Rule:
                        scriptable = database.Rules.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.Schema:
                        scriptable = database.Schemas.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.ServiceContract:
                        scriptable = database.ServiceBroker.ServiceContracts.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.ServiceQueue:
                        scriptable = database.ServiceBroker.Queues.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.ServiceRoute:
                        scriptable = database.ServiceBroker.Routes.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.SqlAssembly:
                        scriptable = database.Assemblies.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.StoredProcedure:
                        StoredProcedure exStoredProcedure = database.StoredProcedures.ItemById(objectId);
                        scriptable = exStoredProcedure;
                        if (exStoredProcedure != null && exStoredProcedure.IsEncrypted) isScriptable = false;
                        break;
                    case DatabaseObjectTypes.Synonym:
                        scriptable = database.Synonyms.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.Table:
                        scriptable = database.Tables.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.User:
                        scriptable = database.Users.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.UserDefinedAggregate:
                        scriptable = database.UserDefinedAggregates.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.UserDefinedDataType:
                        scriptable = database.UserDefinedDataTypes.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.UserDefinedFunction:
                        UserDefinedFunction exUserDefinedFunction = database.UserDefinedFunctions.ItemById(objectId);
                        scriptable = exUserDefinedFunction;
                        if (exUserDefinedFunction != null && exUserDefinedFunction.IsEncrypted) isScriptable = false;
                        break;
                    case DatabaseObjectTypes.UserDefinedTableTypes:
                        scriptable = database.UserDefinedTableTypes.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.UserDefinedType:
                        scriptable = database.UserDefinedTypes.ItemById(objectId);
                        break;
                    case DatabaseObjectTypes.View:
                        View exView = database.Views.ItemById(objectId);
                        scriptable = exView;
                        if (exView != null && exView.IsEncrypted) isScriptable = false;
                        break;
                    case DatabaseObjectTypes.XmlSchemaCollection:
                        scriptable = database.XmlSchemaCollections.ItemById(objectId);
                        break;
                }
            }

            // encryptedObj is set only by the credential path, whose lines were already captured
            // above.
            if (scriptable != null && !encryptedObj)
            {
                if (isScriptable)
                {
                    scriptLines = scriptable.Script(scriptingOptions);
                }
                else
                {
                    scriptLines = new StringCollection();
                    scriptLines.Add(SqlParser.SQLJOB_ENCRYPTED);
                }
            }

            // A lookup miss, an unhandled type or an empty script all end up here as the single
            // "unavailable" line.
            if (scriptLines == null || scriptLines.Count == 0)
            {
                scriptLines = new StringCollection();
                scriptLines.Add(SqlParser.SQLJOB_UNAVAILABLE);
            }

            return AggregateScriptLines(scriptLines);
        }

        /// <summary>
        /// Joins the lines with "\n" after each one, so the result always ends with a newline.
        /// </summary>
        private static string AggregateScriptLines(StringCollection scriptLines)
        {
            StringBuilder sb = new StringBuilder();
            foreach (string line in scriptLines)
            {
                sb.AppendFormat("{0}\n", line);
            }

            // Tabs become single spaces before the banner-comment replacements run.
            sb.Replace("\t", " ").Replace("/****** ", "/****** ").Replace(" ******/", " ******/").Replace(" Script Date: ", " Script Date: ").Replace(" ******\n", " ******/\n").Replace("******/ ", "******/");

            return sb.ToString();
        }
    }
}
