' Builds two HTML fragments for a table's documentation page as XElements, one for the "Table Data
' Uses" result sets and one for the "Table Data Dependencies" result sets. Both methods filter the
' same rsColumn dictionary by QueryName and emit a header row followed by one row per matching
' entry. Cell values come from ProcessColumn, and headers come from GetColumnHeader against
' queryList. Links come from GetElementLink or GetDependencyLink using the rs entry. When nothing
' matches, either method returns a single paragraph instead of rows.
Imports SqlDocQueries
Imports DocumenterTypes

Partial Public Class TableQueries

    ''' <summary>
    ''' Each rsColumn entry whose QueryName is exactly "Table Data Uses" becomes one data row. The
    ''' rs argument is used only to build each row's link.
    ''' </summary>
    Private Function GetTableUses(ByVal rsColumn As Dictionary(Of Integer, ResultSet), ByVal queryList As QueryList, ByVal rs As KeyValuePair(Of Integer, ResultSet)) As XElement
        Dim tableUses = (From recordset In rsColumn
                         Where recordset.Value.QueryName = "Table Data Uses"
                         Select recordset).ToList()

        If tableUses.Count > 0 Then
            ' The returned element is a "Results" wrapper whose children are tr elements: the
            ' header row first, then the data rows.
            Dim results As New XElement("Results")
            Dim headerRow As New XElement("tr")
            Dim inst As XElement = New XElement("th", GetColumnHeader("Table Data Uses", "Instance", queryList))
            Dim db As XElement = New XElement("th", GetColumnHeader("Table Data Uses", "Database", queryList))
            ' The Schema header is a fixed string, unlike the other three headers, which are
            ' looked up in queryList.
            Dim sch As XElement = New XElement("th", "Schema")
            Dim tbl As XElement = New XElement("th", GetColumnHeader("Table Data Uses", "Table", queryList))
            headerRow.Add(inst)
            headerRow.Add(db)
            headerRow.Add(sch)
            headerRow.Add(tbl)
            ' Headers go in instance, database, schema, table order, so the cells added for each
            ' row below must keep that same order.
            results.Add(headerRow)

            For Each record In tableUses
                ' The Schema, DB, RefInstance and RefTable columns are read here and passed to
                ' ConvertToNativeDataType, which yields the text shown in the schema cell.
                Dim whValue As String = ProcessColumn("Schema", record, "Table Data Uses").GetValue()
                Dim collValue As String = ProcessColumn("DB", record, "Table Data Uses").GetValue()
                Dim instVale As String = ProcessColumn("RefInstance", record, "Table Data Uses").GetValue()
                Dim tbValue As String = ProcessColumn("RefTable", record, "Table Data Uses").GetValue()
                Dim schValue As String = CommonHtmlDocumentationHelper.ConvertToNativeDataType(whValue, collValue, instVale, tbValue)
                Dim row As New XElement("tr")
                Dim anchorElement As New XElement("a")
                ' The Database value becomes the link text, and the href is computed from the
                ' record together with rs.
                Dim hrefAttribute As New XAttribute("href", GetElementLink(record, rs))
                anchorElement.Add(hrefAttribute, ProcessColumn("Database", record, "Table Data Uses").GetValue())

                Dim instanceElement = New XElement("td", ProcessColumn("Instance", record, "Table Data Uses").GetValue())
                Dim databaseElement = New XElement("td", anchorElement)
                Dim schemaElement = New XElement("td", schValue)
                ' The Table value is rendered through ReturnTrueFalseImage with argument 3 rather
                ' than as raw text.
                Dim tableElement = New XElement("td", DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Table", record, "Table Data Uses").GetValue(), 3))
                row.Add(instanceElement)
                row.Add(databaseElement)
                row.Add(schemaElement)
                row.Add(tableElement)
                results.Add(row)
            Next
            Return results
        Else
            ' Reached when no entry has that QueryName, so the caller gets a p element instead of
            ' a Results wrapper.
            Dim rss As New XElement("p", New XText("No Table Data Uses Found"))
            Return rss
        End If

    End Function

    ''' <summary>
    ''' Generates a HTML section to display table data dependencies
    ''' </summary>
    Private Function GetTableDataDependencies(ByVal queryList As QueryList, ByVal rsColumn As Dictionary(Of Integer, ResultSet), ByVal rs As KeyValuePair(Of Integer, ResultSet))
        ' Uses the same filtering as GetTableUses but matches the "Table Data Dependencies" query
        ' name.
        Dim tableDependencies = (From recordset In rsColumn
                                 Where recordset.Value.QueryName = "Table Data Dependencies"
                                 Select recordset).ToList()

        If tableDependencies.Count > 0 Then
            Dim results As New XElement("Results")
            Dim headers As New XElement("tr")
            headers.Add(New XElement("th", GetColumnHeader("Table Data Dependencies", "Instance", queryList)))
            headers.Add(New XElement("th", GetColumnHeader("Table Data Dependencies", "Database", queryList)))
            headers.Add(New XElement("th", GetColumnHeader("Table Data Dependencies", "Schema", queryList)))
            headers.Add(New XElement("th", GetColumnHeader("Table Data Dependencies", "Table", queryList)))
            headers.Add(New XElement("th", GetColumnHeader("Table Data Dependencies", "Uses", queryList)))
            headers.Add(New XElement("th", GetColumnHeader("Table Data Dependencies", "Column", queryList)))
            headers.Add(New XElement("th", GetColumnHeader("Table Data Dependencies", "Updates", queryList)))
            ' Seven headers are added, and the seven cells added per row below follow the same
            ' order.
            results.Add(headers)

            For Each level In tableDependencies
                Dim row As New XElement("tr")
                ' The Instance value is the link text here, and unlike GetTableUses the link
                ' helper also receives queryList.
                Dim anchorElement As New XElement("a", New XAttribute("href", GetDependencyLink(level, queryList, rs)), ProcessColumn("Instance", level, "Table Data Dependencies").GetValue())
                row.Add(New XElement("td", anchorElement))
                row.Add(New XElement("td", ProcessColumn("Database", level, "Table Data Dependencies").GetValue()))
                ' Only Database is shown as plain text; the five remaining columns all go through
                ' ReturnTrueFalseImage with argument 3.
                row.Add(New XElement("td", DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Schema", level, "Table Data Dependencies").GetValue(), 3)))
                row.Add(New XElement("td", DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Table", level, "Table Data Dependencies").GetValue(), 3)))
                row.Add(New XElement("td", DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Uses", level, "Table Data Dependencies").GetValue(), 3)))
                row.Add(New XElement("td", DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column", level, "Table Data Dependencies").GetValue(), 3)))
                row.Add(New XElement("td", DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Updates", level, "Table Data Dependencies").GetValue(), 3)))
                results.Add(row)
            Next
            Return results
        Else
            ' A VB XML literal produces the p element returned when no dependency entries match.
            Dim mes = <p>No Table Specific Data Using This Table</p>
            Return mes
        End If

    End Function

End Class
