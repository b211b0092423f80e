' Builds the detail document for one result row passed in a, writes it to disk, and returns a
' string formed from one of that row's column values. Several queries run through ProcessQuery
' against ViewsDocumenter.DbName using the query list r. The two dependency queries and the
' statistics query run only when the matching ExecutorSwitches flag is set. Permission rows are
' filtered to the row's own value of one column, then sorted and deduplicated before going to
' DocumenterHelper builders. The XElement tree is assembled section by section, attached under
' root and stored with DocumenterHelper.PathConcat. On an exception, DocumenterHtml.HasErrors is
' set and an error page is written under the same file name instead.
Imports DocumenterTypes.StringValue
Imports DocumenterTypes.Object.UserDefinedTypes
Imports SqlDocQueries
Imports SqlDocQueries.Entities
Imports DocumenterHtml.DocumenterHelper
Imports SqlDocQueries.Constants
Imports TestSwiches.ExecutorSwitches
Imports DocumenterTypes
Imports DocumenterTypes.Table
Imports DocumenterTypes.Constants
Imports ErrorLibrary
Imports DocumenterTypes.Index
Imports DocumenterTypes.Catalog
Imports DocumenterTypes.Constraint
Imports DocumenterTypes.Object
Imports DocumenterTypes.Matching

Partial Public Class Views
#Region "PRIVATE"
    ''' <summary>
    ''' Produces the reference string for the document built from row a, and uses r for every
    ''' ProcessQuery call. Neither parameter is reassigned here; a is only read through
    ''' ProcessColumn, GetColumnByName and its copy objectRow. A value for the result is set on
    ''' every path: the normal path, the error-page path, or the ReturnMainErrorPage fallback.
    ''' </summary>
    Private Function WriteViewDetailsPage(ByRef a As KeyValuePair(Of Integer, ResultSet), ByRef r As QueryList) As String
        ' Declared outside the Try so that both Catch branches can assign it and the final Return
        ' can read it.
        Dim sa As String
        Dim qt As String
        ' rs and uses start as Nothing and are filled only when DocumentDependencies is on;
        ' otherwise both BuildATree calls receive Nothing.
        Dim rs As Dictionary(Of Integer, ResultSet) = Nothing
        Dim uses As Dictionary(Of Integer, ResultSet) = Nothing
        ' pd and tddr need no initial value because each is assigned inside the Try before its
        ' only use.
        Dim pd As Dictionary(Of Integer, ResultSet)
        Dim tddr As Dictionary(Of Integer, ResultSet)
        Try
            Dim objectRow As KeyValuePair(Of Integer, ResultSet) = a
            ' owner holds the row's value for the column key that is reused to filter both
            ' permission results, to name the output file, and as the last argument of both
            ' permission builders; each BuildATree call receives it as well.
            Dim owner As String = ResultSetColumn _
                                      .GetValue(ProcessColumn(n.nk(-421634344), a))
            ' tddr comes from a MULTI query over the whole database and is handed unfiltered to
            ' cti together with r and a.
            tddr = ProcessQuery(n.nk(-421653373), r, QueryType.MULTI, ViewsDocumenter.DbName)
            ' qt joins the values of two columns of a with a fixed separator string and becomes
            ' the extra argument of both DEPENDENCY queries; the first of those column values also
            ' appears in the title and in the tree headings.
            qt = _
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), a)) & n.nk(-421635106) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), a))
            ' When the switch is off, both dependency queries are skipped. The two calls differ
            ' only in their query key: uses feeds the first tree section and rs feeds the second.
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                rs = ProcessQuery(n.nk(-421573473), r, QueryType.DEPENDENCY, ViewsDocumenter.DbName, qt)
                uses = ProcessQuery(n.nk(-421573442), r, QueryType.DEPENDENCY, ViewsDocumenter.DbName, qt)
            End If
            ' objPerms holds permission rows for the whole database and is passed unfiltered to
            ' ReturnObjectLevelPermissions, while ciq below keeps only the rows whose SCHEMANAME
            ' equals this row's value of the owner column.
            Dim objPerms As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421573543), r, QueryType.MULTI, ViewsDocumenter.DbName)
            ' The query is deferred, so it runs when the For Each below enumerates it, and it
            ' evaluates ProcessColumn once per candidate row. Each result is a one-element array
            ' holding DEPENDENT_NAME followed by a period, in name order. Distinct on arrays
            ' compares references, and every Select creates a new array, so duplicates survive it;
            ' the loop below removes them.
            Dim ciq As IEnumerable(Of String()) = (From ciqa As KeyValuePair(Of Integer, ResultSet) In
                                                        objPerms Where
                                                       ciqa.Value.GetColumnByName(Colname.SCHEMANAME).Value.ToString =
                                                       ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), objectRow))
                                                 Order By
                                                                                 ciqa.Value.GetColumnByName(Colname.DEPENDENT_NAME).Value _
                                                                                 .ToString Select
                                                                                 New String() {ciqa.Value.GetColumnByName(Colname.DEPENDENT_NAME).Value _
                                                                                 .ToString() &
                                                                                 "."}).Distinct()
            ' listOfLists keeps the first occurrence of each distinct name list, in sorted order.
            ' For example, the sorted names A, A, B yield the arrays {A.}, {A.}, {B.}, and the
            ' loop leaves [[A.], [B.]]. Each item is checked with a linear scan, so the cost grows
            ' with the square of the number of rows.
            Dim listOfLists As New List(Of List(Of String))
            For Each c As String() In ciq
                ' Copies the array into a List so that it can be compared with SequenceEqual
                ' against the lists already kept.
                Dim d As New List(Of String)
                For Each p As String In c
                    d.Add(p)
                Next
                ' f turns True on the first kept list with the same elements in the same order,
                ' and the scan stops there.
                Dim f As Boolean = False
                For Each e As List(Of String) In listOfLists
                    If e.SequenceEqual(d) Then
                        f = True
                        Exit For
                    End If
                Next
                ' Only lists not already present are added, so duplicates collapse while the order
                ' from Order By is kept.
                If f = False Then
                    listOfLists.Add(d)
                End If
            Next
            ' comparisonList holds twelve fixed strings in a set order and is passed as it stands
            ' to ReturnObjectLevelPermissions; adding, removing or reordering entries changes what
            ' that builder receives.
            Dim comparisonList As New List(Of String)
            comparisonList.Add(n.nk(-421641625))
            comparisonList.Add(n.nk(-421641701))
            comparisonList.Add(n.nk(-421600439))
            comparisonList.Add(n.nk(-421643905))
            comparisonList.Add(n.nk(-421600388))
            comparisonList.Add(n.nk(-421605444))
            comparisonList.Add(n.nk(-421641719))
            comparisonList.Add(n.nk(-421605454))
            comparisonList.Add(n.nk(-421641672))
            comparisonList.Add(n.nk(-421600397))
            comparisonList.Add(n.nk(-421600410))
            comparisonList.Add(n.nk(-421641689))
            ' pd is a second permission query, and askommel takes its column-level rows from it.
            pd = ProcessQuery(n.nk(-421573520), r, QueryType.MULTI, ViewsDocumenter.DbName)
            ' askommel keeps the pd rows whose SCHEMANAME equals this row's owner-column value. It
            ' sorts them by OBJECTNAME, then COLUMNNAME, then PERMISSION_SHORT_NAME, and maps each
            ' one to an ObjectColumnPermissionRow. Distinct compares those objects with the type's
            ' default equality. Nothing runs until the sequence is enumerated, because LINQ to
            ' Objects is lazy and AsQueryable only wraps the in-memory sequence, so a CStr
            ' conversion failure surfaces during that enumeration.
            Dim askommel As IQueryable(Of ObjectColumnPermissionRow) =
                    pd.Where(Function(d) d.Value.GetColumnByName(Colname.SCHEMANAME).Value.ToString =
                                 ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), objectRow))).OrderBy(
                        Function(pdd) CStr(pdd.Value.GetColumnByName(Colname.OBJECTNAME).Value)).ThenBy(
                            Function(pdd) CStr(pdd.Value.GetColumnByName(Colname.COLUMNNAME).Value)).ThenBy(
                                    Function(pdd) CStr(pdd.Value.GetColumnByName(Colname.PERMISSION_SHORT_NAME).Value)).Select(
                                        Function(pdd) New ObjectColumnPermissionRow() _
                                                          With _
                                                          {
                                                              .Permission =
                                                                  CStr(pdd.Value.GetColumnByName(
                                                                      Colname.PERMISSION_SHORT_NAME).Value),
                                                              .Owner =
                                                                  CStr(pdd.Value.GetColumnByName(Colname.SCHEMANAME).Value),
                                                              .Grantee =
                                                                  CStr(pdd.Value.GetColumnByName(Colname.GRANTEE).Value),
                                                              .Grantor =
                                                                  CStr(pdd.Value.GetColumnByName(Colname.GRANTOR).Value),
                                                              .Type =
                                                                  CStr(pdd.Value.GetColumnByName(Colname.OBJECTTYPE).Value),
                                                              .ObjectName =
                                                                  CStr(pdd.Value.GetColumnByName(Colname.OBJECTNAME).Value),
                                                              .Column =
                                                                  CStr(pdd.Value.GetColumnByName(Colname.COLUMNNAME).Value)
                                                          }).Distinct().AsQueryable
            ' uspriv is queried unconditionally and handed only to cth, together with r and a.
            Dim uspriv As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421653351), r, QueryType.MULTI, ViewsDocumenter.DbName)
            ' tdds stays Nothing when DocumentStatistics is off and is handed to ViewStatisticsElement as Nothing.
            Dim tdds As Dictionary(Of Integer, ResultSet) = Nothing
            ' Statistics are queried only when this switch is set.
            If TestSwiches.ExecutorSwitches.DocumentStatistics Then
                tdds = ProcessQuery(n.nk(-421573621), r, QueryType.MULTI, ViewsDocumenter.DbName)
            End If
            ' root is built first, with a fixed leading child made entirely of constant strings;
            ' body is appended to it only after every section has been built.
            Dim root As New XElement(n.nk(-421642040))
            ' Passing String.Empty as content makes an XElement serialize with separate start and
            ' end tags instead of a self-closing tag, which is why three of these elements receive
            ' it explicitly.
            root.Add(New XElement(n.nk(-421641987),
                                  New XElement(n.nk(-421641994),
                                               New XAttribute(n.nk(-421642005), n.nk(-421641261)),
                                               New XAttribute(n.nk(-421642086), n.nk(-421641223))),
                                  New XElement(n.nk(-421642104),
                                               New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                                               New XAttribute(n.nk(-421642057), n.nk(-421640931)),
                                               New XAttribute(n.nk(-421642072), n.nk(-421641340))),
                                  New XElement(n.nk(-421642104),
                                               New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                                               New XAttribute(n.nk(-421642057), n.nk(-421640959))),
                                  New XElement(n.nk(-421641591),
                                               New XAttribute(n.nk(-421642233), n.nk(-421640994)),
                                               New XAttribute(n.nk(-421642072), n.nk(-421640962)),
                                               String.Empty),
                                  New XElement(n.nk(-421641591),
                                               New XAttribute(n.nk(-421642233), n.nk(-421640988)),
                                               New XAttribute(n.nk(-421642072), n.nk(-421640962)),
                                               String.Empty),
                                  New XElement(n.nk(-421641591),
                                               New XAttribute(n.nk(-421642233), n.nk(-421641027)),
                                               New XAttribute(n.nk(-421642072), n.nk(-421640962)),
                                               String.Empty),
                                  New XElement(n.nk(-421641591),
                                               New XAttribute(n.nk(-421642072), n.nk(-421640962)),
                                               n.nk(-421629652)),
                                  New XElement(n.nk(-421642147), n.nk(-421636222))))
            ' body collects the sections in the order they appear in the output, and each section
            ' is preceded by an element with the same tag and a fixed text.
            Dim body As New XElement(n.nk(-421642159))
            ' The first child combines an element with two fixed attributes, a fixed text, and the
            ' value of the first column used in qt.
            body.Add(New XElement(n.nk(-421642166),
                                  New XElement(n.nk(-421642227),
                                               New XAttribute(n.nk(-421642233), n.nk(-421573586)),
                                               New XAttribute(n.nk(-421642183), n.nk(-421574031))),
                                  n.nk(-421572667),
                                  ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), a))))
            body.Add(New XElement(n.nk(-421641540), n.nk(-421640334)))
            ' In the property table, the first child holds two fixed header cells, and every later
            ' child pairs a column's header from GetHeader with its value, in the order listed.
            ' Two values become links through LinkBySchema and LinkByOwner. One is compared with a
            ' constant and mapped to one of two constants before ReturnTrueFalseImage. Thirteen go
            ' straight to ReturnTrueFalseImage, and the rest appear as plain text. To add a
            ' property, add another child with the same two-cell shape.
            body.Add(New XElement(n.nk(-421642115),
                                  New XAttribute(n.nk(-421642127), n.nk(-421650060)),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642141), n.nk(-421640419)),
                                               New XElement(n.nk(-421642141), n.nk(-421638418))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), a))),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), a)))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421634344), a))),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), a)))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630789), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.LinkBySchema(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), a)),
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), a)),
                                                                ViewsDocumenter.QueriesProxy, 2))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641867), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.LinkByOwner(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), a)),
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641906), a)),
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641867), a)),
                                                                ViewsDocumenter.QueriesProxy, 2))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421644400), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                If(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421644400), a)) = n.nk(-421644416),
                                                                   n.nk(-421628679), n.nk(-421657351)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421644291), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421644291), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421574099), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421574099), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633306), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633306), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633288), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633288), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421572613), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421572613), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421632402), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421632402), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421644134), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421644134), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629410), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629410), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421612661), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421612661), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421613457), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421613457), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421572707), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421572707), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421627876), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627876), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633239), a))),
                                               New XElement(n.nk(-421642214),
                                                            DocumenterHelper.ReturnTrueFalseImage(
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633239), a)), 3))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421640407), a))),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetValue(ProcessColumn(n.nk(-421640407), a)))),
                                  New XElement(n.nk(-421642136),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641975), a))),
                                               New XElement(n.nk(-421642214),
                                                            ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641975), a))))))
            body.Add(New XElement(n.nk(-421641540), n.nk(-421640485)))
            ' The extended-property section is built from the values of two columns of a.
            body.Add(DocumenterHelper.ReturnExtendedProperty(
                         ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638739), a)),
                         ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), a))))
            body.Add(New XElement(n.nk(-421641540), n.nk(-421572734)))
            ' cti receives tddr, r and a, and its result is added as this section.
            body.Add(cti(tddr, r, a))
            body.Add(New XElement(n.nk(-421641540), n.nk(-421653429)))
            ' cth receives r, uspriv and a.
            body.Add(cth(r, uspriv, a))
            body.Add(New XElement(n.nk(-421641540), n.nk(-421603571)))
            ' Both the deduplicated listOfLists and the unfiltered objPerms are passed, along with
            ' comparisonList, the HasErrors flag, the database name, the server version and the
            ' owner column key.
            body.Add(DocumenterHelper.ReturnObjectLevelPermissions(listOfLists, a, objPerms, comparisonList, ViewsDocumenter.QueriesProxy, _
                                                                   DocumenterHtml.HasErrors, n.nk(-421572689), _
                                                                   ViewsDocumenter.DbName, _
                                                                   ViewsDocumenter.ServerVersion, n.nk(-421634344)))
            body.Add(New XElement(n.nk(-421641540), n.nk(-421603608)))
            ' askommel is still unevaluated at this call, so its filtering, sorting and Distinct
            ' run while this builder enumerates it.
            body.Add(DocumenterHelper.ReturnColumnLevelPermissionsForObject(
                         askommel,
                         ViewsDocumenter.QueriesProxy, DocumenterHtml.HasErrors,
                         n.nk(-421572737), n.nk(-421613025), ViewsDocumenter.DbName, ViewsDocumenter.ServerVersion,
                         n.nk(-421634344)))
            ' ViewStatisticsElement receives objectRow, the copy of a, together with tdds, which may be Nothing.
            body.Add(ViewStatisticsElement(r, tdds, objectRow))
            ' The heading for the first tree is a fixed text, the first column value used in qt,
            ' and another fixed text.
            body.Add(New XElement(n.nk(-421641540),
                                  n.nk(-421640624),
                                  ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), a)),
                                  n.nk(-421640591)))
            ' Builds the first dependency tree from uses, which is Nothing when
            ' DocumentDependencies is off.
            body.Add(DocumenterHelper.BuildATree(uses, owner, r, ViewsDocumenter, n.nk(-421640599)))
            body.Add(New XElement(n.nk(-421641540),
                                  n.nk(-421640677),
                                  ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), a)),
                                  n.nk(-421640702)))
            ' The second tree uses rs, which has the same Nothing case when the switch is off.
            body.Add(DocumenterHelper.BuildATree(rs, owner, r, ViewsDocumenter, n.nk(-421640654)))
            ' The value of one more column of a is handed to ReturnSql as the last content
            ' section.
            body.Add(DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639716), a))))
            ' The two closing elements are built only from constant strings.
            body.Add(
                New XElement(n.nk(-421641545), New XAttribute(n.nk(-421641554), n.nk(-421639736)),
                             n.nk(-421639682)))
            body.Add(
                New XElement(n.nk(-421642189), New XAttribute(n.nk(-421642057), n.nk(-421639697)), n.nk(-421573281)))
            ' body is attached only now, so an exception in any section leaves root incomplete,
            ' and PathConcat is never reached on that path.
            root.Add(body)
            ' The file name is a constant prefix, then the row's owner-column value, then a
            ' constant suffix, placed in StoreDirectory. This path reads the value directly
            ' through GetColumnByName, while the Catch branch reads it through ProcessColumn.
            DocumenterHelper.PathConcat(ViewsDocumenter.DbName, root, ViewsDocumenter.StoreDirectory.FullName, _
                           n.nk(-421572851) & _
                           a.Value.GetColumnByName(n.nk(-421634344)).Value.ToString() & n.nk(-421639756), False)
            ' sa differs from the written file name only in its prefix, because the same column
            ' value and suffix follow. For a value X, the file is written as the first prefix plus
            ' X plus the suffix, and the method returns the second prefix plus X plus the same
            ' suffix.
            sa = n.nk(-421639768) & a.Value.GetColumnByName(n.nk(-421634344)).Value.ToString() & n.nk(-421639756)
        Catch ex As Exception
            ' HasErrors is a shared flag; setting it records that a document failed, and this
            ' method never resets it.
            DocumenterHtml.HasErrors = True
            ' The caught exception is wrapped together with two constant strings before logging,
            ' so its details stay attached.
            ErrorLogger.Log(New SqlDocException(n.nk(-421573343), n.nk(-421572815), ex))
            ' A nested Try is needed because building the file name or writing the error page can
            ' itself throw.
            Try
                ' The error page goes to the same file name as the normal document, so a reference
                ' built from sa still points to a written file.
                DocumenterHelper.PathConcat(ViewsDocumenter.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421572927)), ViewsDocumenter.StoreDirectory.FullName, _
                      n.nk(-421572851) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), a)).ToString() & n.nk(-421639756), False)
                ' sa takes the same form as on the success path.
                sa = n.nk(-421639768) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), a)).ToString() & n.nk(-421639756)
            Catch ex2 As Exception
                ' If even the error page cannot be written, the result of ReturnMainErrorPage(2)
                ' is used instead, so sa always has a value at the Return.
                sa = DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
        Return sa
    End Function
#End Region
End Class
