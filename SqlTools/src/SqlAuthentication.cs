namespace SqlTools
{
    public enum SqlAuthentication
    {
        Windows,
        Sql
    }
}
