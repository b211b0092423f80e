' Builds and stores a detail page for one table entry of the TableQueries documenter and returns a
' link to it. WriteTableEntryPage runs a standard query against the documenter's database and
' assembles the page as an XElement tree from names resolved through n.nk. It fills a two-column
' grid by pairing each column's header with its value from the entry, and appends a section that
' clu builds from the filtered query results. The tree then goes to DocumenterHelper.PathConcat
' under StoreDirectory. On failure it sets the shared DocumenterHtml.HasErrors flag, logs, and
' tries to write an error page under the same file name.
Partial Public Class TableQueries

    ''' <summary>
    ''' tableEntry supplies every property shown and the file name. parentEntry is read only for the
    ''' back link, and ProcessColumn reads it with a different third argument than tableEntry. The
    ''' result is one of three things: the link to the written page, the link to an error page
    ''' written in its place, or ReturnMainErrorPage(3) when even that fails. Exceptions raised
    ''' while building or writing either page are caught here rather than passed to the caller.
    ''' </summary>
    Private Function WriteTableEntryPage(ByVal tableEntry As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByVal queryList As SqlDocQueries.QueryList, ByVal parentEntry As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
        Dim pageLink As String
        Dim document As XElement
        Dim matchingResults As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))
        Dim results As Dictionary(Of Integer, SqlDocQueries.ResultSet)
        Dim page, section, node, row, cell As XElement

        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        ' Each element and attribute name is resolved once from an n.nk key and reused for every
        ' node below. To rename an element, change only its key here.
        Dim rootName As XName = ns.GetName(n.nk(-421642040))
        Dim headName As XName = ns.GetName(n.nk(-421641987))
        Dim headEntryName As XName = ns.GetName(n.nk(-421641994))
        Dim headEntryAttr1Name As XName = ns.GetName(n.nk(-421642005))
        Dim headEntryAttr2Name As XName = ns.GetName(n.nk(-421642086))
        Dim styleLinkName As XName = ns.GetName(n.nk(-421642104))
        Dim styleLinkAttr1Name As XName = ns.GetName(n.nk(-421642051))
        Dim hrefName As XName = ns.GetName(n.nk(-421642057))
        Dim styleLinkAttr3Name As XName = ns.GetName(n.nk(-421642072))
        Dim titleName As XName = ns.GetName(n.nk(-421642147))
        Dim bodyName As XName = ns.GetName(n.nk(-421642159))
        Dim headingName As XName = ns.GetName(n.nk(-421642166))
        Dim headingChildName As XName = ns.GetName(n.nk(-421642227))
        Dim headingChildAttr1Name As XName = ns.GetName(n.nk(-421642233))
        Dim headingChildAttr2Name As XName = ns.GetName(n.nk(-421642183))
        Dim subHeadingName As XName = ns.GetName(n.nk(-421641540))
        Dim tableName As XName = ns.GetName(n.nk(-421642115))
        Dim tableAttrName As XName = ns.GetName(n.nk(-421642127))
        Dim rowName As XName = ns.GetName(n.nk(-421642136))
        Dim headerCellName As XName = ns.GetName(n.nk(-421642141))
        Dim cellName As XName = ns.GetName(n.nk(-421642214))
        Dim noteName As XName = ns.GetName(n.nk(-421641545))
        Dim noteAttrName As XName = ns.GetName(n.nk(-421641554))
        Dim linkName As XName = ns.GetName(n.nk(-421642189))
        Dim breakName As XName = ns.GetName(n.nk(-421626984))

        Try
            ' The result dictionary is keyed by integer. Only entries whose key equals 8 are
            ' passed on to clu below.
            results = Me.ProcessQuery(n.nk(-421614098), queryList, QueryType.Standard, Me.TableQueriesDocumenter.DbName, Nothing)
            ' This LINQ query is deferred. It is not evaluated until clu enumerates it, and it
            ' reads the results dictionary at that point.
            matchingResults = From t In results Where t.Key = 8 Select t

            ' page gets two children, in this order: the headName section built here, and the
            ' bodyName section started at the assignment to section further down.
            page = New XElement(rootName)
            section = New XElement(headName)
            node = New XElement(headEntryName)
            node.Add(New XAttribute(headEntryAttr1Name, n.nk(-421641261)))
            node.Add(New XAttribute(headEntryAttr2Name, n.nk(-421641223)))
            section.Add(node)
            node = New XElement(styleLinkName)
            node.Add(New XAttribute(styleLinkAttr1Name, n.nk(-421641230)))
            node.Add(New XAttribute(hrefName, n.nk(-421626989)))
            node.Add(New XAttribute(styleLinkAttr3Name, n.nk(-421641340)))
            section.Add(node)
            node = New XElement(titleName)
            node.Add(n.nk(-421609746))
            section.Add(node)
            page.Add(section)

            section = New XElement(bodyName)
            node = New XElement(headingName)
            row = New XElement(headingChildName)
            row.Add(New XAttribute(headingChildAttr1Name, n.nk(-421609831)))
            row.Add(New XAttribute(headingChildAttr2Name, n.nk(-421611265)))
            node.Add(row)
            node.Add(n.nk(-421609801))
            ' The heading ends with the entry's value for the same column shown in the first grid
            ' row. ProcessColumn is called again for each use rather than cached.
            node.Add(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421641816), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}))
            section.Add(node)

            node = New XElement(subHeadingName)
            node.Add(n.nk(-421640334))
            section.Add(node)

            ' The grid starts with a header row of two fixed labels. Each later row pairs
            ' GetHeader in the left cell with a value in the right cell. Both come from separate
            ' ProcessColumn calls on the same column key and tableEntry.
            node = New XElement(tableName)
            node.Add(New XAttribute(tableAttrName, n.nk(-421652596)))
            row = New XElement(rowName)
            cell = New XElement(headerCellName)
            cell.Add(n.nk(-421640419))
            row.Add(cell)
            cell = New XElement(headerCellName)
            cell.Add(n.nk(-421638418))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421641816), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421641816), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421652851), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421652851), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421614864), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421614864), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421609677), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            ' In this row the header and the value come from different columns. The link is built
            ' from the previous row's column value, passed first, and this row's column value,
            ' passed third. It also receives the queries proxy, the shared HasErrors flag and the
            ' fixed argument 3.
            cell.Add(DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421614864), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}), n.nk(-421627139), SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421609677), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}), Me.TableQueriesDocumenter.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421614006), n.nk(-421609822), 3))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421609770), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421609770), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421609790), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421609790), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421634241), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            ' This row and the next three pass their raw value through ReturnTrueFalseImage with
            ' argument 4 instead of showing the text.
            cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421634241), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}), 4))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421633323), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421633323), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}), 4))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421609593), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421609593), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}), 4))
            row.Add(cell)
            node.Add(row)

            row = New XElement(rowName)
            cell = New XElement(cellName)
            cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421609550), tableEntry, n.nk(-421652552))))
            row.Add(cell)
            cell = New XElement(cellName)
            cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421609550), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}), 4))
            row.Add(cell)
            node.Add(row)
            section.Add(node)

            node = New XElement(subHeadingName)
            node.Add(n.nk(-421609955))
            section.Add(node)
            ' clu receives the deferred key-8 query and the query list. Its returned element is
            ' appended under this sub-heading.
            section.Add(clu(matchingResults, queryList))

            node = New XElement(noteName)
            node.Add(New XAttribute(noteAttrName, n.nk(-421639736)))
            node.Add(n.nk(-421639682))
            section.Add(node)

            node = New XElement(linkName)
            ' The href is built from a fixed prefix, the parent entry's value for one column, and
            ' the suffix also used for this page's file name. The link text is a fixed label
            ' followed by the parent's value for the column used in this page's heading.
            node.Add(New XAttribute(hrefName, n.nk(-421627270) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421634344), parentEntry, n.nk(-421652494)), New DocumenterTypes.DocumentationType() {}) & n.nk(-421639756)))
            node.Add(n.nk(-421612535))
            node.Add(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421641816), parentEntry, n.nk(-421652494)), New DocumenterTypes.DocumentationType() {}))
            section.Add(node)
            ' breakName elements follow each of the two closing links.
            node = New XElement(breakName)
            section.Add(node)

            node = New XElement(linkName)
            node.Add(New XAttribute(hrefName, n.nk(-421627309)))
            node.Add(n.nk(-421613883))
            section.Add(node)
            node = New XElement(breakName)
            section.Add(node)
            page.Add(section)

            document = page
            ' The file name is a prefix, the entry's value for the column shown in the second grid
            ' row, and a suffix. This is the only call in the try block that receives the
            ' document. A failure anywhere above leaves the catch block to write the error page
            ' under this same name.
            DocumenterHelper.PathConcat(Me.TableQueriesDocumenter.DbName, document, Me.TableQueriesDocumenter.StoreDirectory.FullName, n.nk(-421609980) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421652851), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}) & n.nk(-421639756), False)
            ' The link uses the same column value and suffix as the file name but a different
            ' prefix key. If either changes, the two must be kept in step.
            pageLink = n.nk(-421576225) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421652851), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}) & n.nk(-421639756)
        Catch ex As Exception
            ' HasErrors is shared state on DocumenterHtml. It is set here on failure and is also
            ' passed into the link row of the grid.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421614006), n.nk(-421609822), ex))

            Try
                ' The error page reuses the success-path file name, so the returned link still
                ' points at a written file. Computing that name reads the same tableEntry column
                ' again. If that column caused the failure, this throws too and falls to the inner
                ' catch.
                DocumenterHelper.PathConcat(Me.TableQueriesDocumenter.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421576255)), Me.TableQueriesDocumenter.StoreDirectory.FullName, n.nk(-421609980) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421652851), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}) & n.nk(-421639756), False)
                ' Built like the success-path link but with its own prefix key.
                pageLink = n.nk(-421576216) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421652851), tableEntry, n.nk(-421652552)), New DocumenterTypes.DocumentationType() {}) & n.nk(-421639756)
            Catch ex2 As Exception
                ' Last resort when neither the entry's file name nor the error page can be
                ' produced. The link then comes from ReturnMainErrorPage with argument 3 instead
                ' of the entry's value.
                pageLink = DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try

        ' pageLink is assigned on each path through the try and both catch blocks before this
        ' return.
        Return pageLink
    End Function

End Class
