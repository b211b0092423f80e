' Writes each database's current collation to an indented UTF-8 XML file. The root is Collations,
' with one Collation element per item holding Database and Collation children.
Imports System.IO
Imports System.Xml
Imports DocumenterTypes


Public Class CollationXmlWriter

    Public Shared Sub WriteXml(path as string, collations as List(Of Azure.Collation))
        Using writer As New XmlTextWriter(path, System.Text.Encoding.UTF8)
        writer.Formatting = Formatting.Indented

        writer.WriteStartDocument()
        writer.WriteStartElement("Collations")

        For Each item In collations
            writer.WriteStartElement("Collation")
            writer.WriteStartElement("Database")
            writer.WriteString(item.database)
            writer.WriteEndElement()
            ' The inner element reuses the name Collation, so a reader selecting Collation
            ' elements by name must tell the outer record apart from this value child.
            writer.WriteStartElement("Collation")
            writer.WriteString(item.CurrentCollation)
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
            writer.WriteEndElement()
            writer.Close()
        End Using
        
    End Sub

End Class
