' Builds the statistics section of a view's documentation as a list of HTML-style XElements. For
' each result set whose DatabaseName column equals that of the current result set, it joins Owner
' and ObjectName into a filter string and runs three statistics queries with it. Each query then
' yields an h3 heading followed by either a table, with a header row and one row per returned
' entry, or an h4 "No data" marker. The whole feature is gated by a documenter switch, and a
' leading paragraph is added only when some output was produced.
Partial Public Class Views

#Region " Fields "

#End Region

#Region " Processes "

    ''' <summary>
    ''' Produces the XElements that document the current database's statistics.
    ''' </summary>
    ''' <remarks>
    ''' Summary of changes:
    ''' -  Linq to XML change
    ''' </remarks>
    Private Function ProcessStatistics(ByVal queries As SqlDocQueries.QueryList, ByVal resultSets As Generic.Dictionary(Of Integer, SqlDocQueries.ResultSet), ByVal currentResultSet As Generic.KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Generic.List(Of XElement)
        ' When statistics documentation is switched off, callers get Nothing rather than an empty
        ' list, so they must handle both results.
        If Not TestSwiches.DocumenterSwitches.DocumentStatistics Then
            Return Nothing
        End If

        ' Variables
        Dim statement As String = ""

        ' Create the list of XElements to return
        Dim las As New Generic.List(Of XElement)

        ' Get the statistics
        For Each Item In resultSets

            ' Ensure that only the ResultSet that belongs to
            '   the selected database gets produced.
            If SqlDocQueries.ResultSetColumn.Equals(ProcessColumn("DatabaseName", currentResultSet), ProcessColumn("DatabaseName", Item)) Then

                ' Generate the Where condition
                statement = ProcessColumn("Owner", Item).GetValue & "." & ProcessColumn("ObjectName", Item).GetValue

                ' Query the database
                Dim databaseStats As Generic.Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("DatabaseStatistics", queries, QueryType.DatabaseStatistics, ViewsDocumenter.DbName, statement)
                ' All three queries share the same QueryType, database name and Owner.ObjectName
                ' filter string and differ only in the query name, so each gets its own result
                ' dictionary.
                Dim indexStats As Generic.Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("IndexStatistic", queries, QueryType.DatabaseStatistics, ViewsDocumenter.DbName, statement)
                Dim tableStats As Generic.Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("TableStatistic", queries, QueryType.DatabaseStatistics, ViewsDocumenter.DbName, statement)

                '<h3>Statistics</h3>
                Dim element As New XElement("h3", "Statistics")
                ' Headings are added inside the loop, so a database with two matching result sets
                ' produces two full sets of three statistics sections, one after the other.
                las.Add(element)

                ' Document each database entry or create a No Data.
                If databaseStats.Count > 0 Then

                    ' Create the document table.
                    Dim tble As New XElement("table")

                    ' Create the header row.
                    Dim begin As New XElement("tr",
                        New XElement("th", ViewsColumnHeader("DatabaseStatistics", "ColumnId", queries)),
                        New XElement("th", ViewsColumnHeader("DatabaseStatistics", "Rows", queries)),
                        New XElement("th", ViewsColumnHeader("DatabaseStatistics", "DataPages", queries)),
                        New XElement("th", ViewsColumnHeader("DatabaseStatistics", "RowsPerPages", queries)),
                        New XElement("th", ViewsColumnHeader("DatabaseStatistics", "DataSize", queries)),
                        New XElement("th", ViewsColumnHeader("DatabaseStatistics", "IndexSize", queries)),
                        New XElement("th", ViewsColumnHeader("DatabaseStatistics", "CreateDate", queries)),
                        New XElement("th", ViewsColumnHeader("DatabaseStatistics", "Statistics", queries))
                    )
                    ' The header row goes in before any data rows, and its eight columns line up
                    ' by position with the eight cells built below, so the two lists must be
                    ' changed together.
                    tble.Add(begin)

                    ' Each dictionary entry is passed whole to ProcessColumn, which pulls the
                    ' named column out of that entry's result set.
                    For Each row In databaseStats
                        ' The Statistics cell is normalised before it is turned into an image:
                        ' "True" or "TRUE" upper-cases to "TRUE" and becomes "true", while any
                        ' other value, such as "1" or an empty string, becomes "false".
                        Dim r1 As New XElement("tr",
                            New XElement("td", ProcessColumn("ColumnId", row).GetValue),
                            New XElement("td", ProcessColumn("Rows", row).GetValue),
                            New XElement("td", ProcessColumn("DataPages", row).GetValue),
                            New XElement("td", ProcessColumn("RowsPerPages", row).GetValue),
                            New XElement("td", ProcessColumn("DataSize", row).GetValue),
                            New XElement("td", ProcessColumn("IndexSize", row).GetValue),
                            New XElement("td", ProcessColumn("CreateDate", row).GetValue),
                            New XElement("td", DocumenterHelper.ReturnTrueFalseImage(If(ProcessColumn("Statistics", row).GetValue.ToUpper = "TRUE", "true", "false"), 3))
                        )
                        ' Rows are appended in the dictionary's enumeration order, so the table
                        ' order follows the order in which ProcessQuery filled the dictionary.
                        tble.Add(r1)
                    Next
                    ' The table is added to the result list only after all its rows exist, so it
                    ' always follows its own h3 heading.
                    las.Add(tble)

                Else
                    ' <h4>No data</h4>
                    las.Add(New XElement("h4", "No data"))

                End If

                ' Index Statistic
                '<h3>Index statistic</h3>
                las.Add(New XElement("h3", "Index statistic"))     ' Index Statistic

                ' Document each database entry or create a No Data.
                If indexStats.Count > 0 Then

                    ' Create the document table.
                    Dim tble As New XElement("table")

                    ' Create the header row.
                    Dim begin As New XElement("tr",
                        New XElement("th", ViewsColumnHeader("IndexStatistic", "IndexName", queries)),
                        New XElement("th", ViewsColumnHeader("IndexStatistic", "NumberOfValues", queries)),
                        New XElement("th", ViewsColumnHeader("IndexStatistic", "Density", queries))
                    )
                    ' Three header cells here match by position the three data cells built for
                    ' each index row.
                    tble.Add(begin)

                    ' Each entry yields one table row of index name, number of values and density.
                    For Each row In indexStats
                        Dim r1 As New XElement("tr",
                            New XElement("td", ProcessColumn("IndexName", row).GetValue),
                            New XElement("td", ProcessColumn("NumberOfValues", row).GetValue),
                            New XElement("td", ProcessColumn("Density", row).GetValue)
                        )
                        ' Index rows keep the dictionary's order, the same as the database
                        ' statistics table.
                        tble.Add(r1)
                    Next
                    ' The index table or its "No data" marker always sits between the "Index
                    ' statistic" heading and the next heading.
                    las.Add(tble)

                Else
                    '   <h4>No data</h4>
                    las.Add(New XElement("h4", "No data"))
                End If

                ' Table Statistic
                '   <h3>Table statistic</h3>
                las.Add(New XElement("h3", "Table statistic"))     ' Table Statistic

                ' Document each database entry or create a No Data.
                If tableStats.Count > 0 Then

                    ' Create the document table.
                    Dim tble As New XElement("table")

                    ' Create the header row.
                    Dim begin As New XElement("tr",
                        New XElement("th", ViewsColumnHeader("TableStatistic", "ColumnId", queries)),
                        New XElement("th", ViewsColumnHeader("TableStatistic", "ColumnName", queries)),
                        New XElement("th", ViewsColumnHeader("TableStatistic", "LastUpdated", queries)),
                        New XElement("th", ViewsColumnHeader("TableStatistic", "RowModified", queries)),
                        New XElement("th", ViewsColumnHeader("TableStatistic", "RowCount", queries))
                    )
                    ' Five header cells here match by position the five data cells built for each
                    ' table row.
                    tble.Add(begin)

                    ' Each entry yields one row for a single column's statistics.
                    For Each row In tableStats
                        ' ColumnId and ColumnName also appear in the header row above, so adding a
                        ' cell here needs a matching header cell there.
                        Dim r1 As New XElement("tr",
                            New XElement("td", ProcessColumn("ColumnId", row).GetValue),
                            New XElement("td", ProcessColumn("ColumnName", row).GetValue),
                            New XElement("td", ProcessColumn("LastUpdated", row).GetValue),
                            New XElement("td", ProcessColumn("RowModified", row).GetValue),
                            New XElement("td", ProcessColumn("RowCount", row).GetValue)
                        )
                        ' Rows keep the dictionary's order, as in the other two tables.
                        tble.Add(r1)
                    Next
                    ' The table statistics table or its marker closes the group of sections for
                    ' this result set.
                    las.Add(tble)

                Else
                    '   <h4>No data</h4>
                    las.Add(New XElement("h4", "No data"))
                End If

            End If
        Next

        ' Insert a header paragraph when there is content
        If las.Count > 0 Then
            ' The list is non-empty only if at least one result set matched the database. For
            ' example, one match with all three queries empty gives three h3 and three h4
            ' elements, and the paragraph makes seven.
            Dim prag As New XElement("p", "Not used")
            ' Inserting at index 0 puts the paragraph ahead of the first statistics heading rather
            ' than after the last section.
            las.Insert(0, prag)
        End If
        ' When no result set matches the current database, an empty list comes back with no
        ' paragraph.
        Return las

    End Function

#End Region

End Class
