''' <summary>
''' Holds one column-level permission entry as plain, settable text: the ids, schema, object,
''' permission name and state, and grantor and grantee. Every field is a String, so ids are never
''' parsed or checked.
''' </summary>
Public Class ObjectColumnPermissionRow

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
	Public Property Grantee As String
	Public Property GranteeType As String

End Class
