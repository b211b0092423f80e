namespace SqlTools
{
    /// <summary>
    /// The major version of the connected server. The parts name the same versions several ways;
    /// each alias has the value of the version it names.
    /// </summary>
    public enum SqlServerVersion
    {
        Unknown = 0,
        Sql2000 = 8,
        Ver80 = Sql2000,
        Ver2000 = Sql2000,
        SqlServer2000 = Sql2000,
        v2000 = Sql2000,
        Two000 = Sql2000,
        Sql2005 = 9,
        Sql2005Up = Sql2005,
        Sql90 = Sql2005,
        Ver2005 = Sql2005,
        SqlServer2005 = Sql2005,
        v2005 = Sql2005,
        Two005 = Sql2005,
        Sql2008 = 10,
        Sql100 = Sql2008,
        SqlServer2008 = Sql2008,
        Sql2012 = 11
    }
}
