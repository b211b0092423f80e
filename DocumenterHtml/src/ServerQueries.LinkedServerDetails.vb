' Builds a detail page for one linked server as an XElement tree and saves it under the
' documenter's store directory. LinkedServerLogins reads each value through ProcessColumn and the
' SqlDocQueries.ResultSetColumn helpers, then lays the values out as a grid of label and value
' rows. Before becoming cell content, several values go through FormatLinkedServerValue,
' ConvertLinkedServerType, ConvertLinkedServerRemoteCollation or
' DocumenterHelper.ReturnTrueFalseImage. The finished tree is written once with
' DocumenterHelper.PathConcat, and the method returns a string built from the same column value
' that names the file. On failure it sets the shared DocumenterHtml.HasErrors flag, logs the
' exception and writes an error page under that same name instead.
Partial Public Class ServerQueries

    ''' <summary>
    ''' The whole key/result-set pair is handed to ProcessColumn for every lookup. The caller gets
    ''' the same string shape whether the detail page or the error page was written, and gets
    ''' ReturnMainErrorPage(2)'s result only when not even the error page can be written.
    ''' </summary>
    Private Function LinkedServerLogins(ByVal linkedServer As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String

        ' With an empty namespace every XName below is unqualified, so the written elements carry
        ' no namespace or xmlns declaration.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        ' The row, header and cell names are created once and reused across all 24 grid rows (one
        ' header row plus 23 data rows).
        Dim rowName As XName = ns.GetName(n.nk(-421642136))
        Dim headerName As XName = ns.GetName(n.nk(-421642141))
        Dim cellName As XName = ns.GetName(n.nk(-421642214))

        Try
            ' The whole tree is built in one expression before anything is written, so an
            ' exception from any lookup or formatter reaches the Catch before a file exists and no
            ' half-built page is saved. The grid's first row uses headerName for both cells, and
            ' every later row is a label cell followed by a value cell. Of the 23 data rows, 21
            ' take their label from GetHeader, while the ConvertLinkedServerType and
            ' ConvertLinkedServerRemoteCollation rows use fixed labels. The remote-collation value
            ' is computed from two columns. For the values, eight rows show the raw GetValue
            ' result, two use FormatLinkedServerValue, one each use the two Convert helpers, ten
            ' use ReturnTrueFalseImage with argument 2, and the last row is raw again:
            ' 8+2+1+1+10+1 gives 23. Each row calls ProcessColumn twice with the same key, so
            ' changing a column means changing both keys in that row. The heading reuses the first
            ' row's key. A raw value of Nothing is ignored as XElement content, which leaves that
            ' cell empty.
            Dim page As XElement = _
                New XElement(ns.GetName(n.nk(-421642040)),
                    New XElement(ns.GetName(n.nk(-421641987)),
                        New XElement(ns.GetName(n.nk(-421641994)),
                            New XAttribute(ns.GetName(n.nk(-421642005)), n.nk(-421641261)),
                            New XAttribute(ns.GetName(n.nk(-421642086)), n.nk(-421641223))),
                        New XElement(ns.GetName(n.nk(-421642104)),
                            New XAttribute(ns.GetName(n.nk(-421642051)), n.nk(-421641230)),
                            New XAttribute(ns.GetName(n.nk(-421642057)), n.nk(-421641315)),
                            New XAttribute(ns.GetName(n.nk(-421642072)), n.nk(-421641340))),
                        New XElement(ns.GetName(n.nk(-421642147)), n.nk(-421593644))),
                    New XElement(ns.GetName(n.nk(-421642159)),
                        New XElement(ns.GetName(n.nk(-421642166)),
                            New XElement(ns.GetName(n.nk(-421642227)),
                                New XAttribute(ns.GetName(n.nk(-421642233)), n.nk(-421593664)),
                                New XAttribute(ns.GetName(n.nk(-421642183)), n.nk(-421598738))),
                            n.nk(-421593702),
                            SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), linkedServer))),
                        New XElement(ns.GetName(n.nk(-421641540)), n.nk(-421640334)),
                        New XElement(ns.GetName(n.nk(-421642115)),
                            New XElement(rowName,
                                New XElement(headerName, n.nk(-421640419)),
                                New XElement(headerName, n.nk(-421638418))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), linkedServer)))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421651801), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421651801), linkedServer)))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421598831), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421598831), linkedServer)))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421598841), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421598841), linkedServer)))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421598796), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421598796), linkedServer)))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593725), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593725), linkedServer)))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593680), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593680), linkedServer)))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593762), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593762), linkedServer)))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593780), linkedServer))),
                                New XElement(cellName, FormatLinkedServerValue(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593780), linkedServer))))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593734), linkedServer))),
                                New XElement(cellName, FormatLinkedServerValue(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593734), linkedServer))))),
                            New XElement(rowName,
                                New XElement(cellName, n.nk(-421593754)),
                                New XElement(cellName, ConvertLinkedServerType(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593847), linkedServer))))),
                            New XElement(rowName,
                                New XElement(cellName, n.nk(-421593799)),
                                New XElement(cellName, ConvertLinkedServerRemoteCollation(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593820), linkedServer)),
                                                                                           SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421632699), linkedServer))))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593912), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593912), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593874), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593874), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593972), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593972), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593929), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593929), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421594022), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421594022), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421593991), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421593991), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421594007), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421594007), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421594086), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421594086), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421632505), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421632505), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421594106), linkedServer))),
                                New XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421594106), linkedServer)), 2))),
                            New XElement(rowName,
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421640407), linkedServer))),
                                New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421640407), linkedServer))))),
                        New XElement(ns.GetName(n.nk(-421641545)),
                            New XAttribute(ns.GetName(n.nk(-421641554)), n.nk(-421639736)),
                            n.nk(-421639682)),
                        New XElement(ns.GetName(n.nk(-421642189)),
                            New XAttribute(ns.GetName(n.nk(-421642057)), n.nk(-421594069)),
                            n.nk(-421595331))))

            ' The file name is a fixed prefix, the value of the column shown in the second data
            ' row, and a fixed suffix. For example, a value S1 gives prefix & S1 & suffix. The
            ' final True is the only argument that differs from the error-page write below, which
            ' passes False.
            DocumenterHelper.PathConcat(String.Empty, page, _Documenter.StoreDirectory.FullName, n.nk(-421651881) & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421651801), linkedServer)) & n.nk(-421639756), True)

            ' The returned string reuses the same column value and suffix as the file name but
            ' starts with a different constant. The catch path builds it the same way, so callers
            ' receive one string shape on both paths.
            Return n.nk(-421593137) & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421651801), linkedServer)) & n.nk(-421639756)

        Catch ex As Exception
            ' Setting the shared flag makes the failure visible to code that reads
            ' DocumenterHtml.HasErrors, beyond this method's return value.
            DocumenterHtml.HasErrors = True
            ' The caught exception is passed, along with two fixed strings, into a new
            ' SqlDocException, and that is what gets logged.
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421598153), n.nk(-421593111), ex))
            ' A nested Try is needed because the error-page file name comes from ProcessColumn
            ' again, and that lookup may be what threw in the first place. If it works, the string
            ' returned next matches a page written under the same name the detail page would have
            ' had.
            Try
                ' Same file name as the detail page, but with the page content from
                ' ReturnErrorPage and False as the last PathConcat argument. Only this path
                ' applies ToString() to the column value.
                DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(n.nk(-421593179)), _Documenter.StoreDirectory.FullName, n.nk(-421651881) & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421651801), linkedServer)).ToString() & n.nk(-421639756), False)
                Return n.nk(-421593137) & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421651801), linkedServer)).ToString() & n.nk(-421639756)
            Catch innerEx As Exception
                ' Reached when the file name cannot be formed or the error page cannot be written,
                ' so no per-server name is returned. The caller gets ReturnMainErrorPage(2)
                ' instead.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try

    End Function

End Class
