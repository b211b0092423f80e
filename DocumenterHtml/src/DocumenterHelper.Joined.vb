' The column-level permission tables the writers call, joined to the private builders of
' DocumenterHelper that stood under other names.
Partial Public Class DocumenterHelper

    Public Shared Function ReturnColumnLevelPermissionsForObject(ByRef columnPermissions As IQueryable(Of ObjectColumnPermissionRow),
                                                                 ByRef QueriesProxy As Hack,
                                                                 ByRef HasErrors As Boolean,
                                                                 ByRef ErrorHeader As String,
                                                                 ByRef ErrorMessage As String,
                                                                 ByRef database As String,
                                                                 ByRef server As String,
                                                                 ByRef objectName As String) As XElement
        Return ReturnColumnPermissionsForPrincipal(columnPermissions)
    End Function

    Public Shared Function ReturnColumnLevelPermissionsForPrincipal(ByRef columnPermissions As IQueryable(Of PrincipalColumnPermissionRow),
                                                                    ByRef QueriesProxy As Hack,
                                                                    ByRef HasErrors As Boolean,
                                                                    ByRef ErrorHeader As String,
                                                                    ByRef ErrorMessage As String,
                                                                    ByRef database As String,
                                                                    ByRef server As String,
                                                                    ByRef objectName As String) As XElement
        Return ReturnColumnPermissionsForPrincipal(columnPermissions)
    End Function

End Class
