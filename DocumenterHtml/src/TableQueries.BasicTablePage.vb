' Builds one HTML-style details page for a single table entry, writes it to disk and returns a
' link string for it. It reads fixed columns of the tbleDetls entry through ProcessColumn, runs
' "Query01" for the rows of a second grid, and reads indexedColumns for a link at the foot of the
' page. The page is saved with DocumenterHelper.PathConcat under Documenter.StoreDirectory, and
' the same Column17 and Column02 values name the file. If anything fails, it logs the error, tries
' to save an error page at that same file name, and as a last resort returns
' ReturnMainErrorPage(3).
Imports DocumenterHtml.DocumenterHtml
Imports DocumenterTypes
Imports SqlDocQueries
Imports System.Xml.Linq
Imports ErrorLibrary

Partial Public Class TableQueries


    ''' <summary>
    ''' tbleDetls is the entry read as "ResultSet01" for the summary grid and the file name,
    ''' originalQL is handed to ProcessQuery, and indexedColumns is read as "ResultSet02" for the
    ''' footer link. Every path returns a String built here or whatever ReturnMainErrorPage gives
    ''' back, typed as Object.
    ''' </summary>
    Private Function GenerateTableBasic(ByVal tbleDetls As KeyValuePair(Of Integer, ResultSet), ByVal originalQL As QueryList, ByVal indexedColumns As KeyValuePair(Of Integer, ResultSet)) As Object

        ' One Try covers the query, the page build and the write, so a failure in any of them
        ' leads to the error page rather than to the caller.
        Try

            ' Each entry of the returned dictionary is one row. The query below drops only the
            ' entry whose key equals tbleDetls.Key. It is deferred, so it is enumerated while the
            ' page literal is built, and any exception it raises lands in the Catch. An empty
            ' result leaves the second grid with just its header row.
            Dim columnResults As Dictionary(Of Integer, ResultSet) = Me.ProcessQuery("Query01", originalQL, 0, Documenter.DbName, Nothing)

            'Put it in its own object
            Dim columns = From ic As KeyValuePair(Of Integer, ResultSet) In columnResults
                                                              Where ic.Key <> tbleDetls.Key
                                                              Select ic

            ' The embedded expressions run while the literal is constructed, so each ProcessColumn
            ' call happens here, often twice for the same column. GetHeader gives the label cell
            ' and GetValue the data cell. Columns 04, 06, 07, 08 and 10 to 14 go through
            ' ReturnTrueFalseImage(…, 4) instead of being shown as text. Column15 and Column16
            ' together become the extended property block. The columns.Select adds one row of six
            ' cells (Column18 to Column23) for each remaining query entry.
            Dim page As XElement = _
            <tag01>
                <tag02>
                    <tag03 attr01="Value01" attr02="Value02"/>
                    <tag04 attr03="Value03" attr04="Value04" attr05="Value05"/>
                    <tag05>Text01</tag05>
                </tag02>
                <tag06>
                    <tag07><tag08 attr06="Value06" attr07="Value07"/>Text02<%= ProcessColumn("Column01", tbleDetls, "ResultSet01").GetValue() %></tag07>
                    <tag09>Text03</tag09>
                    <tag10 attr08="Value08">
                        <tag11>
                            <tag12>Text04</tag12>
                            <tag12>Text05</tag12>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column01", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= ProcessColumn("Column01", tbleDetls, "ResultSet01").GetValue() %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column02", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= ProcessColumn("Column02", tbleDetls, "ResultSet01").GetValue() %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column03", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= ProcessColumn("Column03", tbleDetls, "ResultSet01").GetValue() %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column04", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column04", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column05", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= ProcessColumn("Column05", tbleDetls, "ResultSet01").GetValue() %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column06", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column06", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column07", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column07", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column08", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column08", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column09", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= ProcessColumn("Column09", tbleDetls, "ResultSet01").GetValue() %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column10", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column10", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column11", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column11", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column12", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column12", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column13", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column13", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                        <tag11>
                            <tag13><%= ProcessColumn("Column14", tbleDetls, "ResultSet01").GetHeader() %></tag13>
                            <tag13><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("Column14", tbleDetls, "ResultSet01").GetValue(), 4) %></tag13>
                        </tag11>
                    </tag10>
                    <tag09>Text06</tag09>
                    <%= DocumenterHelper.ReturnExtendedProperty(ProcessColumn("Column15", tbleDetls, "ResultSet01").GetValue(), _
                                                                ProcessColumn("Column16", tbleDetls, "ResultSet01").GetValue()) %>
                    <tag09>Text07</tag09>
                    <tag10>
                        <tag11>
                            <tag12>Text08</tag12>
                            <tag12>Text09</tag12>
                            <tag12>Text10</tag12>
                            <tag12>Text11</tag12>
                            <tag12>Text12</tag12>
                            <tag12>Text13</tag12>
                        </tag11>
                        <%= columns.Select(Function(c) <tag11>
                                                           <tag13><%= ProcessColumn("Column18", c, "ResultSet01").GetValue() %></tag13>
                                                           <tag13><%= ProcessColumn("Column19", c, "ResultSet01").GetValue() %></tag13>
                                                           <tag13><%= ProcessColumn("Column20", c, "ResultSet01").GetValue() %></tag13>
                                                           <tag13><%= ProcessColumn("Column21", c, "ResultSet01").GetValue() %></tag13>
                                                           <tag13><%= ProcessColumn("Column22", c, "ResultSet01").GetValue() %></tag13>
                                                           <tag13><%= ProcessColumn("Column23", c, "ResultSet01").GetValue() %></tag13>
                                                       </tag11>) %>
                    </tag10>
                    <tag14 attr09="Value09">Text14</tag14>
                    <tag15 attr04=<%= "Value10" & ProcessColumn("Column17", indexedColumns, "ResultSet02").GetValue() & "Suffix01" %>>Text15<%= ProcessColumn("Column01", indexedColumns, "ResultSet02").GetValue() %></tag15>
                    <tag16/>
                    <tag15 attr04="Value12">Text16</tag15>
                </tag06>
            </tag01>

            ' The file name is "Path01", then Column17, then "Path02", then Column02, then
            ' "Suffix01", all from tbleDetls. The catch block rebuilds exactly this name, so both
            ' must change together.
            DocumenterHelper.PathConcat(Documenter.DbName, page, Documenter.StoreDirectory.FullName, _
                                        "Path01" & ProcessColumn("Column17", tbleDetls, "ResultSet01").GetValue() & "Path02" & ProcessColumn("Column02", tbleDetls, "ResultSet01").GetValue() & "Suffix01", _
                                        False)

            ' Only the prefix differs from the written file name. For example, Column17 = "A" and
            ' Column02 = "B" give "Path03APath02BSuffix01", while the file was saved as
            ' "Path01APath02BSuffix01".
            Return "Path03" & ProcessColumn("Column17", tbleDetls, "ResultSet01").GetValue() & "Path02" & ProcessColumn("Column02", tbleDetls, "ResultSet01").GetValue() & "Suffix01"

        Catch ex As Exception
            ' The flag is set before anything else in the handler, so the failure stays recorded
            ' even when the fallback page below is written.
            HasErrors = True
            ' The original exception is wrapped, so its details reach the log as the inner
            ' exception.
            ErrorLogger.Log(New SqlDocException("Error01", "Error02", ex))

            ' This nested Try is needed because the fallback calls ProcessColumn on tbleDetls
            ' again. If those values were what failed, the same exception would otherwise escape
            ' the function.
            Try

                ' The error page goes to the same file name as the normal page, so whatever was to
                ' be written there is replaced by an error page instead of being left missing.
                DocumenterHelper.PathConcat(Documenter.DbName, DocumenterHelper.ReturnErrorPage("Error03"), Documenter.StoreDirectory.FullName, _
                                            "Path01" & ProcessColumn("Column17", tbleDetls, "ResultSet01").GetValue() & "Path02" & ProcessColumn("Column02", tbleDetls, "ResultSet01").GetValue() & "Suffix01", _
                                            False)

                ' This string has the same tail as the success return but the "Path04" prefix, so
                ' the caller gets a different string when only the error page was written.
                Return "Path04" & ProcessColumn("Column17", tbleDetls, "ResultSet01").GetValue() & "Path02" & ProcessColumn("Column02", tbleDetls, "ResultSet01").GetValue() & "Suffix01"

            Catch iex As Exception
                ' Reached when even the file name or the error page cannot be produced. The inner
                ' exception is not logged, and the fixed argument 3 is passed unchanged.
                Return DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try

    End Function

End Class
