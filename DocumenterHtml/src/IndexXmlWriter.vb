' Writes index metadata to an indented UTF-8 XML file. Under an Indexes root, each Index element
' carries the index name, schema, table, database and its column names as one string. Element
' names mix cases (name, database and columnNames beside Schema and Table), and XML names are
' case-sensitive, so readers must match them exactly.
Imports System.IO
Imports System.Xml
Imports DocumenterTypes


Public Class IndexXmlWriter

    Public Shared Sub WriteXml(path as string, indexes as List(Of IndexInfo))
        Using writer As New XmlTextWriter(path, System.Text.Encoding.UTF8)
        writer.Formatting = Formatting.Indented

        writer.WriteStartDocument()
        writer.WriteStartElement("Indexes")

        For Each item In indexes
            writer.WriteStartElement("Index")
            writer.WriteStartElement("name")
            writer.WriteString(item.name)
            writer.WriteEndElement()
            writer.WriteStartElement("Schema")
            writer.WriteString(item.Schema)
            writer.WriteEndElement()
            writer.WriteStartElement("Table")
            writer.WriteString(item.tableName)
            writer.WriteEndElement()
            writer.WriteStartElement("database")
            writer.WriteString(item.database)
            writer.WriteEndElement()
            writer.WriteStartElement("columnNames")
            writer.WriteString(item.columnNames)
            writer.WriteEndElement()
            writer.WriteEndElement()
        Next
            writer.WriteEndElement()
            writer.Close()
        End Using
        
    End Sub

End Class
