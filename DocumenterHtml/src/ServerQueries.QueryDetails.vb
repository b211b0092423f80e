' Builds one HTML detail page for a single query row and returns that page's relative link.
' FindRelatedTableChart lays out the page as an XElement tree of property tables, a relations
' diagram and navigation links. Each cell reads its header and value from the row through
' ProcessColumn and ResultSetColumn. The page is written to disk under the store directory. If
' anything fails, the method sets the shared DocumenterHtml.HasErrors flag, logs the exception,
' and tries to write and link an error page instead, with ReturnMainErrorPage as the last
' fallback.
Imports ErrorLibrary

Partial Public Class ServerQueries

    ''' <summary>
    ''' Returns the link to the written page, so callers can use it directly as an href; the same
    ''' hierarchy and class-name values name both the file written and the link returned.
    ''' </summary>
    Private Function FindRelatedTableChart(ByVal rsPair As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByVal qry As SqlDocQueries.QueryList, ByVal objName As String) As String
        ' Everything, including the page build and the file write, sits inside this Try, so any
        ' column lookup or I/O failure ends in the error-page branch rather than reaching the
        ' caller.
        Try
            ' These two resource strings become the column headers of the relations diagram built
            ' further down.
            Dim headerList As New List(Of String)
            headerList.Add(My.Resources._ThisTable)
            headerList.Add(My.Resources._To)
            ' The diagram helper takes a list of row pairs; only the current row goes in, so the
            ' diagram shows relations for this one query alone.
            Dim fromRsPairList As New List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))
            fromRsPairList.Add(rsPair)
            ' The page has three property tables. Most rows show one column, but some are built
            ' through CreatePropertyRow and some merge two columns: 06 with 07 and 08 with 09
            ' through CombineValues, and 13 with 14 through JoinValues. Column 15 goes through
            ' FormatFlag, column 16 through ConvertHHMMSSIntegerToReadableFormat, and column 19
            ' through FormatValue. The back link points at "Hierarchy_" plus the row's hierarchy
            ' value, labelled with objName.
            Dim page As XElement = New XElement("Page",
                New XElement("Head",
                    New XElement("MetaInfo", New XAttribute("Key", "MetaKey"),
                                             New XAttribute("Value", "MetaValue")),
                    New XElement("StyleLink", New XAttribute("Relation", "StyleRelation"),
                                              New XAttribute("Target", "Style.css"),
                                              New XAttribute("Kind", "StyleKind")),
                    New XElement("Title", "Query Details")),
                New XElement("Body",
                    New XElement("Heading", "Query: ", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._CoreSQLClassName, rsPair))),
                    New XElement("SectionTitle", "Section 1"),
                    New XElement("Table",
                        New XElement("Row", New XElement("HeaderCell", "Property"), New XElement("HeaderCell", "Value")),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(My.Resources._CoreSQLClassName, rsPair))),
                                            New XElement("Cell", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._CoreSQLClassName, rsPair)))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(My.Resources._ClassName, rsPair))),
                                            New XElement("Cell", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._ClassName, rsPair)))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column03", rsPair))),
                                            New XElement("Cell", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column03", rsPair)))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column04", rsPair))),
                                            New XElement("Cell", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column04", rsPair)))),
                        CreatePropertyRow(SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column05", rsPair)),
                                          SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column05", rsPair))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column06", rsPair))),
                                            New XElement("Cell", CombineValues(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column06", rsPair)),
                                                                               SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column07", rsPair))))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column08", rsPair))),
                                            New XElement("Cell", CombineValues(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column08", rsPair)),
                                                                               SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column09", rsPair))))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column10", rsPair))),
                                            New XElement("Cell", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column10", rsPair)))),
                        CreatePropertyRow(SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column11", rsPair)),
                                          SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column11", rsPair))),
                        CreatePropertyRow(SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column12", rsPair)),
                                          SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column12", rsPair)))),
                    CreateRelationsDiagram(fromRsPairList, headerList, "Related Items"),
                    New XElement("SectionTitle", "Section 2"),
                    New XElement("Table",
                        New XElement("Row", New XElement("HeaderCell", "Property"), New XElement("HeaderCell", "Value")),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column13", rsPair))),
                                            New XElement("Cell", JoinValues(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column13", rsPair)),
                                                                            SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column14", rsPair))))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column15", rsPair))),
                                            New XElement("Cell", FormatFlag(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column15", rsPair))))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column16", rsPair))),
                                            New XElement("Cell", DocumenterHelper.ConvertHHMMSSIntegerToReadableFormat(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column16", rsPair))))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column17", rsPair))),
                                            New XElement("Cell", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column17", rsPair))))),
                    New XElement("SectionTitle", "Section 3"),
                    New XElement("Table",
                        New XElement("Row", New XElement("HeaderCell", "Property"), New XElement("HeaderCell", "Value")),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column18", rsPair))),
                                            New XElement("Cell", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column18", rsPair)))),
                        New XElement("Row", New XElement("Cell", SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Column19", rsPair))),
                                            New XElement("Cell", FormatValue(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Column19", rsPair)))))),
                    New XElement("Note", New XAttribute("Style", "NoteStyle"), "Note"),
                    New XElement("Link", New XAttribute("Target", "Hierarchy_" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._SQLHierarchy, rsPair)) & ".html"),
                                         "Back to ",
                                         objName),
                    New XElement("Break"),
                    New XElement("Link", New XAttribute("Target", "Index.html"), "Index")))
            ' The file name joins the hierarchy and class-name values with an underscore under
            ' Pages\; for example, hierarchy "12" and class name "Orders" give
            ' Pages\12_Orders.html in the store directory. The final True differs from the False
            ' used when writing the error page.
            DocumenterHelper.PathConcat(String.Empty, page, _Documenter.StoreDirectory.FullName, "Pages\" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._SQLHierarchy, rsPair)) & "_" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._ClassName, rsPair)) & ".html", True)
            ' Built the same way as the file name at the previous step but with a forward slash,
            ' so it resolves as a relative URL; for the example above it returns
            ' "Pages/12_Orders.html". Changing one without the other would break the link.
            Return "Pages/" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._SQLHierarchy, rsPair)) & "_" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._ClassName, rsPair)) & ".html"
        Catch ex As Exception
            ' The shared flag records that the run had a failure even though this method still
            ' hands back a usable link.
            DocumenterHtml.HasErrors = True
            ' The logged exception names this method and carries the original exception as its
            ' inner cause.
            ErrorLogger.Log(New SqlDocException("ServerQueries.FindRelatedTableChart", My.Resources._ErrorBubble, ex))
            ' The error-page path repeats the same column lookups that may have caused the first
            ' failure, so it gets its own guard.
            Try
                Dim errorPage As XElement = DocumenterHelper.ReturnErrorPage("Unable to document this query.")
                ' The "Error_" prefix keeps the error file apart from the normal page name for the
                ' same row, so a half-written normal page is not reused.
                DocumenterHelper.PathConcat(String.Empty, errorPage, _Documenter.StoreDirectory.FullName, "Pages\Error_" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._SQLHierarchy, rsPair)) & "_" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._ClassName, rsPair)) & ".html", False)
                ' Mirrors the error file name with a forward slash, so the caller links to the
                ' error page just written.
                Return "Pages/Error_" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._SQLHierarchy, rsPair)) & "_" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources._ClassName, rsPair)) & ".html"
            Catch innerEx As Exception
                ' If even the error page cannot be built or named, the method still returns
                ' whatever ReturnMainErrorPage gives for argument 2, so no exception escapes to
                ' the caller.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

End Class
