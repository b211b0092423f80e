' Two TableQueries functions render foreign key result sets as XML table markup: one for keys
' pointing to this entity and one for keys leaving it. Each one turns its input into a list and
' returns a lone "a" element with a message when the list is empty. Otherwise it builds a "thead"
' element holding one header row of "th" cells from TablesColumnHeader. It then adds one "tr" per
' result set, with "td" values read through ProcessColumn and ResultSetColumn.GetValue. Cells are
' positional, so each row's cell order must match its header order.
Imports SqlDocQueries
Imports DocumenterTypes

Partial Public Class TableQueries

    Private Function ForeignKeysToTable(source As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList) As XElement
        ' The empty namespace makes the message element an unqualified "a" rather than one bound
        ' to a namespace.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim messageName = ns.GetName("a")
        ' Enumerating the source once into a list lets the count check and the loop below work on
        ' the same items.
        Dim resultSets = source.ToList
        ' With no result sets, callers get a message element instead of table markup, so the
        ' returned element's name varies.
        If resultSets.Count = 0 Then
            Dim message = New XElement(messageName)
            message.Add("No Foreign Keys to this Entity")
            Return message
        End If
        ' The header row and every data row are all added as children of this single "thead"
        ' element.
        Dim table As New XElement("thead")
        Dim headerRow As New XElement("tr")
        ' Each header cell passes the field "Name", its display label and the query list to
        ' TablesColumnHeader.
        Dim fromColumnHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "From Column", queries))
        Dim nameHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "Name", queries))
        Dim parentTableHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "Parent Table", queries))
        Dim parentColumnsHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "Parent Columns", queries))
        Dim parentSchemaHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "Parent Schema", queries))
        Dim definitionHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "Definition", queries))
        ' This order fixes the six columns; the data cells below are added in the same order.
        headerRow.Add(fromColumnHeader)
        headerRow.Add(nameHeader)
        headerRow.Add(parentTableHeader)
        headerRow.Add(parentColumnsHeader)
        headerRow.Add(parentSchemaHeader)
        headerRow.Add(definitionHeader)
        table.Add(headerRow)
        For Each rs In resultSets

            Dim row As New XElement("tr")
            ' Schema, table and column names are read only to build the link; none of them is
            ' shown as a cell of its own.
            Dim schemaName As String = ResultSetColumn.GetValue(Me.ProcessColumn("From Schema", rs, "Name"))
            Dim tableName As String = ResultSetColumn.GetValue(Me.ProcessColumn("From Table", rs, "Name"))
            Dim columnName As String = ResultSetColumn.GetValue(Me.ProcessColumn("Name", rs, "Name"))
            ' The link sits in the second cell, under the "Name" header, and is built for the
            ' "Tables" section through QueriesProxy.
            Dim columnLink As XElement = DocumenterHelper.LinkToColumn(schemaName, tableName, columnName, "Tables", TableQueriesDocumenter.QueriesProxy)
            Dim fromColumnCell As XElement = New XElement("td", ResultSetColumn.GetValue(Me.ProcessColumn("From Column", rs, "Name")))
            Dim linkCell As XElement = New XElement("td", columnLink)
            Dim parentTableCell As XElement = New XElement("td", ResultSetColumn.GetValue(Me.ProcessColumn("Parent Table", rs, "Name")))
            ' The Parent Columns value goes through ReturnTrueFalseImage with 2 rather than being
            ' written as plain text.
            Dim parentColumnsCell As XElement = New XElement("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(Me.ProcessColumn("Parent Columns", rs, "Name")), 2))
            Dim parentSchemaCell As XElement = New XElement("td", ResultSetColumn.GetValue(Me.ProcessColumn("Parent Schema", rs, "Name")))
            Dim definitionCell As XElement = New XElement("td", ResultSetColumn.GetValue(Me.ProcessColumn("Definition", rs, "Name")))
            ' Appended in header order so that each value lines up under its label.
            row.Add(fromColumnCell)
            row.Add(linkCell)
            row.Add(parentTableCell)
            row.Add(parentColumnsCell)
            row.Add(parentSchemaCell)
            row.Add(definitionCell)
            table.Add(row)
        Next
        Return table
    End Function
    ''' <summary>
    ''' Builds the table of foreign keys leaving this table. Here parent is used only when WriteTableEntryPage
    ''' builds the anchor id.
    ''' </summary>
    Private Function ForeignKeysFromTable(source As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList, parent As KeyValuePair(Of Integer, ResultSet)) As XElement
        ' Same unqualified "a" message element as in the incoming keys table.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim messageName = ns.GetName("a")
        Dim resultSets = source.ToList
        ' An empty list returns the "No Foreign Keys from" message instead of a table.
        If resultSets.Count = 0 Then
            Dim message = New XElement(messageName)
            message.Add("No Foreign Keys from this Entity")
            Return message
        End If
        Dim table As New XElement("thead")
        Dim headerRow As New XElement("tr")
        ' This table has four columns, and From Column comes first because its cell carries the
        ' anchor id.
        Dim fromColumnHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "From Column", queries))
        Dim fromTableHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "From Table", queries))
        Dim fromSchemaHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "From Schema", queries))
        Dim nameHeader As XElement = New XElement("th", Me.TablesColumnHeader("Name", "Name", queries))
        headerRow.Add(fromColumnHeader)
        headerRow.Add(fromTableHeader)
        headerRow.Add(fromSchemaHeader)
        headerRow.Add(nameHeader)
        table.Add(headerRow)
        ' WriteTableEntryPage runs once per row, each time with the same parent.
        For Each rs In resultSets

            Dim row As New XElement("tr")
            ' The id from WriteTableEntryPage, built from this entry and parent, makes this cell addressable as an
            ' HTML fragment target.
            Dim anchor As XElement = New XElement("td", New XAttribute("id", Me.WriteTableEntryPage(rs, queries, parent)), ResultSetColumn.GetValue(Me.ProcessColumn("From Column", rs, "Name")))
            ' The anchored cell serves as the From Column cell, so every row keeps its id.
            Dim fromColumnCell As XElement = anchor
            Dim fromTableCell As XElement = New XElement("td", ResultSetColumn.GetValue(Me.ProcessColumn("From Table", rs, "Name")))
            Dim fromSchemaCell As XElement = New XElement("td", ResultSetColumn.GetValue(Me.ProcessColumn("From Schema", rs, "Name")))
            Dim nameCell As XElement = New XElement("td", ResultSetColumn.GetValue(Me.ProcessColumn("Name", rs, "Name")))
            ' Appended in the header's order: From Column, From Table, From Schema, Name.
            row.Add(fromColumnCell)
            row.Add(fromTableCell)
            row.Add(fromSchemaCell)
            row.Add(nameCell)
            table.Add(row)
        Next
        Return table
    End Function

End Class
