namespace SqlTools
{
    /// <summary>
    /// The connection the user chose, shared by every part: the server, its version and the
    /// authentication to use.
    /// </summary>
    public class SqlConnectionInformation
    {
        private static readonly SqlConnectionInformation instance = new SqlConnectionInformation();

        public static SqlConnectionInformation Instance
        {
            get { return instance; }
        }

        public SqlServerInstance ServerInstance { get; set; }
        public SqlServerVersion ServerVersion { get; set; }
        public SqlAuthentication AuthenticationMode { get; set; }
        public SqlCredentials Credentials { get; set; }
    }
}
