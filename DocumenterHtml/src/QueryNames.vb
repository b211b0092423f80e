' Query keys of the roles and tables writers (ObjectSelectorStorage's names where one has the same meaning).
Friend NotInheritable Class QueryNames

    Private Sub New()
    End Sub

    Public Const FUNCTION_DETAILS As String = "Tables_UsedByUserDefinedFunctions"
    Public Const GetClassColumnReferences As String = "Roles_Prest"
    Public Const GetClassDescriptionsByClassForPrincipal As String = "Roles_ClassDescriptions"
    Public Const GetColumnLevelPermissionsByClassForPrincipal As String = "Roles_Prest"
    Public Const GetColumnLevelPermissionsForPrincipal As String = "Roles_Prest"
    Public Const GetExtendedProperties As String = "Roles_ExtendedProperties"
    Public Const GetRolePrincipals As String = "Roles_Prest"
    Public Const GetRoles As String = "Roles_Documentation"
    Public Const USER_VIEW_FUNCTIONS As String = "Tables_UsedByUserDefinedFunctions"

End Class
