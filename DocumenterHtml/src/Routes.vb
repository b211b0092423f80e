' Generates markup pages for one documented object type. General builds a list page of the
' selected objects, and Details builds one detail page per listed row and returns the link that
' the list uses to reach it. Both draw rows from named queries in the QueryList obtained through
' the owning DocumenterHtml's QueriesProxy. They use ProcessQuery to fetch a result dictionary and
' ProcessColumn or ProcessHeader to read single fields. Detail pages are written while General's
' table is being built, because each list row's link target is computed by calling Details. Every
' failure sets the shared DocumenterHtml.HasErrors flag and is logged through ErrorLogger, and the
' page-level methods fall back to writing an error page instead of throwing.
Option Strict On
Imports SqlDocQueries
Imports SqlDocQueries.Query.Queries
Imports ErrorLibrary
Imports DocumenterTypes
Imports ObjectSelectorComponent

Public Class Routes
    ''' <summary>
    ''' The owning page object supplies the database name, server version, query proxy and output
    ''' directory used by every method here, so it has to be set through the constructor before any
    ''' route runs.
    ''' </summary>
    Private DocumenterHtmlPage As DocumenterHtml = Nothing

    Sub New(ByRef doc As DocumenterHtml)
        DocumenterHtmlPage = doc
    End Sub

#Region "Processing Columns"

    ''' <summary>
    ''' Looks up a column by name in one result-set row. When the row has no such column or the
    ''' lookup throws, it flags and logs an error naming the column, query, database and server
    ''' version, and returns Nothing. Callers chain GetValue or GetHeader directly onto the result,
    ''' so a Nothing return becomes an exception inside the caller's own Try block, which then
    ''' writes that caller's error page.
    ''' </summary>
    Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Declared outside the Try so the Catch can still report whatever query name was read
        ' before the failure.
        Dim QueryName As String = String.Empty
        Try
            QueryName = rs.Value.QueryName
            Dim r As ResultSetColumn = Nothing
            ' When rs.Value is Nothing, r stays Nothing and is reported below in the same way as a
            ' missing column.
            If rs.Value IsNot Nothing Then
                r = rs.Value.GetColumnByName(column)
            End If
            ' A missing column is logged rather than thrown, so each lookup of a bad column name
            ' adds its own log entry.
            If r Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(n.nk(-421602994), String.Format(n.nk(-421639974), column, QueryName, DocumenterHtmlPage.DbName, DocumenterHtmlPage.ServerVersion), Nothing))
            End If
            Return r
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421602994), String.Format(n.nk(-421640058), column, QueryName, DocumenterHtmlPage.DbName, DocumenterHtmlPage.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the stored results of the named query for DbName. Only QueryType.SimpleQuery is
    ''' handled; any other type leaves r as Nothing, which is logged as an error. An unknown query
    ''' name throws from the dictionary lookup and is logged with the query name and server version.
    ''' Both cases return Nothing.
    ''' </summary>
    Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim r As Dictionary(Of Integer, ResultSet) = Nothing
            If qt = QueryType.SimpleQuery Then
                ' QueryAs treats the entry as a simple-result query, and Results is looked up by
                ' the database name passed in.
                r = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery)().Results(DbName)
            End If
            If r Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(n.nk(-421602976), n.nk(-421640139), Nothing))

            End If
            Return r
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421602976), String.Format(n.nk(-421637930), query, DocumenterHtmlPage.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column's display header from the query's declared result-set description rather than
    ''' from a returned row. Any failure along the chain, such as an unknown query or a missing
    ''' column, is logged and yields Nothing. LINQ to XML treats Nothing as no content, which leaves
    ''' an empty header cell.
    ''' </summary>
    Private Function ProcessHeader(ByRef Query As String, ByRef Column As String, ByRef queries As QueryList) As String
        Try
            Return queries.QueryDictionary(Query).QueryDetails.ResultSet.GetColumnByName(Column).Header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421603013), String.Format(n.nk(-421639241), Query, Column, DocumenterHtmlPage.DbName, DocumenterHtmlPage.ServerVersion), ex))
        End Try
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Builds and writes the list page and returns the path PathConcat gives for it. It returns
    ''' Nothing when no queries exist for DocumentedTypes.Audit. Rows are limited to the selected
    ''' object ids, and each listed row causes its own detail page to be written through Details.
    ''' </summary>
    Function General() As String
        Dim Path As String
        ' An empty namespace makes every element and attribute name below unqualified, so the
        ' written markup carries no namespace declarations.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        ' All tag and attribute names are resolved once per call and reused across the head, the
        ' header row and the data rows; Details builds its own copies of the same names.
        Dim RootName As XName = ns.GetName(n.nk(-421642040))
        Dim HeadName As XName = ns.GetName(n.nk(-421641987))
        Dim MetaName As XName = ns.GetName(n.nk(-421641994))
        Dim MetaFirstAttributeName As XName = ns.GetName(n.nk(-421642005))
        Dim MetaSecondAttributeName As XName = ns.GetName(n.nk(-421642086))
        Dim LinkName As XName = ns.GetName(n.nk(-421642104))
        Dim LinkFirstAttributeName As XName = ns.GetName(n.nk(-421642051))
        Dim LinkTargetAttributeName As XName = ns.GetName(n.nk(-421642057))
        Dim LinkThirdAttributeName As XName = ns.GetName(n.nk(-421642072))
        Dim TitleName As XName = ns.GetName(n.nk(-421642147))
        Dim BodyName As XName = ns.GetName(n.nk(-421642159))
        Dim HeadingName As XName = ns.GetName(n.nk(-421642166))
        Dim TableName As XName = ns.GetName(n.nk(-421642115))
        Dim RowName As XName = ns.GetName(n.nk(-421642136))
        Dim HeaderCellName As XName = ns.GetName(n.nk(-421642141))
        Dim CellName As XName = ns.GetName(n.nk(-421642214))
        Dim ImageName As XName = ns.GetName(n.nk(-421642227))
        Dim ImageFirstAttributeName As XName = ns.GetName(n.nk(-421642233))
        Dim ImageSecondAttributeName As XName = ns.GetName(n.nk(-421642183))
        Dim AnchorName As XName = ns.GetName(n.nk(-421642189))
        Try
            Dim Queries As QueryList = DocumenterHtmlPage.QueriesProxy.GetQueries(DocumentedTypes.Audit)
            ' Without a query list there is nothing to document, so no page is written and the
            ' caller receives Nothing instead of a path.
            If Queries Is Nothing Then Return Nothing
            ' These ids decide which rows appear; a row whose key is not among them is left off
            ' the page.
            Dim targets As List(Of String) = DocumenterHtmlPage.QueriesProxy.GetSelectedObjectIds(n.nk(-421658621))
            Dim rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(n.nk(-421650367), Queries, QueryType.SimpleQuery, DocumenterHtmlPage.DbName)
            ' An inner join on the key column keeps a row only if its key value equals one of the
            ' selected ids. For example, with selected ids 5 and 7 and rows keyed 5, 6 and 7, rows
            ' 5 and 7 remain. An id listed twice yields its row twice, and a selected id with no
            ' row drops out.
            rows = rows.Join(targets, Function(row) ProcessColumn(n.nk(-421652171), row).GetValue(), Function(target) target, Function(row, target) row).AsEnumerable()

            ' With at least one match the page gets a table; otherwise the same head and heading
            ' are written with a plain text message in place of the table.
            If rows.Count > 0 Then
                ' The header row begins with an empty cell above the icon column, and its five
                ' headers follow the same column order as the data cells. Each data row's anchor
                ' target comes from calling Details, which writes that row's detail page as the
                ' row is built.
                Dim Page As XElement = New XElement(RootName,
                                              New XElement(HeadName,
                                                           New XElement(MetaName, New XAttribute(MetaFirstAttributeName, n.nk(-421641261)), New XAttribute(MetaSecondAttributeName, n.nk(-421641223))),
                                                           New XElement(LinkName, New XAttribute(LinkFirstAttributeName, n.nk(-421641230)), New XAttribute(LinkTargetAttributeName, n.nk(-421641315)), New XAttribute(LinkThirdAttributeName, n.nk(-421641340))),
                                                           New XElement(TitleName, n.nk(-421657199))),
                                              New XElement(BodyName,
                                                           New XElement(HeadingName, n.nk(-421603123)),
                                                           New XElement(TableName,
                                                                        New XElement(RowName,
                                                                                     New XElement(HeaderCellName, String.Empty),
                                                                                     New XElement(HeaderCellName, ProcessHeader(n.nk(-421650367), n.nk(-421641816), Queries)),
                                                                                     New XElement(HeaderCellName, ProcessHeader(n.nk(-421650367), n.nk(-421649359), Queries)),
                                                                                     New XElement(HeaderCellName, ProcessHeader(n.nk(-421650367), n.nk(-421602984), Queries)),
                                                                                     New XElement(HeaderCellName, ProcessHeader(n.nk(-421650367), n.nk(-421605855), Queries)),
                                                                                     New XElement(HeaderCellName, ProcessHeader(n.nk(-421650367), n.nk(-421638832), Queries))),
                                                                        rows.Select(Function(row) New XElement(RowName,
                                                                                     New XElement(CellName, New XElement(ImageName, New XAttribute(ImageFirstAttributeName, n.nk(-421602932)), New XAttribute(ImageSecondAttributeName, n.nk(-421602903)))),
                                                                                     New XElement(CellName, New XElement(AnchorName, New XAttribute(LinkTargetAttributeName, Details(row, Queries)), ProcessColumn(n.nk(-421641816), row).GetValue())),
                                                                                     New XElement(CellName, DocumenterHelper.LinkByOwner(ProcessColumn(n.nk(-421649377), row).GetValue(), ProcessColumn(n.nk(-421649402), row).GetValue(), ProcessColumn(n.nk(-421649359), row).GetValue(), DocumenterHtmlPage.QueriesProxy, 1)),
                                                                                     New XElement(CellName, ProcessColumn(n.nk(-421602984), row).GetValue()),
                                                                                     New XElement(CellName, ProcessColumn(n.nk(-421605855), row).GetValue()),
                                                                                     New XElement(CellName, ProcessColumn(n.nk(-421638832), row).GetValue()))))))
                ' The list page is written under the output directory with a fixed file name, and
                ' the path returned by PathConcat is the method's result.
                Path = DocumenterHelper.PathConcat(DocumenterHtmlPage.DbName, Page, DocumenterHtmlPage.StoreDirectory.FullName, n.nk(-421603080), False)

                Return Path
            Else
                Dim Page As XElement = New XElement(RootName,
                                              New XElement(HeadName,
                                                           New XElement(MetaName, New XAttribute(MetaFirstAttributeName, n.nk(-421641261)), New XAttribute(MetaSecondAttributeName, n.nk(-421641223))),
                                                           New XElement(LinkName, New XAttribute(LinkFirstAttributeName, n.nk(-421641230)), New XAttribute(LinkTargetAttributeName, n.nk(-421641315)), New XAttribute(LinkThirdAttributeName, n.nk(-421641340))),
                                                           New XElement(TitleName, n.nk(-421657199))),
                                              New XElement(BodyName,
                                                           New XElement(HeadingName, n.nk(-421603123)),
                                                           n.nk(-421603102)))
                ' The empty-result page uses the same file name, so links to the list page resolve
                ' whichever branch ran.
                Path = DocumenterHelper.PathConcat(DocumenterHtmlPage.DbName, Page, DocumenterHtmlPage.StoreDirectory.FullName, n.nk(-421603080), False)
            End If

        Catch ex As Exception

            ' Every failure lands here, including a Nothing from ProcessQuery or ProcessColumn
            ' that surfaces as an exception. The shared flag records that the run had errors.
            DocumenterHtml.HasErrors = True

            ErrorLogger.Log(New SqlDocException(n.nk(-421603246), n.nk(-421603205), ex))

            ' An error page is written in place of the list under the same file name and its path
            ' is returned, so the caller still receives a usable path.
            Path = DocumenterHelper.PathConcat(DocumenterHtmlPage.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421657199)), DocumenterHtmlPage.StoreDirectory.FullName, n.nk(-421603080), False)

        End Try

        ' Path is assigned on every branch that reaches this line; the non-empty branch has
        ' already returned.
        Return Path
    End Function

    ''' <summary>
    ''' Builds and writes the detail page for one list row and returns the relative link that
    ''' General puts in that row's anchor. The file name and the link are both built from the row's
    ''' key value placed between fixed prefix and suffix strings, with the same suffix and different
    ''' prefixes. If building fails, an error page is written to the same file and the same link is
    ''' returned. If even that fails, ReturnMainErrorPage supplies the result.
    ''' </summary>
    Function Details(ByRef row As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim RootName As XName = ns.GetName(n.nk(-421642040))
        Dim HeadName As XName = ns.GetName(n.nk(-421641987))
        Dim MetaName As XName = ns.GetName(n.nk(-421641994))
        Dim MetaFirstAttributeName As XName = ns.GetName(n.nk(-421642005))
        Dim MetaSecondAttributeName As XName = ns.GetName(n.nk(-421642086))
        Dim LinkName As XName = ns.GetName(n.nk(-421642104))
        Dim LinkFirstAttributeName As XName = ns.GetName(n.nk(-421642051))
        Dim LinkTargetAttributeName As XName = ns.GetName(n.nk(-421642057))
        Dim LinkThirdAttributeName As XName = ns.GetName(n.nk(-421642072))
        Dim TitleName As XName = ns.GetName(n.nk(-421642147))
        Dim BodyName As XName = ns.GetName(n.nk(-421642159))
        Dim HeadingName As XName = ns.GetName(n.nk(-421642166))
        Dim ImageName As XName = ns.GetName(n.nk(-421642227))
        Dim ImageFirstAttributeName As XName = ns.GetName(n.nk(-421642233))
        Dim ImageSecondAttributeName As XName = ns.GetName(n.nk(-421642183))
        Dim SubHeadingName As XName = ns.GetName(n.nk(-421641540))
        Dim TableName As XName = ns.GetName(n.nk(-421642115))
        Dim TableAttributeName As XName = ns.GetName(n.nk(-421642127))
        Dim RowName As XName = ns.GetName(n.nk(-421642136))
        Dim HeaderCellName As XName = ns.GetName(n.nk(-421642141))
        Dim CellName As XName = ns.GetName(n.nk(-421642214))
        Dim NoteName As XName = ns.GetName(n.nk(-421641545))
        Dim NoteAttributeName As XName = ns.GetName(n.nk(-421641554))
        Dim AnchorName As XName = ns.GetName(n.nk(-421642189))
        Try
            ' Copied into a local because a ByRef parameter cannot be referenced inside a lambda
            ' expression, and the filter below needs the row.
            Dim currentRow As KeyValuePair(Of Integer, ResultSet) = row
            ' A second query whose results are matched back to this row by its key value.
            Dim results As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421603318), queries, QueryType.SimpleQuery, DocumenterHtmlPage.DbName)
            ' Keeps only the results whose linking column equals this row's key value. It orders
            ' them by the first of three columns and turns each into a three-value array.
            Dim DistinctTargets As IEnumerable(Of String()) = results.Where(Function(target) ProcessColumn(n.nk(-421642021), target).GetValue() = ProcessColumn(n.nk(-421652171), currentRow).GetValue()) _
                                                                     .OrderBy(Function(target) ProcessColumn(n.nk(-421638679), target).GetValue()) _
                                                                     .Select(Function(target) New String() {ProcessColumn(n.nk(-421638679), target).GetValue(),
                                                                                                            ProcessColumn(n.nk(-421638753), target).GetValue(),
                                                                                                            ProcessColumn(n.nk(-421638784), target).GetValue()}) _
                                                                     .Distinct()

            ' Removes duplicate triples by content. Each array is copied into a list and compared
            ' with SequenceEqual against the lists already kept, so the first occurrence of each
            ' triple survives and the sort order is preserved. For example, (a,b,c), (a,b,c),
            ' (a,d,c) reduce to (a,b,c), (a,d,c).
            Dim nUnique As New List(Of List(Of String))
            For Each recg As String() In DistinctTargets
                Dim grecg As New List(Of String)
                For Each value As String In recg
                    grecg.Add(value)
                Next
                Dim uniquefound As Boolean = False
                For Each rec As List(Of String) In nUnique
                    ' The comparison goes position by position with the default string comparer,
                    ' so values that differ only in case are kept as separate triples.
                    If rec.SequenceEqual(grecg) Then
                        uniquefound = True
                        Exit For
                    End If
                Next
                If Not uniquefound Then
                    nUnique.Add(grecg)
                End If
            Next
            ' Passed in this order, together with nUnique and the full results, to
            ' ReturnObjectLevelPermissions when the permission section is built.
            Dim dics As New List(Of String)
            dics.Add(n.nk(-421641625))
            dics.Add(n.nk(-421641701))
            dics.Add(n.nk(-421641672))
            dics.Add(n.nk(-421641689))
            ' The page holds a head, then a heading with an icon and the value of the same column
            ' used for the list page's link text, then a two-column table of header and value
            ' pairs for this row. Extended properties, permissions, the SQL text, a note and a
            ' closing anchor follow. Each table row reads through ProcessColumn, so one missing
            ' column sends the whole page into the Catch below. One row uses IIf to put fixed text
            ' in place of a null or empty value.
            Dim Page As XElement = New XElement(RootName,
                                              New XElement(HeadName,
                                                           New XElement(MetaName, New XAttribute(MetaFirstAttributeName, n.nk(-421641261)), New XAttribute(MetaSecondAttributeName, n.nk(-421641223))),
                                                           New XElement(LinkName, New XAttribute(LinkFirstAttributeName, n.nk(-421641230)), New XAttribute(LinkTargetAttributeName, n.nk(-421640931)), New XAttribute(LinkThirdAttributeName, n.nk(-421641340))),
                                                           New XElement(TitleName, n.nk(-421654578))),
                                              New XElement(BodyName,
                                                           New XElement(HeadingName,
                                                                        New XElement(ImageName, New XAttribute(ImageFirstAttributeName, n.nk(-421603281)), New XAttribute(ImageSecondAttributeName, n.nk(-421602903))),
                                                                        n.nk(-421602363),
                                                                        ProcessColumn(n.nk(-421641816), row).GetValue()),
                                                           New XElement(SubHeadingName, n.nk(-421640334)),
                                                           New XElement(TableName, New XAttribute(TableAttributeName, n.nk(-421650367)),
                                                                        New XElement(RowName, New XElement(HeaderCellName, n.nk(-421640419)), New XElement(HeaderCellName, n.nk(-421638418))),
                                                                        New XElement(RowName, New XElement(CellName, ProcessColumn(n.nk(-421641816), row).GetHeader()), New XElement(CellName, ProcessColumn(n.nk(-421641816), row).GetValue())),
                                                                        New XElement(RowName, New XElement(CellName, ProcessColumn(n.nk(-421652171), row).GetHeader()), New XElement(CellName, ProcessColumn(n.nk(-421652171), row).GetValue())),
                                                                        New XElement(RowName, New XElement(CellName, ProcessColumn(n.nk(-421649359), row).GetHeader()),
                                                                                     New XElement(CellName, DocumenterHelper.LinkByOwner(ProcessColumn(n.nk(-421649377), row).GetValue(), ProcessColumn(n.nk(-421649402), row).GetValue(), ProcessColumn(n.nk(-421649359), row).GetValue(), DocumenterHtmlPage.QueriesProxy, 2))),
                                                                        New XElement(RowName, New XElement(CellName, ProcessColumn(n.nk(-421605855), row).GetHeader()), New XElement(CellName, ProcessColumn(n.nk(-421605855), row).GetValue())),
                                                                        New XElement(RowName, New XElement(CellName, ProcessColumn(n.nk(-421602984), row).GetHeader()), New XElement(CellName, ProcessColumn(n.nk(-421602984), row).GetValue())),
                                                                        New XElement(RowName, New XElement(CellName, ProcessColumn(n.nk(-421602310), row).GetHeader()), New XElement(CellName, ProcessColumn(n.nk(-421602310), row).GetValue())),
                                                                        New XElement(RowName, New XElement(CellName, ProcessColumn(n.nk(-421602335), row).GetHeader()), New XElement(CellName, IIf(String.IsNullOrEmpty(ProcessColumn(n.nk(-421602335), row).GetValue()), n.nk(-421602410), ProcessColumn(n.nk(-421602335), row).GetValue()))),
                                                                        New XElement(RowName, New XElement(CellName, ProcessColumn(n.nk(-421648435), row).GetHeader()), New XElement(CellName, ProcessColumn(n.nk(-421648435), row).GetValue()))
                                                                        ),
                                                           New XElement(SubHeadingName, n.nk(-421640485)),
                                                           DocumenterHelper.ReturnExtendedProperty(ProcessColumn(n.nk(-421638739), row).GetValue(), ProcessColumn(n.nk(-421638832), row).GetValue()),
                                                           New XElement(SubHeadingName, n.nk(-421640565)),
                                                           DocumenterHelper.ReturnObjectLevelPermissions(nUnique, row, results, dics, DocumenterHtmlPage.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421602430), DocumenterHtmlPage.DbName, DocumenterHtmlPage.ServerVersion, n.nk(-421652171)),
                                                           DocumenterHelper.ReturnSql(ProcessColumn(n.nk(-421639716), row).GetValue()),
                                                           New XElement(NoteName, New XAttribute(NoteAttributeName, n.nk(-421639736)), n.nk(-421639682)),
                                                           New XElement(AnchorName, New XAttribute(LinkTargetAttributeName, n.nk(-421639697)), n.nk(-421602471))
                                                           ))
            ' Writes the page under a file name made from the row's key value between two fixed
            ' strings; the key ties this file to the link returned below.
            DocumenterHelper.PathConcat(DocumenterHtmlPage.DbName, Page, DocumenterHtmlPage.StoreDirectory.FullName, n.nk(-421602491) & ProcessColumn(n.nk(-421652171), row).GetValue().ToString() & n.nk(-421639756), False)


            ' The returned link shares its key value and suffix with the file name written above,
            ' so changing only one of the two expressions breaks the list page's links.
            Return n.nk(-421639768) & ProcessColumn(n.nk(-421652171), row).GetValue() & n.nk(-421639756)

        Catch ex As Exception

            ' The shared flag is set so the run reports errors even though a page and a link are
            ' still produced.
            DocumenterHtml.HasErrors = True

            ErrorLogger.Log(New SqlDocException(n.nk(-421603246), n.nk(-421602456), ex))

            ' A nested Try is needed because recovery reads the key through ProcessColumn again,
            ' and that read can fail once more if the key column caused the first failure.
            Try

                ' The error page goes to the same file name as the real detail page, so the list's
                ' link still points at a written file.
                DocumenterHelper.PathConcat(DocumenterHtmlPage.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421602501)), DocumenterHtmlPage.StoreDirectory.FullName, n.nk(-421602491) & ProcessColumn(n.nk(-421652171), row).GetValue().ToString() & n.nk(-421639756), False)

                ' Uses the same link form as the success path.
                Return n.nk(-421639768) & ProcessColumn(n.nk(-421652171), row).GetValue().ToString() & n.nk(-421639756)
            Catch errB As Exception
                ' Last resort when the error page or its link cannot be produced; the list row
                ' then links to whatever ReturnMainErrorPage returns.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try

        End Try

    End Function
End Class
