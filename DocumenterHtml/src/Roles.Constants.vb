' Roles' file names, texts, error captions and selection keys.
Partial Public Class Roles

    Private Const Overview As String = "Roles.html"
    Private Const exceptionNestedDirectory As String = "Role_"
    Private Const exceptionNested As String = "Role_"
    Private Const exceptionDotHtml As String = ".html"
    Private Const exceptionProvider As String = "provider"
    Private Const exceptionProvidedBy As String = "Provided by SqlDoc"
    Private Const exceptionVersion As String = "version"
    Private Const exceptionDetailsGeneral As String = "The role details page could not be written."
    Private Const exceptionClassDescription As String = "class_desc"
    Private Const exceptionAdditionalProperties As String = "No additional properties."

    Private NotInheritable Class SelectedObjects
        Public Const ExtendedProperty As String = "[Roles]"
        Public Const MsDescription As String = "[Application Roles]"
    End Class

    Private NotInheritable Class ErrorFor
        Public Const SimpleDirectory As String = "Roles"
        Public Const CouldHaveBeenMainOrNested As String = "Role"
    End Class

    Private NotInheritable Class ResultSetNames
        Public Const PrincipalColumnPermission As String = "The permissions of the principal could not be read."
    End Class

End Class
