''' <summary>
''' SimpleQuery is 0, so an unset QueryType means simple.
''' </summary>
Public Enum QueryType
    SimpleQuery
    ComplexQuery
End Enum
