' Writes per-table storage figures to an indented UTF-8 XML file. A Tables root holds the database
' name, then one Table element per item giving name, schema, row count, index space used and data
' space used. It follows the same Tables, Database, Table, Name and Schema layout as
' AzureTableXmlWriter and adds the three size fields.
Imports System.IO
Imports System.Xml
Imports DocumenterTypes


Public Class TableStorageXmlWriter

    Public Shared Sub WriteXml(database as string, path as string, tableStorage as List(Of TableStorageInfo))
        Using writer As New XmlTextWriter(path, System.Text.Encoding.UTF8)
        writer.Formatting = Formatting.Indented

        writer.WriteStartDocument()
        writer.WriteStartElement("Tables")
        writer.WriteStartElement("Database")
        writer.WriteString(database)
        writer.WriteEndElement()
        For Each item In tableStorage
            writer.WriteStartElement("Table")
            writer.WriteStartElement("Name")
            writer.WriteString(item.Name)
            writer.WriteEndElement()
            writer.WriteStartElement("Schema")
            writer.WriteString(item.schema)
            writer.WriteEndElement()
            writer.WriteStartElement("RowCount")
            ' Values are written as they come, with no unit or formatting added here; WriteString
            ' escapes characters such as & and <.
            writer.WriteString(item.RowCount)
            writer.WriteEndElement()
             writer.WriteStartElement("IndexSpaceUsed")
            writer.WriteString(item.IndexSpaceUsed)
            writer.WriteEndElement()
            writer.WriteStartElement("DataSpaceUsed")
            writer.WriteString(item.dataSpaceUsed)
            writer.WriteEndElement()


            writer.WriteEndElement()
        Next
            writer.WriteEndElement()
            writer.Close()
        End Using
        
    End Sub

End Class
