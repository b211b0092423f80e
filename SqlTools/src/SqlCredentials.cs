namespace SqlTools
{
    /// <summary>
    /// The login and password used with SQL Server authentication.
    /// </summary>
    public class SqlCredentials
    {
        public string UserName { get; set; }
        public string Password { get; set; }
    }
}
