''' <summary>
''' Plain data holder for one column-level permission entry, covering the column, object, schema,
''' grantee, permission, state and grantor, with every value, identifiers included, kept as a
''' string.
''' </summary>
Public Class PrincipalColumnPermissionRow
    Public Property ColumnName As String
    Public Property MajorId As String
    Public Property MinorId As String
    Public Property GranteePrincipalId As String
    Public Property SchemaId As String
    Public Property SchemaName As String
    Public Property ObjectName As String
    Public Property ObjectType As String
    Public Property PermissionName As String
    Public Property State As String
    Public Property Grantor As String
End Class
