' Builds the HTML documentation for stored procedures as XElement trees: one index page listing
' the selected procedures, and one detail page per procedure. Each page is written to the store
' directory through DocumenterHelper.PathConcat. General chooses a layout from the server version
' on the DocumenterHtml instance given to the constructor. The chosen Generalsql method loads the
' procedure rows and keeps only those whose object id is in the selected-object list. It then
' calls the matching ProcessProcedure variant for each row, which writes that row's detail page
' and returns the relative link used in the index. ProcessColumn, ProcessQuery and ProcessHeader
' are the shared lookups; on failure they log, set the shared DocumenterHtml.HasErrors flag and
' return Nothing, so the page is still built with empty cells.
Imports DocumenterTypes
Imports ErrorLibrary
Imports SqlDocQueries
Imports SqlDocQueries.Query.Queries
Imports System.Xml.Linq

''' <summary>
''' Every method reads the database name, server version, queries proxy and store directory from
''' psht, so the instance is only usable after the constructor has received a populated
''' DocumenterHtml.
''' </summary>
Public Class Procedures
    ''' <summary>
    ''' Set once by the constructor and read by every method below, including the error paths, which
    ''' put DbName and ServerVersion into their log messages.
    ''' </summary>
    Private psht As DocumenterHtml = Nothing
    ''' <summary>
    ''' Stores the given document object for all later page building; nothing else is initialised
    ''' here.
    ''' </summary>
    Public Sub New(ByRef doc As DocumenterHtml)
        psht = doc
    End Sub

    ''' <summary>
    ''' Looks up one named column in the row held by rs.Value and returns it, or Nothing. The two
    ''' failure cases log different messages: a missing column uses NUGET652 and an exception uses
    ''' NUGET653, and both include the column, query name, database and server version. Callers pass
    ''' the result straight into ResultSetColumn.GetValue, GetHeader or Equals without checking it
    ''' for Nothing.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Starts empty so the catch branch still has a query name to format if reading QueryName
        ' throws before the assignment.
        Dim QN As String = String.Empty
        Try
            QN = rs.Value.QueryName
            ' When rs.Value is Nothing, m stays Nothing and the missing-column branch below logs
            ' it, instead of calling GetColumnByName on Nothing.
            Dim m = If(rs.Value Is Nothing, Nothing, rs.Value.GetColumnByName(column))
            If m Is Nothing Then
                ' HasErrors is reached through the type name, so this flag is shared across the
                ' whole run rather than held per page; a missing column anywhere marks the run as
                ' failed even though the page continues.
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(NUGET651, String.Format(NUGET652, column, QN, psht.DbName, psht.ServerVersion), Nothing))
            End If
            ' Also returned when m is Nothing, after logging, so the caller receives Nothing
            ' either way for a missing column.
            Return m
        Catch ex As Exception
            ' Reached for any exception raised while reading the pair or searching its columns;
            ' the NUGET653 message is used here, separate from the plain missing-column case.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(NUGET651, String.Format(NUGET653, column, QN, psht.DbName, psht.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the rows of a named query for one database. qt decides how the Results entry for
    ''' DbName is read. For SimpleQuery the entry is itself the row dictionary, and key is ignored.
    ''' For ComplexQuery the entry is a dictionary keyed by string, and key picks the inner row
    ''' dictionary. Any other QueryType value leaves rs as Nothing, which is logged with NUGET649.
    ''' An exception anywhere in the lookup is logged with NUGET650, naming the query and server
    ''' version, and Nothing is returned.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String, ByRef key As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim rs As Dictionary(Of Integer, ResultSet) = Nothing
            If qt = QueryType.SimpleQuery Then
                ' The query object is converted with QueryAs to the simple result form, whose
                ' Results are indexed directly by database name.
                rs = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery)().Results(DbName)
            End If
            If qt = QueryType.ComplexQuery Then
                ' DirectCast throws InvalidCastException if the stored results are not a
                ' string-keyed dictionary of row dictionaries; that exception is caught below and
                ' logged with NUGET650. Example: with key "p1" followed by the separator and "s1",
                ' the inner dictionary stored under that exact string is returned.
                rs = DirectCast(queries.QueryDictionary(query).QueryAs(Of ComplexResultQuery)().Results(DbName), Dictionary(Of String, Dictionary(Of Integer, ResultSet)))(key)
            End If
            ' This covers both a QueryType outside the two handled values and a lookup that itself
            ' produced Nothing.
            If rs Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(NUGET648, NUGET649, Nothing))
            End If
            Return rs
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ' psht.ServerVersion is put into the message so a query that fails for one server
            ' version can be told apart in the log.
            ErrorLogger.Log(New DocumenterException(NUGET648, String.Format(NUGET650, query, psht.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column's header text from the query's declared result-set definition
    ''' (QueryDetails.ResultSet), not from a fetched row. Header cells can therefore be filled from
    ''' the query description alone. Any break in that chain is logged with NUGET608 and returns
    ''' Nothing, which leaves the header cell empty.
    ''' </summary>
    Private Function ProcessHeader(ByRef queryName As String, ByRef columnName As String, ByRef queries As QueryList) As String
        Try
            Return queries.QueryDictionary(queryName).QueryDetails.ResultSet.GetColumnByName(columnName).Header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(NUGET647, String.Format(NUGET608, queryName, columnName, psht.DbName, psht.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Only SQL Server 2000 and 2005 have layouts; 2008 and later take the 2005 one. Any other
    ''' version writes nothing and returns Nothing.
    ''' </summary>
    Public Function General() As String
        ' The >= test runs first, so every version value ordered at or above Sql2005 gets the
        ' newer layout before the equality test for Sql2000 is reached.
        If psht.FormattedServerVersion >= SqlTools.SqlServerVersion.Sql2005 Then Return Generalsql2005()
        If psht.FormattedServerVersion = SqlTools.SqlServerVersion.Sql2000 Then Return Generalsql2000()
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the procedure index page for the older layout and returns whatever PathConcat returns
    ''' for it. It returns Nothing when the proxy has no stored-procedure query list. It writes a
    ''' page with NUGET06441 text when no selected procedure matches. It writes an error page under
    ''' the same file name when anything throws.
    ''' </summary>
    Private Function Generalsql2000() As String
        Try
            ' A Nothing query list ends the method before any page is written, so General also
            ' returns Nothing in that case.
            Dim Proc As QueryList = psht.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.StoredProcedure)
            If Proc Is Nothing Then Return Nothing
            ' Only rows whose object id appears in this list are documented; the list is read once
            ' per index page.
            Dim GPSOI As List(Of String) = psht.QueriesProxy.GetSelectedObjectIds(NUGET26216)
            ' A Nothing result from ProcessQuery makes the query expression below throw, which
            ' sends control to the catch and the error page.
            Dim s As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(NUGET654, Proc, QueryType.SimpleQuery, psht.DbName, Nothing)
            ' Inner join on the NUGET602 column value: each row appears once for each equal id in
            ' GPSOI and in the order of s. A selected id listed twice therefore gives two index
            ' rows and two writes of the same detail page. The result stays a deferred query, so
            ' the Count test and the later Select each run the join again, calling ProcessColumn
            ' for every row both times.
            s = (From p In s
                 Join id In GPSOI On ResultSetColumn.GetValue(ProcessColumn(NUGET602, p)) Equals id
                 Select p).AsEnumerable()
            'select the records.
            If s.Count > 0 Then
                ' The index page has a head section and a body section. The body holds a heading
                ' and one table. The table's header row starts with an empty cell, which lines up
                ' with the fixed child element in each row's first cell, followed by six headers
                ' read from the query definition. Because XElement enumerates the row sequence
                ' while it is being constructed, every detail page is written during this
                ' constructor call, before the index itself is saved.
                Dim ResultSetFragment As New XElement(NUGET42040,
                    New XElement(NUGET41987,
                        New XElement(NUGET41994, New XAttribute(NUGET42005, NUGET41261), New XAttribute(NUGET42086, NUGET41223)),
                        New XElement(NUGET42104, New XAttribute(NUGET42051, NUGET41230), New XAttribute(NUGET42057, NUGET41315), New XAttribute(NUGET42072, NUGET41340)),
                        New XElement(NUGET42147, NUGET789)),
                    New XElement(NUGET42159,
                        New XElement(NUGET42166, NUGET07410),
                        New XElement(NUGET42115, New XAttribute(NUGET42127, NUGET50889),
                            New XElement(NUGET42136,
                                New XElement(NUGET42141, String.Empty),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET1034, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET637, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET1032, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET1033, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET1031, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET44400, Proc))),
                            s.Select(Function(p As KeyValuePair(Of Integer, ResultSet))
                                         ' This call writes the procedure's detail page as a side
                                         ' effect and returns the link text; if even its error
                                         ' handling fails, the return value comes from
                                         ' ReturnMainErrorPage(2).
                                         Dim link As String = ProcessProceduresql2000(p, Proc)
                                         ' The cells follow the header order: fixed element,
                                         ' linked name, schema link, three plain values, then a
                                         ' true/false image. The image cell compares the
                                         ' NUGET44400 value to NUGET44416 and passes NUGET28679
                                         ' when they are equal, otherwise NUGET57351; the size
                                         ' argument is 2 here and 3 on the detail pages.
                                         Return New XElement(NUGET42136,
                                             New XElement(NUGET42214,
                                                 New XElement(NUGET42227, New XAttribute(NUGET42233, NUGET07150), New XAttribute(NUGET42183, NUGET07126))),
                                             New XElement(NUGET42214,
                                                 New XComment(NUGET07220),
                                                 New XElement(NUGET42189,
                                                     If(link Is Nothing, Nothing, New XAttribute(NUGET42057, link)),
                                                     ResultSetColumn.GetValue(ProcessColumn(NUGET1034, p)))),
                                             New XElement(NUGET42214,
                                                 DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(NUGET30837, p)), ResultSetColumn.GetValue(ProcessColumn(NUGET637, p)), psht.QueriesProxy, 1)),
                                             New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1032, p))),
                                             New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1033, p))),
                                             New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1031, p))),
                                             New XElement(NUGET42214,
                                                 DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn(NUGET44400, p)) = NUGET44416, NUGET28679, NUGET57351), 2)))
                                     End Function))))
                ' The index is saved under the fixed name NUGET07375 in the database's folder. The
                ' string PathConcat returns becomes the result of General.
                Return DocumenterHelper.PathConcat(psht.DbName, ResultSetFragment, psht.StoreDirectory.FullName, NUGET07375, False)
            End If
            ' Fallback page for when no row survives the join. It has the same head and heading as
            ' the full index, but the body holds the NUGET06441 text instead of a table.
            Dim fragment As New XElement(NUGET42040,
                New XElement(NUGET41987,
                    New XElement(NUGET41994, New XAttribute(NUGET42005, NUGET41261), New XAttribute(NUGET42086, NUGET41223)),
                    New XElement(NUGET42104, New XAttribute(NUGET42051, NUGET41230), New XAttribute(NUGET42057, NUGET41315), New XAttribute(NUGET42072, NUGET41340)),
                    New XElement(NUGET42147, NUGET789)),
                New XElement(NUGET42159,
                    New XElement(NUGET42166, NUGET07410),
                    NUGET06441))
            ' Saved under the same NUGET07375 name as the full index, so the index page exists
            ' whether or not any procedure was selected.
            Return DocumenterHelper.PathConcat(psht.DbName, fragment, psht.StoreDirectory.FullName, NUGET07375, False)
        Catch ex As Exception
            ' Any exception, including one raised while detail pages are written inside the
            ' XElement constructor, ends here, and the whole index is replaced by an error page.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(NUGET611, NUGET1027, ex))
            ' The error page uses the same NUGET789 title argument as the normal index head.
            Dim FQPath As XElement = DocumenterHelper.ReturnErrorPage(NUGET789)
            ' Written under the NUGET07375 name so the index file is still produced after a
            ' failure.
            Return DocumenterHelper.PathConcat(psht.DbName, FQPath, psht.StoreDirectory.FullName, NUGET07375, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds and saves the detail page for one procedure row and returns the relative link the
    ''' index should use. The page contains a property table, extended property, object permissions,
    ''' parameters, optional dependency and dependent trees, and the SQL text. The parameter and
    ''' permission queries return rows for the whole database and are fetched again on every call;
    ''' the rows for this procedure are picked out by comparing object ids.
    ''' </summary>
    Private Function ProcessProceduresql2000(pair As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Try
            ' The object id also identifies this procedure in the dependency trees, and it forms
            ' the saved file name and the returned link.
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair))
            Dim parameters As Dictionary(Of Integer, ResultSet) = ProcessQuery(NUGET06543, queries, QueryType.SimpleQuery, psht.DbName, Nothing)
            Dim permissions As Dictionary(Of Integer, ResultSet) = ProcessQuery(NUGET06640, queries, QueryType.SimpleQuery, psht.DbName, Nothing)
            ' Keeps the permission rows whose NUGET42021 value equals this procedure's object id,
            ' sorts them by NUGET38679, and projects three values per row. Distinct compares these
            ' String arrays by reference, so it removes no rows; the loop below performs the
            ' comparison by content.
            Dim distinctSets As IEnumerable(Of String()) = From p In permissions
                                                          Where ResultSetColumn.GetValue(ProcessColumn(NUGET42021, p)) = ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair))
                                                          Order By ResultSetColumn.GetValue(ProcessColumn(NUGET38679, p))
                                                          Select New String() {ResultSetColumn.GetValue(ProcessColumn(NUGET38679, p)), ResultSetColumn.GetValue(ProcessColumn(NUGET41891, p)), ResultSetColumn.GetValue(ProcessColumn(NUGET41906, p))}
                                                          Distinct
            ' The five column names passed to ReturnObjectLevelPermissions along with the
            ' deduplicated sets and the raw permission rows; their order is the order that method
            ' receives them in.
            Dim columns As New List(Of String)
            columns.Add(NUGET41625)
            columns.Add(NUGET41701)
            columns.Add(NUGET43905)
            columns.Add(NUGET41672)
            columns.Add(NUGET41689)
            ' Example: arrays {A,x,y}, {A,x,y}, {B,x,y} give two lists, {A,x,y} then {B,x,y}.
            ' SequenceEqual compares element by element, and each first occurrence is kept in the
            ' sorted order. The scan costs one comparison per stored set for every incoming array.
            Dim permissionSets As New List(Of List(Of String))
            For Each permissionSet In distinctSets
                Dim items As New List(Of String)
                For Each item In permissionSet
                    items.Add(item)
                Next
                Dim found As Boolean = False
                For Each existing In permissionSets
                    If existing.SequenceEqual(items) Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then permissionSets.Add(items)
            Next
            ' Forms the dependency lookup key as the procedure name, then NUGET35106, then the
            ' NUGET637 value. Example: name p1 and value s1 give p1, the separator, then s1. The
            ' outer String.Concat receives one already-joined string, so the key is exactly that
            ' string.
            Dim key As String = String.Concat(ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair)) & NUGET35106 & ResultSetColumn.GetValue(ProcessColumn(NUGET637, pair)))
            Dim dependencies As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependents As Dictionary(Of Integer, ResultSet) = Nothing
            ' When this switch is off, both values stay Nothing and are passed to BuildATree as
            ' Nothing; the section headings for the two trees are still added to the page.
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                ' Both queries are complex ones, so the key built above chooses the inner result
                ' dictionary for this procedure.
                dependencies = ProcessQuery(NUGET06602, queries, QueryType.ComplexQuery, psht.DbName, key)
                dependents = ProcessQuery(NUGET06702, queries, QueryType.ComplexQuery, psht.DbName, key)
            End If
            ' The page head holds two NUGET42104 elements and four NUGET41591 elements, and the
            ' body starts with a heading that carries the procedure name. Each NUGET41540 heading
            ' is followed by its section's content. The property table has two columns, a header
            ' from GetHeader and a value cell, and every row looks up its column again through
            ' ProcessColumn. The NUGET44400 row compares its value to NUGET44416 before drawing
            ' the image; the other boolean rows pass the raw column value to ReturnTrueFalseImage.
            Dim page As New XElement(NUGET42040,
                New XElement(NUGET41987,
                    New XElement(NUGET41994, New XAttribute(NUGET42005, NUGET41261), New XAttribute(NUGET42086, NUGET41223)),
                    New XElement(NUGET42104, New XAttribute(NUGET42051, NUGET41230), New XAttribute(NUGET42057, NUGET40931), New XAttribute(NUGET42072, NUGET41340)),
                    New XElement(NUGET42104, New XAttribute(NUGET42051, NUGET41230), New XAttribute(NUGET42057, NUGET40959)),
                    New XElement(NUGET41591, New XAttribute(NUGET42233, NUGET40994), New XAttribute(NUGET42072, NUGET40962), String.Empty),
                    New XElement(NUGET41591, New XAttribute(NUGET42233, NUGET40988), New XAttribute(NUGET42072, NUGET40962), String.Empty),
                    New XElement(NUGET41591, New XAttribute(NUGET42233, NUGET41027), New XAttribute(NUGET42072, NUGET40962), String.Empty),
                    New XElement(NUGET41591, New XAttribute(NUGET42072, NUGET40962), NUGET41132),
                    New XElement(NUGET42147, NUGET06681)),
                New XElement(NUGET42159,
                    New XElement(NUGET42166,
                        New XElement(NUGET42227, New XAttribute(NUGET42233, NUGET06761), New XAttribute(NUGET42183, NUGET07126)),
                        NUGET06744,
                        ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair))),
                    New XElement(NUGET41540, NUGET40334),
                    New XElement(NUGET42115, New XAttribute(NUGET42127, NUGET654),
                        New XElement(NUGET42136,
                            New XElement(NUGET42141, NUGET40419),
                            New XElement(NUGET42141, NUGET38418)),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET1034, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET602, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET637, pair))),
                            New XElement(NUGET42214, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(NUGET30837, pair)), ResultSetColumn.GetValue(ProcessColumn(NUGET637, pair)), psht.QueriesProxy, 2))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET41867, pair))),
                            New XElement(NUGET42214, DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(NUGET41891, pair)), ResultSetColumn.GetValue(ProcessColumn(NUGET41906, pair)), ResultSetColumn.GetValue(ProcessColumn(NUGET41867, pair)), psht.QueriesProxy, 2))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET33483, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET33483, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET39622, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET39622, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET44400, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn(NUGET44400, pair)) = NUGET44416, NUGET28679, NUGET57351), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET33288, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET33288, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET33306, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET33306, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET32402, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET32402, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET44134, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET44134, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET06827, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET06827, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET06789, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET06789, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET06885, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET06885, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET06850, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET06850, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET27876, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET27876, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET39643, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET39643, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET33239, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET33239, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET1033, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1033, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET1031, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1031, pair))))),
                    New XElement(NUGET41540, NUGET40485),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(NUGET38739, pair)), ResultSetColumn.GetValue(ProcessColumn(NUGET1032, pair))),
                    New XElement(NUGET41540, NUGET40565),
                    DocumenterHelper.ReturnObjectLevelPermissions(permissionSets, pair, permissions, columns, psht.QueriesProxy, DocumenterHtml.HasErrors, NUGET06870, psht.DbName, psht.ServerVersion, NUGET602),
                    New XElement(NUGET41540, NUGET44285),
                    ProcessParameterssql2000(queries, parameters, pair),
                    New XElement(NUGET41540, NUGET40624, ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair)), NUGET40591),
                    DocumenterHelper.BuildATree(dependencies, objectId, queries, psht, NUGET40599),
                    New XElement(NUGET41540, NUGET40677, ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair)), NUGET40702),
                    DocumenterHelper.BuildATree(dependents, objectId, queries, psht, NUGET40654),
                    DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(NUGET39716, pair))),
                    New XElement(NUGET41545, New XAttribute(NUGET41554, NUGET39736), NUGET39682),
                    New XElement(NUGET42189, New XAttribute(NUGET42057, NUGET39697), NUGET07410)))
            ' The file is named NUGET05951 plus the object id plus NUGET39756, while the returned
            ' link is NUGET39768 plus the same id and suffix. The index depends on the link
            ' matching this file, so the two expressions have to change together.
            DocumenterHelper.PathConcat(psht.DbName, page, psht.StoreDirectory.FullName, NUGET05951 & ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)).ToString() & NUGET39756, False)
            ' The object id is read through ProcessColumn again here rather than reused from
            ' objectId above.
            Return NUGET39768 & ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)).ToString() & NUGET39756
        Catch ex As Exception
            ' Any failure while building or saving the page, including in the helper calls, is
            ' logged with NUGET05920, and an error page is written in place of the detail page.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(NUGET611, NUGET05920, ex))
            ' The inner Try exists because the error path reads the object id again; if that read
            ' or the write throws too, no detail file name can be formed.
            Try
                Dim errorPage As XElement = DocumenterHelper.ReturnErrorPage(NUGET789)
                ' Written under the same file name as a successful page, so the link returned next
                ' still leads to a page.
                DocumenterHelper.PathConcat(psht.DbName, errorPage, psht.StoreDirectory.FullName, NUGET05951 & ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)).ToString() & NUGET39756, False)
                Return NUGET39768 & ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)).ToString() & NUGET39756
            Catch ex2 As Exception
                ' The last fallback: its return value becomes the link on this procedure's index
                ' row.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the parameter table for the older layout. It has eight columns: name, type, output,
    ''' cursor, nullable, default, collation and description. When no parameter row belongs to the
    ''' procedure it returns a NUGET39572 element holding the NUGET06018 text. Headers come from the
    ''' parameter query's definition, except the type header, which is the fixed NUGET29941 text
    ''' because the type cell is built from four columns.
    ''' </summary>
    Private Function ProcessParameterssql2000(queries As QueryList, ByRef parameters As Dictionary(Of Integer, ResultSet), ByRef pair As KeyValuePair(Of Integer, ResultSet)) As XElement
        ' Copied into a local because a ByRef parameter cannot be used inside the lambda that the
        ' query expression below creates.
        Dim current As KeyValuePair(Of Integer, ResultSet) = pair
        ' A deferred query: Count runs it once to test for any match, and the loop below repeats
        ' the same comparison over every parameter row instead of reusing it.
        Dim matches = From p In parameters
                      Where ResultSetColumn.Equals(ProcessColumn(NUGET602, current), ProcessColumn(NUGET602, p))
        ' With no matching parameter the header row is never built, so ProcessHeader is not called
        ' for procedures without parameters.
        If matches.Count > 0 Then
            Dim table As New XElement(NUGET42115)
            Dim header As New XElement(NUGET42136)
            Dim nameHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET1034, queries))
            ' The type header text is fixed because the type cell is combined from four source
            ' columns by ConvertToNativeDataType and has no single column to take a header from.
            Dim typeHeader As New XElement(NUGET42141, NUGET29941)
            Dim outputHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET45230, queries))
            Dim cursorHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET05969, queries))
            Dim nullableHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET44591, queries))
            Dim defaultHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET44551, queries))
            Dim collationHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET06053, queries))
            Dim descriptionHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET1032, queries))
            ' Header cells are appended in the same order as the row cells below; adding or moving
            ' a column needs the same change in both places.
            header.Add(nameHeader)
            header.Add(typeHeader)
            header.Add(outputHeader)
            header.Add(cursorHeader)
            header.Add(nullableHeader)
            header.Add(defaultHeader)
            header.Add(collationHeader)
            header.Add(descriptionHeader)
            table.Add(header)
            ' Walks the parameter rows in the dictionary's enumeration order and keeps those whose
            ' NUGET602 column equals the procedure's, the same test used for matches.
            For Each item In parameters
                If ResultSetColumn.Equals(ProcessColumn(NUGET602, current), ProcessColumn(NUGET602, item)) Then
                    Dim row As New XElement(NUGET42136)
                    Dim nameCell As New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1034, item)))
                    ' The displayed type is produced by ConvertToNativeDataType from the
                    ' NUGET44571, NUGET30894, NUGET30910 and NUGET44651 values of the parameter
                    ' row.
                    Dim typeCell As New XElement(NUGET42214, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(NUGET44571, item)), ResultSetColumn.GetValue(ProcessColumn(NUGET30894, item)), ResultSetColumn.GetValue(ProcessColumn(NUGET30910, item)), ResultSetColumn.GetValue(ProcessColumn(NUGET44651, item))))
                    ' The output, cursor and nullable cells pass their raw column values to
                    ' ReturnTrueFalseImage with size 3, while default, collation and description
                    ' stay plain text.
                    Dim outputCell As New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET45230, item)), 3))
                    Dim cursorCell As New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET05969, item)), 3))
                    Dim nullableCell As New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET44591, item)), 3))
                    Dim defaultCell As New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET44551, item)))
                    Dim collationCell As New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET06053, item)))
                    Dim descriptionCell As New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1032, item)))
                    row.Add(nameCell)
                    row.Add(typeCell)
                    row.Add(outputCell)
                    row.Add(cursorCell)
                    row.Add(nullableCell)
                    row.Add(defaultCell)
                    row.Add(collationCell)
                    row.Add(descriptionCell)
                    table.Add(row)
                End If
            Next
            Return table
        End If
        ' Reached when no parameter row carries this procedure's id; the caller places this
        ' element under the parameters heading in place of a table.
        Dim noParameters As New XElement(NUGET39572)
        noParameters.Add(NUGET06018)
        Return noParameters
    End Function

    ''' <summary>
    ''' Writes the index for the newer layout. It matches Generalsql2000 step for step and differs
    ''' only in calling ProcessProcedure for the detail pages, so both layouts write to the same
    ''' NUGET07375 file name.
    ''' </summary>
    Private Function Generalsql2005() As String
        Try
            ' A Nothing query list returns Nothing without writing anything, as in the older
            ' layout.
            Dim Proc As QueryList = psht.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.StoredProcedure)
            If Proc Is Nothing Then Return Nothing
            Dim GPSOI As List(Of String) = psht.QueriesProxy.GetSelectedObjectIds(NUGET26216)
            ' If this lookup returns Nothing, the join below throws and the catch writes the error
            ' index.
            Dim s As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(NUGET654, Proc, QueryType.SimpleQuery, psht.DbName, Nothing)
            ' Inner join on the object id against the selected ids. It stays deferred, so it runs
            ' once for the count test and again while the table rows are built.
            s = (From p In s
                 Join id In GPSOI On ResultSetColumn.GetValue(ProcessColumn(NUGET602, p)) Equals id
                 Select p).AsEnumerable()
            'select the records.
            If s.Count > 0 Then
                ' The layout matches the older index. The rows are produced while the XElement
                ' constructor enumerates the sequence, so each ProcessProcedure call writes its
                ' detail page before this index is saved.
                Dim ResultSetFragment As New XElement(NUGET42040,
                    New XElement(NUGET41987,
                        New XElement(NUGET41994, New XAttribute(NUGET42005, NUGET41261), New XAttribute(NUGET42086, NUGET41223)),
                        New XElement(NUGET42104, New XAttribute(NUGET42051, NUGET41230), New XAttribute(NUGET42057, NUGET41315), New XAttribute(NUGET42072, NUGET41340)),
                        New XElement(NUGET42147, NUGET789)),
                    New XElement(NUGET42159,
                        New XElement(NUGET42166, NUGET07410),
                        New XElement(NUGET42115, New XAttribute(NUGET42127, NUGET50889),
                            New XElement(NUGET42136,
                                New XElement(NUGET42141, String.Empty),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET1034, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET637, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET1032, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET1033, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET1031, Proc)),
                                New XElement(NUGET42141, ProcessHeader(NUGET654, NUGET44400, Proc))),
                            s.Select(Function(p As KeyValuePair(Of Integer, ResultSet))
                                         ' The only difference from the older index: detail pages
                                         ' come from ProcessProcedure, whose parameter table has
                                         ' the extra NUGET43397 column.
                                         Dim link As String = ProcessProcedure(p, Proc)
                                         ' Row cells follow the header order; the link attribute
                                         ' is left out when link is Nothing, so the name is then
                                         ' shown without a target.
                                         Return New XElement(NUGET42136,
                                             New XElement(NUGET42214,
                                                 New XElement(NUGET42227, New XAttribute(NUGET42233, NUGET07150), New XAttribute(NUGET42183, NUGET07126))),
                                             New XElement(NUGET42214,
                                                 New XComment(NUGET07220),
                                                 New XElement(NUGET42189,
                                                     If(link Is Nothing, Nothing, New XAttribute(NUGET42057, link)),
                                                     ResultSetColumn.GetValue(ProcessColumn(NUGET1034, p)))),
                                             New XElement(NUGET42214,
                                                 DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(NUGET30837, p)), ResultSetColumn.GetValue(ProcessColumn(NUGET637, p)), psht.QueriesProxy, 1)),
                                             New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1032, p))),
                                             New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1033, p))),
                                             New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1031, p))),
                                             New XElement(NUGET42214,
                                                 DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn(NUGET44400, p)) = NUGET44416, NUGET28679, NUGET57351), 2)))
                                     End Function))))
                ' Saved under NUGET07375, and the PathConcat result is what General returns for
                ' the newer versions.
                Return DocumenterHelper.PathConcat(psht.DbName, ResultSetFragment, psht.StoreDirectory.FullName, NUGET07375, False)
            End If
            ' Written when no procedure row matched a selected id: same head and heading, with
            ' NUGET06441 in place of the table.
            Dim fragment As New XElement(NUGET42040,
                New XElement(NUGET41987,
                    New XElement(NUGET41994, New XAttribute(NUGET42005, NUGET41261), New XAttribute(NUGET42086, NUGET41223)),
                    New XElement(NUGET42104, New XAttribute(NUGET42051, NUGET41230), New XAttribute(NUGET42057, NUGET41315), New XAttribute(NUGET42072, NUGET41340)),
                    New XElement(NUGET42147, NUGET789)),
                New XElement(NUGET42159,
                    New XElement(NUGET42166, NUGET07410),
                    NUGET06441))
            Return DocumenterHelper.PathConcat(psht.DbName, fragment, psht.StoreDirectory.FullName, NUGET07375, False)
        Catch ex As Exception
            ' Any exception in the index build, including those escaping from detail-page writes,
            ' replaces the whole index with an error page under the same name.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(NUGET611, NUGET1027, ex))
            Dim FQPath As XElement = DocumenterHelper.ReturnErrorPage(NUGET789)
            Return DocumenterHelper.PathConcat(psht.DbName, FQPath, psht.StoreDirectory.FullName, NUGET07375, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds and saves one procedure's detail page for the newer layout and returns its relative
    ''' link. It follows ProcessProceduresql2000 exactly except that the parameter section comes
    ''' from ProcessParameters, so a change to the page structure usually has to be made in both
    ''' methods.
    ''' </summary>
    Private Function ProcessProcedure(pair As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Try
            ' Used as the root id for both dependency trees; the file name and link read it again
            ' through ProcessColumn.
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair))
            ' Both result sets cover the whole database and are fetched again for each procedure
            ' page; this page filters them by object id.
            Dim parameters As Dictionary(Of Integer, ResultSet) = ProcessQuery(NUGET06543, queries, QueryType.SimpleQuery, psht.DbName, Nothing)
            Dim permissions As Dictionary(Of Integer, ResultSet) = ProcessQuery(NUGET06640, queries, QueryType.SimpleQuery, psht.DbName, Nothing)
            ' Distinct works on String arrays by reference and therefore keeps every row; the
            ' SequenceEqual loop below is what merges permission sets with equal contents, keeping
            ' the NUGET38679 order.
            Dim distinctSets As IEnumerable(Of String()) = From p In permissions
                                                          Where ResultSetColumn.GetValue(ProcessColumn(NUGET42021, p)) = ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair))
                                                          Order By ResultSetColumn.GetValue(ProcessColumn(NUGET38679, p))
                                                          Select New String() {ResultSetColumn.GetValue(ProcessColumn(NUGET38679, p)), ResultSetColumn.GetValue(ProcessColumn(NUGET41891, p)), ResultSetColumn.GetValue(ProcessColumn(NUGET41906, p))}
                                                          Distinct
            ' Column names handed to ReturnObjectLevelPermissions, in the order that method
            ' receives them.
            Dim columns As New List(Of String)
            columns.Add(NUGET41625)
            columns.Add(NUGET41701)
            columns.Add(NUGET43905)
            columns.Add(NUGET41672)
            columns.Add(NUGET41689)
            ' Example: {A,x,y}, {A,x,y}, {B,x,y} give two stored lists; only the first copy of
            ' each content sequence is kept.
            Dim permissionSets As New List(Of List(Of String))
            For Each permissionSet In distinctSets
                Dim items As New List(Of String)
                For Each item In permissionSet
                    items.Add(item)
                Next
                Dim found As Boolean = False
                For Each existing In permissionSets
                    If existing.SequenceEqual(items) Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then permissionSets.Add(items)
            Next
            ' Key for the complex dependency queries: the name, NUGET35106 and the NUGET637 value
            ' joined into one string, which must equal the key under which those queries stored
            ' this procedure's rows.
            Dim key As String = String.Concat(ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair)) & NUGET35106 & ResultSetColumn.GetValue(ProcessColumn(NUGET637, pair)))
            Dim dependencies As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependents As Dictionary(Of Integer, ResultSet) = Nothing
            ' When the switch is off, BuildATree receives Nothing for both trees while their
            ' headings are still written.
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                dependencies = ProcessQuery(NUGET06602, queries, QueryType.ComplexQuery, psht.DbName, key)
                dependents = ProcessQuery(NUGET06702, queries, QueryType.ComplexQuery, psht.DbName, key)
            End If
            ' Same page structure as the older layout: a property table of header and value pairs,
            ' then the extended property, permissions, parameters, the two trees, the SQL text and
            ' two closing elements. The order of the XElement arguments is the order of the
            ' sections on the page.
            Dim page As New XElement(NUGET42040,
                New XElement(NUGET41987,
                    New XElement(NUGET41994, New XAttribute(NUGET42005, NUGET41261), New XAttribute(NUGET42086, NUGET41223)),
                    New XElement(NUGET42104, New XAttribute(NUGET42051, NUGET41230), New XAttribute(NUGET42057, NUGET40931), New XAttribute(NUGET42072, NUGET41340)),
                    New XElement(NUGET42104, New XAttribute(NUGET42051, NUGET41230), New XAttribute(NUGET42057, NUGET40959)),
                    New XElement(NUGET41591, New XAttribute(NUGET42233, NUGET40994), New XAttribute(NUGET42072, NUGET40962), String.Empty),
                    New XElement(NUGET41591, New XAttribute(NUGET42233, NUGET40988), New XAttribute(NUGET42072, NUGET40962), String.Empty),
                    New XElement(NUGET41591, New XAttribute(NUGET42233, NUGET41027), New XAttribute(NUGET42072, NUGET40962), String.Empty),
                    New XElement(NUGET41591, New XAttribute(NUGET42072, NUGET40962), NUGET41132),
                    New XElement(NUGET42147, NUGET06681)),
                New XElement(NUGET42159,
                    New XElement(NUGET42166,
                        New XElement(NUGET42227, New XAttribute(NUGET42233, NUGET06761), New XAttribute(NUGET42183, NUGET07126)),
                        NUGET06744,
                        ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair))),
                    New XElement(NUGET41540, NUGET40334),
                    New XElement(NUGET42115, New XAttribute(NUGET42127, NUGET654),
                        New XElement(NUGET42136,
                            New XElement(NUGET42141, NUGET40419),
                            New XElement(NUGET42141, NUGET38418)),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET1034, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET602, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET637, pair))),
                            New XElement(NUGET42214, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(NUGET30837, pair)), ResultSetColumn.GetValue(ProcessColumn(NUGET637, pair)), psht.QueriesProxy, 2))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET41867, pair))),
                            New XElement(NUGET42214, DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(NUGET41891, pair)), ResultSetColumn.GetValue(ProcessColumn(NUGET41906, pair)), ResultSetColumn.GetValue(ProcessColumn(NUGET41867, pair)), psht.QueriesProxy, 2))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET33483, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET33483, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET39622, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET39622, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET44400, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn(NUGET44400, pair)) = NUGET44416, NUGET28679, NUGET57351), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET33288, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET33288, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET33306, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET33306, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET32402, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET32402, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET44134, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET44134, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET06827, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET06827, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET06789, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET06789, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET06885, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET06885, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET06850, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET06850, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET27876, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET27876, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET39643, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET39643, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET33239, pair))),
                            New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET33239, pair)), 3))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET1033, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1033, pair)))),
                        New XElement(NUGET42136,
                            New XElement(NUGET42214, ResultSetColumn.GetHeader(ProcessColumn(NUGET1031, pair))),
                            New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1031, pair))))),
                    New XElement(NUGET41540, NUGET40485),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(NUGET38739, pair)), ResultSetColumn.GetValue(ProcessColumn(NUGET1032, pair))),
                    New XElement(NUGET41540, NUGET40565),
                    DocumenterHelper.ReturnObjectLevelPermissions(permissionSets, pair, permissions, columns, psht.QueriesProxy, DocumenterHtml.HasErrors, NUGET06870, psht.DbName, psht.ServerVersion, NUGET602),
                    New XElement(NUGET41540, NUGET44285),
                    ProcessParameters(queries, parameters, pair),
                    New XElement(NUGET41540, NUGET40624, ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair)), NUGET40591),
                    DocumenterHelper.BuildATree(dependencies, objectId, queries, psht, NUGET40599),
                    New XElement(NUGET41540, NUGET40677, ResultSetColumn.GetValue(ProcessColumn(NUGET1034, pair)), NUGET40702),
                    DocumenterHelper.BuildATree(dependents, objectId, queries, psht, NUGET40654),
                    DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(NUGET39716, pair))),
                    New XElement(NUGET41545, New XAttribute(NUGET41554, NUGET39736), NUGET39682),
                    New XElement(NUGET42189, New XAttribute(NUGET42057, NUGET39697), NUGET07410)))
            ' File name and returned link share the object id and NUGET39756 suffix but use
            ' different prefixes; both must stay in step for the index link to reach this file.
            DocumenterHelper.PathConcat(psht.DbName, page, psht.StoreDirectory.FullName, NUGET05951 & ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)).ToString() & NUGET39756, False)
            Return NUGET39768 & ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)).ToString() & NUGET39756
        Catch ex As Exception
            ' Logged with NUGET05920; an error page is then written under the detail page's file
            ' name so that the index link does not point at a missing file.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(NUGET611, NUGET05920, ex))
            ' Nested Try because forming the file name reads the object id again, and that read
            ' can fail in the same way the original build did.
            Try
                Dim errorPage As XElement = DocumenterHelper.ReturnErrorPage(NUGET789)
                DocumenterHelper.PathConcat(psht.DbName, errorPage, psht.StoreDirectory.FullName, NUGET05951 & ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)).ToString() & NUGET39756, False)
                Return NUGET39768 & ResultSetColumn.GetValue(ProcessColumn(NUGET602, pair)).ToString() & NUGET39756
            Catch ex2 As Exception
                ' Used as the index row's link when even the error page could not be written.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the parameter table for the newer layout. It matches ProcessParameterssql2000 but
    ''' adds a NUGET43397 boolean column as the fifth cell, between cursor and nullable, giving nine
    ''' columns. Headers come from the parameter query's definition except the fixed type header;
    ''' with no matching parameter it returns the NUGET39572 element with NUGET06018.
    ''' </summary>
    Private Function ProcessParameters(queries As QueryList, ByRef parameters As Dictionary(Of Integer, ResultSet), ByRef pair As KeyValuePair(Of Integer, ResultSet)) As XElement
        ' Local copy needed because the ByRef pair cannot be used inside the query expression's
        ' lambda.
        Dim current As KeyValuePair(Of Integer, ResultSet) = pair
        ' Deferred query used only for the emptiness test; the loop below applies the same id
        ' comparison again.
        Dim matches = From p In parameters
                      Where ResultSetColumn.Equals(ProcessColumn(NUGET602, current), ProcessColumn(NUGET602, p))
        If matches.Count > 0 Then
            Dim table As New XElement(NUGET42115)
            Dim header As New XElement(NUGET42136)
            Dim nameHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET1034, queries))
            Dim typeHeader As New XElement(NUGET42141, NUGET29941)
            Dim outputHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET45230, queries))
            Dim cursorHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET05969, queries))
            ' This header and its cell below are the only additions over the older table; their
            ' position must match in the header row and in every data row.
            Dim xmlHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET43397, queries))
            Dim nullableHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET44591, queries))
            Dim defaultHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET44551, queries))
            Dim collationHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET06053, queries))
            Dim descriptionHeader As New XElement(NUGET42141, ProcessHeader(NUGET06543, NUGET1032, queries))
            ' The header order here fixes the column order that every data row below must follow.
            header.Add(nameHeader)
            header.Add(typeHeader)
            header.Add(outputHeader)
            header.Add(cursorHeader)
            header.Add(xmlHeader)
            header.Add(nullableHeader)
            header.Add(defaultHeader)
            header.Add(collationHeader)
            header.Add(descriptionHeader)
            table.Add(header)
            ' Rows appear in the parameter dictionary's enumeration order; only rows whose
            ' NUGET602 value equals the procedure's id are added.
            For Each item In parameters
                If ResultSetColumn.Equals(ProcessColumn(NUGET602, current), ProcessColumn(NUGET602, item)) Then
                    Dim row As New XElement(NUGET42136)
                    Dim nameCell As New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1034, item)))
                    ' The type cell is built by ConvertToNativeDataType from four values of the
                    ' parameter row rather than from a single column.
                    Dim typeCell As New XElement(NUGET42214, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(NUGET44571, item)), ResultSetColumn.GetValue(ProcessColumn(NUGET30894, item)), ResultSetColumn.GetValue(ProcessColumn(NUGET30910, item)), ResultSetColumn.GetValue(ProcessColumn(NUGET44651, item))))
                    Dim outputCell As New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET45230, item)), 3))
                    Dim cursorCell As New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET05969, item)), 3))
                    ' The raw NUGET43397 value is passed to ReturnTrueFalseImage at size 3, like
                    ' the output, cursor and nullable cells.
                    Dim xmlCell As New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET43397, item)), 3))
                    Dim nullableCell As New XElement(NUGET42214, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(NUGET44591, item)), 3))
                    Dim defaultCell As New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET44551, item)))
                    Dim collationCell As New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET06053, item)))
                    Dim descriptionCell As New XElement(NUGET42214, ResultSetColumn.GetValue(ProcessColumn(NUGET1032, item)))
                    row.Add(nameCell)
                    row.Add(typeCell)
                    row.Add(outputCell)
                    row.Add(cursorCell)
                    row.Add(xmlCell)
                    row.Add(nullableCell)
                    row.Add(defaultCell)
                    row.Add(collationCell)
                    row.Add(descriptionCell)
                    table.Add(row)
                End If
            Next
            Return table
        End If
        ' Reached only when no parameter row matches; the element is placed under the parameters
        ' heading in place of a table.
        Dim noParameters As New XElement(NUGET39572)
        noParameters.Add(NUGET06018)
        Return noParameters
    End Function
End Class
