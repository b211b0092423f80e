' Builds the full-text catalog and stoplist pages of the HTML documentation as LINQ to XML trees
' and hands each finished tree to PathConcat. General and StoplistsGeneral fetch rows through the
' document's QueriesProxy, keep only rows whose key matches a selected object id, and build
' overview tables. While those tables are filled, each row's href comes from Details or
' StopListDetails, which write one detail page per row, and footer links call ReturnTablesPage or
' ReturnStopListTablesPage, which write the list pages. ProcessQuery and ProcessColumn are the
' common path to data: they fetch a row set or one column, log failures through ErrorLogger and
' set the shared DocumenterHtml.HasErrors flag. Each page builder catches its own exceptions, logs
' them and hands an error page to PathConcat in place of the normal one.
Imports System.Xml.Linq
Imports ErrorLibrary
Imports DocumenterTypes
Imports SqlDocQueries
Imports SqlDocQueries.Query.Queries
Imports ObjectSelectorComponent

Imports DocumenterHtml.DocumenterHelper
Imports DocumenterTypes.Constants


''' <summary>
''' Holds no state of its own besides _doc. Error state is kept on the DocumenterHtml type through
''' HasErrors, and every method here only ever sets that flag to True.
''' </summary>
Public Class FullText
    ''' <summary>
    ''' The document being built. It supplies DbName, ServerVersion, QueriesProxy and StoreDirectory
    ''' to every builder and to every error message in this class, so it must be set before any
    ''' public method runs.
    ''' </summary>
    Private _doc As DocumenterHtml = Nothing
    Public Sub New(ByRef doc As DocumenterHtml)
        ' Only the reference is stored. Later changes to that DocumenterHtml object, such as its
        ' StoreDirectory or DbName, are therefore seen by every later call made on this instance.
        _doc = doc
    End Sub
#Region "PublicMethods"
    ''' <summary>
    ''' Gets a particular result out of a resultset
    ''' </summary>
    ''' <param name="column">Column from within resultset to get</param>
    ''' <param name="rs">Resultset to get column from</param>
    ''' <returns>A particular resultsetcolumn</returns>
    ''' <remarks></remarks>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Declared outside the Try so the catch can still name the query in its message. It stays
        ' empty if reading rs.Value.QueryName is itself what failed.
        Dim queryName As String = String.Empty
        Try
            queryName = rs.Value.QueryName
            Dim returnValue As ResultSetColumn = Nothing
            If rs.Value IsNot Nothing Then
                ' GetColumnByName decides the match by name. Whatever makes it return Nothing,
                ' that Nothing is handled by the check below rather than by the catch.
                returnValue = rs.Value.GetColumnByName(column)
            End If
            ' A missing column is not fatal. It is logged with ColumnError, naming the column,
            ' query, database and server version, and Nothing is returned, so callers wrap the
            ' result in ResultSetColumn.GetValue or GetHeader, which receive that Nothing.
            If returnValue Is Nothing Then
                ' HasErrors is reached through the type name, so one flag covers the whole run; it
                ' is raised here and never lowered anywhere in this class.
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(DateItemError, _
                    String.Format(ColumnError, column, queryName, _doc.DbName, _doc.ServerVersion), Nothing))
            End If
            Return returnValue
        Catch ex As Exception
            ' Any exception is logged with ColumnError2 and swallowed. Control then falls through
            ' to the final Return Nothing, so callers get Nothing rather than the exception.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(DateItemError, _
                String.Format(ColumnError2, column, queryName, _doc.DbName, _doc.ServerVersion), ex))
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Processes a particular query containing a particular resultset
    ''' </summary>
    ''' <param name="query">Query name fromthe queryproxy</param>
    ''' <param name="queries">QueryProxy</param>
    ''' <param name="qt">query type</param>
    ''' <param name="DbName">Database name for the queries</param>
    ''' <param name="key">Use if querytype is not simple</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String, ByRef key As String) As Dictionary(Of Integer, ResultSet)
        ' Returns the integer-keyed row dictionary for DbName. Simple queries hold one such
        ' dictionary per database; complex ones add a string-keyed level between the database and
        ' the rows, which key selects.
        Try
            Dim returnvalue As Dictionary(Of Integer, ResultSet) = Nothing
            ' The two If blocks are independent. A QueryType that is neither SimpleQuery nor
            ' ComplexQuery leaves returnValue as Nothing, and that case is then logged by the
            ' check below as missing data.
            If qt = QueryType.SimpleQuery Then
                ' QueryAs(Of SimpleResultQuery) views the stored query as the simple kind, and its
                ' Results are indexed by database name. Every call in this class uses this branch
                ' with key Nothing.
                returnValue = queries.QueryDictionary.Item(query).QueryAs(Of SimpleResultQuery).Results(DbName)
            End If
            If qt = QueryType.ComplexQuery Then
                Dim returnDict As Dictionary(Of String, Dictionary(Of Integer, ResultSet))
                returnDict = queries.QueryDictionary.Item(query).QueryAs(Of ComplexResultQuery).Results(DbName)
                ' Dictionary.Item throws KeyNotFoundException for an absent key and
                ' ArgumentNullException for a Nothing key, so a bad key ends in the catch with
                ' DataError2 rather than in the DataNullError branch.
                returnValue = returnDict.Item(key)
            End If
            ' A Nothing result is logged with DataNullError but still returned. Callers that then
            ' call Count or Join on it throw into their own catch, which writes their error page.
            If returnValue Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(DataError, DataNullError, Nothing))
            End If
            Return returnValue
        Catch ex As Exception
            ' The message names the query and server version. The caller receives Nothing from the
            ' final return below.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(DataError, _
                 String.Format(DataError2, query, _doc.ServerVersion), ex))
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the header of a column from the resultset of a query
    ''' </summary>
    ''' <param name="queryName">Query name to get</param>
    ''' <param name="resultsetYouWant">Resultset to find the header from</param>
    ''' <param name="queries">QueryList</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetlocationQueryName(ByRef queryName As String, ByRef resultsetYouWant As String, ByRef queries As QueryList) As String
        Try
            ' Reads the Header from the query's defined result set in QueryDetails, not from
            ' fetched rows, so header cells are filled even when no data rows came back. Any
            ' failing step in this chain lands in the catch.
            Dim name As String = queries.QueryDictionary.Item(queryName).QueryDetails.ResultSet.GetColumnByName(resultsetYouWant).Header
            Return name
        Catch ex As Exception
            ' The Nothing returned after logging becomes an empty header cell, because
            ' XContainer.Add ignores Nothing content instead of throwing.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(HtmlNotBuiltError, _
                 String.Format(HtmlNotBuiltError2, queryName, resultsetYouWant, _doc.DbName, _doc.ServerVersion), ex))
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds the full-text catalog overview page and returns what PathConcat gives for it. Returns
    ''' Nothing, with no page handed to PathConcat, when no FullText queries are available.
    ''' </summary>
    Public Function General() As String
        ''Set up namespaces
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        ' All names are taken from the empty namespace, so elements serialize with no xmlns
        ' declaration or prefix. The same list of names opens every page builder in this class.
        Dim _rootName As XName = ns.GetName(RootNode)
        Dim _headName As XName = ns.GetName(HeadNode)
        Dim _metaName As XName = ns.GetName(MetaNode)
        Dim _equivName As XName = ns.GetName(MetaEquivAttribute)
        Dim _contentName As XName = ns.GetName(MetaContentAttribute)
        Dim _linkName As XName = ns.GetName(LinkNode)
        Dim _relName As XName = ns.GetName(RelAttribute)
        Dim _hrefName As XName = ns.GetName(HrefAttribute)
        Dim _typeName As XName = ns.GetName(TypeAttribute)
        Dim _titleName As XName = ns.GetName(TitleNode)
        Dim _bodyName As XName = ns.GetName(BodyNode)
        Dim _headerName As XName = ns.GetName(HeaderNode)
        Dim _anchorName As XName = ns.GetName(AnchorNode)
        Try
            ''Pulls the query from the result set
            Dim queries As QueryList = _doc.QueriesProxy.GetQueries(DocumentedTypes.FullText)
            ' No query list means nothing to document. Nothing is returned before any page is
            ' built, unlike the error path, which still produces a page.
            If queries Is Nothing Then Return Nothing
            ' Selected object ids for ReportCatalog. They are used only as the inner side of the
            ' join below and decide which catalogs appear.
            Dim objectList = _doc.QueriesProxy.GetSelectedObjectIds(ReportCatalog)
            ''Now, just pass the list of queries to the processQuery method
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = _
                        ProcessQuery(SimpleFullTextCatalog, _
                        queries, QueryType.SimpleQuery, _doc.DbName, Nothing)
            ' Inner join keeps a catalog row only when its Table value equals a selected id; a row
            ' is emitted once per matching id, so a duplicated id duplicates the row. The join is
            ' deferred and re-runs on each enumeration, first in ReturnCatalogTable's Count. A
            ' Nothing result from ProcessQuery makes Join throw, sending control to the catch.
            results = results.Join(objectList, Function(x) ResultSetColumn.GetValue(ProcessColumn(Table, x)), Function(y) y, _
                Function(createdResults, objectListItem) createdResults).AsEnumerable
            ''Sets up the parent Node
            Dim _page As New XElement(_rootName)

            ' Head section: a meta element built from MetaEquivValue and MetaContentValue, a
            ' stylesheet link using StylesheetPath, where detail and list pages use
            ' StylesheetSubPath, and the page title.
            Dim _section As New XElement(_headName)
            Dim _element As New XElement(_metaName)
            _element.Add(New XAttribute(_equivName, MetaEquivValue))
            _element.Add(New XAttribute(_contentName, MetaContentValue))
            _section.Add(_element)
            _element = New XElement(_linkName)
            _element.Add(New XAttribute(_relName, StylesheetRel))
            _element.Add(New XAttribute(_hrefName, StylesheetPath))
            _element.Add(New XAttribute(_typeName, StylesheetType))
            _section.Add(_element)
            _element = New XElement(_titleName)
            _element.Add(FullTextTitle)
            _section.Add(_element)
            _page.Add(_section)

            _section = New XElement(_bodyName)
            _element = New XElement(_headerName)
            _element.Add(FullTextHeader)
            _section.Add(_element)
            ' ReturnCatalogTable calls Details for each catalog row, so every catalog detail page
            ' is produced while this body is being assembled, before the overview itself reaches
            ' PathConcat.
            _section.Add(ReturnCatalogTable(results, queries))
            _element = New XElement(_headerName)
            _element.Add(FullTextTablesTitle)
            _section.Add(_element)
            _element = New XElement(_anchorName)
            ' ReturnTablesPage builds the tables list page before this anchor is added and returns
            ' its link. It catches its own errors, so General continues even if that page ends as
            ' an error page.
            _element.Add(New XAttribute(_hrefName, ReturnTablesPage(queries)))
            _element.Add(FullTextTablesLink)
            _section.Add(_element)
            _page.Add(_section)

            ' The overview is stored under SqlComplete. False is passed through to PathConcat
            ' unchanged, as in every PathConcat call in this class.
            Return PathConcat(_doc.DbName, _page, _doc.StoreDirectory.FullName, SqlComplete, False)
        Catch ex As Exception
            ' Any failure while gathering or building replaces the whole overview with an error
            ' page titled FullTextTitle under the same SqlComplete name, after logging
            ' QueryPlaceholder314.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorPlaceholder, QueryPlaceholder314, ex))
            Return PathConcat(_doc.DbName, ReturnErrorPage(FullTextTitle), _doc.StoreDirectory.FullName, SqlComplete, False)
        End Try
    End Function
    ''' <summary>
    ''' Builds the stoplist overview page under StoplistsSimple: a four-column table of the selected
    ''' stoplists, each row linking to a detail page written by StopListDetails, and a footer row
    ''' linking to the stoplist tables page.
    ''' </summary>
    Public Function StoplistsGeneral() As String
        ''Set up namespaces
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _rootName As XName = ns.GetName(RootNode)
        Dim _headName As XName = ns.GetName(HeadNode)
        Dim _metaName As XName = ns.GetName(MetaNode)
        Dim _equivName As XName = ns.GetName(MetaEquivAttribute)
        Dim _contentName As XName = ns.GetName(MetaContentAttribute)
        Dim _linkName As XName = ns.GetName(LinkNode)
        Dim _relName As XName = ns.GetName(RelAttribute)
        Dim _hrefName As XName = ns.GetName(HrefAttribute)
        Dim _typeName As XName = ns.GetName(TypeAttribute)
        Dim _titleName As XName = ns.GetName(TitleNode)
        Dim _bodyName As XName = ns.GetName(BodyNode)
        Dim _headerName As XName = ns.GetName(HeaderNode)
        Dim _tableName As XName = ns.GetName(TableNode)
        Dim _idName As XName = ns.GetName(IdAttribute)
        Dim _rowName As XName = ns.GetName(RowNode)
        Dim _headerCellName As XName = ns.GetName(HeaderCellNode)
        Dim _cellName As XName = ns.GetName(CellNode)
        Dim _imageName As XName = ns.GetName(ImageNode)
        Dim _sourceName As XName = ns.GetName(SourceAttribute)
        Dim _altName As XName = ns.GetName(AltAttribute)
        Dim _anchorName As XName = ns.GetName(AnchorNode)
        Try
            Dim queries As QueryList = _doc.QueriesProxy.GetQueries(DocumentedTypes.StopLists)
            If queries Is Nothing Then Return Nothing
            ' Selected ids for ReportStoplist; compared with each row's StopListName value in the
            ' join below.
            Dim objectList = _doc.QueriesProxy.GetSelectedObjectIds(ReportStoplist)
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(SimpleStopListsOverview, queries, QueryType.SimpleQuery, _doc.DbName, Nothing)
            ' Same deferred inner join as in General, keyed on StopListName instead of Table. It
            ' is first evaluated when the Select below is enumerated, and a Nothing result from
            ' ProcessQuery throws there into the catch.
            results = results.Join(objectList, Function(x) ResultSetColumn.GetValue(ProcessColumn(StopListName, x)), Function(y) y, _
                Function(createdResults, objectListItem) createdResults).AsEnumerable
            ''Sets up the parent Node
            Dim _page As New XElement(_rootName)

            Dim _section As New XElement(_headName)
            Dim _element As New XElement(_metaName)
            _element.Add(New XAttribute(_equivName, MetaEquivValue))
            _element.Add(New XAttribute(_contentName, MetaContentValue))
            _section.Add(_element)
            _element = New XElement(_linkName)
            _element.Add(New XAttribute(_relName, StylesheetRel))
            _element.Add(New XAttribute(_hrefName, StylesheetPath))
            _element.Add(New XAttribute(_typeName, StylesheetType))
            _section.Add(_element)
            _element = New XElement(_titleName)
            _element.Add(StopListsTitle)
            _section.Add(_element)
            _page.Add(_section)

            _section = New XElement(_bodyName)
            _element = New XElement(_headerName)
            _element.Add(StopListsHeader)
            _section.Add(_element)

            ''Table Headers
            _element = New XElement(_tableName)
            ' The table id reuses the query name SimpleStopListsOverview, as the catalog table
            ' reuses SimpleFullTextCatalog.
            _element.Add(New XAttribute(_idName, SimpleStopListsOverview))
            Dim _row As New XElement(_rowName)
            Dim _cell As New XElement(_headerCellName)
            ' The empty first header cell sits above the image column of each data row, keeping
            ' header and rows at four cells.
            _cell.Add(String.Empty)
            _row.Add(_cell)
            _cell = New XElement(_headerCellName)
            ' Headers come from the query definition through GetlocationQueryName, so they show
            ' even when the join left no rows; a failed lookup leaves the cell empty.
            _cell.Add(GetlocationQueryName(SimpleStopListsOverview, DeclaringDbName, queries))
            _row.Add(_cell)
            _cell = New XElement(_headerCellName)
            _cell.Add(GetlocationQueryName(SimpleStopListsOverview, FlName, queries))
            _row.Add(_cell)
            _cell = New XElement(_headerCellName)
            _cell.Add(GetlocationQueryName(SimpleStopListsOverview, StopListOwnerName, queries))
            _row.Add(_cell)
            _element.Add(_row)

            ''Results
            _element.Add(results.Select(Function(stoplistRow As KeyValuePair(Of Integer, ResultSet))
                                            ' XElement.Add enumerates this Select at once, so each
                                            ' row's StopListDetails call writes that stoplist's
                                            ' detail page here, in the order the join yields rows.
                                            Dim _resultRow As New XElement(_rowName)
                                            Dim _resultCell As New XElement(_cellName)
                                            Dim _image As New XElement(_imageName)
                                            _image.Add(New XAttribute(_sourceName, StopListImage))
                                            _image.Add(New XAttribute(_altName, ImageAltText))
                                            _resultCell.Add(_image)
                                            _resultRow.Add(_resultCell)
                                            _resultCell = New XElement(_cellName)
                                            Dim _anchor As New XElement(_anchorName)
                                            ' The href is the link StopListDetails returns; if its
                                            ' own error handling also fails, it is the value of
                                            ' ReturnMainErrorPage(2) instead.
                                            _anchor.Add(New XAttribute(_hrefName, StopListDetails(stoplistRow, queries)))
                                            ' The anchor text is the declaring database name, not
                                            ' the stoplist name, which appears only on the detail
                                            ' page and in its file name.
                                            _anchor.Add(ResultSetColumn.GetValue(ProcessColumn(DeclaringDbName, stoplistRow)))
                                            _resultCell.Add(_anchor)
                                            _resultRow.Add(_resultCell)
                                            _resultCell = New XElement(_cellName)
                                            _resultCell.Add(ResultSetColumn.GetValue(ProcessColumn(FlName, stoplistRow)))
                                            _resultRow.Add(_resultCell)
                                            _resultCell = New XElement(_cellName)
                                            _resultCell.Add(ResultSetColumn.GetValue(ProcessColumn(StopListOwnerName, stoplistRow)))
                                            _resultRow.Add(_resultCell)
                                            Return _resultRow
                                        End Function))

            ' Footer row keeps the table at four cells: image, link to the stoplist tables page,
            ' then two empty cells.
            _row = New XElement(_rowName)
            _cell = New XElement(_cellName)
            Dim _footerImage As New XElement(_imageName)
            _footerImage.Add(New XAttribute(_sourceName, StopListImage))
            _footerImage.Add(New XAttribute(_altName, ImageAltText))
            _cell.Add(_footerImage)
            _row.Add(_cell)
            _cell = New XElement(_cellName)
            Dim _footerAnchor As New XElement(_anchorName)
            ' ReturnStopListTablesPage builds that page now and returns StopListTablesPage for the
            ' href, whether the page came out full, empty or as an error page.
            _footerAnchor.Add(New XAttribute(_hrefName, ReturnStopListTablesPage(queries)))
            _footerAnchor.Add(StopListTablesTitle)
            _cell.Add(_footerAnchor)
            _row.Add(_cell)
            _cell = New XElement(_cellName)
            _cell.Add(String.Empty)
            _row.Add(_cell)
            _cell = New XElement(_cellName)
            _cell.Add(String.Empty)
            _row.Add(_cell)
            _element.Add(_row)
            _section.Add(_element)
            _page.Add(_section)

            ' The result of PathConcat for the finished page is what the caller receives.
            Return PathConcat(_doc.DbName, _page, _doc.StoreDirectory.FullName, StoplistsSimple, False)

        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorPlaceholder, QueryPlaceholder315, ex))
            ' On failure the error page goes under StoplistsErrorPage rather than StoplistsSimple,
            ' after logging QueryPlaceholder315 and setting HasErrors.
            Return PathConcat(_doc.DbName, ReturnErrorPage(StopListsTitle), _doc.StoreDirectory.FullName, StoplistsErrorPage, False)
        End Try
    End Function
    ''' <summary>
    ''' Builds one full-text catalog detail page for a catalog row and returns the relative link to
    ''' it, which ReturnCatalogTable uses as the href. All three queries are fetched again for every
    ''' catalog and filtered in memory to this row's table.
    ''' </summary>
    Public Function Details(row As KeyValuePair(Of Integer, ResultSet), ByRef Queries As QueryList) As String
        ''Set up namespaces
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _rootName As XName = ns.GetName(RootNode)
        Dim _headName As XName = ns.GetName(HeadNode)
        Dim _metaName As XName = ns.GetName(MetaNode)
        Dim _equivName As XName = ns.GetName(MetaEquivAttribute)
        Dim _contentName As XName = ns.GetName(MetaContentAttribute)
        Dim _linkName As XName = ns.GetName(LinkNode)
        Dim _relName As XName = ns.GetName(RelAttribute)
        Dim _hrefName As XName = ns.GetName(HrefAttribute)
        Dim _typeName As XName = ns.GetName(TypeAttribute)
        Dim _titleName As XName = ns.GetName(TitleNode)
        Dim _bodyName As XName = ns.GetName(BodyNode)
        Dim _headerName As XName = ns.GetName(HeaderNode)
        Dim _imageName As XName = ns.GetName(ImageNode)
        Dim _sourceName As XName = ns.GetName(SourceAttribute)
        Dim _altName As XName = ns.GetName(AltAttribute)
        Dim _subHeaderName As XName = ns.GetName(SubHeaderNode)
        Dim _tableName As XName = ns.GetName(TableNode)
        Dim _idName As XName = ns.GetName(IdAttribute)
        Dim _rowName As XName = ns.GetName(RowNode)
        Dim _headerCellName As XName = ns.GetName(HeaderCellNode)
        Dim _cellName As XName = ns.GetName(CellNode)
        Dim _scriptName As XName = ns.GetName(ScriptNode)
        Dim _scriptTypeName As XName = ns.GetName(ScriptTypeAttribute)
        Dim _anchorName As XName = ns.GetName(AnchorNode)
        Try
            ' Used for the column and index filters; row itself is used for every other lookup and
            ' holds the same value.
            Dim detailRow As KeyValuePair(Of Integer, ResultSet) = row
            ' columnsfirst feeds the Indexes section through ReturnObjectsTable; columnssecond,
            ' below, feeds the Columns section through ReturnColumnsTable.
            Dim columnsfirst As Dictionary(Of Integer, ResultSet) = _
                ProcessQuery(DetailsQuery, Queries, QueryType.SimpleQuery, _doc.DbName, Nothing)
            Dim columnssecond As Dictionary(Of Integer, ResultSet) = _
                ProcessQuery(DetailsColumnsQuery, Queries, QueryType.SimpleQuery, _doc.DbName, Nothing)
            ' Permission rows for all securables. They are filtered below and are also passed
            ' unfiltered to ReturnObjectLevelPermissions.
            Dim tables As Dictionary(Of Integer, ResultSet) = _
                ProcessQuery(DetailsPermissionsQuery, Queries, QueryType.SimpleQuery, _doc.DbName, Nothing)
            ' Keeps permissions whose SecurableName equals this row's Table value, sorted by
            ' grantee, each as {grantee, permission, state}. Distinct compares these String arrays
            ' by reference, so rows with equal contents stay; the loop below removes those.
            Dim permissionResults = (From p In tables _
                                     Where ResultSetColumn.GetValue(ProcessColumn(SecurableName, p)) = ResultSetColumn.GetValue(ProcessColumn(Table, row)) _
                                     Order By ResultSetColumn.GetValue(ProcessColumn(Grantee, p)) _
                                     Select New String() {ResultSetColumn.GetValue(ProcessColumn(Grantee, p)), _
                                                          ResultSetColumn.GetValue(ProcessColumn(PermissionName, p)), _
                                                          ResultSetColumn.GetValue(ProcessColumn(PermissionState, p))}).Distinct
            ' Matches rows with ResultSetColumn.Equals on the Table columns of both rows. ToList
            ' runs the query once, so later passes over the list do not repeat the ProcessColumn
            ' calls.
            Dim columnsFirstResults As List(Of KeyValuePair(Of Integer, ResultSet)) = (From c In columnsfirst Where _
                    ResultSetColumn.Equals(ProcessColumn(Table, c), ProcessColumn(Table, detailRow)) Select c).ToList
            Dim columnsSecondResults As List(Of KeyValuePair(Of Integer, ResultSet)) = (From c In columnssecond Where _
                    ResultSetColumn.Equals(ProcessColumn(Table, c), ProcessColumn(Table, detailRow)) Select c).ToList
            Dim permissionList As New List(Of List(Of String))
            ' Each array becomes a list and is added only if no earlier list is SequenceEqual to
            ' it. Example: {g1, SELECT, GRANT} arriving twice yields one entry, and first
            ' occurrences keep the grantee order. Each check scans the whole list, so cost grows
            ' with the square of the row count.
            For Each p As String() In permissionResults
                Dim pList As New List(Of String)
                For Each pp As String In p
                    pList.Add(pp)
                Next
                Dim exists As Boolean = False
                For Each l As List(Of String) In permissionList
                    If l.SequenceEqual(pList) Then
                        ''Already in the list, exit the loop
                        exists = True
                        ' One match is enough; scanning the rest cannot change the outcome.
                        Exit For
                    End If
                Next
                If Not exists Then
                    permissionList.Add(pList)
                End If
            Next
            ' Five titles handed to ReturnObjectLevelPermissions, in this order.
            Dim titles As New List(Of String)
            titles.Add(DeclaringDb)
            titles.Add(DeclaringSchema)
            titles.Add(ObjectNameTitle)
            titles.Add(ObjectTypeTitle)
            titles.Add(SimpleWithinDb)

            Dim _page As New XElement(_rootName)

            Dim _section As New XElement(_headName)
            Dim _element As New XElement(_metaName)
            _element.Add(New XAttribute(_equivName, MetaEquivValue))
            _element.Add(New XAttribute(_contentName, MetaContentValue))
            _section.Add(_element)
            _element = New XElement(_linkName)
            _element.Add(New XAttribute(_relName, StylesheetRel))
            ' StylesheetSubPath, as on every detail and list page in this class; only the two
            ' overview pages use StylesheetPath.
            _element.Add(New XAttribute(_hrefName, StylesheetSubPath))
            _element.Add(New XAttribute(_typeName, StylesheetType))
            _section.Add(_element)
            _element = New XElement(_titleName)
            _element.Add(FullTextDetailsTitle)
            _section.Add(_element)
            _page.Add(_section)

            _section = New XElement(_bodyName)
            _element = New XElement(_headerName)
            Dim _child As New XElement(_imageName)
            _child.Add(New XAttribute(_sourceName, FullTextImage))
            _child.Add(New XAttribute(_altName, FullTextImageAlt))
            _element.Add(_child)
            _element.Add(FullTextDetailsHeader)
            ' The page header is the catalog image, FullTextDetailsHeader and then the catalog
            ' name, in that order.
            _element.Add(ResultSetColumn.GetValue(ProcessColumn(FullTextCatalog, row)))
            _section.Add(_element)

            _element = New XElement(_subHeaderName)
            _element.Add(GeneralSection)
            _section.Add(_element)

            ''Properties table
            _element = New XElement(_tableName)
            ' Properties table: a header row, then one Property/Value row per field in a fixed
            ' order, each pairing a column's header with its value.
            _element.Add(New XAttribute(_idName, SimpleFullTextCatalog))
            _child = New XElement(_rowName)
            Dim _inner As New XElement(_headerCellName)
            _inner.Add(PropertyHeader)
            _child.Add(_inner)
            _inner = New XElement(_headerCellName)
            _inner.Add(ValueHeader)
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(FullTextCatalog, row)))
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(FullTextCatalog, row)))
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(Table, row)))
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(Table, row)))
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(OwnerText)
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            ' The owner cell is a link built by LinkByOwner from owner name, owner type and
            ' principal id, with the proxy so it can resolve the target.
            _inner.Add(LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(OwnerName, row)), _
                                   ResultSetColumn.GetValue(ProcessColumn(OwnerTypeColumn, row)), _
                                   ResultSetColumn.GetValue(ProcessColumn(OwnerPrincipalId, row)), _
                                   _doc.QueriesProxy, 2))
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(DateCreated, row)))
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(DateCreated, row)))
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(DateModified, row)))
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(DateModified, row)))
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(AccessLevel, row)))
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(AccessLevel, row)))
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(FileGroupName, row)))
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(FileGroupName, row)))
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(ObjectReportText, row)))
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            ' The value cell shows ReturnTrueFalseImage's rendering of the flag rather than the
            ' raw value.
            _inner.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ObjectReportText, row)), 3))
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(ObjectReportSize, row)))
            _child.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ObjectReportSize, row)), 3))
            _child.Add(_inner)
            _element.Add(_child)

            ' ReturnPropertyRow returns Nothing for an empty value and Add ignores Nothing, so the
            ' Description, WithinDb and ExtendedProperty rows appear only when they have text.
            _element.Add(ReturnPropertyRow(ResultSetColumn.GetHeader(ProcessColumn(Description, row)), _
                                           ResultSetColumn.GetValue(ProcessColumn(Description, row))))
            _element.Add(ReturnPropertyRow(ResultSetColumn.GetHeader(ProcessColumn(WithinDb, row)), _
                                           ResultSetColumn.GetValue(ProcessColumn(WithinDb, row))))
            _element.Add(ReturnPropertyRow(ResultSetColumn.GetHeader(ProcessColumn(ExtendedProperty, row)), _
                                           ResultSetColumn.GetValue(ProcessColumn(ExtendedProperty, row))))
            _section.Add(_element)

            ''Columns
            _element = New XElement(_subHeaderName)
            _element.Add(ColumnsSection)
            _section.Add(_element)
            ' The columns table is built from columnsSecondResults; with no matching rows
            ' ReturnColumnsTable gives the EmptyTable markup.
            _section.Add(ReturnColumnsTable(columnsSecondResults))

            ''Indexes
            _element = New XElement(_subHeaderName)
            _element.Add(IndexesSection)
            _section.Add(_element)
            ' The indexes table is built from columnsFirstResults; with no matching rows it also
            ' gives the EmptyTable markup.
            _section.Add(ReturnObjectsTable(columnsFirstResults))

            ''Permissions
            _section.Add(New XComment(PermissionsComment))
            _element = New XElement(_subHeaderName)
            _element.Add(PermissionsSection)
            _section.Add(_element)
            ' Receives the deduplicated permissionList, the row, the unfiltered permission rows
            ' and the titles; Table names the column used to match the row, and the other
            ' arguments are passed through for its messages.
            _section.Add(ReturnObjectLevelPermissions(permissionList, row, tables, titles, _doc.QueriesProxy, _
                                                      DocumenterHtml.HasErrors, PermissionsError, _doc.DbName, _
                                                      _doc.ServerVersion, Table))
            ' The definition text goes through ReturnSql and is followed by a script element with
            ' ScriptTypeValue and ScriptText, then the back link.
            _section.Add(ReturnSql(ResultSetColumn.GetValue(ProcessColumn(Definition, row))))
            _element = New XElement(_scriptName)
            _element.Add(New XAttribute(_scriptTypeName, ScriptTypeValue))
            _element.Add(ScriptText)
            _section.Add(_element)
            _element = New XElement(_anchorName)
            _element.Add(New XAttribute(_hrefName, BackLink))
            _element.Add(BackLinkText)
            _section.Add(_element)
            _page.Add(_section)

            ' File name is DetailsHeader, the Table value and DetailsPage; the returned link is
            ' DetailsLink, the same value and DetailsPage. For a Table value of 7 both end in 7
            ' followed by DetailsPage. PathConcat's result is discarded here.
            PathConcat(_doc.DbName, _page, _
                    _doc.StoreDirectory.FullName, DetailsHeader & ResultSetColumn.GetValue(ProcessColumn(Table, _
                            row)).ToString() & DetailsPage, False)
            Return DetailsLink & ResultSetColumn.GetValue(ProcessColumn(Table, _
                            row)).ToString() & DetailsPage

        Catch ex As Exception
            ' Logs QueryPlaceholder316 and writes an error page titled FullTextTitle under the
            ' same file name, so the returned link still leads to a page.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorPlaceholder, QueryPlaceholder316, ex))
            Try
                PathConcat(_doc.DbName, ReturnErrorPage(FullTextTitle), _
                    _doc.StoreDirectory.FullName, DetailsHeader & ResultSetColumn.GetValue(ProcessColumn(Table, _
                            row)).ToString() & DetailsPage, False)

                Return DetailsLink & ResultSetColumn.GetValue(ProcessColumn(Table, _
                            row)).ToString() & DetailsPage
            Catch ex2 As Exception
                ' Reached when the Table value cannot be read or the error page cannot be handed
                ' over; ReturnMainErrorPage(2) then supplies the href.
                Return ReturnMainErrorPage(2)
            End Try

        End Try

    End Function
    ''' <summary>
    ''' Builds one stoplist detail page and returns its relative link for the overview anchor.
    ''' ColumnQuery is fetched again for each stoplist and filtered in memory to the entries of this
    ''' stoplist.
    ''' </summary>
    Public Function StopListDetails(ByRef row As KeyValuePair(Of Integer, ResultSet), ByRef Queries As QueryList) As String
        ''Set up namespaces
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _rootName As XName = ns.GetName(RootNode)
        Dim _headName As XName = ns.GetName(HeadNode)
        Dim _metaName As XName = ns.GetName(MetaNode)
        Dim _equivName As XName = ns.GetName(MetaEquivAttribute)
        Dim _contentName As XName = ns.GetName(MetaContentAttribute)
        Dim _linkName As XName = ns.GetName(LinkNode)
        Dim _relName As XName = ns.GetName(RelAttribute)
        Dim _hrefName As XName = ns.GetName(HrefAttribute)
        Dim _typeName As XName = ns.GetName(TypeAttribute)
        Dim _titleName As XName = ns.GetName(TitleNode)
        Dim _bodyName As XName = ns.GetName(BodyNode)
        Dim _headerName As XName = ns.GetName(HeaderNode)
        Dim _imageName As XName = ns.GetName(ImageNode)
        Dim _sourceName As XName = ns.GetName(SourceAttribute)
        Dim _altName As XName = ns.GetName(AltAttribute)
        Dim _subHeaderName As XName = ns.GetName(SubHeaderNode)
        Dim _tableName As XName = ns.GetName(TableNode)
        Dim _idName As XName = ns.GetName(IdAttribute)
        Dim _rowName As XName = ns.GetName(RowNode)
        Dim _headerCellName As XName = ns.GetName(HeaderCellNode)
        Dim _tableBodyName As XName = ns.GetName(TableBodyNode)
        Dim _cellName As XName = ns.GetName(CellNode)
        Dim _scriptName As XName = ns.GetName(ScriptNode)
        Dim _scriptTypeName As XName = ns.GetName(ScriptTypeAttribute)
        Dim _anchorName As XName = ns.GetName(AnchorNode)
        Try
            Dim stopListRow As KeyValuePair(Of Integer, ResultSet) = row
            Dim columns As Dictionary(Of Integer, ResultSet) = _
                ProcessQuery(ColumnQuery, Queries, QueryType.SimpleQuery, _doc.DbName, Nothing)
            ' ResultSetColumn.Equals on StopListName picks this stoplist's entries. The list goes
            ' to ReturnEntriesTable, which shows its empty-entries markup when nothing matched.
            Dim tableResults As List(Of KeyValuePair(Of Integer, ResultSet)) = (From columnRow In columns Where _
                    ResultSetColumn.Equals(ProcessColumn(StopListName, columnRow), ProcessColumn(StopListName, stopListRow)) _
    Select columnRow).ToList

            Dim _page As New XElement(_rootName)

            Dim _section As New XElement(_headName)
            Dim _element As New XElement(_metaName)
            _element.Add(New XAttribute(_equivName, MetaEquivValue))
            _element.Add(New XAttribute(_contentName, MetaContentValue))
            _section.Add(_element)
            _element = New XElement(_linkName)
            _element.Add(New XAttribute(_relName, StylesheetRel))
            _element.Add(New XAttribute(_hrefName, StylesheetSubPath))
            _element.Add(New XAttribute(_typeName, StylesheetType))
            _section.Add(_element)
            _element = New XElement(_titleName)
            _element.Add(StopListDetailsTitle)
            _section.Add(_element)
            _page.Add(_section)

            _section = New XElement(_bodyName)
            _element = New XElement(_headerName)
            Dim _child As New XElement(_imageName)
            _child.Add(New XAttribute(_sourceName, StopListSubImage))
            _child.Add(New XAttribute(_altName, ImageAltText))
            _element.Add(_child)
            _element.Add(StopListDetailsHeader)
            ' The header shows the declaring database name, the same text used for this stoplist's
            ' link in the overview.
            _element.Add(ResultSetColumn.GetValue(ProcessColumn(DeclaringDbName, stopListRow)))
            _section.Add(_element)

            _element = New XElement(_subHeaderName)
            _element.Add(GeneralSection)
            _section.Add(_element)

            ''Properties table
            _element = New XElement(_tableName)
            ' The properties table id is ColumnQuery. Its data rows go into a table-body element
            ' after the header row, unlike the catalog properties table, which adds rows directly.
            _element.Add(New XAttribute(_idName, ColumnQuery))
            _child = New XElement(_rowName)
            Dim _inner As New XElement(_headerCellName)
            _inner.Add(PropertyHeader)
            _child.Add(_inner)
            _inner = New XElement(_headerCellName)
            _inner.Add(ValueHeader)
            _child.Add(_inner)
            _element.Add(_child)

            _child = New XElement(_tableBodyName)
            Dim _tableRow As New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(DeclaringDbName, stopListRow)))
            _tableRow.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(DeclaringDbName, stopListRow)))
            _tableRow.Add(_inner)
            _child.Add(_tableRow)

            _tableRow = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(StopListName, stopListRow)))
            _tableRow.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(StopListName, stopListRow)))
            _tableRow.Add(_inner)
            _child.Add(_tableRow)

            _tableRow = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(OwnerText)
            _tableRow.Add(_inner)
            _inner = New XElement(_cellName)
            ' The owner link uses StopListOwnerId where the catalog page uses OwnerPrincipalId.
            _inner.Add(LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(OwnerName, stopListRow)), _
                                   ResultSetColumn.GetValue(ProcessColumn(OwnerTypeColumn, stopListRow)), _
                                   ResultSetColumn.GetValue(ProcessColumn(StopListOwnerId, stopListRow)), _
                                   _doc.QueriesProxy, 2))
            _tableRow.Add(_inner)
            _child.Add(_tableRow)

            _tableRow = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(StopListOwnerName, stopListRow)))
            _tableRow.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(StopListOwnerName, stopListRow)))
            _tableRow.Add(_inner)
            _child.Add(_tableRow)

            _tableRow = New XElement(_rowName)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetHeader(ProcessColumn(FlName, stopListRow)))
            _tableRow.Add(_inner)
            _inner = New XElement(_cellName)
            _inner.Add(ResultSetColumn.GetValue(ProcessColumn(FlName, stopListRow)))
            _tableRow.Add(_inner)
            _child.Add(_tableRow)
            _element.Add(_child)
            _section.Add(_element)

            ''Stop words
            _element = New XElement(_subHeaderName)
            _element.Add(StopWordsSection)
            _section.Add(_element)
            ' Entries table from the filtered rows; only the EntryKey and EntryValue columns are
            ' shown.
            _section.Add(ReturnEntriesTable(tableResults))
            ' Definition is read from row, which holds the same value as stopListRow.
            _section.Add(ReturnSql(ResultSetColumn.GetValue(ProcessColumn(Definition, row))))
            _element = New XElement(_scriptName)
            _element.Add(New XAttribute(_scriptTypeName, ScriptTypeValue))
            _element.Add(ScriptText)
            _section.Add(_element)
            _element = New XElement(_anchorName)
            _element.Add(New XAttribute(_hrefName, BackLink))
            ' The back link's text is StopListsHeader rather than BackLinkText.
            _element.Add(StopListsHeader)
            _section.Add(_element)
            _page.Add(_section)

            ' File name uses StoplistHeader as its prefix; the returned link uses DetailsLink. For
            ' a stoplist named sw1, both end in sw1 followed by DetailsPage.
            PathConcat(_doc.DbName, _page, _
                    _doc.StoreDirectory.FullName, StoplistHeader & ResultSetColumn.GetValue(ProcessColumn(StopListName, _
                            stopListRow)) & DetailsPage, False)
            Return DetailsLink & ResultSetColumn.GetValue(ProcessColumn(StopListName, stopListRow)) & DetailsPage

        Catch ex As Exception
            ' Logs QueryPlaceholder317; the error page goes under StoplistErrorHeader, the name
            ' and DetailsPage, while the returned link is built as on success.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorPlaceholder, QueryPlaceholder317, ex))
            Try
                PathConcat(_doc.DbName, ReturnErrorPage(StopListErrorTitle), _
                     _doc.StoreDirectory.FullName, StoplistErrorHeader & ResultSetColumn.GetValue(ProcessColumn(StopListName, _
                             row)).ToString() & DetailsPage, False)
                Return DetailsLink & ResultSetColumn.GetValue(ProcessColumn(StopListName, _
                             row)).ToString() & DetailsPage
            Catch ex2 As Exception
                ' Reached when the stoplist name cannot be read or the error page cannot be handed
                ' over.
                Return ReturnMainErrorPage(2)
            End Try
        End Try

    End Function
#End Region
#Region "PrivateMethods"
    ''' <summary>
    ''' Writes the page with the tables of the full text catalogs
    ''' </summary>
    ''' <param name="queries">Querylist pulled from the resultset</param>
    ''' <returns>Link to the written page</returns>
    ''' <remarks></remarks>
    Private Function ReturnTablesPage(ByRef queries As QueryList) As String
        ''Set up namespaces
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _rootName As XName = ns.GetName(RootNode)
        Dim _headName As XName = ns.GetName(HeadNode)
        Dim _metaName As XName = ns.GetName(MetaNode)
        Dim _equivName As XName = ns.GetName(MetaEquivAttribute)
        Dim _contentName As XName = ns.GetName(MetaContentAttribute)
        Dim _linkName As XName = ns.GetName(LinkNode)
        Dim _relName As XName = ns.GetName(RelAttribute)
        Dim _hrefName As XName = ns.GetName(HrefAttribute)
        Dim _typeName As XName = ns.GetName(TypeAttribute)
        Dim _titleName As XName = ns.GetName(TitleNode)
        Dim _bodyName As XName = ns.GetName(BodyNode)
        Dim _headerName As XName = ns.GetName(HeaderNode)
        Dim _tableName As XName = ns.GetName(TableNode)
        Dim _idName As XName = ns.GetName(IdAttribute)
        Dim _rowName As XName = ns.GetName(RowNode)
        Dim _headerCellName As XName = ns.GetName(HeaderCellNode)
        Dim _cellName As XName = ns.GetName(CellNode)
        Try
            ' FullTextTablesQuery rows for the whole database; they are not filtered by the
            ' selected catalogs.
            Dim returnvalue As Dictionary(Of Integer, ResultSet) = _
                ProcessQuery(FullTextTablesQuery, queries, QueryType.SimpleQuery, _doc.DbName, Nothing)
            ' Count on a Nothing result throws and sends control to the catch; zero rows builds
            ' the empty page below instead.
            If returnvalue.Count > 0 Then
                Dim _page As New XElement(_rootName)
                Dim _section As New XElement(_headName)
                Dim _element As New XElement(_metaName)
                _element.Add(New XAttribute(_equivName, MetaEquivValue))
                _element.Add(New XAttribute(_contentName, MetaContentValue))
                _section.Add(_element)
                _element = New XElement(_linkName)
                _element.Add(New XAttribute(_relName, StylesheetRel))
                _element.Add(New XAttribute(_hrefName, StylesheetSubPath))
                _element.Add(New XAttribute(_typeName, StylesheetType))
                _section.Add(_element)
                _element = New XElement(_titleName)
                _element.Add(FullTextTablesTitle)
                _section.Add(_element)
                _page.Add(_section)

                _section = New XElement(_bodyName)
                _element = New XElement(_headerName)
                _element.Add(FullTextTablesTitle)
                _section.Add(_element)
                _element = New XElement(_tableName)
                ' Four columns, database, schema, name and key, with headers read from the query
                ' definition.
                _element.Add(New XAttribute(_idName, FullTextTablesQuery))
                Dim _row As New XElement(_rowName)
                Dim _cell As New XElement(_headerCellName)
                _cell.Add(GetlocationQueryName(FullTextTablesQuery, TableDbColumn, queries))
                _row.Add(_cell)
                _cell = New XElement(_headerCellName)
                _cell.Add(GetlocationQueryName(FullTextTablesQuery, TableSchemaColumn, queries))
                _row.Add(_cell)
                _cell = New XElement(_headerCellName)
                _cell.Add(GetlocationQueryName(FullTextTablesQuery, TableNameColumn, queries))
                _row.Add(_cell)
                _cell = New XElement(_headerCellName)
                _cell.Add(GetlocationQueryName(FullTextTablesQuery, TableKeyColumn, queries))
                _row.Add(_cell)
                _element.Add(_row)
                ' One row per result, in dictionary enumeration order, with cells in the same
                ' order as the headers; Add enumerates the Select immediately.
                _element.Add(returnvalue.Select(Function(tableRow As KeyValuePair(Of Integer, ResultSet))
                                                    Dim _resultRow As New XElement(_rowName)
                                                    Dim _resultCell As New XElement(_cellName)
                                                    _resultCell.Add(ResultSetColumn.GetValue(ProcessColumn(TableDbColumn, tableRow)))
                                                    _resultRow.Add(_resultCell)
                                                    _resultCell = New XElement(_cellName)
                                                    _resultCell.Add(ResultSetColumn.GetValue(ProcessColumn(TableSchemaColumn, tableRow)))
                                                    _resultRow.Add(_resultCell)
                                                    _resultCell = New XElement(_cellName)
                                                    _resultCell.Add(ResultSetColumn.GetValue(ProcessColumn(TableNameColumn, tableRow)))
                                                    _resultRow.Add(_resultCell)
                                                    _resultCell = New XElement(_cellName)
                                                    _resultCell.Add(ResultSetColumn.GetValue(ProcessColumn(TableKeyColumn, tableRow)))
                                                    _resultRow.Add(_resultCell)
                                                    Return _resultRow
                                                End Function))
                _section.Add(_element)
                _page.Add(_section)
                ' PathConcat's result is ignored. Every path that returns gives the constant
                ' FullTextTablesPage, so General's link does not depend on which page was written.
                PathConcat(_doc.DbName, _page, _doc.StoreDirectory.FullName, FullTextTablesFile, False)
                Return FullTextTablesPage
            End If
            ' Empty case: the same head, then a header and NoTablesText as plain body text, under
            ' the same FullTextTablesFile.
            Dim _emptyPage As New XElement(_rootName)
            Dim _emptySection As New XElement(_headName)
            Dim _emptyElement As New XElement(_metaName)
            _emptyElement.Add(New XAttribute(_equivName, MetaEquivValue))
            _emptyElement.Add(New XAttribute(_contentName, MetaContentValue))
            _emptySection.Add(_emptyElement)
            _emptyElement = New XElement(_linkName)
            _emptyElement.Add(New XAttribute(_relName, StylesheetRel))
            _emptyElement.Add(New XAttribute(_hrefName, StylesheetSubPath))
            _emptyElement.Add(New XAttribute(_typeName, StylesheetType))
            _emptySection.Add(_emptyElement)
            _emptyElement = New XElement(_titleName)
            _emptyElement.Add(FullTextTablesTitle)
            _emptySection.Add(_emptyElement)
            _emptyPage.Add(_emptySection)
            _emptySection = New XElement(_bodyName)
            _emptyElement = New XElement(_headerName)
            _emptyElement.Add(FullTextTablesTitle)
            _emptySection.Add(_emptyElement)
            _emptySection.Add(NoTablesText)
            _emptyPage.Add(_emptySection)
            PathConcat(_doc.DbName, _emptyPage, _doc.StoreDirectory.FullName, FullTextTablesFile, False)
            Return FullTextTablesPage
        Catch ex As Exception
            ' Logs QueryPlaceholder318 and writes an error page under the same file name, keeping
            ' General's link valid.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorPlaceholder, QueryPlaceholder318, ex))
            PathConcat(_doc.DbName, ReturnErrorPage(FullTextTablesTitle), _doc.StoreDirectory.FullName, FullTextTablesFile, False)
            Return FullTextTablesPage
        End Try
    End Function
    ''' <summary>
    ''' Writes the page with the tables that use the stoplists
    ''' </summary>
    ''' <param name="queries">Querylist pulled from the resultset</param>
    ''' <returns>Link to the written page</returns>
    ''' <remarks></remarks>
    Private Function ReturnStopListTablesPage(ByRef queries As QueryList) As String
        ''Set up namespaces
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _rootName As XName = ns.GetName(RootNode)
        Dim _headName As XName = ns.GetName(HeadNode)
        Dim _metaName As XName = ns.GetName(MetaNode)
        Dim _equivName As XName = ns.GetName(MetaEquivAttribute)
        Dim _contentName As XName = ns.GetName(MetaContentAttribute)
        Dim _linkName As XName = ns.GetName(LinkNode)
        Dim _relName As XName = ns.GetName(RelAttribute)
        Dim _hrefName As XName = ns.GetName(HrefAttribute)
        Dim _typeName As XName = ns.GetName(TypeAttribute)
        Dim _titleName As XName = ns.GetName(TitleNode)
        Dim _bodyName As XName = ns.GetName(BodyNode)
        Dim _headerName As XName = ns.GetName(HeaderNode)
        Dim _imageName As XName = ns.GetName(ImageNode)
        Dim _sourceName As XName = ns.GetName(SourceAttribute)
        Dim _altName As XName = ns.GetName(AltAttribute)
        Dim _subHeaderName As XName = ns.GetName(SubHeaderNode)
        Try
            ' Rows are shown through ReturnEntriesTable, so only their EntryKey and EntryValue
            ' columns appear.
            Dim returnvalue As Dictionary(Of Integer, ResultSet) = _
                ProcessQuery(StopListTablesQuery, queries, QueryType.SimpleQuery, _doc.DbName, Nothing)
            ' Count on a Nothing result throws into the catch; zero rows builds the empty page
            ' below.
            If returnvalue.Count > 0 Then
                Dim _page As New XElement(_rootName)
                Dim _section As New XElement(_headName)
                Dim _element As New XElement(_metaName)
                _element.Add(New XAttribute(_equivName, MetaEquivValue))
                _element.Add(New XAttribute(_contentName, MetaContentValue))
                _section.Add(_element)
                _element = New XElement(_linkName)
                _element.Add(New XAttribute(_relName, StylesheetRel))
                _element.Add(New XAttribute(_hrefName, StylesheetSubPath))
                _element.Add(New XAttribute(_typeName, StylesheetType))
                _section.Add(_element)
                _element = New XElement(_titleName)
                _element.Add(StopListTablesTitle)
                _section.Add(_element)
                _page.Add(_section)

                _section = New XElement(_bodyName)
                _element = New XElement(_headerName)
                Dim _image As New XElement(_imageName)
                _image.Add(New XAttribute(_sourceName, StopListSubImage))
                _image.Add(New XAttribute(_altName, ImageAltText))
                _element.Add(_image)
                _element.Add(StopListTablesHeader)
                _section.Add(_element)
                _element = New XElement(_subHeaderName)
                _element.Add(StopListTablesSection)
                _section.Add(_element)
                ' Same entries table as on each stoplist detail page, here over all rows of
                ' StopListTablesQuery.
                _section.Add(ReturnEntriesTable(returnvalue))
                _page.Add(_section)
                PathConcat(_doc.DbName, _page, _doc.StoreDirectory.FullName, StopListTablesFile, False)
                Return StopListTablesPage
            End If
            ' Empty case repeats the header and image of the full page but shows
            ' NoStopListTablesText in place of a table.
            Dim _emptyPage As New XElement(_rootName)
            Dim _emptySection As New XElement(_headName)
            Dim _emptyElement As New XElement(_metaName)
            _emptyElement.Add(New XAttribute(_equivName, MetaEquivValue))
            _emptyElement.Add(New XAttribute(_contentName, MetaContentValue))
            _emptySection.Add(_emptyElement)
            _emptyElement = New XElement(_linkName)
            _emptyElement.Add(New XAttribute(_relName, StylesheetRel))
            _emptyElement.Add(New XAttribute(_hrefName, StylesheetSubPath))
            _emptyElement.Add(New XAttribute(_typeName, StylesheetType))
            _emptySection.Add(_emptyElement)
            _emptyElement = New XElement(_titleName)
            _emptyElement.Add(StopListTablesTitle)
            _emptySection.Add(_emptyElement)
            _emptyPage.Add(_emptySection)
            _emptySection = New XElement(_bodyName)
            _emptyElement = New XElement(_headerName)
            Dim _emptyImage As New XElement(_imageName)
            _emptyImage.Add(New XAttribute(_sourceName, StopListSubImage))
            _emptyImage.Add(New XAttribute(_altName, ImageAltText))
            _emptyElement.Add(_emptyImage)
            _emptyElement.Add(StopListTablesTitle)
            _emptySection.Add(_emptyElement)
            _emptySection.Add(NoStopListTablesText)
            _emptyPage.Add(_emptySection)
            PathConcat(_doc.DbName, _emptyPage, _doc.StoreDirectory.FullName, StopListTablesFile, False)
            Return StopListTablesPage
        Catch ex As Exception
            ' Logs QueryPlaceholder317, the same code StopListDetails uses, then writes an error
            ' page under StopListTablesFile.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorPlaceholder, QueryPlaceholder317, ex))
            PathConcat(_doc.DbName, ReturnErrorPage(StopListTablesTitle), _doc.StoreDirectory.FullName, StopListTablesFile, False)
            Return StopListTablesPage
        End Try
    End Function
    ''' <summary>
    ''' Returns a table with the key and value of each result
    ''' </summary>
    ''' <param name="results">Results to show</param>
    ''' <returns>The table element</returns>
    ''' <remarks></remarks>
    Private Function ReturnEntriesTable(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        ' Count enumerates results once and the Select below enumerates it again; for a deferred
        ' query both passes re-run it.
        If results Is Nothing OrElse results.Count = 0 Then
            Return XElement.Parse(EmptyEntriesTable)
        End If
        ' Implicit String to XName conversion gives names in no namespace, matching the ns.GetName
        ' names used elsewhere.
        Dim _tableName As XName = TableNode
        Dim _rowName As XName = RowNode
        Dim _headerCellName As XName = HeaderCellNode
        Dim _cellName As XName = CellNode
        ' Built from XElement content, so LINQ to XML escapes text on output and no manual
        ' escaping is needed, unlike the string-built tables. The table has no id. Example: an
        ' entry with key 1 and value the gives a row of two cells, 1 and the.
        Return New XElement(_tableName, _
                            New XElement(_rowName, _
                                         New XElement(_headerCellName, EntryKeyHeader), _
                                         New XElement(_headerCellName, EntryValueHeader)), _
                            results.Select(Function(entry As KeyValuePair(Of Integer, ResultSet)) _
                                               New XElement(_rowName, _
                                                            New XElement(_cellName, ResultSetColumn.GetValue(ProcessColumn(EntryKey, entry))), _
                                                            New XElement(_cellName, ResultSetColumn.GetValue(ProcessColumn(EntryValue, entry))))))
    End Function
    ''' <summary>
    ''' Returns a row with a header and a value, or nothing if the value is empty
    ''' </summary>
    ''' <param name="header">Header of the row</param>
    ''' <param name="value">Value of the row</param>
    ''' <returns>The row element</returns>
    ''' <remarks></remarks>
    Private Shared Function ReturnPropertyRow(ByRef header As String, ByRef value As String) As XElement
        ' A Nothing or empty value gives no row; callers pass the result straight to Add, which
        ' ignores Nothing.
        If value Is Nothing OrElse value = String.Empty Then
            Return Nothing
        End If
        ' The row is assembled as text and then parsed. Header and value are escaped and placed
        ' between CellOpen and CellClose. If XElement.Parse still throws, that exception reaches
        ' the catch of the page builder that called this.
        Dim html As String = String.Empty
        html &= RowOpen
        html = html & CellOpen & System.Security.SecurityElement.Escape(header) & CellClose
        html = html & CellOpen & System.Security.SecurityElement.Escape(value) & CellClose
        html &= RowClose
        Return XElement.Parse(html)
    End Function
    ''' <summary>
    ''' Returns the table of the indexes
    ''' </summary>
    ''' <param name="results">Results to show</param>
    ''' <returns>The table element</returns>
    ''' <remarks></remarks>
    Private Function ReturnObjectsTable(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        ' EmptyTable is shared with ReturnColumnsTable, so both sections look the same when empty.
        If results Is Nothing OrElse results.Count = 0 Then
            Return XElement.Parse(EmptyTable)
        End If
        ' Built as one string and parsed at the end. The header has eight cells: the three shared
        ' headers, then IndexesHeader1 to 5. Each result row must add eight cells in the same
        ' order. Plain text cells are escaped. Any other cell markup that is not well-formed makes
        ' the final Parse throw for the whole table.
        Dim html As String = String.Empty
        html &= TableOpen
        html &= RowOpen
        html &= SchemaHeader
        html &= ObjectHeader
        html &= TypeHeader
        html &= IndexesHeader1
        html &= IndexesHeader2
        html &= IndexesHeader3
        html &= IndexesHeader4
        html &= IndexesHeader5
        html &= RowClose
        For Each result As KeyValuePair(Of Integer, ResultSet) In results
            html &= RowOpen
            ' LinkBySchema's element is serialized with ToString and inserted as markup, not
            ' escaped.
            html = html & CellOpen & LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(SchemaDbColumn, result)), _
                                                  ResultSetColumn.GetValue(ProcessColumn(SchemaNameColumn, result)), _
                                                  _doc.QueriesProxy, 2).ToString() & CellClose
            ' Object link from database, object id and type, with HasErrors, ErrorPlaceholder and
            ' LinkErrorText passed along with them.
            html = html & CellOpen & LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn(ObjectDbColumn, result)), _
                                                                        ResultSetColumn.GetValue(ProcessColumn(ObjectIdColumn, result)), _
                                                                        ResultSetColumn.GetValue(ProcessColumn(ObjectTypeColumn, result)), _
                                                                        _doc.QueriesProxy, DocumenterHtml.HasErrors, ErrorPlaceholder, _
                                                                        LinkErrorText, 2).ToString() & CellClose
            html = html & CellOpen & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(ObjectNameColumn, result))) & CellClose
            ' Flag columns 2 and 4 are rendered as images; columns 3 and 5 and the description as
            ' escaped text.
            html = html & CellOpen & ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(IndexColumn2, result)), 3).ToString() & CellClose
            html = html & CellOpen & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(IndexColumn3, result))) & CellClose
            html = html & CellOpen & ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(IndexColumn4, result)), 3).ToString() & CellClose
            html = html & CellOpen & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(IndexColumn5, result))) & CellClose
            html = html & CellOpen & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(Description, result))) & CellClose
            html &= RowClose
        Next
        html &= TableClose
        Return XElement.Parse(html)
    End Function
    ''' <summary>
    ''' Returns the table of the columns
    ''' </summary>
    ''' <param name="results">Results to show</param>
    ''' <returns>The table element</returns>
    ''' <remarks></remarks>
    Private Function ReturnColumnsTable(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        If results Is Nothing OrElse results.Count = 0 Then
            Return XElement.Parse(EmptyTable)
        End If
        ' Same string-then-Parse method as ReturnObjectsTable, with six columns: the three shared
        ' headers plus ColumnsHeader1 to 3. Each row below writes six cells in that order.
        Dim html As String = String.Empty
        html &= TableOpen
        html &= RowOpen
        html &= SchemaHeader
        html &= ObjectHeader
        html &= TypeHeader
        html &= ColumnsHeader1
        html &= ColumnsHeader2
        html &= ColumnsHeader3
        html &= RowClose
        For Each result As KeyValuePair(Of Integer, ResultSet) In results
            html &= RowOpen
            html = html & CellOpen & LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(SchemaDbColumn, result)), _
                                                  ResultSetColumn.GetValue(ProcessColumn(SchemaNameColumn, result)), _
                                                  _doc.QueriesProxy, 2).ToString() & CellClose
            html = html & CellOpen & LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn(ObjectDbColumn, result)), _
                                                                        ResultSetColumn.GetValue(ProcessColumn(ObjectIdColumn, result)), _
                                                                        ResultSetColumn.GetValue(ProcessColumn(ObjectTypeColumn, result)), _
                                                                        _doc.QueriesProxy, DocumenterHtml.HasErrors, ErrorPlaceholder, _
                                                                        LinkErrorText, 2).ToString() & CellClose
            html = html & CellOpen & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(ObjectNameColumn, result))) & CellClose
            ' Column link from the object's database, column id, column name and object id, with
            ' the proxy and fixed arguments passed through.
            html = html & CellOpen & LinkToColumn(ResultSetColumn.GetValue(ProcessColumn(ObjectDbColumn, result)), _
                                                  ResultSetColumn.GetValue(ProcessColumn(ColumnIdColumn, result)), _
                                                  ResultSetColumn.GetValue(ProcessColumn(ColumnNameColumn, result)), _
                                                  ResultSetColumn.GetValue(ProcessColumn(ObjectIdColumn, result)), _
                                                  _doc.QueriesProxy, False, 2).ToString() & CellClose
            html = html & CellOpen & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(ColumnsColumn1, result))) & CellClose
            ' The last cell reads the EntryValue column of the column row.
            html = html & CellOpen & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(EntryValue, result))) & CellClose
            html &= RowClose
        Next
        html &= TableClose
        ' One Parse for the whole table; one malformed cell makes it throw into the catch of
        ' Details.
        Return XElement.Parse(html)
    End Function
    ''' <summary>
    ''' Returns the table of the full text catalogs with links to their details
    ''' </summary>
    ''' <param name="results">Catalogs to show</param>
    ''' <param name="queries">Querylist pulled from the resultset</param>
    ''' <returns>The table element</returns>
    ''' <remarks></remarks>
    Private Function ReturnCatalogTable(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList) As XElement
        ''Set up namespaces
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _tableName As XName = ns.GetName(TableNode)
        Dim _idName As XName = ns.GetName(IdAttribute)
        Dim _rowName As XName = ns.GetName(RowNode)
        Dim _headerCellName As XName = ns.GetName(HeaderCellNode)
        Dim _cellName As XName = ns.GetName(CellNode)
        Dim _imageName As XName = ns.GetName(ImageNode)
        Dim _sourceName As XName = ns.GetName(SourceAttribute)
        Dim _altName As XName = ns.GetName(AltAttribute)
        Dim _anchorName As XName = ns.GetName(AnchorNode)
        Dim _hrefName As XName = ns.GetName(HrefAttribute)
        ' EmptyCatalogTable when no selected catalog survives the join; Count forces the first
        ' evaluation of General's join.
        If results Is Nothing OrElse results.Count = 0 Then
            Return XElement.Parse(EmptyCatalogTable)
        End If
        Dim _table As New XElement(_tableName)
        _table.Add(New XAttribute(_idName, SimpleFullTextCatalog))
        Dim _row As New XElement(_rowName)
        Dim _cell As New XElement(_headerCellName)
        _cell.Add(String.Empty)
        _row.Add(_cell)
        _cell = New XElement(_headerCellName)
        _cell.Add(GetlocationQueryName(SimpleFullTextCatalog, FullTextCatalog, queries))
        _row.Add(_cell)
        _cell = New XElement(_headerCellName)
        _cell.Add(GetlocationQueryName(SimpleFullTextCatalog, ObjectReportText, queries))
        _row.Add(_cell)
        _cell = New XElement(_headerCellName)
        _cell.Add(GetlocationQueryName(SimpleFullTextCatalog, ObjectReportSize, queries))
        _row.Add(_cell)
        _table.Add(_row)
        ' Add enumerates this Select immediately, a second pass over the join; each row calls
        ' Details, which writes that catalog's page and returns the href.
        _table.Add(results.Select(Function(catalogRow As KeyValuePair(Of Integer, ResultSet))
                                      Dim _resultRow As New XElement(_rowName)
                                      Dim _resultCell As New XElement(_cellName)
                                      Dim _image As New XElement(_imageName)
                                      _image.Add(New XAttribute(_sourceName, CatalogImage))
                                      _image.Add(New XAttribute(_altName, FullTextImageAlt))
                                      _resultCell.Add(_image)
                                      _resultRow.Add(_resultCell)
                                      _resultCell = New XElement(_cellName)
                                      ' CatalogComment is placed inside the cell, before the
                                      ' anchor.
                                      _resultCell.Add(New XComment(CatalogComment))
                                      Dim _anchor As New XElement(_anchorName)
                                      _anchor.Add(New XAttribute(_hrefName, Details(catalogRow, queries)))
                                      _anchor.Add(ResultSetColumn.GetValue(ProcessColumn(FullTextCatalog, catalogRow)))
                                      _resultCell.Add(_anchor)
                                      _resultRow.Add(_resultCell)
                                      _resultCell = New XElement(_cellName)
                                      ' Text and size flags are rendered by ReturnTrueFalseImage,
                                      ' here with 2 where the details page passes 3.
                                      _resultCell.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ObjectReportText, catalogRow)), 2))
                                      _resultRow.Add(_resultCell)
                                      _resultCell = New XElement(_cellName)
                                      _resultCell.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ObjectReportSize, catalogRow)), 2))
                                      _resultRow.Add(_resultCell)
                                      Return _resultRow
                                  End Function))
        ' Header and data rows all have four cells: image, catalog link, text flag, size flag.
        Return _table
    End Function
#End Region
End Class
