using System.Collections.Generic;
using System.Data;

namespace SqlTools
{
    /// <summary>
    /// The object lists a selector tree reads: the public methods of ObjectSelectorExecutionContext.
    /// </summary>
    public interface IObjectSelectorExecutionContext
    {
        string GetServerName();
        IEnumerable<string> GetDatabaseList();
        DataTable GetTables(string databaseName);
        DataTable GetViews(string databaseName);
        DataTable GetTriggers(string databaseName);
        DataTable GetUsers(string databaseName);
        DataTable GetXmlSchemaCollections(string databaseName);
        DataTable GetAssemblies(string databaseName);
        DataTable GetAsymmetricKeys(string databaseName);
        DataTable GetCertificates(string databaseName);
        DataTable GetContracts(string databaseName);
        DataTable GetDdlTriggers(string databaseName);
        DataTable GetDatatypes(string databaseName);
        DataTable GetDefaults(string databaseName);
        DataTable GetEventNotifications(string databaseName);
        DataTable GetFullTextCatalogs(string databaseName);
        DataTable GetFullTextStopLists(string databaseName);
        DataTable GetFunctions(string databaseName);
        DataTable GetMessageTypes(string databaseName);
        DataTable GetPartitionFunctions(string databaseName);
        DataTable GetPartitionSchemes(string databaseName);
        DataTable GetQueues(string databaseName);
        DataTable GetRemoteServiceBindings(string databaseName);
        DataTable GetRoles(string databaseName);
        DataTable GetRoutes(string databaseName);
        DataTable GetRules(string databaseName);
        DataTable GetSchemas(string databaseName);
        DataTable GetServices(string databaseName);
        DataTable GetProcedures(string databaseName);
        DataTable GetSymmetricKeys(string databaseName);
        DataTable GetSynonyms(string databaseName);
        DataTable GetAlerts();
        DataTable GetBackupDevices();
        DataTable GetCredentials();
        DataTable GetJobs();
        DataTable GetLinkedServers();
        DataTable GetLogins();
        DataTable GetOperators();
        DataTable GetServerRoles();
        DataTable GetServerTriggers();
    }
}
