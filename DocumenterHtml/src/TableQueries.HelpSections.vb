' Builds the per-table help sections of the HTML output as a list of XElement nodes.
' BuildTableHelpSections finds the rows in resultSets that match the current table, runs three
' help queries through ProcessQuery for each match, and turns every result into a header row plus
' data rows whose cells come from ProcessColumn. The TableQueriesDocumenter field supplies the
' database name to those queries. The caller receives Nothing when statistics are switched off, an
' empty list when no row matched, and otherwise the section elements headed by one leading title
' element.
Imports System.Xml.Linq
Imports DocumenterTypes

Partial Public Class TableQueries

    ''' <summary>
    ''' Holds the documenter whose DbName is passed to every help query, so it must be assigned
    ''' before BuildTableHelpSections runs; otherwise reading DbName throws a
    ''' NullReferenceException.
    ''' </summary>
    Private TableQueriesDocumenter As DocumenterHtml

    ''' <summary>
    ''' Returns the elements for every row of resultSets whose schema and name match currentTable,
    ''' in the order the dictionary enumerates them; queries supplies both the query definitions and
    ''' the header text.
    ''' </summary>
    Private Function BuildTableHelpSections(ByVal queries As SqlDocQueries.QueryList, ByVal resultSets As Dictionary(Of Integer, SqlDocQueries.ResultSet), currentTable As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As List(Of XElement)
        ' With the statistics switch off the result is Nothing, not an empty list, so callers must
        ' check for Nothing before adding the result.
        If TestSwiches.DocumenterSwitches.DocumentStatistics = False Then
            Return Nothing
        End If

        ' Collects output from every matching row, so two matching rows yield two full sets of
        ' sections in one list.
        Dim elements As New List(Of XElement)
        For Each tableRow As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In resultSets
            ' Rows are matched on TABLE_NAME and TABLE_SCHEMA, so a same-named table in another
            ' schema does not match.
            Dim tableNameColumn As SqlDocQueries.ResultSetColumn = ProcessColumn("TABLE_NAME", currentTable, "p_sp_help")
            If tableNameColumn.Equals(ProcessColumn("TABLE_NAME", tableRow, "p_sp_help")) AndAlso ProcessColumn("TABLE_SCHEMA", currentTable, "p_sp_help").GetValue() = ProcessColumn("TABLE_SCHEMA", tableRow, "p_sp_help").GetValue() Then
                ' Forms the schema-qualified name, e.g. schema "dbo" and table "Orders" give
                ' "dbo.Orders", which is passed to all three help queries.
                Dim fullTableName As String = String.Join("", ProcessColumn("TABLE_SCHEMA", tableRow, "p_sp_help").GetValue() & "." & ProcessColumn("TABLE_NAME", tableRow, "p_sp_help").GetValue())
                ' All three help queries run once for each matching row, against the database
                ' named in TableQueriesDocumenter.
                Dim columnRows As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("p_sp_help", queries, QueryType.p_sp_help, TableQueriesDocumenter.DbName, fullTableName)
                Dim constraintRows As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("p_sp_helpconstraint", queries, QueryType.p_sp_help, TableQueriesDocumenter.DbName, fullTableName)
                Dim indexRows As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("p_sp_helpindex", queries, QueryType.p_sp_help, TableQueriesDocumenter.DbName, fullTableName)

                ' Each matching row adds six elements: a title and then either a table or a
                ' fallback element for columns, constraints and indexes in turn.
                Dim columnsTitle As New XElement("chtmlbdfntdj", "chtmlbdfntdk")

                elements.Add(columnsTitle)

                'columns
                If columnRows.Count > 0 Then
                    Dim columnsTable As New XElement("chtmlbdgp")
                    ' Header text is looked up per query name and column name, so the header order
                    ' here must match the cell order built in the loop below.
                    Dim columnNameHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_help", "Column_name", queries))
                    Dim typeHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_help", "Type", queries))
                    Dim computedHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_help", "Computed", queries))
                    Dim lengthHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_help", "Length", queries))
                    Dim precHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_help", "Prec", queries))
                    Dim scaleHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_help", "Scale", queries))
                    Dim nullableHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_help", "Nullable", queries))
                    Dim trimHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_help", "TrimTrailingBlanks", queries))
                    Dim headerRow As New XElement("chtmlbdgo")
                    headerRow.Add(columnNameHeader, typeHeader, computedHeader, lengthHeader, precHeader, scaleHeader, nullableHeader, trimHeader)
                    columnsTable.Add(headerRow)

                    ' One data row is added per result row, carrying the same eight columns in the
                    ' same order as the header row.
                    For Each columnRow As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In columnRows
                        Dim dataRow As New XElement("chtmlbdgo")
                        Dim columnNameCell As New XElement("chtmlbdgz", ProcessColumn("Column_name", columnRow, "p_sp_help").GetValue())
                        Dim typeCell As New XElement("chtmlbdgz", ProcessColumn("Type", columnRow, "p_sp_help").GetValue())
                        Dim computedCell As New XElement("chtmlbdgz", ProcessColumn("Computed", columnRow, "p_sp_help").GetValue())
                        Dim lengthCell As New XElement("chtmlbdgz", ProcessColumn("Length", columnRow, "p_sp_help").GetValue())
                        Dim precCell As New XElement("chtmlbdgz", ProcessColumn("Prec", columnRow, "p_sp_help").GetValue())
                        Dim scaleCell As New XElement("chtmlbdgz", ProcessColumn("Scale", columnRow, "p_sp_help").GetValue())
                        Dim nullableCell As New XElement("chtmlbdgz", ProcessColumn("Nullable", columnRow, "p_sp_help").GetValue())
                        ' Only "YES", compared case-insensitively through ToUpper, selects
                        ' Check.png; any other value, including "No" or an empty string, selects
                        ' CheckNoColor.png.
                        Dim trimCell As New XElement("chtmlbdgz", DocumenterHelper.ReturnTrueFalseImage(If(ProcessColumn("TrimTrailingBlanks", columnRow, "p_sp_help").GetValue.ToUpper = "YES", "Check.png", "CheckNoColor.png"), 3))

                        dataRow.Add(columnNameCell, typeCell, computedCell, lengthCell, precCell, scaleCell, nullableCell, trimCell)
                        columnsTable.Add(dataRow)
                    Next

                    elements.Add(columnsTable)
                Else
                    Dim noColumns As New XElement("chtmlbdfntdq", "chtmlbdfntdl")
                    elements.Add(noColumns)
                End If

                'constraints
                Dim constraintsTitle As New XElement("chtmlbdfntdj", "chtmlbdfntdm")
                elements.Add(constraintsTitle)
                ' The constraint section follows the same pattern as the columns, with three cells
                ' per row taken from the constraint query.
                If constraintRows.Count > 0 Then
                    Dim constraintsTable As New XElement("chtmlbdgp")
                    Dim keysHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_helpconstraint", "Constraint_keys", queries))
                    Dim constraintTypeHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_helpconstraint", "Constraint_Type", queries))
                    Dim constraintNameHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_helpconstraint", "Constraint_Name", queries))
                    Dim constraintHeaderRow As New XElement("chtmlbdgo")
                    ' The header row is attached before its cells are added; since LINQ to XML
                    ' attaches an unparented element rather than copying it, cells added
                    ' afterwards still appear in the table.
                    constraintsTable.Add(constraintHeaderRow)
                    constraintHeaderRow.Add(keysHeader, constraintTypeHeader, constraintNameHeader)

                    For Each constraintRow As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In constraintRows
                        Dim dataRow As New XElement("chtmlbdgo")
                        Dim keysCell As New XElement("chtmlbdgz", ProcessColumn("Constraint_keys", constraintRow, "p_sp_helpconstraint").GetValue())
                        Dim constraintTypeCell As New XElement("chtmlbdgz", ProcessColumn("Constraint_Type", constraintRow, "p_sp_helpconstraint").GetValue())
                        Dim constraintNameCell As New XElement("chtmlbdgz", ProcessColumn("Constraint_Name", constraintRow, "p_sp_helpconstraint").GetValue())
                        dataRow.Add(keysCell, constraintTypeCell, constraintNameCell)
                        constraintsTable.Add(dataRow)
                    Next
                    elements.Add(constraintsTable)
                Else
                    Dim noConstraints As New XElement("chtmlbdfntdq", "chtmlbdfntdn")
                    elements.Add(noConstraints)
                End If

                'indexes
                Dim indexesTitle As New XElement("chtmlbdfntdj", "chtmlbdfntdo")

                elements.Add(indexesTitle)
                ' The index section lists five columns per row, and an empty result yields the
                ' fallback element in place of a table.
                If indexRows.Count > 0 Then
                    Dim indexesTable As New XElement("chtmlbdgp")
                    Dim indexNameHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_helpindex", "index_name", queries))
                    Dim indexDescriptionHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_helpindex", "index_description", queries))
                    Dim indexKeysHeader As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_helpindex", "index_keys", queries))
                    Dim indexColumn4Header As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_helpindex", "index_column_4", queries))
                    Dim indexColumn5Header As New XElement("chtmlbdgt", TablesColumnHeader("p_sp_helpindex", "index_column_5", queries))
                    Dim indexHeaderRow As New XElement("chtmlbdgo")
                    ' As with constraints, the header row is placed in the table first and filled
                    ' afterwards.
                    indexesTable.Add(indexHeaderRow)
                    indexHeaderRow.Add(indexNameHeader, indexDescriptionHeader, indexKeysHeader, indexColumn4Header, indexColumn5Header)

                    ' Cell order here mirrors the five headers added above.
                    For Each indexRow As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In indexRows
                        Dim dataRow As New XElement("chtmlbdgo")
                        Dim indexNameCell As New XElement("chtmlbdgz", ProcessColumn("index_name", indexRow, "p_sp_helpindex").GetValue())
                        Dim indexDescriptionCell As New XElement("chtmlbdgz", ProcessColumn("index_description", indexRow, "p_sp_helpindex").GetValue())
                        Dim indexKeysCell As New XElement("chtmlbdgz", ProcessColumn("index_keys", indexRow, "p_sp_helpindex").GetValue())
                        Dim indexColumn4Cell As New XElement("chtmlbdgz", ProcessColumn("index_column_4", indexRow, "p_sp_helpindex").GetValue())
                        Dim indexColumn5Cell As New XElement("chtmlbdgz", ProcessColumn("index_column_5", indexRow, "p_sp_helpindex").GetValue())
                        dataRow.Add(indexNameCell, indexDescriptionCell, indexKeysCell, indexColumn4Cell, indexColumn5Cell)
                        indexesTable.Add(dataRow)
                    Next
                    elements.Add(indexesTable)
                Else
                    Dim noIndexes As New XElement("chtmlbdfntdq", "chtmlbdfntdp")
                    elements.Add(noIndexes)
                End If


            End If
        Next
        ' The leading title goes in only when something was emitted. For example, one matching row
        ' gives six elements, and inserting the title at index zero makes seven; with no match the
        ' list stays empty and gets no title.
        If elements.Count > 0 Then
            Dim sectionTitle As New XElement("chtmlbdfntdr", "chtmlbdfntds")
            elements.Insert(0, sectionTitle)
        End If
        Return elements
    End Function

End Class
