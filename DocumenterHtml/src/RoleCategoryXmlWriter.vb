' Writes a database's security principals to an indented UTF-8 XML file. The SecurityPrincipals
' root holds the database name, an optional Categories list, and a RoleMembers list pairing each
' category with a member. Categories are written only when that list is not Nothing, whereas
' roleUsers is always iterated, so passing Nothing for it throws.
Imports System.IO
Imports System.Xml
Imports DocumenterTypes

Public Class RoleCategoryXmlWriter

   Public Shared Sub WriteXml(database As String,path as string, roleCategories as List(Of String), roleUsers As List(Of KeyValuePair(Of String, String)))
        Using writer As New XmlTextWriter(path, System.Text.Encoding.UTF8)
        writer.Formatting = Formatting.Indented

        writer.WriteStartDocument()
        writer.WriteStartElement("SecurityPrincipals")


        writer.WriteStartElement("Database")
        writer.WriteString(database)
        writer.WriteEndElement()

        ' An empty but non-null list still writes an empty Categories element, while Nothing
        ' leaves the element out.
        If  Not roleCategories Is Nothing Then

            writer.WriteStartElement("Categories")

            For Each idx In roleCategories
                writer.WriteStartElement("Category")
                writer.WriteString(idx)
                writer.WriteEndElement()
            Next


            writer.WriteEndElement()
        End If

        'qualified permissions
        writer.WriteStartElement("RoleMembers")
        ' Each pair becomes one RoleMember and repeated keys are kept, so one category can list
        ' many members.
        For Each item In roleUsers

            writer.WriteStartElement("RoleMember")
            writer.WriteStartElement("category")
            writer.WriteString(item.Key)
            writer.WriteEndElement()
            writer.WriteStartElement("member")
            writer.WriteString(item.Value)
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
        writer.WriteEndElement()

        writer.WriteEndElement()
        writer.Close()
        End Using
    End Sub
End Class
