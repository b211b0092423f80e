' Generates the HTML pages that document views: one list page of the selected views, one detail
' page per listed view, and sub-pages for the related rows shown on each detail page. General
' chooses Sql2000 or Sql2005 from the server version. Each list builder calls a detail builder for
' every row before emitting that row, and each detail builder calls a row-list builder that in
' turn calls a sub-page builder per row, so every page is handed to DocumenterHelper.PathConcat
' while its parent is still being built. Column reads go through ProcessColumn and query lookups
' through ProcessQuery. On failure both log, set the shared DocumenterHtml.HasErrors flag and
' return Nothing rather than throwing.
Imports System.Text.RegularExpressions
Imports SqlDocQueries
Imports SqlDocQueries.Query.Queries
Imports ErrorLibrary
Imports TestSwiches

''' <summary>
''' Builds the view pages for the owning document. The output folder, database name, server
''' version and query access all come from RulesDocumenter.
''' </summary>
Public Class Rules
    ''' <summary>
    ''' Owner that supplies DbName, ServerVersion, FormattedServerVersion, QueriesProxy and
    ''' StoreDirectory to every method. It starts as Nothing and only the constructor sets it, so no
    ''' method works on an instance that bypassed New.
    ''' </summary>
    Private RulesDocumenter As DocumenterHtml = Nothing

    ''' <summary>
    ''' Stores the caller's instance. ByRef only lets the constructor rebind the caller's variable,
    ''' and it never does.
    ''' </summary>
    Public Sub New(ByRef doc As DocumenterHtml)
        RulesDocumenter = doc
    End Sub

    ''' <summary>
    ''' Looks up one named column in a single result row. It never throws: a missing row value, a
    ''' missing column or a failed cast is logged with the column, query name, database and server
    ''' version, and Nothing is returned. Nearly every cell on every page is read through here, so
    ''' one absent column can add many log entries.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        Dim rv As String = String.Empty
        Try
            ' QueryName is read before the Nothing check below. A row whose Value is Nothing
            ' therefore throws here and goes to the catch, and the log message then carries an
            ' empty query name because rv is still String.Empty.
            rv = rs.Value.QueryName
            Dim t As Object = Nothing
            If rs.Value IsNot Nothing Then
                t = rs.Value.GetColumnByName(column)
            End If
            ' A missing column is logged but execution continues to the Return, so the caller gets
            ' Nothing. The page is still built, with whatever GetValue or GetHeader make of a
            ' Nothing column.
            If t Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(
                    n.nk(-421602674),
                    String.Format(n.nk(-421639974), column, rv, RulesDocumenter.DbName, RulesDocumenter.ServerVersion),
                    Nothing))
            End If
            ' CType of Nothing is Nothing. If GetColumnByName returned an object of another type,
            ' the cast throws InvalidCastException, which the catch logs before returning Nothing.
            Return CType(t, ResultSetColumn)
        Catch e As Exception
            ' The flag is Shared on DocumenterHtml, so it records that some error happened
            ' anywhere in the run, not in this instance alone.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421602674),
                String.Format(n.nk(-421640058), column, rv, RulesDocumenter.DbName, RulesDocumenter.ServerVersion), e))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the result rows of a named query for one database, keyed by integer. A simple query
    ''' stores that dictionary directly per database. A complex query stores a string-keyed
    ''' dictionary of such dictionaries per database, and key picks one. On any failure Nothing
    ''' comes back after logging.
    ''' </summary>
    Public Function ProcessQuery(
        ByRef query As String,
        ByRef queries As QueryList,
        qt As QueryType,
        ByRef DbName As String,
        ByRef key As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim rs As Dictionary(Of Integer, ResultSet) = Nothing
            ' The two checks are independent Ifs, so a QueryType that matches neither leaves rs as
            ' Nothing and falls into the logging branch below.
            If qt = QueryType.SimpleQuery Then
                rs = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery)().Results(DbName)
            End If
            If qt = QueryType.ComplexQuery Then
                ' The indexer on the cast Dictionary throws KeyNotFoundException for an absent key
                ' and ArgumentNullException for a Nothing key. Both are caught, so a complex query
                ' missing this key yields Nothing for the caller.
                rs = CType(queries.QueryDictionary(query).QueryAs(Of ComplexResultQuery)().Results(DbName), Dictionary(Of String, Dictionary(Of Integer, ResultSet)))(key)
            End If
            ' A lookup that succeeded but held Nothing is logged with a fixed message and still
            ' returned as Nothing.
            If rs Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(n.nk(-421628294), n.nk(-421640139), Nothing))
            End If
            Return rs
        Catch e As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421628294),
                String.Format(n.nk(-421637930), query, RulesDocumenter.ServerVersion), e))
        End Try
        ' Reached only after the catch has logged; callers must treat Nothing as "no rows".
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column's display header through the query's QueryDetails rather than through a
    ''' result row. Any Nothing along the chain, or a lookup failure, throws into the catch, which
    ''' logs and returns Nothing. An XElement given Nothing as content stays empty, so a header cell
    ''' goes blank instead of failing the whole page.
    ''' </summary>
    Private Function GetHeaderUsingQueryAndColumnName(ByRef q As String, ByRef column As String, ByRef queries As QueryList) As String
        Try
            Dim th As String = queries.QueryDictionary(q).QueryDetails.ResultSet.GetColumnByName(column).Header
            Return th
        Catch e As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421602655),
                String.Format(n.nk(-421639241), q, column, RulesDocumenter.DbName, RulesDocumenter.ServerVersion), e))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the two catalog versions tested here produce output; 2008 and later take the 2005 one.
    ''' For any other version nothing is written and Nothing is returned.
    ''' </summary>
    Public Function General() As String
        ' Enum members compare by their underlying values, so any version whose member value is at
        ' or above sql2005 takes this branch, and the sql2000 test below is only reached for lower
        ' values.
        If RulesDocumenter.FormattedServerVersion >= SqlTools.SqlServerVersion.sql2005 Then
            Return Sql2005()
        End If
        If RulesDocumenter.FormattedServerVersion = SqlTools.SqlServerVersion.sql2000 Then
            Return Sql2000()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the markup table for the rows filtered from the second per-view query. Each row gets
    ''' an object link and a schema link. The objectName and objectId parameters are not read in the
    ''' body.
    ''' </summary>
    Private Function GetViewsHelp(ByRef rs As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef objectName As String, ByRef objectId As String) As XElement
        ' Nothing and an empty list both give the same fixed fragment, parsed afresh on each call,
        ' so the detail page always has an element in this slot.
        If rs Is Nothing OrElse rs.Count = 0 Then
            Return XElement.Parse(n.nk(-421602696))
        End If
        ' The table is built as one string and parsed once at the end. Every piece spliced in,
        ' including the ToString of each link, must keep the whole string well-formed XML or
        ' XElement.Parse throws. There is no catch here, so the exception reaches the detail
        ' builder's catch.
        Dim rv As String = String.Empty
        ' Opens the table and its header row. The header pieces here must match the two data cells
        ' added per row below.
        rv &= n.nk(-421637021)
        rv &= n.nk(-421637103)
        rv &= n.nk(-421602811)
        rv &= n.nk(-421602776)
        rv &= n.nk(-421637072)
        ' One table row per entry, in the list's order. Each row is a row-open piece, two cells
        ' wrapped in the same cell-open and cell-close pieces, and a row-close piece.
        For Each r As KeyValuePair(Of Integer, ResultSet) In rs
            rv &= n.nk(-421637103)
            ' The object-id column and a type column give a link built without the schema.
            ' HasErrors and the fixed context strings are passed along for that helper's own error
            ' reporting, and the trailing 2 matches the other link calls made for the per-view
            ' detail page.
            rv &= n.nk(-421637084) &
                DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630007), r)),
                    n.nk(-421630069),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), r)),
                    RulesDocumenter.QueriesProxy,
                    DocumenterHtml.HasErrors,
                    n.nk(-421601834),
                    n.nk(-421601796),
                    2).ToString() &
                n.nk(-421636135)
            ' Schema link from two columns of the same row, with the same trailing 2 as the other
            ' links on the detail page.
            rv &= n.nk(-421637084) &
                DocumenterHelper.LinkBySchema(
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), r)),
                    RulesDocumenter.QueriesProxy,
                    2).ToString() &
                n.nk(-421636135)
            rv &= n.nk(-421637072)
        Next
        ' Closes the table; without it the parse fails on an unclosed element.
        rv &= n.nk(-421636147)
        Return XElement.Parse(rv)
    End Function

    ''' <summary>
    ''' Builds the views list page for the older catalog. It fetches the views query set, keeps rows
    ''' whose object id was selected, and writes one page listing them; for each one it first
    ''' produces its detail page through GetSpHelpGrid. If none match it writes a page with a fixed
    ''' message instead, and on failure an error page under the same name.
    ''' </summary>
    Private Function Sql2000() As String
        Try
            Dim queries As QueryList = RulesDocumenter.QueriesProxy.GetQueries(
                ObjectSelectorComponent.DocumentedTypes.Views_Only)
            ' With no query set, no page is produced and Nothing passes straight back through
            ' General.
            If queries Is Nothing Then
                Return Nothing
            End If
            ' Ids of the view objects the user selected, compared as strings in the join below.
            Dim ViewIds As List(Of String) = RulesDocumenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421626358))
            Dim TempViews As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421650672), queries, QueryType.SimpleQuery, RulesDocumenter.DbName, Nothing)
            ' An inner join, so only rows whose object-id value equals a selected id survive. A
            ' row is emitted once per matching id, so an id listed twice gives two rows. The query
            ' is lazy and runs each time Rs is enumerated. If TempViews or ViewIds is Nothing, the
            ' first enumeration throws ArgumentNullException and the catch writes the error page.
            Dim Rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From r In TempViews
                Join v In ViewIds On ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), r)) Equals v
                Select r
            ' Count() runs the join once, and Rs.Select below runs it again, so ProcessColumn is
            ' called twice per row and a missing id column is logged twice.
            If Rs.Count() > 0 Then
                ' The page's head carries two link-type elements and a title, and the body holds a
                ' heading and one table. The six header cells (blank, name, schema, a fixed label
                ' and two more column headers) line up with the six cells each data row adds
                ' below; change them together.
                Dim vw As New XElement(n.nk(-421642040),
                    New XElement(n.nk(-421641987),
                        New XElement(n.nk(-421641994),
                            New XAttribute(n.nk(-421642005), n.nk(-421641261)),
                            New XAttribute(n.nk(-421642086), n.nk(-421641223))),
                        New XElement(n.nk(-421642104),
                            New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                            New XAttribute(n.nk(-421642057), n.nk(-421641315)),
                            New XAttribute(n.nk(-421642072), n.nk(-421641340))),
                        New XElement(n.nk(-421642147), n.nk(-421657731))),
                    New XElement(n.nk(-421642159),
                        New XElement(n.nk(-421642166), n.nk(-421601916)),
                        New XElement(n.nk(-421642115),
                            New XAttribute(n.nk(-421642127), n.nk(-421650672)),
                            New XElement(n.nk(-421642136),
                                New XElement(n.nk(-421642141), String.Empty),
                                New XElement(n.nk(-421642141), GetHeaderUsingQueryAndColumnName(n.nk(-421650672), n.nk(-421641816), queries)),
                                New XElement(n.nk(-421642141), GetHeaderUsingQueryAndColumnName(n.nk(-421650672), n.nk(-421630789), queries)),
                                New XElement(n.nk(-421642141), n.nk(-421601872)),
                                New XElement(n.nk(-421642141), GetHeaderUsingQueryAndColumnName(n.nk(-421650672), n.nk(-421640407), queries)),
                                New XElement(n.nk(-421642141), GetHeaderUsingQueryAndColumnName(n.nk(-421650672), n.nk(-421641975), queries))),
                            Rs.Select(Function(a)
                                          ' Runs before the row element exists, so each view's
                                          ' detail page is produced while this list is still being
                                          ' built. The string it returns becomes the link on the
                                          ' name cell, and a Nothing return leaves that cell
                                          ' without the attribute.
                                          Dim detail As String = GetSpHelpGrid(a, queries)
                                          ' XElement enumerates Rs.Select at construction, so this
                                          ' lambda runs inside the Try. An exception here, such as
                                          ' ToString on a Nothing definition value, replaces the
                                          ' whole list page with the error page.
                                          Return New XElement(n.nk(-421642136),
                                              New XElement(n.nk(-421642214),
                                                  New XElement(n.nk(-421642227),
                                                      New XAttribute(n.nk(-421642233), n.nk(-421602522)),
                                                      New XAttribute(n.nk(-421642183), n.nk(-421602624)))),
                                              New XElement(n.nk(-421642214),
                                                  New XElement(n.nk(-421642189),
                                                      If(detail Is Nothing, Nothing, New XAttribute(n.nk(-421642057), detail)),
                                                      ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), a)))),
                                              New XElement(n.nk(-421642214),
                                                  DocumenterHelper.LinkBySchema(
                                                      ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), a)),
                                                      ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), a)),
                                                      RulesDocumenter.QueriesProxy,
                                                      1)),
                                              New XElement(n.nk(-421642214),
                                                  Regex.Replace(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628273), a)).ToString(), n.nk(-421602576), String.Empty, RegexOptions.IgnoreCase)),
                                              New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421640407), a))),
                                              New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641975), a))))
                                      End Function))))
                ' Whatever PathConcat returns for the list page name becomes the method's result
                ' and General's.
                Return DocumenterHelper.PathConcat(RulesDocumenter.DbName, vw, RulesDocumenter.StoreDirectory.FullName, n.nk(-421601885), False)
            End If
            ' Reached when no fetched view matched a selected id. Same head and heading as the
            ' list page, with a fixed message in place of the table, written under the same page
            ' name.
            Dim emptyPage As New XElement(n.nk(-421642040),
                New XElement(n.nk(-421641987),
                    New XElement(n.nk(-421641994),
                        New XAttribute(n.nk(-421642005), n.nk(-421641261)),
                        New XAttribute(n.nk(-421642086), n.nk(-421641223))),
                    New XElement(n.nk(-421642104),
                        New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                        New XAttribute(n.nk(-421642057), n.nk(-421641315)),
                        New XAttribute(n.nk(-421642072), n.nk(-421641340))),
                    New XElement(n.nk(-421642147), n.nk(-421657731))),
                New XElement(n.nk(-421642159),
                    New XElement(n.nk(-421642166), n.nk(-421601916)),
                    n.nk(-421601974)))
            Return DocumenterHelper.PathConcat(RulesDocumenter.DbName, emptyPage, RulesDocumenter.StoreDirectory.FullName, n.nk(-421601885), False)
        Catch e As Exception
            ' Any exception not handled deeper lands here. It is logged as a SqlDocException, and
            ' an error page is written under the list page's name, so all three paths produce that
            ' name. If PathConcat itself throws here, the exception leaves the method.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421601834), n.nk(-421601989), e))
            Return DocumenterHelper.PathConcat(
                RulesDocumenter.DbName,
                DocumenterHelper.ReturnErrorPage(n.nk(-421657731)),
                RulesDocumenter.StoreDirectory.FullName,
                n.nk(-421601885),
                False)
        End Try
    End Function

    ''' <summary>
    ''' Builds and stores the detail page for one view row on the older catalog and returns the
    ''' relative link to it. It filters two more query results down to this view, optionally fetches
    ''' its dependency trees, and assembles a page with a property table, extended property, two row
    ''' lists, the trees and the raw definition.
    ''' </summary>
    Private Function GetSpHelpGrid(ByRef rs As KeyValuePair(Of Integer, ResultSet), ByRef q As QueryList) As String
        Try
            ' Kept as a column object and compared with ResultSetColumn.Equals below, unlike the
            ' Join in Sql2000, which compares GetValue results.
            Dim objectIdColumn As ResultSetColumn = ProcessColumn(n.nk(-421634344), rs)
            ' Both result sets are fetched again for every view row. A Nothing result throws at
            ' the Where calls below, and the catch then stores an error page for this view.
            Dim tempViews As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421653587), q, QueryType.SimpleQuery, RulesDocumenter.DbName, Nothing)
            Dim tempColumns As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421602101), q, QueryType.SimpleQuery, RulesDocumenter.DbName, Nothing)
            ' Rows of the columns query whose keyed column compares equal to this view's id
            ' column. Select(Function(ss) ss) is an identity projection, and ToList evaluates the
            ' filter now, so ProcessColumn runs once per row of that query for each view.
            ' TempViews3 goes to GetViewsHelp and TempViews2 to GetViews.
            Dim TempViews3 As List(Of KeyValuePair(Of Integer, ResultSet)) = tempColumns.Where(Function(ss) ResultSetColumn.Equals(ProcessColumn(n.nk(-421653626), ss), objectIdColumn)).Select(Function(ss) ss).ToList()
            Dim TempViews2 As List(Of KeyValuePair(Of Integer, ResultSet)) = tempViews.Where(Function(ss) ResultSetColumn.Equals(ProcessColumn(n.nk(-421653626), ss), objectIdColumn)).Select(Function(sss) sss).ToList()
            Dim param(0) As String
            ' VB's & turns a Nothing value into an empty string. A view value V and schema value W
            ' give V, then the fixed separator, then W; with a missing schema column the key is V
            ' plus the separator alone.
            param(0) = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)) &
                n.nk(-421635106) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), rs))
            ' String.Concat over this one-element array returns that element unchanged. The result
            ' is the key that picks this view's entry in the complex dependency queries.
            Dim defaultGet As String = String.Concat(param)
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs))
            Dim XDependsOn As Dictionary(Of Integer, ResultSet) = Nothing
            Dim XDependents As Dictionary(Of Integer, ResultSet) = Nothing
            ' With the switch off both stay Nothing and BuildATree receives Nothing for each tree.
            If ExecutorSwitches.DocumentDependencies Then
                XDependsOn = ProcessQuery(n.nk(-421602072), q, QueryType.ComplexQuery, RulesDocumenter.DbName, defaultGet)
                XDependents = ProcessQuery(n.nk(-421602167), q, QueryType.ComplexQuery, RulesDocumenter.DbName, defaultGet)
            End If
            ' The head has two link elements, then four elements whose content is String.Empty or
            ' text. An XElement whose content is an empty string serializes with separate open and
            ' close tags rather than self-closing. The body order is heading, property table,
            ' extended property, GetViews list, GetViewsHelp list, the two dependency trees, the
            ' definition table and two trailing elements.
            Dim Xr As New XElement(n.nk(-421642040),
                New XElement(n.nk(-421641987),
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
                        n.nk(-421641132)),
                    New XElement(n.nk(-421642147), n.nk(-421636230))),
                New XElement(n.nk(-421642159),
                    New XElement(n.nk(-421642166),
                        New XElement(n.nk(-421642227),
                            New XAttribute(n.nk(-421642233), n.nk(-421602137)),
                            New XAttribute(n.nk(-421642183), n.nk(-421602624))),
                        n.nk(-421602238),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs))),
                    New XElement(n.nk(-421641540), n.nk(-421640334)),
                    New XElement(n.nk(-421642115),
                        New XAttribute(n.nk(-421642127), n.nk(-421650672)),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642141), n.nk(-421640419)),
                            New XElement(n.nk(-421642141), n.nk(-421638418))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421634344), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630789), rs))),
                            New XElement(n.nk(-421642214),
                                DocumenterHelper.LinkBySchema(
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), rs)),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), rs)),
                                    RulesDocumenter.QueriesProxy,
                                    2))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641867), rs))),
                            New XElement(n.nk(-421642214),
                                DocumenterHelper.LinkByOwner(
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), rs)),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641906), rs)),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641867), rs)),
                                    RulesDocumenter.QueriesProxy,
                                    2))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), n.nk(-421601872)),
                            New XElement(n.nk(-421642214), Regex.Replace(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628273), rs)).ToString(), n.nk(-421602576), String.Empty, RegexOptions.IgnoreCase))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421632402), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421632402), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633306), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633306), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421627876), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627876), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421639643), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639643), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633239), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633239), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421640407), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421640407), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641975), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641975), rs))))),
                    New XElement(n.nk(-421641540), n.nk(-421640485)),
                    DocumenterHelper.ReturnExtendedProperty(
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638739), rs)),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), rs))),
                    New XElement(n.nk(-421641540), n.nk(-421627902)),
                    GetViews(TempViews2,
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs))),
                    New XElement(n.nk(-421641540), n.nk(-421602192)),
                    GetViewsHelp(TempViews3,
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs))),
                    New XElement(n.nk(-421641540),
                        n.nk(-421640624),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)),
                        n.nk(-421640591)),
                    DocumenterHelper.BuildATree(XDependsOn, objectId, q, RulesDocumenter, n.nk(-421640599)),
                    New XElement(n.nk(-421641540),
                        n.nk(-421640677),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)),
                        n.nk(-421640702)),
                    DocumenterHelper.BuildATree(XDependents, objectId, q, RulesDocumenter, n.nk(-421640654)),
                    New XElement(n.nk(-421641540), n.nk(-421654223)),
                    New XElement(n.nk(-421642115),
                        New XAttribute(n.nk(-421642127), n.nk(-421627402)),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642141), n.nk(-421654229))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628273), rs))))),
                    New XElement(n.nk(-421641545),
                        New XAttribute(n.nk(-421641554), n.nk(-421639736)),
                        n.nk(-421639682)),
                    New XElement(n.nk(-421642189),
                        New XAttribute(n.nk(-421642057), n.nk(-421639697)),
                        n.nk(-421601916))))

            ' The PathConcat result is discarded. The page is stored under a fixed prefix, the id
            ' text and a fixed suffix, while the return below uses a different prefix before the
            ' same id and suffix. Any change to the file-name pieces needs the matching change in
            ' the returned link that the list page embeds.
            DocumenterHelper.PathConcat(
                RulesDocumenter.DbName,
                Xr,
                RulesDocumenter.StoreDirectory.FullName,
                n.nk(-421602274) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)).ToString() &
                n.nk(-421639756),
                False)
            ' ToString on a Nothing id value throws, which sends control to the catch even though
            ' the page was already passed to PathConcat.
            Return n.nk(-421639768) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)).ToString() &
                n.nk(-421639756)
        Catch e As Exception
            ' Logged once per failing view; the list page still gets a row for it using whatever
            ' the fallback returns.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException(
                n.nk(-421601834),
                n.nk(-421602302), e))
            ' The fallback stores an error page under the same name and returns the same link, so
            ' the list page's link still resolves. Reading the id can fail again, for example when
            ' it is Nothing, hence the inner Try.
            Try
                DocumenterHelper.PathConcat(
                    RulesDocumenter.DbName,
                    DocumenterHelper.ReturnErrorPage(n.nk(-421601326)),
                    RulesDocumenter.StoreDirectory.FullName,
                    n.nk(-421602274) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)).ToString() &
                    n.nk(-421639756),
                    False)
                Return n.nk(-421639768) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)).ToString() &
                    n.nk(-421639756)
            Catch ex As Exception
                ' Last resort when even the id cannot be read. Whatever ReturnMainErrorPage(2)
                ' returns becomes the detail attribute; the sub-page builders pass 3 here instead.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds and stores one sub-page for a row listed by GetViews and returns its relative link.
    ''' The page has a property table with nine flag rows rendered through ReturnTrueFalseImage with
    ''' 4, and a trailing element that leads back to the parent view using objectId and objectName
    ''' passed down from GetSpHelpGrid.
    ''' </summary>
    Private Function GetSpHelpViewable(ByRef rs As KeyValuePair(Of Integer, ResultSet), ByRef objectId As String, ByRef objectName As String) As String
        Try
            ' Unlike the detail pages, this head has only the link elements and a title, with no
            ' empty-content elements. The final element's attribute is a fixed prefix, the parent
            ' view's id and the page suffix, and its text is a fixed label followed by the
            ' parent's name.
            Dim rv As New XElement(n.nk(-421642040),
                New XElement(n.nk(-421641987),
                    New XElement(n.nk(-421641994),
                        New XAttribute(n.nk(-421642005), n.nk(-421641261)),
                        New XAttribute(n.nk(-421642086), n.nk(-421641223))),
                    New XElement(n.nk(-421642104),
                        New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                        New XAttribute(n.nk(-421642057), n.nk(-421626989)),
                        New XAttribute(n.nk(-421642072), n.nk(-421641340))),
                    New XElement(n.nk(-421642147), n.nk(-421626960))),
                New XElement(n.nk(-421642159),
                    New XElement(n.nk(-421642166),
                        New XElement(n.nk(-421642227),
                            New XAttribute(n.nk(-421642233), n.nk(-421627043)),
                            New XAttribute(n.nk(-421642183), n.nk(-421627017))),
                        n.nk(-421627039),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), rs))),
                    New XElement(n.nk(-421641540), n.nk(-421640334)),
                    New XElement(n.nk(-421642115),
                        New XAttribute(n.nk(-421642127), n.nk(-421627651)),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642141), n.nk(-421640430)),
                            New XElement(n.nk(-421642141), n.nk(-421638418))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421627126), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), n.nk(-421627084)),
                            New XElement(n.nk(-421642214),
                                DocumenterHelper.LinkBySchema(
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627103), rs)),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), rs)),
                                    RulesDocumenter.QueriesProxy,
                                    3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), n.nk(-421627182)),
                            New XElement(n.nk(-421642214),
                                DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)),
                                    n.nk(-421627139),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421626398), rs)),
                                    RulesDocumenter.QueriesProxy,
                                    DocumenterHtml.HasErrors,
                                    n.nk(-421601834),
                                    n.nk(-421601282),
                                    3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421634344), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421627206), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629270), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629270), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629354), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629354), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629376), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629376), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629326), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629326), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629410), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629410), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629430), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629430), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629394), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629394), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421628463), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628463), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421628423), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628423), rs)), 4)))),
                    New XElement(n.nk(-421641545),
                        New XAttribute(n.nk(-421641554), n.nk(-421639736)),
                        n.nk(-421639682)),
                    New XElement(n.nk(-421642189),
                        New XAttribute(n.nk(-421642057), n.nk(-421627309)),
                        n.nk(-421657731)),
                    New XElement(n.nk(-421626984)),
                    New XElement(n.nk(-421642189),
                        New XAttribute(n.nk(-421642057), n.nk(-421627270) & objectId & n.nk(-421639756)),
                        n.nk(-421601398),
                        objectName)))

            ' The file name is a prefix, the row's id value, a separator, a second column's value
            ' and the suffix. For id 17 and second value 3 it reads prefix, 17, separator, 3,
            ' suffix. & treats a Nothing value as empty, so rows missing both values would get the
            ' same name.
            DocumenterHelper.PathConcat(
                RulesDocumenter.DbName,
                rv,
                RulesDocumenter.StoreDirectory.FullName,
                n.nk(-421601351) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)) &
                n.nk(-421627354) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)) &
                n.nk(-421639756),
                False)
            ' The returned link uses its own fixed prefix ahead of the same id, separator, value
            ' and suffix that form the file name.
            Return n.nk(-421601460) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)) &
                n.nk(-421627354) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)) &
                n.nk(-421639756)
        Catch e As Exception
            ' Failures here only affect this sub-page. GetViews still splices in whichever link
            ' the fallback returns.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException(
                n.nk(-421601834),
                n.nk(-421601427), e))
            ' Stores an error page under the same computed name. The link returned afterwards
            ' starts with yet another fixed prefix, so a link text change must cover this branch
            ' as well.
            Try
                DocumenterHelper.PathConcat(
                    RulesDocumenter.DbName,
                    DocumenterHelper.ReturnErrorPage(n.nk(-421601484)),
                    RulesDocumenter.StoreDirectory.FullName,
                    n.nk(-421601351) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)) &
                    n.nk(-421627354) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)) &
                    n.nk(-421639756),
                    False)
                Return n.nk(-421601501) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)) &
                    n.nk(-421627354) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)) &
                    n.nk(-421639756)
            Catch ex As Exception
                ' Reached only when the fallback write or the link assembly throws too; 3 is the
                ' value both sub-page builders pass.
                Return DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the markup table of rows from the first per-view query on the older catalog. Each row
    ''' has a fixed leading cell, a schema link, an object link, a cell linking to a sub-page built
    ''' by GetSpHelpViewable, and a native data-type cell. objectId and objectName are only passed
    ''' through to the sub-pages.
    ''' </summary>
    Private Function GetViews(ByRef rs As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef objectId As String, ByRef objectName As String) As XElement
        ' Nothing or an empty list gives a fixed fragment, not an empty table.
        If rs Is Nothing OrElse rs.Count = 0 Then
            Return XElement.Parse(n.nk(-421601544))
        End If
        ' The header row has five cells, matching the five cells each data row adds: the fixed
        ' cell, schema, object link, sub-page link and data type.
        Dim rv As String = String.Empty
        rv &= n.nk(-421637021)
        rv &= n.nk(-421637103)
        rv &= n.nk(-421601654)
        rv &= n.nk(-421601606)
        rv &= n.nk(-421601707)
        rv &= n.nk(-421601665)
        rv &= n.nk(-421608584)
        rv &= n.nk(-421637072)
        ' Rows appear in the order of the filtered list from GetSpHelpGrid, which follows the
        ' query's dictionary enumeration order.
        For Each r As KeyValuePair(Of Integer, ResultSet) In rs
            rv &= n.nk(-421637103)
            rv &= n.nk(-421601696)
            rv &= n.nk(-421637084) &
                DocumenterHelper.LinkBySchema(
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627103), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), r)),
                    RulesDocumenter.QueriesProxy,
                    2).ToString() &
                n.nk(-421636135)
            ' Same helper and type literal as the sub-page's own object link, but with trailing 2
            ' for this page instead of 3.
            rv &= n.nk(-421637084) &
                DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), r)),
                    n.nk(-421627139),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421626398), r)),
                    RulesDocumenter.QueriesProxy,
                    DocumenterHtml.HasErrors,
                    n.nk(-421601834),
                    n.nk(-421600815),
                    2).ToString() &
                n.nk(-421636135)
            ' The sub-page is built and stored while this string is assembled, so it exists even
            ' if the final parse fails. Its returned link and the row's name value are spliced
            ' between fixed pieces, so characters that are special in XML in either one make
            ' XElement.Parse throw.
            rv &= n.nk(-421600790) & GetSpHelpViewable(r, objectId, objectName) & n.nk(-421600874) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), r)) & n.nk(-421600887)
            ' Four columns of the row are turned into one data-type string, spliced between the
            ' usual cell pieces.
            rv &= n.nk(-421637084) &
                CommonHtmlDocumentationHelper.ConvertToNativeDataType(
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421644571), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630894), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630910), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630858), r))) &
                n.nk(-421636135)
            rv &= n.nk(-421637072)
        Next
        ' Closes the table opened above. Because the caller places this element straight into the
        ' detail page, an exception from Parse aborts that whole detail page.
        rv &= n.nk(-421636147)
        Return XElement.Parse(rv)
    End Function

    ''' <summary>
    ''' The catalog path used for sql2005 and every version above it. It follows Sql2000 step for
    ''' step, with the same query keys, page name and empty and error pages, but builds each detail
    ''' page through GetSpHelpDataType.
    ''' </summary>
    Private Function Sql2005() As String
        Try
            Dim queries As QueryList = RulesDocumenter.QueriesProxy.GetQueries(
                ObjectSelectorComponent.DocumentedTypes.Views_Only)
            If queries Is Nothing Then
                Return Nothing
            End If
            ' Same selected-id source as Sql2000; the join below likewise keeps one row per
            ' matching id.
            Dim ViewIds As List(Of String) = RulesDocumenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421626358))
            Dim Temp As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421650672), queries, QueryType.SimpleQuery, RulesDocumenter.DbName, Nothing)
            ' Lazy like the Sql2000 join. A Nothing Temp throws ArgumentNullException at Count and
            ' ends in the error page.
            Dim Rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From rs1 In Temp
                Join v In ViewIds On ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs1)) Equals v
                Select rs1
            ' Count runs the join and the Select below runs it again, so id lookups happen twice
            ' per row.
            If Rs.Count() > 0 Then
                Dim Vw As New XElement(n.nk(-421642040),
                    New XElement(n.nk(-421641987),
                        New XElement(n.nk(-421641994),
                            New XAttribute(n.nk(-421642005), n.nk(-421641261)),
                            New XAttribute(n.nk(-421642086), n.nk(-421641223))),
                        New XElement(n.nk(-421642104),
                            New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                            New XAttribute(n.nk(-421642057), n.nk(-421641315)),
                            New XAttribute(n.nk(-421642072), n.nk(-421641340))),
                        New XElement(n.nk(-421642147), n.nk(-421657731))),
                    New XElement(n.nk(-421642159),
                        New XElement(n.nk(-421642166), n.nk(-421601916)),
                        New XElement(n.nk(-421642115),
                            New XAttribute(n.nk(-421642127), n.nk(-421650672)),
                            New XElement(n.nk(-421642136),
                                New XElement(n.nk(-421642141), String.Empty),
                                New XElement(n.nk(-421642141), GetHeaderUsingQueryAndColumnName(n.nk(-421650672), n.nk(-421641816), queries)),
                                New XElement(n.nk(-421642141), GetHeaderUsingQueryAndColumnName(n.nk(-421650672), n.nk(-421630789), queries)),
                                New XElement(n.nk(-421642141), n.nk(-421601872)),
                                New XElement(n.nk(-421642141), GetHeaderUsingQueryAndColumnName(n.nk(-421650672), n.nk(-421640407), queries)),
                                New XElement(n.nk(-421642141), GetHeaderUsingQueryAndColumnName(n.nk(-421650672), n.nk(-421641975), queries))),
                            Rs.Select(Function(a)
                                          ' Detail page for each view, produced before its list
                                          ' row is built. Its returned link goes on the name cell
                                          ' unless it is Nothing.
                                          Dim detail As String = GetSpHelpDataType(a, queries)
                                          Return New XElement(n.nk(-421642136),
                                              New XElement(n.nk(-421642214),
                                                  New XElement(n.nk(-421642227),
                                                      New XAttribute(n.nk(-421642233), n.nk(-421602522)),
                                                      New XAttribute(n.nk(-421642183), n.nk(-421602624)))),
                                              New XElement(n.nk(-421642214),
                                                  New XElement(n.nk(-421642189),
                                                      If(detail Is Nothing, Nothing, New XAttribute(n.nk(-421642057), detail)),
                                                      ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), a)))),
                                              New XElement(n.nk(-421642214),
                                                  DocumenterHelper.LinkBySchema(
                                                      ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), a)),
                                                      ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), a)),
                                                      RulesDocumenter.QueriesProxy,
                                                      1)),
                                              New XElement(n.nk(-421642214),
                                                  Regex.Replace(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628273), a)).ToString(), n.nk(-421602576), String.Empty, RegexOptions.IgnoreCase)),
                                              New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421640407), a))),
                                              New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641975), a))))
                                      End Function))))
                ' Same page name as the Sql2000 path, so whichever branch General takes replaces
                ' the same list page.
                Return DocumenterHelper.PathConcat(RulesDocumenter.DbName, Vw, RulesDocumenter.StoreDirectory.FullName, n.nk(-421601885), False)
            End If
            ' Written when no fetched view matched a selected id; same structure and name as in
            ' Sql2000.
            Dim emptyPage As New XElement(n.nk(-421642040),
                New XElement(n.nk(-421641987),
                    New XElement(n.nk(-421641994),
                        New XAttribute(n.nk(-421642005), n.nk(-421641261)),
                        New XAttribute(n.nk(-421642086), n.nk(-421641223))),
                    New XElement(n.nk(-421642104),
                        New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                        New XAttribute(n.nk(-421642057), n.nk(-421641315)),
                        New XAttribute(n.nk(-421642072), n.nk(-421641340))),
                    New XElement(n.nk(-421642147), n.nk(-421657731))),
                New XElement(n.nk(-421642159),
                    New XElement(n.nk(-421642166), n.nk(-421601916)),
                    n.nk(-421601974)))
            Return DocumenterHelper.PathConcat(RulesDocumenter.DbName, emptyPage, RulesDocumenter.StoreDirectory.FullName, n.nk(-421601885), False)
        Catch e As Exception
            ' Same logging and error-page fallback as Sql2000, including the same fixed messages.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421601834), n.nk(-421601989), e))
            Return DocumenterHelper.PathConcat(
                RulesDocumenter.DbName,
                DocumenterHelper.ReturnErrorPage(n.nk(-421657731)),
                RulesDocumenter.StoreDirectory.FullName,
                n.nk(-421601885),
                False)
        End Try
    End Function

    ''' <summary>
    ''' Detail-page builder for the newer catalog. It is identical to GetSpHelpGrid in filtering,
    ''' keys, page layout, file name and fallbacks except that the first row list comes from
    ''' GetViewsIndex, whose sub-pages carry two extra flag rows.
    ''' </summary>
    Private Function GetSpHelpDataType(ByRef rs As KeyValuePair(Of Integer, ResultSet), ByRef q As QueryList) As String
        Try
            ' Compared as a column object through ResultSetColumn.Equals in both filters below.
            Dim objectIdColumn As ResultSetColumn = ProcessColumn(n.nk(-421634344), rs)
            ' Fetched again for every view. A Nothing result makes the Where below throw, which
            ' the catch turns into an error page for this view.
            Dim tempViews As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421653587), q, QueryType.SimpleQuery, RulesDocumenter.DbName, Nothing)
            Dim tempColumns As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421602101), q, QueryType.SimpleQuery, RulesDocumenter.DbName, Nothing)
            ' ToList evaluates both filters immediately, so ProcessColumn is called for every row
            ' of both queries on each view.
            Dim TempViews3 As List(Of KeyValuePair(Of Integer, ResultSet)) = tempColumns.Where(Function(ss) ResultSetColumn.Equals(ProcessColumn(n.nk(-421653626), ss), objectIdColumn)).Select(Function(ss) ss).ToList()
            Dim TempViews2 As List(Of KeyValuePair(Of Integer, ResultSet)) = tempViews.Where(Function(ss) ResultSetColumn.Equals(ProcessColumn(n.nk(-421653626), ss), objectIdColumn)).Select(Function(sss) sss).ToList()
            Dim param(0) As String
            ' & treats Nothing as an empty string, so a missing name or schema value still gives a
            ' key, just one that may match nothing in the complex queries.
            param(0) = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)) &
                n.nk(-421635106) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), rs))
            Dim defaultGet As String = String.Concat(param)
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs))
            Dim XDependsOn As Dictionary(Of Integer, ResultSet) = Nothing
            Dim XDependents As Dictionary(Of Integer, ResultSet) = Nothing
            ' Dependency trees are only queried when the switch is on; otherwise BuildATree gets
            ' Nothing for both.
            If ExecutorSwitches.DocumentDependencies Then
                XDependsOn = ProcessQuery(n.nk(-421602072), q, QueryType.ComplexQuery, RulesDocumenter.DbName, defaultGet)
                XDependents = ProcessQuery(n.nk(-421602167), q, QueryType.ComplexQuery, RulesDocumenter.DbName, defaultGet)
            End If
            ' Same head and body order as GetSpHelpGrid. Only the first row-list call differs, so
            ' layout changes must be made in both builders.
            Dim Xr As New XElement(n.nk(-421642040),
                New XElement(n.nk(-421641987),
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
                        n.nk(-421641132)),
                    New XElement(n.nk(-421642147), n.nk(-421636230))),
                New XElement(n.nk(-421642159),
                    New XElement(n.nk(-421642166),
                        New XElement(n.nk(-421642227),
                            New XAttribute(n.nk(-421642233), n.nk(-421602137)),
                            New XAttribute(n.nk(-421642183), n.nk(-421602624))),
                        n.nk(-421602238),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs))),
                    New XElement(n.nk(-421641540), n.nk(-421640334)),
                    New XElement(n.nk(-421642115),
                        New XAttribute(n.nk(-421642127), n.nk(-421650672)),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642141), n.nk(-421640419)),
                            New XElement(n.nk(-421642141), n.nk(-421638418))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421634344), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630789), rs))),
                            New XElement(n.nk(-421642214),
                                DocumenterHelper.LinkBySchema(
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), rs)),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), rs)),
                                    RulesDocumenter.QueriesProxy,
                                    2))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641867), rs))),
                            New XElement(n.nk(-421642214),
                                DocumenterHelper.LinkByOwner(
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), rs)),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641906), rs)),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641867), rs)),
                                    RulesDocumenter.QueriesProxy,
                                    2))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), n.nk(-421601872)),
                            New XElement(n.nk(-421642214), Regex.Replace(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628273), rs)).ToString(), n.nk(-421602576), String.Empty, RegexOptions.IgnoreCase))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421632402), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421632402), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633306), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633306), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421627876), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627876), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421639643), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639643), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633239), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633239), rs)), 3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421640407), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421640407), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641975), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641975), rs))))),
                    New XElement(n.nk(-421641540), n.nk(-421640485)),
                    DocumenterHelper.ReturnExtendedProperty(
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638739), rs)),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), rs))),
                    New XElement(n.nk(-421641540), n.nk(-421627902)),
                    GetViewsIndex(TempViews2,
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs))),
                    New XElement(n.nk(-421641540), n.nk(-421602192)),
                    GetViewsHelp(TempViews3,
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs))),
                    New XElement(n.nk(-421641540),
                        n.nk(-421640624),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)),
                        n.nk(-421640591)),
                    DocumenterHelper.BuildATree(XDependsOn, objectId, q, RulesDocumenter, n.nk(-421640599)),
                    New XElement(n.nk(-421641540),
                        n.nk(-421640677),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), rs)),
                        n.nk(-421640702)),
                    DocumenterHelper.BuildATree(XDependents, objectId, q, RulesDocumenter, n.nk(-421640654)),
                    New XElement(n.nk(-421641540), n.nk(-421654223)),
                    New XElement(n.nk(-421642115),
                        New XAttribute(n.nk(-421642127), n.nk(-421627402)),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642141), n.nk(-421654229))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628273), rs))))),
                    New XElement(n.nk(-421641545),
                        New XAttribute(n.nk(-421641554), n.nk(-421639736)),
                        n.nk(-421639682)),
                    New XElement(n.nk(-421642189),
                        New XAttribute(n.nk(-421642057), n.nk(-421639697)),
                        n.nk(-421601916))))

            ' The PathConcat result is ignored here too. The stored name and the returned link
            ' share the id and suffix but differ in prefix, exactly as in GetSpHelpGrid.
            DocumenterHelper.PathConcat(
                RulesDocumenter.DbName,
                Xr,
                RulesDocumenter.StoreDirectory.FullName,
                n.nk(-421602274) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)).ToString() &
                n.nk(-421639756),
                False)
            ' ToString on a Nothing id throws here and diverts to the error path after the page
            ' was already handed over.
            Return n.nk(-421639768) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)).ToString() &
                n.nk(-421639756)
        Catch e As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException(
                n.nk(-421601834),
                n.nk(-421602302), e))
            ' Stores an error page under the detail name and returns the same link. The inner Try
            ' covers a second failure while reading the id.
            Try
                DocumenterHelper.PathConcat(
                    RulesDocumenter.DbName,
                    DocumenterHelper.ReturnErrorPage(n.nk(-421601326)),
                    RulesDocumenter.StoreDirectory.FullName,
                    n.nk(-421602274) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)).ToString() &
                    n.nk(-421639756),
                    False)
                Return n.nk(-421639768) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)).ToString() &
                    n.nk(-421639756)
            Catch ex As Exception
                ' Same last-resort argument 2 as the other detail builder.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Sub-page builder used by GetViewsIndex. It matches GetSpHelpViewable in layout, file name,
    ''' returned link and fallbacks, but adds two flag rows after the existing nine (eleven in all)
    ''' and passes different fixed strings to the object link and to the error page.
    ''' </summary>
    Private Function GetSpHelpIndex(ByRef rs As KeyValuePair(Of Integer, ResultSet), ByRef objectId As String, ByRef objectName As String) As String
        Try
            ' The trailing element again leads back to the parent view, built from the objectId
            ' and objectName handed down through GetViewsIndex.
            Dim rv As New XElement(n.nk(-421642040),
                New XElement(n.nk(-421641987),
                    New XElement(n.nk(-421641994),
                        New XAttribute(n.nk(-421642005), n.nk(-421641261)),
                        New XAttribute(n.nk(-421642086), n.nk(-421641223))),
                    New XElement(n.nk(-421642104),
                        New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                        New XAttribute(n.nk(-421642057), n.nk(-421626989)),
                        New XAttribute(n.nk(-421642072), n.nk(-421641340))),
                    New XElement(n.nk(-421642147), n.nk(-421626960))),
                New XElement(n.nk(-421642159),
                    New XElement(n.nk(-421642166),
                        New XElement(n.nk(-421642227),
                            New XAttribute(n.nk(-421642233), n.nk(-421627043)),
                            New XAttribute(n.nk(-421642183), n.nk(-421627017))),
                        n.nk(-421627039),
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), rs))),
                    New XElement(n.nk(-421641540), n.nk(-421640334)),
                    New XElement(n.nk(-421642115),
                        New XAttribute(n.nk(-421642127), n.nk(-421627651)),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642141), n.nk(-421640430)),
                            New XElement(n.nk(-421642141), n.nk(-421638418))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421627126), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), n.nk(-421627084)),
                            New XElement(n.nk(-421642214),
                                DocumenterHelper.LinkBySchema(
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627103), rs)),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), rs)),
                                    RulesDocumenter.QueriesProxy,
                                    3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), n.nk(-421627182)),
                            New XElement(n.nk(-421642214),
                                DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)),
                                    n.nk(-421627139),
                                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421626398), rs)),
                                    RulesDocumenter.QueriesProxy,
                                    DocumenterHtml.HasErrors,
                                    n.nk(-421601834),
                                    n.nk(-421600839),
                                    3))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421634344), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421627206), rs))),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629270), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629270), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629354), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629354), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629376), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629376), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629326), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629326), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629410), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629410), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629430), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629430), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421629394), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629394), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421628463), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628463), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421628423), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628423), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421628088), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628088), rs)), 4))),
                        New XElement(n.nk(-421642136),
                            New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421628040), rs))),
                            New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628040), rs)), 4)))),
                    New XElement(n.nk(-421641545),
                        New XAttribute(n.nk(-421641554), n.nk(-421639736)),
                        n.nk(-421639682)),
                    New XElement(n.nk(-421642189),
                        New XAttribute(n.nk(-421642057), n.nk(-421627309)),
                        n.nk(-421657731)),
                    New XElement(n.nk(-421626984)),
                    New XElement(n.nk(-421642189),
                        New XAttribute(n.nk(-421642057), n.nk(-421627270) & objectId & n.nk(-421639756)),
                        n.nk(-421601398),
                        objectName)))

            ' Same name pattern as in GetSpHelpViewable: prefix, id value, separator, second
            ' value, suffix. If both builders wrote sub-pages for the same id and value they would
            ' use the same name.
            DocumenterHelper.PathConcat(
                RulesDocumenter.DbName,
                rv,
                RulesDocumenter.StoreDirectory.FullName,
                n.nk(-421601351) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)) &
                n.nk(-421627354) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)) &
                n.nk(-421639756),
                False)
            ' The returned link pairs the same id, separator and value with a different fixed
            ' prefix from the file name.
            Return n.nk(-421601460) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)) &
                n.nk(-421627354) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)) &
                n.nk(-421639756)
        Catch e As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException(
                n.nk(-421601834),
                n.nk(-421601427), e))
            ' The error page gets its own fixed text but is stored under the normal sub-page name,
            ' so the list's link still resolves.
            Try
                DocumenterHelper.PathConcat(
                    RulesDocumenter.DbName,
                    DocumenterHelper.ReturnErrorPage(n.nk(-421600955)),
                    RulesDocumenter.StoreDirectory.FullName,
                    n.nk(-421601351) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)) &
                    n.nk(-421627354) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)) &
                    n.nk(-421639756),
                    False)
                ' The fallback link begins with the same alternate prefix that GetSpHelpViewable
                ' uses in its catch.
                Return n.nk(-421601501) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), rs)) &
                    n.nk(-421627354) &
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), rs)) &
                    n.nk(-421639756)
            Catch ex As Exception
                ' Reached only when the fallback also throws; the value spliced into the list row
                ' is whatever ReturnMainErrorPage(3) yields.
                Return DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Row-list builder for the newer catalog. It has the same five-cell layout and header as
    ''' GetViews, but each row's sub-page comes from GetSpHelpIndex and the object link passes a
    ''' different fixed context string.
    ''' </summary>
    Private Function GetViewsIndex(ByRef rs As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef objectId As String, ByRef objectName As String) As XElement
        ' Nothing or an empty list yields the same fixed fragment as GetViews.
        If rs Is Nothing OrElse rs.Count = 0 Then
            Return XElement.Parse(n.nk(-421601544))
        End If
        Dim rv As String = String.Empty
        rv &= n.nk(-421637021)
        rv &= n.nk(-421637103)
        rv &= n.nk(-421601654)
        rv &= n.nk(-421601606)
        rv &= n.nk(-421601707)
        rv &= n.nk(-421601665)
        rv &= n.nk(-421608584)
        rv &= n.nk(-421637072)
        ' Each row adds the same five cells as GetViews, in the same order, so the header row
        ' above stays aligned.
        For Each r As KeyValuePair(Of Integer, ResultSet) In rs
            rv &= n.nk(-421637103)
            rv &= n.nk(-421601696)
            rv &= n.nk(-421637084) &
                DocumenterHelper.LinkBySchema(
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627103), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), r)),
                    RulesDocumenter.QueriesProxy,
                    2).ToString() &
                n.nk(-421636135)
            ' Trailing 2, as elsewhere on detail pages; only the fixed context string differs from
            ' GetViews.
            rv &= n.nk(-421637084) &
                DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), r)),
                    n.nk(-421627139),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421626398), r)),
                    RulesDocumenter.QueriesProxy,
                    DocumenterHtml.HasErrors,
                    n.nk(-421601834),
                    n.nk(-421600917),
                    2).ToString() &
                n.nk(-421636135)
            ' Each row's sub-page is built and stored during string assembly, before Parse runs.
            ' Any XML-special characters in the returned link or the name value make the parse
            ' fail.
            rv &= n.nk(-421600790) & GetSpHelpIndex(r, objectId, objectName) & n.nk(-421600874) &
                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), r)) & n.nk(-421600887)
            ' Four row values are combined into one data-type string, as in GetViews.
            rv &= n.nk(-421637084) &
                CommonHtmlDocumentationHelper.ConvertToNativeDataType(
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421644571), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630894), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630910), r)),
                    ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630858), r))) &
                n.nk(-421636135)
            rv &= n.nk(-421637072)
        Next
        ' Closes the table. A parse failure propagates to GetSpHelpDataType's catch, which
        ' replaces the whole detail page with an error page.
        rv &= n.nk(-421636147)
        Return XElement.Parse(rv)
    End Function

End Class
