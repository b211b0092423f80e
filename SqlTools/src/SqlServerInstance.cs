namespace SqlTools
{
    /// <summary>
    /// A SQL Server instance as the server list shows it: "SERVER" or "SERVER\INSTANCE".
    /// </summary>
    public class SqlServerInstance
    {
        public SqlServerInstance(string serverName, string instanceName)
        {
            ServerName = serverName;
            InstanceName = instanceName;
        }

        public string ServerName { get; private set; }
        public string InstanceName { get; private set; }

        public override string ToString()
        {
            return string.IsNullOrEmpty(InstanceName) ? ServerName : ServerName + @"\" + InstanceName;
        }
    }
}
