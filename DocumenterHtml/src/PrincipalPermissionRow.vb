''' <summary>
''' Plain data holder for one permission entry, covering the class, type, schema, object, grantee,
''' permission, state and grantor, with all values stored as unvalidated strings.
''' </summary>
Public Class PrincipalPermissionRow
    Public Property ClassId As String
    Public Property MajorId As String
    Public Property SchemaName As String
    Public Property ObjectName As String
    Public Property TypeDesc As String
    Public Property TypeShortcut As String
    Public Property GranteePrincipalId As String
    Public Property PermissionName As String
    Public Property State As String
    Public Property Grantor As String
End Class
