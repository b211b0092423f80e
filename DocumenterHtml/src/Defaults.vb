Imports System.Text.RegularExpressions
Imports ErrorLibrary
Imports SqlDocQueries
Imports SqlDocQueries.Query
Imports SqlDocQueries.Query.Queries
Imports SqlDocQueries.Query.Mappings
Imports DocumenterTypes
Imports TestSwiches
Imports ObjectSelectorComponent
Imports SqlTools
Imports DocumenterHtml.CommonHtmlDocumentationHelper
''' <summary>
''' Builds the HTML pages for defaults: one index page, one detail page per selected default, and
''' one page per column bound to it. The 2000 and 2005 methods are parallel copies and must be
''' changed together. The shared documenter supplies the database name, server version, output
''' directory and query proxy.
''' </summary>
Public Class Defaults
    ''' <summary>
    ''' Set once in the constructor and read by every builder in this class for DbName,
    ''' ServerVersion, FormattedServerVersion, StoreDirectory and QueriesProxy. Because it is
    ''' ReadOnly, every page written by one instance uses the same output directory and query
    ''' source.
    ''' </summary>
    Private ReadOnly documenter As DocumenterHtml = Nothing
    Public Sub New( _
                   ByRef doc As DocumenterHtml _
            )
        ' No validation happens here. Every builder reads through this field, so it must hold a
        ' usable documenter before General is called. The ByRef on the parameter only affects the
        ' argument, not the stored field.
        Me.documenter = doc
    End Sub

    ''' <summary>
    ''' Looks up one named column in a result-set row. Any failure is logged and HasErrors is set,
    ''' and Nothing is returned instead of throwing, so one missing column does not stop a page.
    ''' Callers hand the result straight to ResultSetColumn.GetValue or GetHeader.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn

        ' Starts as String.Empty so the Catch message still has a query name argument when the
        ' failure happens before QueryName is read.
        Dim queryName As String = String.Empty
        ' Kept as Object so the lookup result can be tested for Nothing before the DirectCast
        ' below.
        Dim col As Object

        ' Every path out of this block either returns the column or logs and returns Nothing, so
        ' no exception reaches the caller. That is what lets the page builders call this inline,
        ' dozens of times, inside a single large XElement constructor expression without wrapping
        ' each call.
        Try
            ' The query name is read before the column lookup so both error messages below can
            ' report which query the missing column was expected in.
            queryName = rs.Value.QueryName

            ' Cleared on every call, so the Nothing test below reflects only this call's lookup.
            col = Nothing
            ' When the row's ResultSet is Nothing, col stays Nothing and the case is reported
            ' through the missing-column branch rather than as an exception.
            If Not rs.Value Is Nothing Then
                ' The lookup uses the column string exactly as the caller passes it. Callers pass
                ' literal names such as TR_NAME, so a name that does not exist in the query's
                ' result set ends up in the branch below.
                col = rs.Value.GetColumnByName(column)
            End If

            ' A missing column is not an exception. It is logged with the column, query, database
            ' and server version, and Nothing is returned.
            If col Is Nothing Then
                ' HasErrors is shared on DocumenterHtml, so one missing column anywhere marks the
                ' whole run as having errors. Nothing in this class resets it, so once set it
                ' stays set for the run.
                DocumenterHtml.HasErrors = True
                ' The Catch below uses the same title literal, so a missing column and an
                ' unexpected exception in this method are logged under one title and told apart by
                ' their message literal.
                Dim title As String = "2710c484-eb69-4262-8e48-84a92a6eb188"
                ' The format arguments go in the order column, query name, database name, server
                ' version. The message literal must use its placeholders in that same order.
                Dim message As String = String.Format("20574294-7b34-4fbc-9ced-eeea96a07761", _
                   column, _
                   queryName, _
                   documenter.DbName, _
                   documenter.ServerVersion)
                ' No exception exists on this path, so the inner exception is Nothing. After
                ' logging, execution continues to the Return Nothing below instead of throwing.
                ErrorLogger.Log(New DocumenterException(title, _
                           message, _
                           Nothing))
                ' This Nothing is passed straight to ResultSetColumn.GetValue or GetHeader by
                ' every caller. Whatever those return for Nothing is what appears in the page
                ' cell.
                Return Nothing
            End If
            ' A non-Nothing value that is not a ResultSetColumn throws InvalidCastException here.
            ' The Catch below logs it and returns Nothing.
            Return DirectCast(col, ResultSetColumn)
        Catch ex As Exception
            ' Any exception counts as an error for the whole run, just like a missing column.
            DocumenterHtml.HasErrors = True
            ' Same title as the missing-column case but a different message literal. The caught
            ' exception is attached as the inner exception so the log keeps the real cause, for
            ' example the InvalidCastException from the DirectCast.
            ErrorLogger.Log(New DocumenterException("2710c484-eb69-4262-8e48-84a92a6eb188", _
                                                    String.Format("c0cd4922-5e30-4ff5-b7d7-fcfea73c35a9", _
                                                                column, _
                                                                queryName, _
                                                                documenter.DbName, _
                                                                documenter.ServerVersion), _
                                                    ex))
            ' Returning Nothing instead of rethrowing means a bad cell never aborts the XElement
            ' tree that is being built around this call.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of one named query for DbName. For a ComplexQuery, it returns only the rows
    ''' stored under key. Failures are logged and HasErrors is set, and Nothing is returned. Callers
    ''' must handle Nothing, because LINQ over it throws ArgumentNullException.
    ''' </summary>
    Public Function ProcessQuery( _
                                ByRef query As String, _
                                ByRef queries As QueryList, _
                                ByVal qt As QueryType, _
                                ByRef DbName As String, _
                                ByRef key As String _
                              ) As Dictionary(Of Integer, ResultSet)
        ' Exceptions from the QueryDictionary lookup, the QueryAs conversion, the Results indexer
        ' or the key indexer are all caught below, so callers only ever receive a dictionary or
        ' Nothing.
        Try
            ' Declared inside the Try, so the Catch cannot see a partly assigned value. Each
            ' caller gets either the final dictionary or Nothing.
            Dim rs As Dictionary(Of Integer, ResultSet) = Nothing
            ' Two separate checks, not ElseIf. A QueryType that is neither value leaves rs as
            ' Nothing and falls into the logged Nothing return below.
            If qt = QueryType.SimpleQuery Then
                ' The named query is fetched, viewed as a SimpleResultQuery, and its Results entry
                ' for DbName is used directly as the row dictionary. The key parameter is not read
                ' in this branch, which is why every SimpleQuery caller passes Nothing for it.
                rs = queries _
                    .QueryDictionary(query) _
                    .QueryAs(Of SimpleResultQuery)(). _
                    Results(DbName)
            End If
            ' For complex queries, Results(DbName) is cast to a dictionary keyed by string. If the
            ' stored value has any other shape, DirectCast throws InvalidCastException, which goes
            ' to the Catch like a missing key.
            If qt = QueryType.ComplexQuery Then
                ' A complex query's Results holds one row dictionary per key. A key missing from
                ' that dictionary makes the indexer throw KeyNotFoundException, which is logged in
                ' the Catch and returns Nothing.
                rs = DirectCast(queries _
                    .QueryDictionary(query) _
                    .QueryAs(Of ComplexResultQuery)(). _
                    Results(DbName), Dictionary(Of String, Dictionary(Of Integer, ResultSet)))(key)
            End If

            ' An empty lookup is reported as an error of its own rather than returned as Nothing
            ' silently.
            If rs Is Nothing Then
                ' An empty result counts as a run error even though nothing threw. Callers such as
                ' the index join then fail on the Nothing and log a second error of their own.
                DocumenterHtml.HasErrors = True
                ' The title literal is the same one the Catch uses, so both failure kinds of this
                ' method share a heading in the log.
                Dim title As String = "0f94c287-a0e2-4be9-b086-71c8fa81bbc8"
                ' Unlike the Catch message, this fixed message is not formatted with the query
                ' name or server version, so the log entry does not say which query was empty.
                Dim message As String = "e01dd3b6-0ab6-4b07-8f29-83522407fe62"
                ' The inner exception is Nothing because nothing was thrown on this path.
                ErrorLogger.Log(New DocumenterException(title, message, Nothing))
                ' Callers go on with Nothing. The LINQ queries over it then throw
                ' ArgumentNullException inside their own Try blocks.
                Return Nothing
            End If

            ' For a complex query this is only the slice stored under key, not the whole per-key
            ' dictionary.
            Return rs

        Catch ex As Exception
            ' Shared flag, set for any exception in the lookup chain.
            DocumenterHtml.HasErrors = True
            ' The formatted message names the query and the server version but not the database or
            ' key. The attached inner exception, for example a KeyNotFoundException for a missing
            ' dependency key, carries the rest of the detail.
            ErrorLogger.Log(New DocumenterException("0f94c287-a0e2-4be9-b086-71c8fa81bbc8", _
                                                    String.Format("93bb9d43-26bc-4ecf-844b-f7279acdb6c1", _
                                                    query, _
                                                    documenter.ServerVersion), _
                                                    ex))
            ' Returning Nothing here lets the dependency trees and the index join handle the
            ' absence without this method throwing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a column's header text from the query's own result-set definition, not from a data
    ''' row. It fills the th cells of the index table. On any failure it logs and returns Nothing.
    ''' LINQ to XML ignores Nothing content, so the heading cell is then left empty.
    ''' </summary>
    Private Function GetReferenceText( _
                    ByRef dependencyId As String, _
                    ByRef dependColumn As String, _
                    ByRef queries As QueryList _
                    ) As String

        ' Any link in the chain can fail: the query name lookup, its QueryDetails, the
        ' definition's ResultSet, or the column lookup. A column lookup that yields Nothing makes
        ' the Header access throw NullReferenceException, which is logged the same way as any
        ' other failure.
        Try

            ' The header comes from the query's definition rather than from a row, so it is the
            ' same for every default. It is computed once per heading cell, not once per row.
            Dim dependencyValue As String = queries.QueryDictionary(dependencyId). _
                QueryDetails.ResultSet.GetColumnByName(dependColumn).Header
            ' The Header text is returned as is, with no trimming or escaping here. LINQ to XML
            ' escapes it when the page is written.
            Return dependencyValue

        Catch ex As Exception
            ' Header failures also mark the whole run as having errors, even though the page still
            ' gets written with an empty heading cell.
            DocumenterHtml.HasErrors = True
            ' This title and message pair is specific to header lookups, so header failures are
            ' logged separately from row-column failures in ProcessColumn.
            Dim title As String = "28d16698-f89d-4716-ae18-e2dfae7e8cba"
            Dim message As String = "a7f9a0d4-bbef-4822-8c3c-885c779f60e3"

            ' The message is formatted with the query id, the column name, the database name and
            ' the server version, in that order.
            ErrorLogger.Log(New DocumenterException(title, _
                String.Format(message, _
                dependencyId, _
                dependColumn, _
                documenter.DbName, _
                documenter.ServerVersion), _
                ex))

            ' Nothing becomes an empty th cell, because LINQ to XML skips Nothing content when it
            ' builds the XElement.
            Return Nothing
        End Try
    End Function



    ''' <summary>
    ''' Picks the builder for the server version; 2008 and later take the 2005 builder. Any other
    ''' version returns Nothing and writes no page.
    ''' </summary>
    Public Function General() As String
        ' The greater-or-equal test runs first, so any SqlServerVersion value that compares at or
        ' above Sql2005 goes to the 2005 builder. This depends on later server versions having
        ' enum values greater than Sql2005.
        If documenter.FormattedServerVersion >= SqlServerVersion.Sql2005 Then
            ' The 2005 builder writes the index and, through ProcessDetailPage2005, every detail
            ' and bound-column page. The returned string is whatever PathConcat returns for the
            ' index.
            Return General2005()
        End If
        ' Only an exact Sql2000 value reaches the 2000 builder. A value below Sql2000 matches
        ' neither test and falls through to Nothing.
        If documenter.FormattedServerVersion = SqlServerVersion.Sql2000 Then
            ' The 2000 builder produces the same index layout and differs only in the detail and
            ' bound-column page builders it calls.
            Return General2000()
        End If
        ' The caller gets Nothing with no log entry and no HasErrors change, so an unsupported
        ' version produces no pages silently.
        Return Nothing
    End Function

    ''' <summary>
    ''' Pulls the text after the first "AS" followed by whitespace. When the trimmed input ends in
    ''' "]", it takes the bracketed text instead. Matching is case-sensitive, so a lowercase "as"
    ''' gives String.Empty. The first "AS" plus whitespace anywhere wins, even at the end of a
    ''' longer word such as "ALIAS x".
    ''' </summary>
    Private Shared Function CleanSimpleSQL3(ByVal simpleSql As String) As String
        ' Starts as String.Empty so the empty Catch below still returns String.Empty when any step
        ' throws.
        Dim returnValue As String = String.Empty
        ' The Catch is empty, so every failure, such as Nothing input or an empty string, is
        ' turned into String.Empty without setting HasErrors or logging.
        Try
            ' Trimming first lets the anchored parenthesis pattern match input that starts with
            ' spaces, such as "  (x AS y)".
            simpleSql = simpleSql.Trim()

            'Remove a leading parenthesis and the surrounding spaces.
            simpleSql = Regex.Replace(simpleSql, "^[(]", String.Empty)
            ' Only one leading parenthesis is removed, because the pattern is anchored to the
            ' start. "((x AS y" becomes "(x AS y". A closing parenthesis at the end is kept, so
            ' "(x AS [y])" becomes "x AS [y])". That ends in ")" and goes to the plain branch,
            ' which returns "[y])".
            simpleSql = simpleSql.Trim()

            ' An input that is empty after trimming and losing its leading parenthesis makes the
            ' index -1. Chars then throws, the empty Catch swallows it, and String.Empty is
            ' returned. Nothing as input fails at Trim and ends the same way.
            If simpleSql.Chars(simpleSql.Length - 1) = "]" Then
                ' The greedy group runs to the last "]". "a AS [b]" gives "b", but "a AS [b] AS
                ' [c]" gives "b] AS [c". This branch does not trim the result.
                Dim reg As New Regex("AS\s+\[(.*)\]")

                ' Match scans left to right, so the first "AS" that is followed by whitespace and
                ' then "[" starts the match. The "[" must come right after the whitespace. The dot
                ' does not match a line break, so a bracketed name that spans two lines does not
                ' match.
                Dim mth As Match = reg.Match(simpleSql)
                ' A failed match here does not fall back to the plain pattern.
                If mth.Success Then
                    ' Group 1 is the text between that "[" and the last "]" on the same line. "x
                    ' AS [y]" gives "y", and "x AS [ y ]" gives " y " with its spaces kept.
                    returnValue = mth.Groups(1).Value
                Else
                    ' Input that ends in "]" but has no "AS [" returns String.Empty, even where
                    ' the plain pattern would match. "x AS y]" gives String.Empty, not "y]".
                    Return String.Empty
                End If
            Else
                ' Captures everything after the first "AS" and its whitespace up to the end, then
                ' trims. "x AS  42 " gives "42". Text with no such "AS" returns String.Empty.
                Dim reg As New Regex("AS\s+(.*)")

                ' The greedy whitespace run eats every space after "AS", so the group starts at
                ' the first non-space character.
                Dim mth As Match = reg.Match(simpleSql)
                ' A failed match here is the plain branch's only way to return String.Empty apart
                ' from the Catch.
                If mth.Success Then
                    ' The dot stops at the first line break, so only the rest of the line holding
                    ' the first "AS" is captured. "x AS y \nz" captures "y ".
                    returnValue = mth.Groups(1).Value
                    ' This trim removes trailing spaces left before a line break. In the example
                    ' above, "y " becomes "y". The start of the input was already trimmed, and the
                    ' whitespace after "AS" was already consumed.
                    returnValue = returnValue.Trim
                Else
                    Return String.Empty
                End If
            End If
        Catch ex As Exception

        End Try
        ' Reached after a successful match or after the empty Catch. The caller puts the value
        ' straight into a td cell.
        Return returnValue
    End Function

    ''' <summary>
    ''' Writes the 2000 index page and, through ProcessDetailPage2000, every detail page under it.
    ''' It differs from General2005 only in which detail-page builder it calls. It returns whatever
    ''' PathConcat returns for the index page.
    ''' </summary>
    Private Function General2000() As String

        ' Holds the selected object ids from the proxy. Join compares them with each default's
        ' TR_NAME value by default string equality, which is ordinal and case-sensitive, so "Dflt"
        ' and "dflt" do not match.
        Dim objectIds As List(Of String)
        ' Assigned twice: first the raw row dictionary for the default query, then the deferred
        ' joined sequence. The IEnumerable type lets both assignments use one variable.
        Dim selectedDefaults As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))

        'Generate the main home page with complex object type information
        Dim root As XElement

        ' The empty namespace is XNamespace.None, so elements are written with no xmlns attribute.
        Dim XmlNs As XNamespace = XNamespace.Get(String.Empty)

        ' Each XName is looked up once per call from its literal in the empty namespace and then
        ' reused for every element of the page below.
        Dim XHtmlName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642040")
        Dim XHeadName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641987")
        Dim XMetaName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641994")
        Dim XHttpEquivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642005")
        Dim XContentName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642086")
        Dim XLinkName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642104")
        Dim XRelName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642051")
        Dim XHrefName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642057")
        Dim XTypeName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642072")
        Dim XTitleName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642147")
        Dim XBodyName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642159")
        ' Used for the page heading in both the populated index and the "none selected" index, so
        ' both layouts share it.
        Dim XHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642166")
        Dim XTableName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642115")
        ' The table id attribute reuses the literal that names the default query in ProcessQuery
        ' and GetReferenceText.
        Dim XTableIdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642127")
        Dim XTrName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642136")
        Dim XThName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642141")
        Dim XTdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642214")
        ' Used for the fixed icon in the first cell of every data row. The header row leaves that
        ' column's th empty to line up with it.
        Dim XImgName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642227")
        Dim XSrcName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642233")
        Dim XAltName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642183")
        ' Used for each row's link to its detail page. The href is the path ProcessDetailPage2000
        ' returns.
        Dim XAName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642189")

        ' Everything below, including the detail pages written while the tree is built, is covered
        ' by the one Catch that writes the error index.
        Try
            ' The same QueryList instance is passed on to every ProcessQuery, GetReferenceText and
            ' ProcessDetailPage2000 call, so all pages of this run read one set of results.
            Dim queries As QueryList = documenter.QueriesProxy.GetQueries(DocumentedTypes.Defaults)
            ' A missing query list returns Nothing without writing any page and without setting
            ' HasErrors.
            If queries Is Nothing Then
                ' No Index.html is written on this path, and the Nothing goes back through General
                ' to its caller.
                Return Nothing
            End If
            ' Only defaults whose TR_NAME value appears in this list are documented. An empty list
            ' leads to the "none selected" page below.
            objectIds = documenter.QueriesProxy.GetSelectedObjectIds("00000000-0000-0000-0000-000421627394")
            ' The key argument is Nothing because the SimpleQuery branch of ProcessQuery does not
            ' read it.
            selectedDefaults = ProcessQuery("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", _
                                            queries, _
                                            QueryType.SimpleQuery, _
                                            documenter.DbName, _
                                            Nothing)

            ' The join keeps a default only when its TR_NAME value equals one of the selected
            ' object ids. Join yields one row per match, so an id that appears twice in objectIds
            ' gives that default two index rows and builds its detail page twice. If ProcessQuery
            ' returned Nothing, LINQ throws ArgumentNullException as soon as the join is set up,
            ' and the Catch below writes the error index page instead.
            selectedDefaults = From kvp In selectedDefaults _
                               Join objectId In objectIds _
                                   On ResultSetColumn.GetValue(ProcessColumn("TR_NAME", kvp)) _
                                   Equals objectId _
                               Select kvp

            ' selectedDefaults is a deferred query. Count runs the whole join here, and the Select
            ' inside the table below runs it again, so every ProcessColumn lookup in the join
            ' happens twice. A ProcessColumn failure inside the join is therefore logged twice.
            If selectedDefaults.Count > 0 Then
                ' The XElement constructor enumerates the nested Select at once. Each
                ' ProcessDetailPage2000 call therefore writes its detail page while this tree is
                ' being built, before the index page is written. The path it returns becomes the
                ' row's link target.
                root = New XElement(XHtmlName,
                    New XElement(XHeadName,
                        New XElement(XMetaName,
                            New XAttribute(XHttpEquivName, "00000000-0000-0000-0000-000421641261"),
                            New XAttribute(XContentName, "00000000-0000-0000-0000-000421641223")),
                        New XElement(XLinkName,
                            New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                            New XAttribute(XHrefName, "00000000-0000-0000-0000-000421641315"),
                            New XAttribute(XTypeName, "00000000-0000-0000-0000-000421641340")),
                        New XElement(XTitleName, "Databases")),
                    New XElement(XBodyName,
                        New XElement(XHeadingName, "00000000-0000-0000-0000-000421627502"),
                        New XElement(XTableName,
                            New XAttribute(XTableIdName, "d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419"),
                            New XElement(XTrName,
                                New XElement(XThName, String.Empty),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421641816", queries)),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421630789", queries)),
                                New XElement(XThName, "00000000-0000-0000-0000-000421638418"),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421638832", queries)),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421640407", queries)),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421641975", queries))),
                            From kvp In selectedDefaults Select New XElement(XTrName,
                                New XElement(XTdName,
                                    New XElement(XImgName,
                                        New XAttribute(XSrcName, "00000000-0000-0000-0000-000421628217"),
                                        New XAttribute(XAltName, "00000000-0000-0000-0000-000421628190"))),
                                New XElement(XTdName,
                                    New XElement(XAName,
                                        New XAttribute(XHrefName, ProcessDetailPage2000(kvp, queries)),
                                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", kvp)))),
                                New XElement(XTdName,
                                    DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630837", kvp)),
                                                                  ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", kvp)),
                                                                  documenter.QueriesProxy,
                                                                  1)),
                                New XElement(XTdName, CleanSimpleSQL3(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628273", kvp)))),
                                New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421638832", kvp))),
                                New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421640407", kvp))),
                                New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641975", kvp)))))))

                ' The index is always written as Index.html at the root of the output directory,
                ' whichever branch produces it.
                Return DocumenterHelper.PathConcat(documenter.DbName, _
                                                      root, _
                                                      documenter.StoreDirectory.FullName, "/Index.html", False)
            End If

            'None of the objects were selected for the documentation.
            root = New XElement(XHtmlName,
                New XElement(XHeadName,
                    New XElement(XMetaName,
                        New XAttribute(XHttpEquivName, "00000000-0000-0000-0000-000421641261"),
                        New XAttribute(XContentName, "00000000-0000-0000-0000-000421641223")),
                    New XElement(XLinkName,
                        New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421641315"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421641340")),
                    New XElement(XTitleName, "Databases")),
                New XElement(XBodyName,
                    New XElement(XHeadingName, "00000000-0000-0000-0000-000421627502"),
                    "00000000-0000-0000-0000-000421627553"))

            ' Even with nothing selected, an index page is still written at the same path, so
            ' links to it stay valid.
            Return DocumenterHelper.PathConcat(documenter.DbName, _
                                                  root, _
                                                  documenter.StoreDirectory.FullName, "/Index.html", False)

        Catch ex As Exception
            ' The shared flag is set before the error page is written, so the run reports errors
            ' even though an index file still exists.
            DocumenterHtml.HasErrors = True
            ' Any failure, including one thrown while a detail page is built inside the tree,
            ' replaces the whole index with the error page at the same Index.html path.
            ErrorLogger.Log(New SqlDocException("f9fe9343-b37a-4969-abbf-1d129d81df31", _
                                         "60a13742-d0dd-4b44-b068-95528e4b74be", _
                                         ex))

            ' ReturnErrorPage builds the replacement content. PathConcat is called with the same
            ' database name, directory and Index.html path as on success, so only the page content
            ' differs.
            Return DocumenterHelper.PathConcat(documenter.DbName, DocumenterHelper.ReturnErrorPage("Databases"), documenter.StoreDirectory.FullName, "/Index.html", False)

        End Try
    End Function

    ''' <summary>
    ''' Writes one default's detail page into a folder named by its TR_NAME value and returns the
    ''' link the index uses for it. It differs from ProcessDetailPage2000 only in calling
    ''' BuildBoundColumnsTable2005.
    ''' </summary>
    Private Function ProcessDetailPage2005(ByRef rs As KeyValuePair(Of Integer, ResultSet), _
                                ByRef queries As QueryList) As String

        ' Every completed path below assigns a link before the final Return.
        Dim resultPath As String = String.Empty
        ' Built only after every lookup and filter above it has succeeded, so a failure in those
        ' steps never leaves a half-built tree to be written.
        Dim root As XElement
        Dim defaultName As String
        ' Holds every row of the column query for the database. It is filtered below down to the
        ' rows bound to this default.
        Dim allColumns As Dictionary(Of Integer, ResultSet)
        ' Passed to both complex dependency queries as the key of the per-object row sets.
        Dim dependencyKey As String
        ' Stays Nothing when dependencies are switched off or the key is missing. BuildATree
        ' receives it as it is.
        Dim dependsOn As Dictionary(Of Integer, ResultSet)
        Dim dependedOnBy As Dictionary(Of Integer, ResultSet)
        ' A List rather than a deferred query, so BuildBoundColumnsTable2005 can take Count and
        ' loop over a fixed set without re-running the ProcessColumn lookups.
        Dim boundColumns As List(Of KeyValuePair(Of Integer, ResultSet))

        ' The empty namespace keeps the detail page free of an xmlns attribute, like the index.
        Dim XmlNs As XNamespace = XNamespace.Get(String.Empty)

        ' Each name is looked up once per call and reused for the whole detail page.
        Dim XHtmlName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642040")
        Dim XHeadName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641987")
        Dim XMetaName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641994")
        Dim XHttpEquivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642005")
        Dim XContentName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642086")
        Dim XLinkName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642104")
        Dim XRelName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642051")
        Dim XHrefName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642057")
        Dim XTypeName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642072")
        ' The script, subheading and div names are needed here but not on the index page, which
        ' has none of those elements.
        Dim XScriptName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641591")
        Dim XSrcName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642233")
        Dim XTitleName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642147")
        Dim XBodyName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642159")
        Dim XHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642166")
        Dim XImgName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642227")
        Dim XAltName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642183")
        Dim XSubHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641540")
        Dim XTableName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642115")
        ' The detail table's id attribute reuses the default query's literal, the same value the
        ' index table uses.
        Dim XTableIdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642127")
        Dim XTrName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642136")
        Dim XThName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642141")
        Dim XTdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642214")
        ' Used for the single div near the end of the page. Its class attribute comes from
        ' XDivClassName.
        Dim XDivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641545")
        Dim XDivClassName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641554")
        Dim XAName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642189")

        ' A failure anywhere in building or writing this page goes to the Catch, which writes an
        ' error page at the same folder. The index link built from the returned path therefore
        ' still resolves.
        Try

            ' defaultName is the TR_NAME value as text, for the dependency trees. defaultId is the
            ' column object itself, compared against each column row below.
            defaultName = ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs))
            ' A missing TR_NAME column leaves defaultId as Nothing. The filter below then passes
            ' Nothing to ResultSetColumn.Equals for every column row.
            Dim defaultId As ResultSetColumn = ProcessColumn("TR_NAME", rs)
            ' The column query is fetched again for every default. A Nothing result makes the
            ' filter below throw ArgumentNullException, which sends this page to the error path.
            allColumns = ProcessQuery("00000000-0000-0000-0000-000421627651", _
                                      queries, _
                                      QueryType.SimpleQuery, _
                                      documenter.DbName, _
                                      Nothing)
            ' The key is the first value, a literal separator, then the second value, joined end
            ' to end. It must match a key of the complex dependency queries exactly, or
            ' ProcessQuery logs the miss and returns Nothing.
            dependencyKey = String.Concat(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)) & _
                                          "00000000-0000-0000-0000-000421635106" & _
                                          ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", rs)))
            ' With dependency documentation switched off, both stay Nothing and are passed to
            ' BuildATree as Nothing.
            dependsOn = Nothing
            dependedOnBy = Nothing
            ' The switch is read on every detail page. When it is off, neither dependency query
            ' runs and no missing-key errors are logged.
            If ExecutorSwitches.DocumentDependencies Then
                ' Both dependency queries use the same key. A key format that does not match the
                ' stored keys therefore empties both trees and logs two errors.
                dependsOn = ProcessQuery("00000000-0000-0000-0000-000421627680", _
                                         queries, _
                                         QueryType.ComplexQuery, _
                                         documenter.DbName, _
                                         dependencyKey)
                ' A miss here is logged by ProcessQuery and leaves dependedOnBy as Nothing without
                ' stopping the page.
                dependedOnBy = ProcessQuery("00000000-0000-0000-0000-000421627774", _
                                            queries, _
                                            QueryType.ComplexQuery, _
                                            documenter.DbName, _
                                            dependencyKey)
            End If

            ' Keeps only the column rows whose column matches this default's TR_NAME column.
            ' ToList runs the filter once, so the bound-columns table does not run it again.
            boundColumns = (From kvp In allColumns _
                            Where ResultSetColumn.Equals(ProcessColumn("00000000-0000-0000-0000-000421628226", kvp), defaultId) _
                            Select kvp).ToList()

            ' The script elements get String.Empty as content so LINQ to XML writes an explicit
            ' end tag instead of a self-closing tag, which HTML parsers do not treat as closed.
            root = New XElement(XHtmlName,
                New XElement(XHeadName,
                    New XElement(XMetaName,
                        New XAttribute(XHttpEquivName, "00000000-0000-0000-0000-000421641261"),
                        New XAttribute(XContentName, "00000000-0000-0000-0000-000421641223")),
                    New XElement(XLinkName,
                        New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421640931"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421641340")),
                    New XElement(XLinkName,
                        New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421640959")),
                    New XElement(XScriptName,
                        New XAttribute(XSrcName, "00000000-0000-0000-0000-000421640994"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421640962"),
                        String.Empty),
                    New XElement(XScriptName,
                        New XAttribute(XSrcName, "00000000-0000-0000-0000-000421640988"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421640962"),
                        String.Empty),
                    New XElement(XScriptName,
                        New XAttribute(XSrcName, "00000000-0000-0000-0000-000421641027"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421640962"),
                        String.Empty),
                    New XElement(XScriptName,
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421640962"),
                        "00000000-0000-0000-0000-000421629652"),
                    New XElement(XTitleName, "00000000-0000-0000-0000-000421636276")),
                New XElement(XBodyName,
                    New XElement(XHeadingName,
                        New XElement(XImgName,
                            New XAttribute(XSrcName, "00000000-0000-0000-0000-000421627819"),
                            New XAttribute(XAltName, "00000000-0000-0000-0000-000421628190")),
                        "00000000-0000-0000-0000-000421627795",
                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs))),
                    New XElement(XSubHeadingName, "00000000-0000-0000-0000-000421640334"),
                    New XElement(XTableName,
                        New XAttribute(XTableIdName, "d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419"),
                        New XElement(XTrName,
                            New XElement(XThName, "00000000-0000-0000-0000-000421640419"),
                            New XElement(XThName, "00000000-0000-0000-0000-000421638418")),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421641816", rs))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("TR_NAME", rs))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421630789", rs))),
                            New XElement(XTdName,
                                DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630837", rs)),
                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", rs)),
                                                              documenter.QueriesProxy,
                                                              2))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421641867", rs))),
                            New XElement(XTdName,
                                DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641891", rs)),
                                                             ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641906", rs)),
                                                             ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641867", rs)),
                                                             documenter.QueriesProxy,
                                                             2))),
                        New XElement(XTrName,
                            New XElement(XTdName, "00000000-0000-0000-0000-000421638418"),
                            New XElement(XTdName, CleanSimpleSQL3(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628273", rs))))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421632402", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421632402", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421633306", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421633306", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421627876", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627876", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421639643", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421639643", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421633239", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421633239", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421640407", rs))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421640407", rs)))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421641975", rs))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641975", rs))))),
                    New XElement(XSubHeadingName, "00000000-0000-0000-0000-000421640485"),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421638739", rs)),
                                                            ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421638832", rs))),
                    New XElement(XSubHeadingName, "00000000-0000-0000-0000-000421627902"),
                    BuildBoundColumnsTable2005(boundColumns,
                                               ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)),
                                               ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs))),
                    New XElement(XSubHeadingName,
                        "00000000-0000-0000-0000-000421640624",
                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)),
                        "00000000-0000-0000-0000-000421640591"),
                    DocumenterHelper.BuildATree(dependsOn, defaultName, queries, documenter, "00000000-0000-0000-0000-000421640599"),
                    New XElement(XSubHeadingName,
                        "00000000-0000-0000-0000-000421640677",
                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)),
                        "00000000-0000-0000-0000-000421640702"),
                    DocumenterHelper.BuildATree(dependedOnBy, defaultName, queries, documenter, "00000000-0000-0000-0000-000421640654"),
                    DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421639716", rs))),
                    New XElement(XDivName,
                        New XAttribute(XDivClassName, "00000000-0000-0000-0000-000421639736"),
                        "00000000-0000-0000-0000-000421639682"),
                    New XElement(XAName,
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421639697"),
                        "00000000-0000-0000-0000-000421627502")))

            ' The page is written under a folder named by the TR_NAME value. The returned value is
            ' not used here. The link is built separately below and must name the same folder.
            DocumenterHelper.PathConcat(documenter.DbName, _
                                root, _
                                documenter.StoreDirectory.FullName, "/" & ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)).ToString() & "/index.html", False)
            ' This is the href placed in the index row. Its TR_NAME segment must stay in step with
            ' the folder used in the write above.
            resultPath = "00000000-0000-0000-0000-000421639768" & ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)).ToString() & "/index.html"

        Catch ex As Exception
            ' The shared flag is set even though a replacement page is written below.
            DocumenterHtml.HasErrors = True
            ' The title literal is shared with the index builders. This message literal is
            ' specific to detail pages, so the log tells the two apart.
            ErrorLogger.Log(New SqlDocException("f9fe9343-b37a-4969-abbf-1d129d81df31", _
                                         "cc8b1a36-854e-4f13-a307-a6122aea00a3", _
                                         ex))
            ' On failure an error page is written at the same folder path, so the index link still
            ' resolves. If even that path cannot be built, the link points to the main error page
            ' instead.
            Try
                'Just return the main error page along with the child object dir pathing.
                DocumenterHelper.PathConcat(documenter.DbName, _
                                        DocumenterHelper.ReturnErrorPage("Databases"), _
                                                   documenter.StoreDirectory.FullName, _
                                                   "/" & ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)).ToString() & "/index.html", False)
                ' Same href form as the success path, so the index row's link does not change
                ' whichever page ended up on disk. If GetValue returns Nothing for TR_NAME, the
                ' ToString call throws and control moves to the nested Catch.
                resultPath = "00000000-0000-0000-0000-000421639768" & ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)).ToString() & "/index.html"
            Catch nestedex As Exception
                'Return the main error page
                resultPath = DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try

        ' The index places this value in the href of the default's row. ReturnMainErrorPage's
        ' result is used only when even the folder path could not be built.
        Return resultPath

    End Function

    ''' <summary>
    ''' Writes the 2005 index page and, through ProcessDetailPage2005, every detail page under it.
    ''' It differs from General2000 only in which detail-page builder it calls.
    ''' </summary>
    Private Function General2005() As String

        ' The selected ids are compared as strings with each default's TR_NAME value in the join
        ' below.
        Dim objectIds As List(Of String)
        ' First the raw default rows, then the deferred joined sequence that both Count and the
        ' table's Select enumerate.
        Dim selectedDefaults As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))

        'Generate the main home page with complex object type information
        Dim root As XElement

        ' With the empty namespace, no xmlns attribute appears on the written page.
        Dim XmlNs As XNamespace = XNamespace.Get(String.Empty)

        ' Names are looked up once and reused across the whole index tree.
        Dim XHtmlName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642040")
        Dim XHeadName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641987")
        Dim XMetaName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641994")
        Dim XHttpEquivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642005")
        Dim XContentName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642086")
        Dim XLinkName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642104")
        Dim XRelName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642051")
        Dim XHrefName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642057")
        Dim XTypeName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642072")
        Dim XTitleName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642147")
        Dim XBodyName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642159")
        Dim XHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642166")
        Dim XTableName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642115")
        ' The id attribute reuses the default query's literal, matching the 2000 index.
        Dim XTableIdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642127")
        Dim XTrName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642136")
        Dim XThName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642141")
        Dim XTdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642214")
        Dim XImgName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642227")
        Dim XSrcName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642233")
        Dim XAltName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642183")
        ' Used for the per-row link whose href ProcessDetailPage2005 supplies.
        Dim XAName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642189")

        ' The Catch covers the query fetch, the join, the tree build and the write, including any
        ' detail page failure that escapes ProcessDetailPage2005.
        Try
            ' A missing query list returns Nothing without writing a page or setting HasErrors.
            Dim queries As QueryList = documenter.QueriesProxy.GetQueries(DocumentedTypes.Defaults)
            ' Unlike ProcessQuery's Nothing, a Nothing query list is not logged.
            If queries Is Nothing Then
                ' This Nothing is handed back to General's caller unchanged.
                Return Nothing
            End If
            ' The literal passed here selects which kind of object the proxy returns ids for. The
            ' ids must spell TR_NAME values exactly, because the join uses ordinal string
            ' equality.
            objectIds = documenter.QueriesProxy.GetSelectedObjectIds("00000000-0000-0000-0000-000421627394")
            ' The same default query used for 2000. A Nothing result reaches the join below and
            ' ends in the Catch.
            selectedDefaults = ProcessQuery("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", _
                                            queries, _
                                            QueryType.SimpleQuery, _
                                            documenter.DbName, _
                                            Nothing)

            ' Same join as the 2000 index. Duplicate ids give duplicate rows, and a Nothing result
            ' from ProcessQuery throws ArgumentNullException into the Catch.
            selectedDefaults = From kvp In selectedDefaults _
                               Join objectId In objectIds _
                                   On ResultSetColumn.GetValue(ProcessColumn("TR_NAME", kvp)) _
                                   Equals objectId _
                               Select kvp

            ' Count runs the deferred join once, and the table's Select runs it again. Detail
            ' pages are written by ProcessDetailPage2005 while this tree is built, before the
            ' index page itself.
            If selectedDefaults.Count > 0 Then
                ' The header row has seven cells and each data row has seven cells in the same
                ' order. Five headers come from GetReferenceText, one th is empty above the icon
                ' column, and one fixed literal heads the cleaned SQL column. Adding or moving a
                ' column means changing both lists together.
                root = New XElement(XHtmlName,
                    New XElement(XHeadName,
                        New XElement(XMetaName,
                            New XAttribute(XHttpEquivName, "00000000-0000-0000-0000-000421641261"),
                            New XAttribute(XContentName, "00000000-0000-0000-0000-000421641223")),
                        New XElement(XLinkName,
                            New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                            New XAttribute(XHrefName, "00000000-0000-0000-0000-000421641315"),
                            New XAttribute(XTypeName, "00000000-0000-0000-0000-000421641340")),
                        New XElement(XTitleName, "Databases")),
                    New XElement(XBodyName,
                        New XElement(XHeadingName, "00000000-0000-0000-0000-000421627502"),
                        New XElement(XTableName,
                            New XAttribute(XTableIdName, "d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419"),
                            New XElement(XTrName,
                                New XElement(XThName, String.Empty),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421641816", queries)),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421630789", queries)),
                                New XElement(XThName, "00000000-0000-0000-0000-000421638418"),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421638832", queries)),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421640407", queries)),
                                New XElement(XThName, GetReferenceText("d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419", "00000000-0000-0000-0000-000421641975", queries))),
                            From kvp In selectedDefaults Select New XElement(XTrName,
                                New XElement(XTdName,
                                    New XElement(XImgName,
                                        New XAttribute(XSrcName, "00000000-0000-0000-0000-000421628217"),
                                        New XAttribute(XAltName, "00000000-0000-0000-0000-000421628190"))),
                                New XElement(XTdName,
                                    New XElement(XAName,
                                        New XAttribute(XHrefName, ProcessDetailPage2005(kvp, queries)),
                                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", kvp)))),
                                New XElement(XTdName,
                                    DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630837", kvp)),
                                                                  ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", kvp)),
                                                                  documenter.QueriesProxy,
                                                                  1)),
                                New XElement(XTdName, CleanSimpleSQL3(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628273", kvp)))),
                                New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421638832", kvp))),
                                New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421640407", kvp))),
                                New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641975", kvp)))))))

                ' The index path is the same in every branch, so the success, empty and error
                ' pages all replace one another.
                Return DocumenterHelper.PathConcat(documenter.DbName, _
                                                      root, _
                                                      documenter.StoreDirectory.FullName, "/Index.html", False)
            End If

            'None of the objects were selected for the documentation.
            root = New XElement(XHtmlName,
                New XElement(XHeadName,
                    New XElement(XMetaName,
                        New XAttribute(XHttpEquivName, "00000000-0000-0000-0000-000421641261"),
                        New XAttribute(XContentName, "00000000-0000-0000-0000-000421641223")),
                    New XElement(XLinkName,
                        New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421641315"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421641340")),
                    New XElement(XTitleName, "Databases")),
                New XElement(XBodyName,
                    New XElement(XHeadingName, "00000000-0000-0000-0000-000421627502"),
                    "00000000-0000-0000-0000-000421627553"))

            ' Written when the join yields no rows: either nothing was selected, or no selected id
            ' equals any TR_NAME value.
            Return DocumenterHelper.PathConcat(documenter.DbName, _
                                                  root, _
                                                  documenter.StoreDirectory.FullName, "/Index.html", False)

        Catch ex As Exception
            ' The shared flag marks the run as failed even though an error index is written.
            DocumenterHtml.HasErrors = True
            ' Any failure while building the tree, including inside a detail page, replaces the
            ' whole index with the error page at Index.html.
            ErrorLogger.Log(New SqlDocException("f9fe9343-b37a-4969-abbf-1d129d81df31", _
                                         "60a13742-d0dd-4b44-b068-95528e4b74be", _
                                         ex))

            ' The same Index.html path as the success and empty pages, so the error page replaces
            ' whatever would have been written there.
            Return DocumenterHelper.PathConcat(documenter.DbName, DocumenterHelper.ReturnErrorPage("Databases"), documenter.StoreDirectory.FullName, "/Index.html", False)

        End Try
    End Function

    ''' <summary>
    ''' The 2000 twin of ProcessDetailPage2005. It builds its bound-columns table with
    ''' BuildBoundColumnsTable2000. Everything else must stay in step with the 2005 copy.
    ''' </summary>
    Private Function ProcessDetailPage2000( _
                                          ByRef rs As KeyValuePair(Of Integer, ResultSet), _
                                          ByRef queries As QueryList _
                                         ) As String

        ' Set on the success path or by one of the two fallbacks in the Catch before the Return.
        Dim resultPath As String = String.Empty
        Dim root As XElement
        ' The TR_NAME value as text. It is passed to both BuildATree calls as the object the trees
        ' describe.
        Dim defaultName As String
        ' Every column row in the database. It is filtered down to the rows bound to this default.
        Dim allColumns As Dictionary(Of Integer, ResultSet)
        Dim dependencyKey As String
        ' Stays Nothing when dependencies are off or the key lookup fails, and BuildATree receives
        ' it as it is.
        Dim dependsOn As Dictionary(Of Integer, ResultSet)
        Dim dependedOnBy As Dictionary(Of Integer, ResultSet)
        ' A fixed List, so the table builder loops over it once and its Count needs no new
        ' lookups.
        Dim boundColumns As List(Of KeyValuePair(Of Integer, ResultSet))

        ' The empty namespace keeps xmlns attributes out of the written page.
        Dim XmlNs As XNamespace = XNamespace.Get(String.Empty)

        ' Looked up once per call and reused throughout the 2000 detail tree.
        Dim XHtmlName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642040")
        Dim XHeadName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641987")
        Dim XMetaName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641994")
        Dim XHttpEquivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642005")
        Dim XContentName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642086")
        Dim XLinkName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642104")
        Dim XRelName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642051")
        Dim XHrefName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642057")
        Dim XTypeName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642072")
        ' The script name is used for the three external script elements and the one inline script
        ' in the head.
        Dim XScriptName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641591")
        Dim XSrcName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642233")
        Dim XTitleName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642147")
        Dim XBodyName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642159")
        Dim XHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642166")
        Dim XImgName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642227")
        Dim XAltName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642183")
        Dim XSubHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641540")
        Dim XTableName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642115")
        ' The detail table id reuses the default query's literal, as in the 2005 page.
        Dim XTableIdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642127")
        Dim XTrName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642136")
        Dim XThName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642141")
        Dim XTdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642214")
        Dim XDivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641545")
        ' Used as the class attribute of the single div near the end of the page.
        Dim XDivClassName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641554")
        Dim XAName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642189")

        ' Any failure from here on writes an error page at this default's folder path instead of
        ' the normal page.
        Try

            ' defaultName is the TR_NAME text for the dependency trees. defaultId is the column
            ' object matched against each column row below.
            defaultName = ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs))
            ' Compared against each column row's column through ResultSetColumn.Equals. If TR_NAME
            ' is missing, this is Nothing for every comparison.
            Dim defaultId As ResultSetColumn = ProcessColumn("TR_NAME", rs)
            ' Fetched again for each default, as in the 2005 page, so N selected defaults perform
            ' this lookup N times on the same QueryList.
            allColumns = ProcessQuery("00000000-0000-0000-0000-000421627651", _
                                      queries, _
                                      QueryType.SimpleQuery, _
                                      documenter.DbName, _
                                      Nothing)
            ' The same key shape as for 2005: the first value, the literal separator, then the
            ' second value. A key the dependency queries do not hold yields Nothing after a logged
            ' error.
            dependencyKey = String.Concat(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)) & _
                                          "00000000-0000-0000-0000-000421635106" & _
                                          ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", rs)))
            ' These stay Nothing when dependency documentation is switched off.
            dependsOn = Nothing
            ' Both dependency results start as Nothing on every call, so values from another
            ' default cannot carry over.
            dependedOnBy = Nothing
            ' The switch is read per page. When it is off, the two complex lookups below are
            ' skipped and no missing-key errors are logged.
            If ExecutorSwitches.DocumentDependencies Then
                ' Uses the same key as the query below, so a key mismatch leaves both trees empty
                ' and logs two errors.
                dependsOn = ProcessQuery("00000000-0000-0000-0000-000421627680", _
                                         queries, _
                                         QueryType.ComplexQuery, _
                                         documenter.DbName, _
                                         dependencyKey)
                ' A miss is logged inside ProcessQuery, and the page goes on with dependedOnBy as
                ' Nothing.
                dependedOnBy = ProcessQuery("00000000-0000-0000-0000-000421627774", _
                                            queries, _
                                            QueryType.ComplexQuery, _
                                            documenter.DbName, _
                                            dependencyKey)
            End If

            ' A Nothing allColumns throws ArgumentNullException here, and the page falls to the
            ' error path. ToList fixes the bound columns before the table is built.
            boundColumns = (From kvp In allColumns _
                            Where ResultSetColumn.Equals(ProcessColumn("00000000-0000-0000-0000-000421628226", kvp), defaultId) _
                            Select kvp).ToList()

            ' The empty script contents force explicit end tags, as in the 2005 page.
            root = New XElement(XHtmlName,
                New XElement(XHeadName,
                    New XElement(XMetaName,
                        New XAttribute(XHttpEquivName, "00000000-0000-0000-0000-000421641261"),
                        New XAttribute(XContentName, "00000000-0000-0000-0000-000421641223")),
                    New XElement(XLinkName,
                        New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421640931"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421641340")),
                    New XElement(XLinkName,
                        New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421640959")),
                    New XElement(XScriptName,
                        New XAttribute(XSrcName, "00000000-0000-0000-0000-000421640994"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421640962"),
                        String.Empty),
                    New XElement(XScriptName,
                        New XAttribute(XSrcName, "00000000-0000-0000-0000-000421640988"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421640962"),
                        String.Empty),
                    New XElement(XScriptName,
                        New XAttribute(XSrcName, "00000000-0000-0000-0000-000421641027"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421640962"),
                        String.Empty),
                    New XElement(XScriptName,
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421640962"),
                        "00000000-0000-0000-0000-000421629652"),
                    New XElement(XTitleName, "00000000-0000-0000-0000-000421636276")),
                New XElement(XBodyName,
                    New XElement(XHeadingName,
                        New XElement(XImgName,
                            New XAttribute(XSrcName, "00000000-0000-0000-0000-000421627819"),
                            New XAttribute(XAltName, "00000000-0000-0000-0000-000421628190")),
                        "00000000-0000-0000-0000-000421627795",
                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs))),
                    New XElement(XSubHeadingName, "00000000-0000-0000-0000-000421640334"),
                    New XElement(XTableName,
                        New XAttribute(XTableIdName, "d8ea1f3d-7a68-4c26-a4f8-eb3dbf724419"),
                        New XElement(XTrName,
                            New XElement(XThName, "00000000-0000-0000-0000-000421640419"),
                            New XElement(XThName, "00000000-0000-0000-0000-000421638418")),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421641816", rs))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("TR_NAME", rs))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421630789", rs))),
                            New XElement(XTdName,
                                DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630837", rs)),
                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", rs)),
                                                              documenter.QueriesProxy,
                                                              2))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421641867", rs))),
                            New XElement(XTdName,
                                DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641891", rs)),
                                                             ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641906", rs)),
                                                             ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641867", rs)),
                                                             documenter.QueriesProxy,
                                                             2))),
                        New XElement(XTrName,
                            New XElement(XTdName, "00000000-0000-0000-0000-000421638418"),
                            New XElement(XTdName, CleanSimpleSQL3(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628273", rs))))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421632402", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421632402", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421633306", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421633306", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421627876", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627876", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421639643", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421639643", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421633239", rs))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421633239", rs)), 3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421640407", rs))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421640407", rs)))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421641975", rs))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641975", rs))))),
                    New XElement(XSubHeadingName, "00000000-0000-0000-0000-000421640485"),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421638739", rs)),
                                                            ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421638832", rs))),
                    New XElement(XSubHeadingName, "00000000-0000-0000-0000-000421627902"),
                    BuildBoundColumnsTable2000(boundColumns,
                                               ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)),
                                               ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs))),
                    New XElement(XSubHeadingName,
                        "00000000-0000-0000-0000-000421640624",
                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)),
                        "00000000-0000-0000-0000-000421640591"),
                    DocumenterHelper.BuildATree(dependsOn, defaultName, queries, documenter, "00000000-0000-0000-0000-000421640599"),
                    New XElement(XSubHeadingName,
                        "00000000-0000-0000-0000-000421640677",
                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421641816", rs)),
                        "00000000-0000-0000-0000-000421640702"),
                    DocumenterHelper.BuildATree(dependedOnBy, defaultName, queries, documenter, "00000000-0000-0000-0000-000421640654"),
                    DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421639716", rs))),
                    New XElement(XDivName,
                        New XAttribute(XDivClassName, "00000000-0000-0000-0000-000421639736"),
                        "00000000-0000-0000-0000-000421639682"),
                    New XElement(XAName,
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421639697"),
                        "00000000-0000-0000-0000-000421627502")))

            ' The write folder and the href below both use the TR_NAME value and must change
            ' together.
            DocumenterHelper.PathConcat(documenter.DbName, _
                                        root, _
                                        documenter.StoreDirectory.FullName, "/" & ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)).ToString() & "/index.html", False)
            ' This href goes into the index row. Its TR_NAME segment matches the folder used in
            ' the write just above.
            resultPath = "00000000-0000-0000-0000-000421639768" & ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)).ToString() & "/index.html"

        Catch ex As Exception
            ' The shared flag is set even though a replacement page is written.
            DocumenterHtml.HasErrors = True
            ' The message literal is shared with the 2005 detail page, so the log does not tell
            ' which version's builder failed.
            ErrorLogger.Log(New SqlDocException("f9fe9343-b37a-4969-abbf-1d129d81df31", _
                                         "cc8b1a36-854e-4f13-a307-a6122aea00a3", _
                                         ex))

            ' The fallback writes an error page at the same folder path so the index link still
            ' works. A second failure returns the main error page link instead.
            Try

                'Just return the main error page along with the child object dir pathing.

                DocumenterHelper.PathConcat(documenter.DbName, _
                                            DocumenterHelper.ReturnErrorPage("Databases"), _
                                            documenter.StoreDirectory.FullName, _
                                            "/" & ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)).ToString() & "/index.html", False)
                ' Same link form as the success path, so the index row points at this folder
                ' whichever page ended up in it.
                resultPath = "00000000-0000-0000-0000-000421639768" & ResultSetColumn.GetValue(ProcessColumn("TR_NAME", rs)).ToString() & "/index.html"

            Catch ex_nested As Exception
                'Return the main error page

                resultPath = DocumenterHelper.ReturnMainErrorPage(2)
            End Try

        End Try

        ' The caller uses this value directly as the href of the default's row on the index.
        Return resultPath

    End Function

    ''' <summary>
    ''' Writes the page for one column bound to a default and returns the link to it. The page is
    ''' written under a path built from the column's TR_NAME value and another column value. It
    ''' links back to the default's detail folder named by defaultId. It has two fewer flag rows
    ''' than the 2005 version.
    ''' </summary>
    Private Function ProcessBoundColumnPage2000( _
                                               ByRef column As KeyValuePair(Of Integer, ResultSet), _
                                               ByRef objectName As String, _
                                               ByRef ownerName As String, _
                                               ByRef defaultName As String, _
                                               ByRef defaultId As String _
                                              ) As String

        ' Set on the success path or by one of the fallbacks before the Return.
        Dim resultPath As String = String.Empty
        ' Built only from the single column row passed in, plus the objectName, defaultName and
        ' defaultId arguments.
        Dim root As XElement

        ' The empty namespace keeps the column page free of an xmlns attribute.
        Dim XmlNs As XNamespace = XNamespace.Get(String.Empty)

        ' Each name is looked up once for this page. The set matches the detail page's names
        ' without the script name and with a break name added.
        Dim XHtmlName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642040")
        Dim XHeadName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641987")
        Dim XMetaName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641994")
        Dim XHttpEquivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642005")
        Dim XContentName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642086")
        Dim XLinkName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642104")
        Dim XRelName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642051")
        Dim XHrefName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642057")
        Dim XTypeName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642072")
        Dim XTitleName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642147")
        Dim XBodyName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642159")
        Dim XHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642166")
        Dim XImgName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642227")
        Dim XSrcName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642233")
        Dim XAltName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642183")
        Dim XSubHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641540")
        Dim XTableName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642115")
        ' This page's table id reuses the same literal that names the column query in the detail
        ' page's ProcessQuery call.
        Dim XTableIdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642127")
        Dim XTrName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642136")
        Dim XThName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642141")
        Dim XTdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642214")
        Dim XDivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641545")
        Dim XDivClassName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641554")
        Dim XAName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642189")
        ' Used for the single break element between the two back links at the bottom of the page.
        Dim XBrName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421626984")

        ' A failure while building or writing this page goes to the Catch, which writes an error
        ' page at the same path so the detail page's link still resolves.
        Try
            ' The bottom back link is built from defaultId as the folder and defaultName as the
            ' text. defaultId must equal the TR_NAME value the detail page used as its own folder,
            ' or that link breaks. The flag rows pass 4 to ReturnTrueFalseImage, where the detail
            ' page passes 3.
            root = New XElement(XHtmlName,
                New XElement(XHeadName,
                    New XElement(XMetaName,
                        New XAttribute(XHttpEquivName, "00000000-0000-0000-0000-000421641261"),
                        New XAttribute(XContentName, "00000000-0000-0000-0000-000421641223")),
                    New XElement(XLinkName,
                        New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421626989"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421641340")),
                    New XElement(XTitleName, "00000000-0000-0000-0000-000421626960")),
                New XElement(XBodyName,
                    New XElement(XHeadingName,
                        New XElement(XImgName,
                            New XAttribute(XSrcName, "00000000-0000-0000-0000-000421627043"),
                            New XAttribute(XAltName, "00000000-0000-0000-0000-000421627017")),
                        "00000000-0000-0000-0000-000421627039",
                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627126", column))),
                    New XElement(XSubHeadingName, "00000000-0000-0000-0000-000421640334"),
                    New XElement(XTableName,
                        New XAttribute(XTableIdName, "00000000-0000-0000-0000-000421627651"),
                        New XElement(XTrName,
                            New XElement(XThName, "00000000-0000-0000-0000-000421640430"),
                            New XElement(XThName, "00000000-0000-0000-0000-000421638418")),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421627126", column))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627126", column)))),
                        New XElement(XTrName,
                            New XElement(XTdName, "00000000-0000-0000-0000-000421627084"),
                            New XElement(XTdName,
                                DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627103", column)),
                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", column)),
                                                              documenter.QueriesProxy,
                                                              3))),
                        New XElement(XTrName,
                            New XElement(XTdName, "00000000-0000-0000-0000-000421627182"),
                            New XElement(XTdName,
                                DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)),
                                                                                    "00000000-0000-0000-0000-000421627139",
                                                                                    objectName,
                                                                                    documenter.QueriesProxy,
                                                                                    DocumenterHtml.HasErrors,
                                                                                    "f9fe9343-b37a-4969-abbf-1d129d81df31",
                                                                                    "00000000-0000-0000-0000-000421627147",
                                                                                    3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("TR_NAME", column))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421627206", column))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)))),
                        New XElement(XTrName,
                            New XElement(XTdName, "00000000-0000-0000-0000-000421629941"),
                            New XElement(XTdName,
                                CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627222", column)),
                                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630894", column)),
                                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630910", column)),
                                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630858", column))))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629270", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629270", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629354", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629354", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629376", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629376", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629326", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629326", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629410", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629410", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629430", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629430", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629394", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629394", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421628463", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628463", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421628423", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628423", column)), 4)))),
                    New XElement(XDivName,
                        New XAttribute(XDivClassName, "00000000-0000-0000-0000-000421639736"),
                        "00000000-0000-0000-0000-000421639682"),
                    New XElement(XAName,
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421627309"),
                        "Databases"),
                    New XElement(XBrName),
                    New XElement(XAName,
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421627270" & defaultId & "/index.html"),
                        "00000000-0000-0000-0000-000421627291",
                        defaultName)))

            ' The file path and the returned href below start with different literals but share
            ' the TR_NAME segment, the middle literal and the column value segment. Those shared
            ' parts must stay identical in both.
            DocumenterHelper.PathConcat(documenter.DbName, _
                                        root, _
                                        documenter.StoreDirectory.FullName, _
                                        "00000000-0000-0000-0000-000421627371" & _
                                        ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)) & _
                                        "00000000-0000-0000-0000-000421627354" & _
                                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)) & _
                                        "/index.html", False)
            ' This href goes into the bound-columns table of the default's detail page.
            resultPath = "00000000-0000-0000-0000-000421626402" & _
                         ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)) & _
                         "00000000-0000-0000-0000-000421627354" & _
                         ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)) & _
                         "/index.html"

        Catch ex As Exception
            ' The shared flag is set even though a replacement column page is written below.
            DocumenterHtml.HasErrors = True
            ' The message literal here is the same one passed to
            ' LinkByObjectIdAndTypeWithoutSchema in the page above.
            ErrorLogger.Log(New SqlDocException("f9fe9343-b37a-4969-abbf-1d129d81df31", _
                                         "00000000-0000-0000-0000-000421627147", _
                                         ex))
            ' The fallback error page is written at the same path as the normal page, so the
            ' detail page's link still resolves. A second failure returns the main error page
            ' link.
            Try
                'Just return the main error page along with the child object dir pathing.
                DocumenterHelper.PathConcat(documenter.DbName, _
                                            DocumenterHelper.ReturnErrorPage("00000000-0000-0000-0000-000421626376"), _
                                            documenter.StoreDirectory.FullName, _
                                            "00000000-0000-0000-0000-000421627371" & _
                                            ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)) & _
                                            "00000000-0000-0000-0000-000421627354" & _
                                            ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)) & _
                                            "/index.html", False)
                ' Same href as the success path. If a GetValue call returns Nothing, the
                ' concatenation still produces a string, so only an exception from PathConcat or
                ' its arguments reaches the nested Catch.
                resultPath = "00000000-0000-0000-0000-000421626402" & _
                             ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)) & _
                             "00000000-0000-0000-0000-000421627354" & _
                             ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)) & _
                             "/index.html"
            Catch nestedex As Exception
                'Return the main error page
                resultPath = DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try

        ' The bound-columns table uses this value as the href of the column's link cell.
        Return resultPath

    End Function

    ''' <summary>
    ''' Builds the bound-columns table for a 2000 detail page. As a side effect, it writes each
    ''' column's own page through ProcessBoundColumnPage2000. defaultName is the default's display
    ''' value, and defaultId is its TR_NAME value, which is also its folder name.
    ''' </summary>
    Private Function BuildBoundColumnsTable2000( _
                                 ByRef columns As List(Of KeyValuePair(Of Integer, ResultSet)), _
                                 ByRef defaultName As String, _
                                 ByRef defaultId As String _
                                 ) As XElement

        ' Created with only the header row. Each data row is appended in the loop below.
        Dim table As XElement
        ' Rebuilt on every pass of the loop and added to the table right after it is built.
        Dim row As XElement
        ' The name shown in the link cell. It is recomputed for every column row.
        Dim objectName As String

        ' The only caller passes a ToList result, so columns is not Nothing there. An empty list
        ' skips the table and returns the span below.
        If Not columns Is Nothing And columns.Count > 0 Then
            'Build the column headers
            table = New XElement(XmlXNames.Table,
                                 New XElement(XmlXNames.Tr,
                                              New XElement(XmlXNames.Th),
                                              New XElement(XmlXNames.Th, "00000000-0000-0000-0000-000421627182"),
                                              New XElement(XmlXNames.Th, "00000000-0000-0000-0000-000421628021"),
                                              New XElement(XmlXNames.Th, "00000000-0000-0000-0000-000421629941")))

            ' Each pass builds one row and, through the href lookup, writes one column page.
            ' ProcessBoundColumnPage2000 catches its own errors, so a failing column only replaces
            ' its own page and the loop goes on.
            For Each kvp As KeyValuePair(Of Integer, ResultSet) In columns

                ' Reset at the start of each pass, although both branches below assign it.
                objectName = String.Empty

                ' With And rather than AndAlso, both lookups always run, and each can log a
                ' missing column on its own.
                If (Not ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", kvp)) = String.Empty) And _
                    (Not ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421626398", kvp)) = String.Empty) Then
                    ' The qualified name is the first value, the literal separator, then the
                    ' second value. When either part is empty, only the second value is used. If
                    ' the first part is empty and the second is "t", the name is just "t".
                    objectName = ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", kvp)) + _
                                 "00000000-0000-0000-0000-000421626483" + _
                                 ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421626398", kvp))
                Else
                    ' Also taken when the second value is empty. With a first value "s" and an
                    ' empty second value, objectName is String.Empty even though the first part
                    ' was set. VB string equality treats Nothing as equal to String.Empty, so a
                    ' value that GetValue returns as Nothing also counts as empty in the test
                    ' above.
                    objectName = ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421626398", kvp))
                End If

                ' Building the row writes the bound column's page, because
                ' ProcessBoundColumnPage2000 is called for its href. The table cell shows the
                ' qualified name, but the column page receives only the bare second value as
                ' objectName.
                row = New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Td, XmlSharedElements.ColumnImageLevel3),
                    New XElement(XmlXNames.Td,
                        DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn("TR_NAME", kvp)),
                                                                            "00000000-0000-0000-0000-000421627139",
                                                                            objectName,
                                                                            documenter.QueriesProxy,
                                                                            DocumenterHtml.HasErrors,
                                                                            "00000000-0000-0000-0000-000421630128",
                                                                            "00000000-0000-0000-0000-000421626491",
                                                                            2)),
                    New XElement(XmlXNames.Td,
                        New XElement(XmlXNames.A,
                            New XAttribute("00000000-0000-0000-0000-000421642057",
                                           ProcessBoundColumnPage2000(kvp,
                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421626398", kvp)),
                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", kvp)),
                                                                      defaultName,
                                                                      defaultId)),
                            ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627126", kvp)))),
                    New XElement(XmlXNames.Td,
                        CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627222", kvp)),
                                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630894", kvp)),
                                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630910", kvp)),
                                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630858", kvp)))))

                ' Rows follow the order of the filtered column list.
                table.Add(row)
            Next

            ' Returned with one data row per bound column, in the order of the filtered list.
            Return table
        End If

        ' Returned when no columns are bound to this default, so the section under its heading is
        ' never left empty.
        Return New XElement(XmlXNames.Span, "00000000-0000-0000-0000-000421626558")

    End Function

    ''' <summary>
    ''' The 2005 twin of ProcessBoundColumnPage2000. It adds two more flag rows and passes a
    ''' different pair of literals to LinkByObjectIdAndTypeWithoutSchema. Path and back-link rules
    ''' are the same.
    ''' </summary>
    Private Function ProcessBoundColumnPage2005( _
                                               ByRef column As KeyValuePair(Of Integer, ResultSet), _
                                               ByRef objectName As String, _
                                               ByRef ownerName As String, _
                                               ByRef defaultName As String, _
                                               ByRef defaultId As String _
                                              ) As String

        ' Set on the success path or by a fallback in the Catch before the Return.
        Dim resultPath As String = String.Empty
        ' Built only from the single column row and the four string arguments.
        Dim root As XElement

        ' The empty namespace keeps the written page free of an xmlns attribute.
        Dim XmlNs As XNamespace = XNamespace.Get(String.Empty)

        ' The names are looked up once per call. The set is the same as the 2000 column page.
        Dim XHtmlName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642040")
        Dim XHeadName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641987")
        Dim XMetaName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641994")
        Dim XHttpEquivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642005")
        Dim XContentName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642086")
        Dim XLinkName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642104")
        Dim XRelName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642051")
        Dim XHrefName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642057")
        Dim XTypeName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642072")
        Dim XTitleName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642147")
        Dim XBodyName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642159")
        Dim XHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642166")
        Dim XImgName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642227")
        Dim XSrcName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642233")
        Dim XAltName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642183")
        Dim XSubHeadingName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641540")
        Dim XTableName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642115")
        ' The id attribute reuses the column query's literal, as on the 2000 column page.
        Dim XTableIdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642127")
        Dim XTrName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642136")
        Dim XThName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642141")
        Dim XTdName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642214")
        Dim XDivName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641545")
        Dim XDivClassName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421641554")
        Dim XAName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421642189")
        ' Used for the single break between the two back links at the bottom of the page.
        Dim XBrName As XName = XmlNs.GetName("00000000-0000-0000-0000-000421626984")

        ' A failure here writes an error page at the same path so the 2005 detail page's link
        ' still resolves.
        Try
            ' The layout matches the 2000 column page, plus two more flag rows at the end of the
            ' table. The bottom back link uses defaultId as the folder, so it must equal the
            ' TR_NAME folder the 2005 detail page was written to.
            root = New XElement(XHtmlName,
                New XElement(XHeadName,
                    New XElement(XMetaName,
                        New XAttribute(XHttpEquivName, "00000000-0000-0000-0000-000421641261"),
                        New XAttribute(XContentName, "00000000-0000-0000-0000-000421641223")),
                    New XElement(XLinkName,
                        New XAttribute(XRelName, "00000000-0000-0000-0000-000421641230"),
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421626989"),
                        New XAttribute(XTypeName, "00000000-0000-0000-0000-000421641340")),
                    New XElement(XTitleName, "00000000-0000-0000-0000-000421626960")),
                New XElement(XBodyName,
                    New XElement(XHeadingName,
                        New XElement(XImgName,
                            New XAttribute(XSrcName, "00000000-0000-0000-0000-000421627043"),
                            New XAttribute(XAltName, "00000000-0000-0000-0000-000421627017")),
                        "00000000-0000-0000-0000-000421627039",
                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627126", column))),
                    New XElement(XSubHeadingName, "00000000-0000-0000-0000-000421640334"),
                    New XElement(XTableName,
                        New XAttribute(XTableIdName, "00000000-0000-0000-0000-000421627651"),
                        New XElement(XTrName,
                            New XElement(XThName, "00000000-0000-0000-0000-000421640430"),
                            New XElement(XThName, "00000000-0000-0000-0000-000421638418")),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421627126", column))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627126", column)))),
                        New XElement(XTrName,
                            New XElement(XTdName, "00000000-0000-0000-0000-000421627084"),
                            New XElement(XTdName,
                                DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627103", column)),
                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", column)),
                                                              documenter.QueriesProxy,
                                                              3))),
                        New XElement(XTrName,
                            New XElement(XTdName, "00000000-0000-0000-0000-000421627182"),
                            New XElement(XTdName,
                                DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)),
                                                                                    "00000000-0000-0000-0000-000421627139",
                                                                                    objectName,
                                                                                    documenter.QueriesProxy,
                                                                                    DocumenterHtml.HasErrors,
                                                                                    "00000000-0000-0000-0000-000421630128",
                                                                                    "00000000-0000-0000-0000-000421626598",
                                                                                    3))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("TR_NAME", column))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421627206", column))),
                            New XElement(XTdName, ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)))),
                        New XElement(XTrName,
                            New XElement(XTdName, "00000000-0000-0000-0000-000421629941"),
                            New XElement(XTdName,
                                CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627222", column)),
                                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630894", column)),
                                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630910", column)),
                                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630858", column))))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629270", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629270", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629354", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629354", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629376", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629376", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629326", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629326", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629410", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629410", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629430", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629430", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421629394", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421629394", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421628463", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628463", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421628423", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628423", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421628088", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628088", column)), 4))),
                        New XElement(XTrName,
                            New XElement(XTdName, ResultSetColumn.GetHeader(ProcessColumn("00000000-0000-0000-0000-000421628040", column))),
                            New XElement(XTdName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421628040", column)), 4)))),
                    New XElement(XDivName,
                        New XAttribute(XDivClassName, "00000000-0000-0000-0000-000421639736"),
                        "00000000-0000-0000-0000-000421639682"),
                    New XElement(XAName,
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421627309"),
                        "Databases"),
                    New XElement(XBrName),
                    New XElement(XAName,
                        New XAttribute(XHrefName, "00000000-0000-0000-0000-000421627270" & defaultId & "/index.html"),
                        "00000000-0000-0000-0000-000421627291",
                        defaultName)))

            ' The write path and the href below share the TR_NAME segment, the middle literal and
            ' the column value segment. They must change together.
            DocumenterHelper.PathConcat(documenter.DbName, _
                                        root, _
                                        documenter.StoreDirectory.FullName, _
                                        "00000000-0000-0000-0000-000421627371" & _
                                        ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)) & _
                                        "00000000-0000-0000-0000-000421627354" & _
                                        ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)) & _
                                        "/index.html", False)
            ' This href is placed in the bound-columns table of the 2005 detail page.
            resultPath = "00000000-0000-0000-0000-000421626402" & _
                         ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)) & _
                         "00000000-0000-0000-0000-000421627354" & _
                         ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)) & _
                         "/index.html"

        Catch ex As Exception
            ' The shared flag is set even though a replacement page is written.
            DocumenterHtml.HasErrors = True
            ' Unlike the 2000 page, the message literal here differs from the one passed to
            ' LinkByObjectIdAndTypeWithoutSchema in the page above.
            ErrorLogger.Log(New SqlDocException("f9fe9343-b37a-4969-abbf-1d129d81df31", _
                                         "00000000-0000-0000-0000-000421627147", _
                                         ex))
            ' An error page is written at the same path so the detail page link still resolves. If
            ' that also fails, the main error page link is returned.
            Try
                'Just return the main error page along with the child object dir pathing.
                DocumenterHelper.PathConcat(documenter.DbName, _
                                            DocumenterHelper.ReturnErrorPage("00000000-0000-0000-0000-000421626376"), _
                                            documenter.StoreDirectory.FullName, _
                                            "00000000-0000-0000-0000-000421627371" & _
                                            ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)) & _
                                            "00000000-0000-0000-0000-000421627354" & _
                                            ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)) & _
                                            "/index.html", False)
                ' Same href form as the success path, so the detail table's link stays valid
                ' whichever page was written.
                resultPath = "00000000-0000-0000-0000-000421626402" & _
                             ResultSetColumn.GetValue(ProcessColumn("TR_NAME", column)) & _
                             "00000000-0000-0000-0000-000421627354" & _
                             ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627206", column)) & _
                             "/index.html"
            Catch nestedex As Exception
                'Return the main error page
                resultPath = DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try

        ' BuildBoundColumnsTable2005 places this value in the href of the column's link cell.
        Return resultPath

    End Function

    ''' <summary>
    ''' The 2005 copy of BuildBoundColumnsTable2000. Each row writes its column's page through
    ''' ProcessBoundColumnPage2005.
    ''' </summary>
    Private Function BuildBoundColumnsTable2005( _
                                 ByRef columns As List(Of KeyValuePair(Of Integer, ResultSet)), _
                                 ByRef defaultName As String, _
                                 ByRef defaultId As String _
                                 ) As XElement

        ' Starts with the header row only. The loop appends one row per bound column.
        Dim table As XElement
        ' Replaced on every pass and appended to the table straight away.
        Dim row As XElement
        ' The text for the link cell, derived again for each column row.
        Dim objectName As String

        ' The caller passes a ToList result, so an empty list, not Nothing, is the case that leads
        ' to the span.
        If Not columns Is Nothing And columns.Count > 0 Then
            'Build the column headers
            table = New XElement(XmlXNames.Table,
                                 New XElement(XmlXNames.Tr,
                                              New XElement(XmlXNames.Th),
                                              New XElement(XmlXNames.Th, "00000000-0000-0000-0000-000421627182"),
                                              New XElement(XmlXNames.Th, "00000000-0000-0000-0000-000421628021"),
                                              New XElement(XmlXNames.Th, "00000000-0000-0000-0000-000421629941")))

            ' Each pass writes one column page through the href lookup. ProcessBoundColumnPage2005
            ' catches its own failures, so one bad column does not stop the rest of the table.
            For Each kvp As KeyValuePair(Of Integer, ResultSet) In columns

                ' Reset each pass, although both branches below assign it.
                objectName = String.Empty

                ' Both lookups always run, because And does not short-circuit.
                If (Not ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", kvp)) = String.Empty) And _
                    (Not ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421626398", kvp)) = String.Empty) Then
                    ' The first value, the separator literal, then the second value. It is used
                    ' only when both are non-empty, and otherwise just the second value.
                    objectName = ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", kvp)) + _
                                 "00000000-0000-0000-0000-000421626483" + _
                                 ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421626398", kvp))
                Else
                    ' Also taken when only the second value is empty, which leaves objectName
                    ' empty. Because VB string equality treats Nothing as String.Empty, a Nothing
                    ' from GetValue also counts as empty in the test above.
                    objectName = ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421626398", kvp))
                End If

                ' Building the row writes the column page as a side effect. The page gets the bare
                ' second value as objectName, while the cell shows the qualified name.
                row = New XElement(XmlXNames.Tr,
                    New XElement(XmlXNames.Td, XmlSharedElements.ColumnImageLevel3),
                    New XElement(XmlXNames.Td,
                        DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn("TR_NAME", kvp)),
                                                                            "00000000-0000-0000-0000-000421627139",
                                                                            objectName,
                                                                            documenter.QueriesProxy,
                                                                            DocumenterHtml.HasErrors,
                                                                            "00000000-0000-0000-0000-000421630128",
                                                                            "00000000-0000-0000-0000-000421626491",
                                                                            2)),
                    New XElement(XmlXNames.Td,
                        New XElement(XmlXNames.A,
                            New XAttribute("00000000-0000-0000-0000-000421642057",
                                           ProcessBoundColumnPage2005(kvp,
                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421626398", kvp)),
                                                                      ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630789", kvp)),
                                                                      defaultName,
                                                                      defaultId)),
                            ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627126", kvp)))),
                    New XElement(XmlXNames.Td,
                        CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421627222", kvp)),
                                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630894", kvp)),
                                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630910", kvp)),
                                                                              ResultSetColumn.GetValue(ProcessColumn("00000000-0000-0000-0000-000421630858", kvp)))))

                ' Rows keep the order of the filtered column list the caller built with ToList.
                table.Add(row)
            Next

            ' Returned with one row per bound column. The span below is used only when the list is
            ' empty.
            Return table
        End If

        ' Returned when the default has no bound columns.
        Return New XElement(XmlXNames.Span, "00000000-0000-0000-0000-000421626558")

    End Function


End Class
