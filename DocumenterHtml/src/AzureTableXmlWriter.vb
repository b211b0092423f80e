' Writes a list of tables to an indented UTF-8 XML file. The root is Tables; it holds one Database
' element with the database name, followed by one Table element per item with Name and Schema
' children.
Imports System.IO
Imports System.Xml
Imports DocumenterTypes


Public Class AzureTableXmlWriter

    Public Shared Sub WriteXml(database as string, path as string, tables as List(Of TableInfo))
        Using writer As New XmlTextWriter(path, System.Text.Encoding.UTF8)
        writer.Formatting = Formatting.Indented

        writer.WriteStartDocument()
        writer.WriteStartElement("Tables")
        writer.WriteStartElement("Database")
        writer.WriteString(database)
        writer.WriteEndElement()

        For Each item In tables
            writer.WriteStartElement("Table")
            writer.WriteStartElement("Name")
            writer.WriteString(item.Name)
            writer.WriteEndElement()
            writer.WriteStartElement("Schema")
            writer.WriteString(item.schema)
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
            ' Ends the Tables root opened before the loop. An empty list still gives a valid
            ' document holding only the Database element.
            writer.WriteEndElement()
            writer.Close()
        End Using
        
    End Sub

End Class
