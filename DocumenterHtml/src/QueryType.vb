''' <summary>
''' SimpleQuery is 0, so an unset QueryType means simple.
''' </summary>
Public Enum QueryType
    SimpleQuery
    ComplexQuery
    ' Other names the writers pass for the same two kinds. A simple query's results are read by
    ' database name; a complex query's results by database name and then by a key.
    Standard = SimpleQuery
    Simple = SimpleQuery
    Normal = SimpleQuery
    NormalQuery_SimpleResult = SimpleQuery
    NormalDocumentation = SimpleQuery
    BasicQuery = SimpleQuery
    Query = SimpleQuery
    Main = SimpleQuery
    Info = SimpleQuery
    GeneralInfo = SimpleQuery
    Description = SimpleQuery
    DdlDetails = SimpleQuery
    ExcludeColumn = SimpleQuery
    SummaryOnly = SimpleQuery
    [Select] = SimpleQuery
    Root = SimpleQuery
    ResultSet = SimpleQuery
    MULTI = SimpleQuery
    LeftPane = SimpleQuery
    GetData = SimpleQuery
    ServerQuery = SimpleQuery
    Executable = SimpleQuery
    Filtered = SimpleQuery
    ActionOne = SimpleQuery
    Content = SimpleQuery
    Parameterized = ComplexQuery
    DEPENDENCY = ComplexQuery
    DatabaseStatistics = ComplexQuery
    TableQuery_Normal = ComplexQuery
    p_sp_help = ComplexQuery
    _single = ComplexQuery
    Index = ComplexQuery
End Enum
