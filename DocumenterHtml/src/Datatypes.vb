' Builds HTML documentation pages for the user-defined data types of one database, choosing one of
' two layouts from the documenter's formatted server version. General dispatches to DatatypesV1 or
' DatatypesV2. Each of these loads the datatype query list, keeps only the type rows whose id
' appears in any of three selection lists, and builds an index page with one row per type. While
' each index row is built, the matching sub handler writes that type's detail page and returns the
' link target. ProcessQuery, ProcessColumn and GetColumnHeader wrap every lookup into query
' results; a failed lookup logs and sets the shared DocumenterHtml.HasErrors flag instead of
' stopping the run. Section builders return either a table or a placeholder span, or a two-element
' heading/table list whose entries may both be Nothing, so the page assembly never needs a check.
Imports System.IO
Imports ErrorLibrary
Imports SqlDocQueries
Imports SqlTools

''' <summary>
''' Holds one documenter and produces its datatype pages on demand. General is the entry point and
''' every private member serves it. ProcessColumn and ProcessQuery are public as well and need only
''' the doc field set by the constructor.
''' </summary>
Public Class Datatypes
    ''' <summary>
    ''' The documenter that supplies QueriesProxy, DbName, StoreDirectory, ServerVersion and
    ''' FormattedServerVersion to every method. It is assigned only in the constructor, so an
    ''' instance stays bound to one database and one output directory.
    ''' </summary>
    Private doc As DocumenterHtml = Nothing

    ''' <summary>
    ''' Only keeps the reference. No query runs and no file is written until General is called.
    ''' </summary>
    Public Sub New(ByRef doc As DocumenterHtml)
        Me.doc = doc
    End Sub

    ''' <summary>
    ''' Tests Sql100 first and returns DatatypesV2's result, then tests Sql90 and returns
    ''' DatatypesV1's result. That result is the value DocumenterHelper.PathConcat gave for the
    ''' stored index page, or Nothing.
    ''' </summary>
    Public Function General() As String
        If doc.FormattedServerVersion = SqlServerVersion.Sql100 Then
            Return DatatypesV2()
        End If

        If doc.FormattedServerVersion = SqlServerVersion.Sql90 Then
            Return DatatypesV1()
        End If
        ' Any other version value ends here with Nothing. No page is written and, unlike the
        ' failure paths below, nothing is logged and HasErrors is left as it was.
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the index of selected user-defined types, and through DatatypesV1SubHandler every
    ''' type's detail page while the index rows are built. Returns the PathConcat result for the
    ''' full index, the empty index or an error page. It returns Nothing only when the datatype
    ''' query list is missing.
    ''' </summary>
    Private Function DatatypesV1() As String
        ' The empty namespace makes every XName below unqualified, so the serialized markup has
        ' plain element names and no xmlns declarations. These names are locals rebuilt on each
        ' call; the sub handler builds its own set.
        Dim X As XNamespace = XNamespace.Get(String.Empty)
        Dim html As XName = X.GetName(n.nk(-421642040))
        Dim head As XName = X.GetName(n.nk(-421641987))
        Dim meta As XName = X.GetName(n.nk(-421641994))
        Dim httpEquivAttribute As XName = X.GetName(n.nk(-421642005))
        Dim contentAttribute As XName = X.GetName(n.nk(-421642086))
        Dim link As XName = X.GetName(n.nk(-421642104))
        Dim relAttribute As XName = X.GetName(n.nk(-421642051))
        Dim hrefAttribute As XName = X.GetName(n.nk(-421642057))
        Dim typeAttribute As XName = X.GetName(n.nk(-421642072))
        Dim title As XName = X.GetName(n.nk(-421642147))
        Dim body As XName = X.GetName(n.nk(-421642159))
        Dim h1 As XName = X.GetName(n.nk(-421642166))
        Dim table As XName = X.GetName(n.nk(-421642115))
        Dim tableAttribute As XName = X.GetName(n.nk(-421642127))
        Dim tr As XName = X.GetName(n.nk(-421642136))
        Dim th As XName = X.GetName(n.nk(-421642141))
        Dim td As XName = X.GetName(n.nk(-421642214))
        Dim img As XName = X.GetName(n.nk(-421642227))
        Dim srcAttribute As XName = X.GetName(n.nk(-421642233))
        Dim altAttribute As XName = X.GetName(n.nk(-421642183))
        Dim anchor As XName = X.GetName(n.nk(-421642189))

        Try
            ' Both the data rows and the index column headers come from this single query list for
            ' the Datatypes documented type.
            Dim queries As QueryList = doc.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Datatypes)

            ' A missing query list ends the method before any page is written, so General also
            ' returns Nothing in this case.
            If queries Is Nothing Then
                Return Nothing
            End If

            ' ============================================================================================
            '	PROCESS THE QUERIES
            ' ============================================================================================
            Dim objectIds As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds(n.nk(-421630069))
            ' Each of the three selection lists contributes ids; a type is listed if its id is in
            ' any of them.
            Dim type2types As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds(n.nk(-421630020))
            Dim idInParameters As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds(n.nk(-421630026))
            ' Union keeps first-seen order and drops duplicates. For example, objectIds {5, 7},
            ' type2types {7} and idInParameters {9} give {5, 7, 9}, so a type selected through two
            ' lists still yields one index row and one detail page.
            Dim in1 As IEnumerable(Of String) = objectIds.Union(type2types)
            Dim selectedObjectIds As IEnumerable(Of String) = in1.Union(idInParameters)

            ' Reads every type row returned for doc.DbName. If ProcessQuery gives Nothing, the
            ' Join below throws ArgumentNullException and the catch writes the error page instead.
            Dim userDefinedTypes As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(n.nk(-421630037), queries, QueryType.SimpleQuery, doc.DbName, Nothing)
            ' Keeps only the rows whose id column value equals a selected id. Because
            ' selectedObjectIds is already distinct, each row appears at most once. The query is
            ' deferred, so Count evaluates it once and the Select that builds the rows evaluates
            ' it again.
            userDefinedTypes = From item In userDefinedTypes
                               Join id In selectedObjectIds On ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), item)) Equals id
                               Select item

            ' ============================================================================================
            '	BUILD THE OUTPUT
            ' ============================================================================================
            If userDefinedTypes.Count > 0 Then
                ' The header row opens with an empty th over the icon column. The seven headings
                ' after it come from query metadata, in the same order as the seven data cells of
                ' each row, so the two lists must change together. The row Select is enumerated
                ' while this XElement is built, so every detail page is written before the index
                ' reaches PathConcat.
                Dim page As New XElement(html,
                    New XElement(head,
                        New XElement(meta, New XAttribute(httpEquivAttribute, n.nk(-421641261)), New XAttribute(contentAttribute, n.nk(-421641223))),
                        New XElement(link, New XAttribute(relAttribute, n.nk(-421641230)), New XAttribute(hrefAttribute, n.nk(-421641315)), New XAttribute(typeAttribute, n.nk(-421641340))),
                        New XElement(title, n.nk(-421630128))),
                    New XElement(body,
                        New XElement(h1, n.nk(-421630144)),
                        New XElement(table, New XAttribute(tableAttribute, n.nk(-421630037)),
                            New XElement(tr,
                                New XElement(th, String.Empty),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421641816), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630789), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630811), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630879), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630957), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630920), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630941), queries))),
                            userDefinedTypes.Select(Function(item As KeyValuePair(Of Integer, ResultSet))
                                                        ' An empty dirName puts the detail page directly in
                                                        ' the store directory. The returned string becomes
                                                        ' the link target; Nothing leaves the name unlinked.
                                                        Dim pagePath As String = DatatypesV1SubHandler(item, queries, String.Empty)
                                                        ' Each row holds, in order: an icon, a comment node
                                                        ' and the linked name, a schema link, the native
                                                        ' type text combined from four columns, two
                                                        ' true/false images, and two raw values. When no
                                                        ' path came back the If yields Nothing, which
                                                        ' XElement ignores, so the anchor has no href. The
                                                        ' trailing integers here (1 for LinkBySchema, 2 for
                                                        ' ReturnTrueFalseImage) differ from those used on
                                                        ' detail pages (2 and 3); keep each with the page it
                                                        ' belongs to.
                                                        Return New XElement(tr,
                                                            New XElement(td, New XElement(img, New XAttribute(srcAttribute, n.nk(-421630698)), New XAttribute(altAttribute, n.nk(-421630676)))),
                                                            New XElement(td, New XComment(n.nk(-421630760)),
                                                                New XElement(anchor, If(pagePath Is Nothing, Nothing, New XAttribute(hrefAttribute, pagePath)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), item)))),
                                                            New XElement(td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), item)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), item)), doc.QueriesProxy, 1)),
                                                            New XElement(td, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630811), item)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630894), item)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630910), item)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630858), item)))),
                                                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630879), item)), 2)),
                                                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630957), item)), 2)),
                                                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630920), item))),
                                                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630941), item))))
                                                    End Function))))

                ' The index is stored under one fixed file name in doc.StoreDirectory. The empty
                ' page and the error page use the same name, so whichever branch runs, the index
                ' is found in the same place.
                Return DocumenterHelper.PathConcat(doc.DbName, page, doc.StoreDirectory.FullName, n.nk(-421630104), False)
            End If

            ' There were no user types defined so output a no values span/page
            Dim emptyPage As New XElement(html,
                New XElement(head,
                    New XElement(meta, New XAttribute(httpEquivAttribute, n.nk(-421641261)), New XAttribute(contentAttribute, n.nk(-421641223))),
                    New XElement(link, New XAttribute(relAttribute, n.nk(-421641230)), New XAttribute(hrefAttribute, n.nk(-421641315)), New XAttribute(typeAttribute, n.nk(-421641340))),
                    New XElement(title, n.nk(-421630128))),
                New XElement(body,
                    New XElement(h1, n.nk(-421630144)),
                    n.nk(-421630193)))

            ' Same head, title and h1 as the full index, with a text message in place of the
            ' table, so an empty selection still produces an index page.
            Return DocumenterHelper.PathConcat(doc.DbName, emptyPage, doc.StoreDirectory.FullName, n.nk(-421630104), False)
        Catch ex As Exception
            ' HasErrors is shared on DocumenterHtml, so a failure here is visible to the rest of
            ' the run; this class only ever sets it to True.
            DocumenterHtml.HasErrors = True
            ' The exception is wrapped in a SqlDocException and logged. The method still returns a
            ' path afterwards, so General's caller can tell a failed index from a good one only
            ' through HasErrors.
            ErrorLogger.Log(New SqlDocException(n.nk(-421630265), n.nk(-421630231), ex))

            ' The error page takes the normal index's title and file name, so links to the index
            ' still resolve.
            Return DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421630128)), doc.StoreDirectory.FullName, n.nk(-421630104), False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the output html for each user defined type
    ''' </summary>
    Private Function DatatypesV1SubHandler(ByVal udt As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList, ByRef dirName As String) As String
        ' This set repeats the index names and adds script, h2 and footer for the detail layout.
        ' It is rebuilt on each call, once per type.
        Dim X As XNamespace = XNamespace.Get(String.Empty)
        Dim html As XName = X.GetName(n.nk(-421642040))
        Dim head As XName = X.GetName(n.nk(-421641987))
        Dim meta As XName = X.GetName(n.nk(-421641994))
        Dim httpEquivAttribute As XName = X.GetName(n.nk(-421642005))
        Dim contentAttribute As XName = X.GetName(n.nk(-421642086))
        Dim link As XName = X.GetName(n.nk(-421642104))
        Dim relAttribute As XName = X.GetName(n.nk(-421642051))
        Dim hrefAttribute As XName = X.GetName(n.nk(-421642057))
        Dim typeAttribute As XName = X.GetName(n.nk(-421642072))
        Dim script As XName = X.GetName(n.nk(-421641591))
        Dim srcAttribute As XName = X.GetName(n.nk(-421642233))
        Dim title As XName = X.GetName(n.nk(-421642147))
        Dim body As XName = X.GetName(n.nk(-421642159))
        Dim h1 As XName = X.GetName(n.nk(-421642166))
        Dim img As XName = X.GetName(n.nk(-421642227))
        Dim altAttribute As XName = X.GetName(n.nk(-421642183))
        Dim h2 As XName = X.GetName(n.nk(-421641540))
        Dim table As XName = X.GetName(n.nk(-421642115))
        Dim tableAttribute As XName = X.GetName(n.nk(-421642127))
        Dim tr As XName = X.GetName(n.nk(-421642136))
        Dim th As XName = X.GetName(n.nk(-421642141))
        Dim td As XName = X.GetName(n.nk(-421642214))
        Dim footer As XName = X.GetName(n.nk(-421641545))
        Dim footerAttribute As XName = X.GetName(n.nk(-421641554))
        Dim anchor As XName = X.GetName(n.nk(-421642189))

        ' Anything below can throw, including the id lookup and every query. The outer catch then
        ' still tries to store an error page for this id so the index row has a target.
        Try
            ' ============================================================================================
            '	SAVE THE FILE IF NECESSESARY AND EXIT
            ' ============================================================================================
            Dim idColumn As ResultSetColumn = ProcessColumn(n.nk(-421630007), udt)
            ' The path is dirName, a prefix constant, the id value and a suffix constant, combined
            ' with the store directory. With an empty dirName and id 42 it is prefix & "42" &
            ' suffix inside doc.StoreDirectory. The early return below builds the link the same
            ' way.
            Dim filePath As String = Path.Combine(doc.StoreDirectory.FullName, dirName & n.nk(-421639768) & ResultSetColumn.GetValue(idColumn) & n.nk(-421639756))

            ' An existing file means this type's page is already in the store directory. The link
            ' is returned without running any query, so a type met twice is built only once.
            If File.Exists(filePath) Then
                Return dirName & n.nk(-421639768) & ResultSetColumn.GetValue(idColumn) & n.nk(-421639756)
            End If

            ' Same value as idColumn's, kept as a string because BuildATree takes the root id in
            ' this form.
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt))

            ' Joins the h1 column value, a separator constant and the value of the column given
            ' second to LinkBySchema. String.Concat over this one-element array returns that
            ' string unchanged. The result is the key that picks this type's entry from the
            ' complex dependency results.
            Dim keys As String() = New String() {ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)) & n.nk(-421635106) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), udt))}
            Dim idInUdt As String = String.Concat(keys)

            ' ============================================================================================
            '	PROCESS THE QUERIES
            ' ============================================================================================
            Dim rs As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421630283), queries, QueryType.SimpleQuery, doc.DbName, Nothing)

            ' Both stay Nothing when the dependency switch is off, and the two BuildATree calls
            ' then receive Nothing.
            Dim depsOnResultSets As Dictionary(Of Integer, ResultSet) = Nothing
            Dim depsByResultSets As Dictionary(Of Integer, ResultSet) = Nothing

            ' The two complex queries run only when DocumentDependencies is on. Each looks up
            ' idInUdt in a string-keyed dictionary; an absent key is caught and logged inside
            ' ProcessQuery and gives Nothing.
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                depsOnResultSets = ProcessQuery(n.nk(-421630370), queries, QueryType.ComplexQuery, doc.DbName, idInUdt)
                depsByResultSets = ProcessQuery(n.nk(-421630400), queries, QueryType.ComplexQuery, doc.DbName, idInUdt)
            End If

            ' ---------------------------------------------
            '	Complex User Defined Types
            ' ---------------------------------------------
            Dim complexUserDefinedTypesRs As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421630365), queries, QueryType.SimpleQuery, doc.DbName, Nothing)

            ' ---------------------------------------------
            '	Functions
            ' ---------------------------------------------
            Dim functionsRs As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421630463), queries, QueryType.SimpleQuery, doc.DbName, Nothing)

            ' Procedure rows are matched to this type by comparing id column values as strings
            ' with =. A Nothing rs throws here, and the catch below then produces an error page.
            Dim procedures As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key In rs
                                                                              Where ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), key)) = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt))
                                                                              Select key).ToList

            ' Column names shown in the procedures section; their order here is the row order in
            ' that section.
            Dim procedureColumns As New List(Of String)
            procedureColumns.Add(n.nk(-421630432))
            procedureColumns.Add(n.nk(-421629495))

            ' Ten detail columns in display order. ProcessTableHeader shows a true/false image
            ' instead of the raw value when a column's header text matches one of three constants.
            Dim detailColumns As New List(Of String)
            detailColumns.Add(n.nk(-421639583))
            detailColumns.Add(n.nk(-421629456))
            detailColumns.Add(n.nk(-421629546))
            detailColumns.Add(n.nk(-421629564))
            detailColumns.Add(n.nk(-421641879))
            detailColumns.Add(n.nk(-421640441))
            detailColumns.Add(n.nk(-421641954))
            detailColumns.Add(n.nk(-421629520))
            detailColumns.Add(n.nk(-421629608))
            detailColumns.Add(n.nk(-421629571))

            ' Unlike the procedure filter, this filter and the next compare column objects with
            ' ResultSetColumn.Equals against idColumn, not their values as strings.
            Dim complexUserDefinedTypes As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key In complexUserDefinedTypesRs
                                                                                           Where ResultSetColumn.Equals(ProcessColumn(n.nk(-421630007), key), idColumn)
                                                                                           Select key).ToList
            ' Functions are matched to this type by the same id comparison. An empty list makes
            ' ProcessFunctions return its placeholder span.
            Dim functions As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key In functionsRs
                                                                             Where ResultSetColumn.Equals(ProcessColumn(n.nk(-421630007), key), idColumn)
                                                                             Select key).ToList

            ' Returns a heading and a table, or two Nothings when the row's flag column says to
            ' skip. details(0) and details(1) can therefore always be placed in the page, because
            ' XElement ignores Nothing children.
            Dim details As List(Of XElement) = ProcessTableHeader(udt, detailColumns, n.nk(-421629594))
            ' The list overload gives two Nothings when no procedure matched, so the section is
            ' left out rather than shown as an empty table.
            Dim procedureTable As List(Of XElement) = ProcessTableHeader(procedures, procedureColumns, n.nk(-421629686))

            ' ============================================================================================
            '	BUILD THE OUTPUT
            ' ============================================================================================
            Dim page As New XElement(html,
                New XElement(head,
                    New XElement(meta, New XAttribute(httpEquivAttribute, n.nk(-421641261)), New XAttribute(contentAttribute, n.nk(-421641223))),
                    New XElement(link, New XAttribute(relAttribute, n.nk(-421641230)), New XAttribute(hrefAttribute, n.nk(-421640931)), New XAttribute(typeAttribute, n.nk(-421641340))),
                    New XElement(link, New XAttribute(relAttribute, n.nk(-421641230)), New XAttribute(hrefAttribute, n.nk(-421640959))),
                    New XElement(script, New XAttribute(srcAttribute, n.nk(-421640994)), New XAttribute(typeAttribute, n.nk(-421640962)), String.Empty),
                    New XElement(script, New XAttribute(srcAttribute, n.nk(-421640988)), New XAttribute(typeAttribute, n.nk(-421640962)), String.Empty),
                    New XElement(script, New XAttribute(srcAttribute, n.nk(-421641027)), New XAttribute(typeAttribute, n.nk(-421640962)), String.Empty),
                    New XElement(script, New XAttribute(typeAttribute, n.nk(-421640962)), n.nk(-421629652)),
                    New XElement(title, n.nk(-421629941))),
                New XElement(body,
                    New XElement(h1,
                        New XElement(img, New XAttribute(srcAttribute, n.nk(-421629896)), New XAttribute(altAttribute, n.nk(-421630676))),
                        n.nk(-421628973),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt))),
                    New XElement(h2, n.nk(-421640334)),
                    New XElement(table, New XAttribute(tableAttribute, n.nk(-421630037)),
                        New XElement(tr,
                            New XElement(th, n.nk(-421640419)),
                            New XElement(th, n.nk(-421638418))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), udt))),
                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630007), udt))),
                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt)))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630789), udt))),
                            New XElement(td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), udt)), doc.QueriesProxy, 2))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641867), udt))),
                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641867), udt)))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421639416), udt))),
                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639416), udt)), 3))),
                        New XElement(tr,
                            New XElement(td, n.nk(-421628931)),
                            New XElement(td, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630811), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630894), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630910), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630858), udt))))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630858), udt))),
                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630858), udt)))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630879), udt))),
                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630879), udt)), 3))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630957), udt))),
                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630957), udt)), 3)))),
                    New XElement(h2, n.nk(-421640485)),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638739), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), udt))),
                    New XElement(h2, n.nk(-421628949)),
                    ProcessReferenceTable(udt),
                    New XElement(h2, n.nk(-421629034)),
                    ProcessChildTables(udt),
                    details(0),
                    details(1),
                    procedureTable(0),
                    procedureTable(1),
                    New XElement(h2, n.nk(-421629056), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)), n.nk(-421629000)),
                    ProcessComplexUserDefinedTypesV1(complexUserDefinedTypes, queries),
                    New XElement(h2, n.nk(-421629056), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)), n.nk(-421629101)),
                    ProcessFunctions(functions, queries),
                    New XComment(n.nk(-421629081)),
                    New XElement(h2, n.nk(-421640624), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)), n.nk(-421640591)),
                    DocumenterHelper.BuildATree(depsOnResultSets, objectId, queries, doc, n.nk(-421640599)),
                    New XElement(h2, n.nk(-421640677), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)), n.nk(-421640702)),
                    DocumenterHelper.BuildATree(depsByResultSets, objectId, queries, doc, n.nk(-421640654)),
                    DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639716), udt))),
                    New XElement(footer, New XAttribute(footerAttribute, n.nk(-421639736)), n.nk(-421639682)),
                    New XElement(anchor, New XAttribute(hrefAttribute, n.nk(-421639697)), n.nk(-421630144))))

            ' The page is handed to PathConcat under an id-based name. Its return value is not
            ' used; the method returns its own link string below.
            DocumenterHelper.PathConcat(doc.DbName, page, doc.StoreDirectory.FullName, n.nk(-421629151) & ResultSetColumn.GetValue(idColumn) & n.nk(-421639756), False)

            ' The returned link has no dirName. Both callers pass String.Empty, so it equals the
            ' early-return link above.
            Return n.nk(-421639768) & ResultSetColumn.GetValue(idColumn) & n.nk(-421639756)
        Catch ex As Exception
            ' Logs a SqlDocException with the detail-page message, then tries to store an error
            ' page under this type's id.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421630265), n.nk(-421629247), ex))

            ' The inner attempt reads the id column again. If that read or the write fails too,
            ' nothing more is logged and the main error page path is returned for the index row to
            ' link to.
            Try
                DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421630128)), doc.StoreDirectory.FullName, n.nk(-421629151) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt)).ToString & n.nk(-421639756), False)

                Return n.nk(-421639768) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt)).ToString & n.nk(-421639756)
            Catch errorEx As Exception
                ' Error has already been logged so just return the main error page
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Shows the complex types tied to this type in one table of thirteen columns: name text, a
    ''' link built from four row values, a plain value, then ten true/false images. Headers come
    ''' from the complex-types query metadata through GetColumnHeader, so header and cell order must
    ''' match.
    ''' </summary>
    Private Function ProcessComplexUserDefinedTypesV1(ByRef rows As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef queries As QueryList) As XElement
        ' With no matching rows, the placeholder span is returned instead of an empty table.
        If Not rows Is Nothing And rows.Count > 0 Then
            Dim result As New XElement(XmlXNames.Table, New XElement(XmlXNames.Tr,
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421641816), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629299), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421638832), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629249), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629270), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629354), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629376), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629326), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629410), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629430), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629394), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421628463), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421628423), queries))))

            ' Adding the projected sequence appends one tr per row after the header row.
            ' LinkByObjectIdAndType also receives the current HasErrors value and two text
            ' constants.
            result.Add(rows.Select(Function(row) New XElement(XmlXNames.Tr,
                New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), row))),
                New XElement(XmlXNames.Td, DocumenterHelper.LinkByObjectIdAndType(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628060), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629299), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), row)), doc.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421630265), n.nk(-421628138), 2)),
                New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), row))),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629249), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629270), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629354), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629376), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629326), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629410), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629430), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629394), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628463), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628423), row)), 3)))))

            Return result
        End If

        ' The V2 builder returns the same placeholder text, so both layouts show identical wording
        ' for an empty section.
        Return New XElement(XmlXNames.Span, n.nk(-421628441))
    End Function

    ''' <summary>
    ''' Processes a single element from the result set. The column passed is processed and the value returned
    ''' is formatted into the expected formats
    ''' </summary>
    ''' <param name="column">The column to process</param>
    ''' <param name="rs">The single element from the result set to process</param>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' queryName is read before the column lookup so that both log messages can name the query.
        ' If rs.Value is Nothing, reading QueryName throws, and the catch logs with an empty query
        ' name.
        Dim queryName As String = String.Empty
        Try
            queryName = rs.Value.QueryName
            Dim c As Object = Nothing

            If Not rs.Value Is Nothing Then
                ' Looks the column up by name in this row's result set. The result is held as
                ' Object and cast below.
                c = rs.Value.GetColumnByName(column)
            End If

            ' A missing column is logged with the column name, query name, database and server
            ' version, and HasErrors is set. Nothing is still returned, and callers pass it
            ' straight to GetValue or GetHeader, so one missing column does not abort the page.
            If c Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(n.nk(-421628487), String.Format(n.nk(-421639974), column, queryName, doc.DbName, doc.ServerVersion)))
            End If

            ' CType of Nothing gives Nothing, so this one return covers both the found and the
            ' missing case.
            Return CType(c, ResultSetColumn)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421628487), String.Format(n.nk(-421640058), column, queryName, doc.DbName, doc.ServerVersion), ex))
        End Try

        ' Reached only after an exception has been logged.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the rows of a named query for one database. A simple query yields its row dictionary
    ''' for DbName directly. A complex query's result for DbName is cast to a dictionary keyed by
    ''' string, and key selects one entry from it. An unknown query name, a failed cast or an absent
    ''' key throws; the error is logged with the query name and server version, and Nothing is
    ''' returned.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String, ByRef key As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim rs As Dictionary(Of Integer, ResultSet) = Nothing

            ' qt selects one of the two branches. A value matching neither leaves rs Nothing,
            ' which the check below reports.
            If qt = QueryType.SimpleQuery Then
                rs = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName)
            End If

            If qt = QueryType.ComplexQuery Then
                rs = DirectCast(queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.ComplexResultQuery)().Results(DbName), Dictionary(Of String, Dictionary(Of Integer, ResultSet)))(key)
            End If

            ' A Nothing result is logged and still returned. Callers that filter it with LINQ then
            ' throw, and their own catch blocks turn that into an error page.
            If rs Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(n.nk(-421628596), n.nk(-421640139)))
            End If

            Return rs
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421628596), String.Format(n.nk(-421637930), query, doc.ServerVersion), ex))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the header text from the query's declared result-set metadata rather than from
    ''' returned rows, so headers exist even when the query found nothing. If the query or the
    ''' column is missing, the lookup throws, the error is logged, and Nothing is returned, leaving
    ''' that th empty.
    ''' </summary>
    Private Function GetColumnHeader(ByRef query As String, ByRef column As String, ByRef queries As QueryList) As String
        Try
            Dim header As String = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(column).Header
            Return header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421628576), String.Format(n.nk(-421637984), query, column, doc.DbName, doc.ServerVersion), ex))
        End Try

        Return Nothing
    End Function

#Region " V2 "

    ''' <summary>
    ''' Same flow as DatatypesV1, with one extra flag column shown as a true/false image in the
    ''' index and each row built through DatatypesV2SubHandler.
    ''' </summary>
    Private Function DatatypesV2() As String
        ' Unqualified element names, as in DatatypesV1.
        Dim X As XNamespace = XNamespace.Get(String.Empty)
        Dim html As XName = X.GetName(n.nk(-421642040))
        Dim head As XName = X.GetName(n.nk(-421641987))
        Dim meta As XName = X.GetName(n.nk(-421641994))
        Dim httpEquivAttribute As XName = X.GetName(n.nk(-421642005))
        Dim contentAttribute As XName = X.GetName(n.nk(-421642086))
        Dim link As XName = X.GetName(n.nk(-421642104))
        Dim relAttribute As XName = X.GetName(n.nk(-421642051))
        Dim hrefAttribute As XName = X.GetName(n.nk(-421642057))
        Dim typeAttribute As XName = X.GetName(n.nk(-421642072))
        Dim title As XName = X.GetName(n.nk(-421642147))
        Dim body As XName = X.GetName(n.nk(-421642159))
        Dim h1 As XName = X.GetName(n.nk(-421642166))
        Dim table As XName = X.GetName(n.nk(-421642115))
        Dim tableAttribute As XName = X.GetName(n.nk(-421642127))
        Dim tr As XName = X.GetName(n.nk(-421642136))
        Dim th As XName = X.GetName(n.nk(-421642141))
        Dim td As XName = X.GetName(n.nk(-421642214))
        Dim img As XName = X.GetName(n.nk(-421642227))
        Dim srcAttribute As XName = X.GetName(n.nk(-421642233))
        Dim altAttribute As XName = X.GetName(n.nk(-421642183))
        Dim anchor As XName = X.GetName(n.nk(-421642189))

        Try
            ' The same Datatypes query list as V1; only the columns read from it differ.
            Dim queries As QueryList = doc.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Datatypes)

            ' As in V1, a missing list returns Nothing before any file is written.
            If queries Is Nothing Then
                Return Nothing
            End If

            ' ============================================================================================
            '	USER DEFINED TYPES
            ' ============================================================================================
            Dim objectIds As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds(n.nk(-421630069))
            Dim type2types As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds(n.nk(-421630020))
            Dim idInParameters As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds(n.nk(-421630026))
            ' The three selection lists are merged exactly as in V1, so the set of types listed is
            ' the same for both layouts.
            Dim in1 As IEnumerable(Of String) = objectIds.Union(type2types)
            Dim selectedObjectIds As IEnumerable(Of String) = in1.Union(idInParameters)

            ' A Nothing result makes the Join below throw, which the catch turns into the error
            ' index page.
            Dim userDefinedTypes As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(n.nk(-421630037), queries, QueryType.SimpleQuery, doc.DbName, Nothing)
            ' Keeps rows whose id value is among the selected ids; the query stays deferred and is
            ' enumerated by both Count and the row Select.
            userDefinedTypes = From item In userDefinedTypes
                               Join id In selectedObjectIds On ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), item)) Equals id
                               Select item

            ' ============================================================================================
            '	BUILD THE OUTPUT
            ' ============================================================================================
            If userDefinedTypes.Count > 0 Then
                ' The header has eight headings after the icon column, one more than V1. The extra
                ' flag heading sits between the second flag and the two trailing values, and each
                ' row's cells follow the same order.
                Dim page As New XElement(html,
                    New XElement(head,
                        New XElement(meta, New XAttribute(httpEquivAttribute, n.nk(-421641261)), New XAttribute(contentAttribute, n.nk(-421641223))),
                        New XElement(link, New XAttribute(relAttribute, n.nk(-421641230)), New XAttribute(hrefAttribute, n.nk(-421641315)), New XAttribute(typeAttribute, n.nk(-421641340))),
                        New XElement(title, n.nk(-421630128))),
                    New XElement(body,
                        New XElement(h1, n.nk(-421630144)),
                        New XElement(table, New XAttribute(tableAttribute, n.nk(-421630037)),
                            New XElement(tr,
                                New XElement(th, String.Empty),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421641816), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630789), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630811), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630879), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630957), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421629958), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630920), queries)),
                                New XElement(th, GetColumnHeader(n.nk(-421630037), n.nk(-421630941), queries))),
                            userDefinedTypes.Select(Function(item As KeyValuePair(Of Integer, ResultSet))
                                                        ' Detail pages are written during this Select,
                                                        ' before the index page itself is stored.
                                                        Dim pagePath As String = DatatypesV2SubHandler(item, queries, String.Empty)
                                                        ' Nine cells per row in the header order. The extra
                                                        ' flag cell uses the same trailing integer 2 as the
                                                        ' other index flags.
                                                        Return New XElement(tr,
                                                            New XElement(td, New XElement(img, New XAttribute(srcAttribute, n.nk(-421630698)), New XAttribute(altAttribute, n.nk(-421630676)))),
                                                            New XElement(td, New XComment(n.nk(-421630760)),
                                                                New XElement(anchor, If(pagePath Is Nothing, Nothing, New XAttribute(hrefAttribute, pagePath)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), item)))),
                                                            New XElement(td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), item)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), item)), doc.QueriesProxy, 1)),
                                                            New XElement(td, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630811), item)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630894), item)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630910), item)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630858), item)))),
                                                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630879), item)), 2)),
                                                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630957), item)), 2)),
                                                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629958), item)), 2)),
                                                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630920), item))),
                                                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630941), item))))
                                                    End Function))))

                ' Stored under the same fixed index file name as V1, so both layouts produce the
                ' index at one location.
                Return DocumenterHelper.PathConcat(doc.DbName, page, doc.StoreDirectory.FullName, n.nk(-421630104), False)
            End If

            ' There were no user types defined so output a no values span/page
            Dim emptyPage As New XElement(html,
                New XElement(head,
                    New XElement(meta, New XAttribute(httpEquivAttribute, n.nk(-421641261)), New XAttribute(contentAttribute, n.nk(-421641223))),
                    New XElement(link, New XAttribute(relAttribute, n.nk(-421641230)), New XAttribute(hrefAttribute, n.nk(-421641315)), New XAttribute(typeAttribute, n.nk(-421641340))),
                    New XElement(title, n.nk(-421630128))),
                New XElement(body,
                    New XElement(h1, n.nk(-421630144)),
                    n.nk(-421630193)))

            ' Empty-selection index with the same title, heading and file name as the full one.
            Return DocumenterHelper.PathConcat(doc.DbName, emptyPage, doc.StoreDirectory.FullName, n.nk(-421630104), False)
        Catch ex As Exception
            ' The failure is recorded in the shared flag before logging, so later stages can see
            ' it even if logging itself fails.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421630265), n.nk(-421630231), ex))

            ' The error index replaces the normal one under the same file name.
            Return DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421630128)), doc.StoreDirectory.FullName, n.nk(-421630104), False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the output html for each user defined type
    ''' </summary>
    Private Function DatatypesV2SubHandler(ByVal udt As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList, ByRef dirName As String) As String
        ' Names for the V2 detail page, the same set as the V1 detail page.
        Dim X As XNamespace = XNamespace.Get(String.Empty)
        Dim html As XName = X.GetName(n.nk(-421642040))
        Dim head As XName = X.GetName(n.nk(-421641987))
        Dim meta As XName = X.GetName(n.nk(-421641994))
        Dim httpEquivAttribute As XName = X.GetName(n.nk(-421642005))
        Dim contentAttribute As XName = X.GetName(n.nk(-421642086))
        Dim link As XName = X.GetName(n.nk(-421642104))
        Dim relAttribute As XName = X.GetName(n.nk(-421642051))
        Dim hrefAttribute As XName = X.GetName(n.nk(-421642057))
        Dim typeAttribute As XName = X.GetName(n.nk(-421642072))
        Dim script As XName = X.GetName(n.nk(-421641591))
        Dim srcAttribute As XName = X.GetName(n.nk(-421642233))
        Dim title As XName = X.GetName(n.nk(-421642147))
        Dim body As XName = X.GetName(n.nk(-421642159))
        Dim h1 As XName = X.GetName(n.nk(-421642166))
        Dim img As XName = X.GetName(n.nk(-421642227))
        Dim altAttribute As XName = X.GetName(n.nk(-421642183))
        Dim h2 As XName = X.GetName(n.nk(-421641540))
        Dim table As XName = X.GetName(n.nk(-421642115))
        Dim tableAttribute As XName = X.GetName(n.nk(-421642127))
        Dim tr As XName = X.GetName(n.nk(-421642136))
        Dim th As XName = X.GetName(n.nk(-421642141))
        Dim td As XName = X.GetName(n.nk(-421642214))
        Dim footer As XName = X.GetName(n.nk(-421641545))
        Dim footerAttribute As XName = X.GetName(n.nk(-421641554))
        Dim anchor As XName = X.GetName(n.nk(-421642189))

        ' As in V1, every failure inside this block is handled by the outer catch, which emits an
        ' error page for this id.
        Try
            ' ============================================================================================
            '	SAVE THE FILE IF NECESSESARY AND EXIT
            ' ============================================================================================
            Dim idColumn As ResultSetColumn = ProcessColumn(n.nk(-421630007), udt)
            ' Same composition as V1: dirName, prefix constant, id value, suffix constant, inside
            ' the store directory.
            Dim filePath As String = Path.Combine(doc.StoreDirectory.FullName, dirName & n.nk(-421639768) & ResultSetColumn.GetValue(idColumn) & n.nk(-421639756))

            ' An existing page is reused and its link returned without running any query.
            If File.Exists(filePath) Then
                Return dirName & n.nk(-421639768) & ResultSetColumn.GetValue(idColumn) & n.nk(-421639756)
            End If

            ' Root id for both dependency trees.
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt))

            ' Same key composition as V1. It must match the key form used in the complex
            ' dependency results, or ProcessQuery will not find the entry and will log and return
            ' Nothing.
            Dim keys As String() = New String() {ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)) & n.nk(-421635106) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), udt))}
            Dim idInUdt As String = String.Concat(keys)

            ' ============================================================================================
            '	PROCESS THE QUERIES
            ' ============================================================================================
            Dim rs As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421630283), queries, QueryType.SimpleQuery, doc.DbName, Nothing)

            ' Nothing when dependencies are not documented; BuildATree receives these unchanged.
            Dim depsOnResultSets As Dictionary(Of Integer, ResultSet) = Nothing
            Dim depsByResultSets As Dictionary(Of Integer, ResultSet) = Nothing

            ' The dependency queries run only when this switch is on; otherwise the two trees are
            ' built from Nothing.
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                depsOnResultSets = ProcessQuery(n.nk(-421630370), queries, QueryType.ComplexQuery, doc.DbName, idInUdt)
                depsByResultSets = ProcessQuery(n.nk(-421630400), queries, QueryType.ComplexQuery, doc.DbName, idInUdt)
            End If

            ' ---------------------------------------------
            '	Complex User Defined Types
            ' ---------------------------------------------
            Dim complexUserDefinedTypesRs As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421630365), queries, QueryType.SimpleQuery, doc.DbName, Nothing)

            ' ---------------------------------------------
            '	Functions
            ' ---------------------------------------------
            Dim functionsRs As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421630463), queries, QueryType.SimpleQuery, doc.DbName, Nothing)

            ' Related-type rows are loaded for the whole database and narrowed to this type below.
            Dim relatedTypesRs As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421628617), queries, QueryType.SimpleQuery, doc.DbName, Nothing)

            ' Matches procedure rows to this type by id value, compared as strings.
            Dim procedures As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key In rs
                                                                              Where ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), key)) = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt))
                                                                              Select key).ToList

            ' Two procedure columns, in display order.
            Dim procedureColumns As New List(Of String)
            procedureColumns.Add(n.nk(-421630432))
            procedureColumns.Add(n.nk(-421629495))

            ' Eleven detail columns, in display order; these drive the rows of the details table
            ' built by ProcessTableHeader.
            Dim detailColumns As New List(Of String)
            detailColumns.Add(n.nk(-421639583))
            detailColumns.Add(n.nk(-421629456))
            detailColumns.Add(n.nk(-421629546))
            detailColumns.Add(n.nk(-421629564))
            detailColumns.Add(n.nk(-421641879))
            detailColumns.Add(n.nk(-421640441))
            detailColumns.Add(n.nk(-421641954))
            detailColumns.Add(n.nk(-421629520))
            ' This entry exists only in the V2 list, between the same neighbours as in V1.
            detailColumns.Add(n.nk(-421628712))
            detailColumns.Add(n.nk(-421629608))
            detailColumns.Add(n.nk(-421629571))

            ' Related types are matched on a column other than the id. A row qualifies when its
            ' value in that column equals this type's value, compared as strings; a Nothing
            ' relatedTypesRs throws and leads to the error page.
            Dim relatedTypes As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key In relatedTypesRs
                                                                                Where ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629978), key)) = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629978), udt))
                                                                                Select key).ToList
            ' Complex types are matched by ResultSetColumn.Equals against idColumn, as in V1.
            Dim complexUserDefinedTypes As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key In complexUserDefinedTypesRs
                                                                                           Where ResultSetColumn.Equals(ProcessColumn(n.nk(-421630007), key), idColumn)
                                                                                           Select key).ToList
            ' Functions are matched the same way; no match gives ProcessFunctions' placeholder
            ' span.
            Dim functions As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key In functionsRs
                                                                             Where ResultSetColumn.Equals(ProcessColumn(n.nk(-421630007), key), idColumn)
                                                                             Select key).ToList

            ' A heading and a table, or two Nothings when the flag column says to skip.
            Dim details As List(Of XElement) = ProcessTableHeader(udt, detailColumns, n.nk(-421629594))
            ' Two Nothings when no procedure matched.
            Dim procedureTable As List(Of XElement) = ProcessTableHeader(procedures, procedureColumns, n.nk(-421629686))
            ' Holds a heading and a table, or two Nothings. The page below differs from V1 in four
            ' ways. The owner row is linked through LinkByOwner. The row for the fourth
            ' ConvertToNativeDataType input appears only when the lowercased extra flag value
            ' equals a constant; otherwise If yields Nothing, which XElement skips. A last row
            ' shows that flag as an image. The related-types section comes after the functions. A
            ' Nothing flag value makes ToLower throw and sends the page to the error path.
            Dim relatedTypesTable As List(Of XElement) = ProcessRelatedTypes(relatedTypes)

            ' ============================================================================================
            '	BUILD THE OUTPUT
            ' ============================================================================================
            Dim page As New XElement(html,
                New XElement(head,
                    New XElement(meta, New XAttribute(httpEquivAttribute, n.nk(-421641261)), New XAttribute(contentAttribute, n.nk(-421641223))),
                    New XElement(link, New XAttribute(relAttribute, n.nk(-421641230)), New XAttribute(hrefAttribute, n.nk(-421640931)), New XAttribute(typeAttribute, n.nk(-421641340))),
                    New XElement(link, New XAttribute(relAttribute, n.nk(-421641230)), New XAttribute(hrefAttribute, n.nk(-421640959))),
                    New XElement(script, New XAttribute(srcAttribute, n.nk(-421640994)), New XAttribute(typeAttribute, n.nk(-421640962)), String.Empty),
                    New XElement(script, New XAttribute(srcAttribute, n.nk(-421640988)), New XAttribute(typeAttribute, n.nk(-421640962)), String.Empty),
                    New XElement(script, New XAttribute(srcAttribute, n.nk(-421641027)), New XAttribute(typeAttribute, n.nk(-421640962)), String.Empty),
                    New XElement(script, New XAttribute(typeAttribute, n.nk(-421640962)), n.nk(-421629652)),
                    New XElement(title, n.nk(-421629941))),
                New XElement(body,
                    New XElement(h1,
                        New XElement(img, New XAttribute(srcAttribute, n.nk(-421629896)), New XAttribute(altAttribute, n.nk(-421630676))),
                        n.nk(-421628973),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt))),
                    New XElement(h2, n.nk(-421640334)),
                    New XElement(table, New XAttribute(tableAttribute, n.nk(-421630037)),
                        New XElement(tr,
                            New XElement(th, n.nk(-421640419)),
                            New XElement(th, n.nk(-421638418))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), udt))),
                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630007), udt))),
                            New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt)))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630789), udt))),
                            New XElement(td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), udt)), doc.QueriesProxy, 2))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641867), udt))),
                            New XElement(td, DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641906), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641867), udt)), doc.QueriesProxy, 2))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421639416), udt))),
                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639416), udt)), 3))),
                        New XElement(tr,
                            New XElement(td, n.nk(-421628931)),
                            New XElement(td, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630811), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630894), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630910), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630858), udt))))),
                        If(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629958), udt)).ToLower().Equals(n.nk(-421628679)),
                            New XElement(tr,
                                New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630858), udt))),
                                New XElement(td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630858), udt)))),
                            Nothing),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630879), udt))),
                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630879), udt)), 3))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630957), udt))),
                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630957), udt)), 3))),
                        New XElement(tr,
                            New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629958), udt))),
                            New XElement(td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629958), udt)), 3)))),
                    New XElement(h2, n.nk(-421640485)),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638739), udt)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), udt))),
                    New XElement(h2, n.nk(-421628949)),
                    ProcessReferenceTable(udt),
                    New XElement(h2, n.nk(-421629034)),
                    ProcessChildTables(udt),
                    details(0),
                    details(1),
                    procedureTable(0),
                    procedureTable(1),
                    New XElement(h2, n.nk(-421629056), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)), n.nk(-421629000)),
                    ProcessComplexUserDefinedTypesV2(complexUserDefinedTypes, queries),
                    New XElement(h2, n.nk(-421629056), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)), n.nk(-421629101)),
                    ProcessFunctions(functions, queries),
                    New XComment(n.nk(-421629081)),
                    relatedTypesTable(0),
                    relatedTypesTable(1),
                    New XElement(h2, n.nk(-421640624), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)), n.nk(-421640591)),
                    DocumenterHelper.BuildATree(depsOnResultSets, objectId, queries, doc, n.nk(-421640599)),
                    New XElement(h2, n.nk(-421640677), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), udt)), n.nk(-421640702)),
                    DocumenterHelper.BuildATree(depsByResultSets, objectId, queries, doc, n.nk(-421640654)),
                    DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639716), udt))),
                    New XElement(footer, New XAttribute(footerAttribute, n.nk(-421639736)), n.nk(-421639682)),
                    New XElement(anchor, New XAttribute(hrefAttribute, n.nk(-421639697)), n.nk(-421630144))))

            ' The return value is not used; the link is rebuilt below from the same id.
            DocumenterHelper.PathConcat(doc.DbName, page, doc.StoreDirectory.FullName, n.nk(-421629151) & ResultSetColumn.GetValue(idColumn) & n.nk(-421639756), False)

            ' No dirName in the link, which matches the early return only because callers pass
            ' String.Empty.
            Return n.nk(-421639768) & ResultSetColumn.GetValue(idColumn) & n.nk(-421639756)
        Catch ex As Exception
            ' Logs the same detail-page message as V1.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421630265), n.nk(-421629247), ex))

            ' A second failure here, including a failed id read, falls to the main error page path
            ' without further logging.
            Try
                ' Stores an error page under this type's id name so the index link has a target.
                DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421630128)), doc.StoreDirectory.FullName, n.nk(-421629151) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt)).ToString & n.nk(-421639756), False)

                ' The link that points at the error page just stored.
                Return n.nk(-421639768) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), udt)).ToString & n.nk(-421639756)
            Catch errorEx As Exception
                ' Error has already been logged so just return the main error page
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Processes a single result and populates a table
    ''' </summary>
    Private Function ProcessTableHeader(ByVal rs As KeyValuePair(Of Integer, ResultSet), ByRef columnNames As List(Of String), ByVal header As String) As List(Of XElement)
        ' Builds a two-column name/value table from one result row, one table row per requested
        ' column with that column's header text on the left. Returns the heading and the table as
        ' a two-element list, or two Nothings when the row's flag column equals a skip constant,
        ' so callers can always index (0) and (1).
        Dim Output As New List(Of XElement)

        ' Compares the flag column value as a string. When it equals the constant, the section is
        ' dropped without building anything.
        If ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641925), rs)) = n.nk(-421636114) Then
            Output.Add(Nothing)
            Output.Add(Nothing)

            Return Output
        End If

        ' The two fixed headings of the name/value layout, shared with ProcessChildTables,
        ' ProcessReferenceTable and the list overload.
        Dim result As New XElement(XmlXNames.Table, New XElement(XmlXNames.Tr, New XElement(XmlXNames.Th, n.nk(-421640419)), New XElement(XmlXNames.Th, n.nk(-421638418))))

        Dim ret As String
        For Each column As String In columnNames
            ' Reset on each pass so a failed lookup cannot carry the previous column's header into
            ' this test.
            ret = String.Empty

            ' If the column is missing, ProcessColumn has already logged it, and GetHeader
            ' receives Nothing.
            ret = ResultSetColumn.GetHeader(ProcessColumn(column, rs))

            ' The choice is made on header text, not on the column name. A column whose header
            ' equals one of three constants is shown as a true/false image; any other column is
            ' shown as its raw value. Changing a header in the query metadata therefore changes
            ' how the value is rendered.
            If ret = n.nk(-421628691) Or ret = n.nk(-421628772) Or ret = n.nk(-421628796) Then
                result.Add(New XElement(XmlXNames.Tr,
                               New XElement(XmlXNames.Td, ResultSetColumn.GetHeader(ProcessColumn(column, rs))),
                               New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(column, rs)), 3))))
            Else
                result.Add(New XElement(XmlXNames.Tr,
                               New XElement(XmlXNames.Td, ResultSetColumn.GetHeader(ProcessColumn(column, rs))),
                               New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(column, rs)))))
            End If
        Next

        ' The heading comes first and the table second; callers place items (0) and (1) in that
        ' order.
        Output.Add(New XElement(XmlXNames.H2, header))
        Output.Add(result)
        Return Output
    End Function

    ''' <summary>
    ''' Procesing of table objects when the table object has listed more than one row; for instance tables
    ''' </summary>
    Private Function ProcessTableHeader(ByRef rs As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef columnNames As List(Of String), ByVal header As String) As List(Of XElement)
        ' List version for several rows. Zero rows gives two Nothings, so the section disappears;
        ' a Nothing list throws and goes to the caller's catch.
        Dim Output As New List(Of XElement)

        If rs.Count = 0 Then
            Output.Add(Nothing)
            Output.Add(Nothing)

            Return Output
        End If

        ' The same two fixed headings as the single-row overload.
        Dim result As New XElement(XmlXNames.Table, New XElement(XmlXNames.Tr, New XElement(XmlXNames.Th, n.nk(-421640419)), New XElement(XmlXNames.Th, n.nk(-421638418))))

        ' Each record adds one tr per column name, stacked in a single table with no separator.
        ' For example, two procedures and two columns give four data rows under the one header
        ' row.
        For Each row As KeyValuePair(Of Integer, ResultSet) In rs
            result.Add(columnNames.Select(Function(column) New XElement(XmlXNames.Tr,
                                                               New XElement(XmlXNames.Td, ResultSetColumn.GetHeader(ProcessColumn(column, row))),
                                                               New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(column, row))))))
        Next

        Output.Add(New XElement(XmlXNames.H2, header))
        Output.Add(result)
        Return Output
    End Function

    ''' <summary>
    ''' Shows the child section only when the column tested here has a value. The table holds a
    ''' schema link built from two other columns, then the tested column's own header and value.
    ''' Comparing a Nothing string with String.Empty in Visual Basic counts as equal, so a missing
    ''' value also gives the placeholder span.
    ''' </summary>
    Private Function ProcessChildTables(ByRef r As KeyValuePair(Of Integer, ResultSet)) As XElement
        ' Empty or Nothing means no child entry is shown.
        If ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630941), r)) <> String.Empty Then
            Return New XElement(XmlXNames.Table,
                New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Th, n.nk(-421640419)),
                    New XElement(XmlXNames.Th, n.nk(-421638418))),
                New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421628763), r))),
                    New XElement(XmlXNames.Td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628856), r)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628763), r)), doc.QueriesProxy, 2))),
                New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630941), r))),
                    New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630941), r)))))
        End If

        ' Placeholder span used when there is no child entry.
        Return New XElement(XmlXNames.Span, n.nk(-421628819))
    End Function

    ''' <summary>
    ''' Same shape as ProcessChildTables, but keyed on a different column and linking through its
    ''' own pair of columns; an empty or Nothing value gives the placeholder span.
    ''' </summary>
    Private Function ProcessReferenceTable(ByRef r As KeyValuePair(Of Integer, ResultSet)) As XElement
        ' The tested column is also the last of the index row's trailing values.
        If ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630920), r)) <> String.Empty Then
            Return New XElement(XmlXNames.Table,
                New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Th, n.nk(-421640419)),
                    New XElement(XmlXNames.Th, n.nk(-421638418))),
                New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421628917), r))),
                    New XElement(XmlXNames.Td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628885), r)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628917), r)), doc.QueriesProxy, 2))),
                New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Td, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630920), r))),
                    New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630920), r)))))
        End If

        ' Placeholder span for a type with no reference entry.
        Return New XElement(XmlXNames.Span, n.nk(-421627959))
    End Function

    ''' <summary>
    ''' Returns a fixed heading and a table of related types, each row holding a name and a native
    ''' type text combined from four columns. An empty list gives two Nothings so that
    ''' relatedTypesTable(0) and (1) can be placed without a check.
    ''' </summary>
    Private Function ProcessRelatedTypes(ByRef rows As List(Of KeyValuePair(Of Integer, ResultSet))) As List(Of XElement)
        Dim results As New List(Of XElement)

        ' No related rows means the whole section, heading included, is omitted.
        If Not rows Is Nothing And rows.Count > 0 Then
            ' Unlike ProcessTableHeader, the heading text here is a constant rather than a
            ' parameter.
            results.Add(New XElement(XmlXNames.H2, n.nk(-421627936)))

            ' The two fixed headings are followed by one tr per related row, in list order.
            Dim x As New XElement(XmlXNames.Table,
                New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Th, n.nk(-421628021)),
                    New XElement(XmlXNames.Th, n.nk(-421629941))),
                rows.Select(Function(row) New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), row))),
                    New XElement(XmlXNames.Td, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642072), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630894), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630910), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628208), row)))))))

            results.Add(x)
        Else
            ' Two Nothings keep the list length at two for the indexing in the page builder.
            results.Add(Nothing)
            results.Add(Nothing)
        End If

        Return results
    End Function

    ''' <summary>
    ''' Shows this type's functions as a four-column table: name text, a link built from four row
    ''' values, a plain value, and a true/false image. Headers come from the functions query
    ''' metadata, in the same order as the cells.
    ''' </summary>
    Private Function ProcessFunctions(ByRef rows As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef queries As QueryList) As XElement
        ' An empty list returns the placeholder span rather than a bare header row.
        If Not rows Is Nothing And rows.Count > 0 Then
            ' Header row first, then one tr per function, all built in a single constructor call.
            Dim result As New XElement(XmlXNames.Table,
                New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630463), n.nk(-421641816), queries)),
                    New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630463), n.nk(-421629299), queries)),
                    New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630463), n.nk(-421638832), queries)),
                    New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630463), n.nk(-421628423), queries))),
                rows.Select(Function(row) New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), row))),
                    New XElement(XmlXNames.Td, DocumenterHelper.LinkByObjectIdAndType(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628060), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629299), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), row)), doc.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421630265), n.nk(-421628138), 2)),
                    New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), row))),
                    New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628423), row)), 3)))))

            Return result
        End If

        ' Placeholder span for a type with no functions.
        Return New XElement(XmlXNames.Span, n.nk(-421627979))
    End Function

    ''' <summary>
    ''' V2 form of the complex types table: fifteen columns, the thirteen of V1 plus two more
    ''' true/false image columns at the end. Headers and cells must keep the same order.
    ''' </summary>
    Private Function ProcessComplexUserDefinedTypesV2(ByRef rows As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef queries As QueryList) As XElement
        ' No rows means the placeholder span is returned.
        If Not rows Is Nothing And rows.Count > 0 Then
            Dim result As New XElement(XmlXNames.Table, New XElement(XmlXNames.Tr,
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421641816), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629299), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421638832), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629249), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629270), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629354), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629376), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629326), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629410), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629430), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421629394), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421628463), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421628423), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421628088), queries)),
                New XElement(XmlXNames.Th, GetColumnHeader(n.nk(-421630365), n.nk(-421628040), queries))))

            ' One tr per complex type, appended after the header row. The two extra image cells
            ' come last, matching the two extra headings.
            result.Add(rows.Select(Function(row) New XElement(XmlXNames.Tr,
                New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), row))),
                New XElement(XmlXNames.Td, DocumenterHelper.LinkByObjectIdAndType(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628060), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629299), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), row)), doc.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421630265), n.nk(-421628138), 2)),
                New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), row))),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629249), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629270), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629354), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629376), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629326), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629410), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629430), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629394), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628463), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628423), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628088), row)), 3)),
                New XElement(XmlXNames.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628040), row)), 3)))))

            Return result
        End If

        ' Same placeholder text as the V1 version.
        Return New XElement(XmlXNames.Span, n.nk(-421628441))
    End Function

#End Region ' V2

End Class
