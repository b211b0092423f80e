' Other names the view writers set for the same fields of a column permission row.
Partial Public Class ObjectColumnPermissionRow

    Public Property Permission As String
        Get
            Return PermissionName
        End Get
        Set(value As String)
            PermissionName = value
        End Set
    End Property

    Public Property Owner As String
        Get
            Return SchemaName
        End Get
        Set(value As String)
            SchemaName = value
        End Set
    End Property

    Public Property Type As String
        Get
            Return ObjectType
        End Get
        Set(value As String)
            ObjectType = value
        End Set
    End Property

    Public Property Column As String
        Get
            Return ColumnName
        End Get
        Set(value As String)
            ColumnName = value
        End Set
    End Property

End Class
