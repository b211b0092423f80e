' Builds the assembly section of a database's documentation: one index page, assembliesindex.xml,
' and one detail page per assembly under assembly_dir, each written to disk through
' DocumenterHelper.PathConcat. General picks an index builder by server version. That builder runs
' the Assemblies_Documentation query and, for each row it emits, calls its Layer2 partner, which
' writes that assembly's detail page and returns the relative link placed in the row. All data
' comes from one QueryList obtained through the documenter's QueriesProxy and is read through
' ProcessQuery, ProcessColumn and ProcessQueryHeader. These log failures and set the shared
' DocumenterHtml.HasErrors flag instead of throwing. Detail pages are therefore written while the
' index's XML literal is evaluated, before the index itself is saved.
Imports SqlTools
Imports SqlDocQueries
Imports DocumenterTypes
Imports ErrorLibrary

''' <summary>
''' Builds the assembly pages for the single DocumenterHtml it is given, reading that object's
''' database name, server version, store directory and query proxy in every builder.
''' </summary>
Public Class Assemblies
    ''' <summary>
    ''' Set once by the constructor and dereferenced by every method without a null check, so it
    ''' must not be Nothing when General is called.
    ''' </summary>
    Private documenter As DocumenterHtml = Nothing

    ''' <summary>
    ''' The reference is copied into the field, so if the caller later reassigns its own variable,
    ''' this instance still uses the original object.
    ''' </summary>
    Public Sub New(ByRef doc As DocumenterHtml)
        documenter = doc
    End Sub

    ''' <summary>
    ''' Returns whatever the chosen index builder returns, normally PathConcat's result for
    ''' assembliesindex.xml, and Nothing when no branch applies or no queries exist.
    ''' </summary>
    Public Function General() As String
        ' SQL Server 2005 and later go through g1v90, which lists every assembly returned.
        ' FormattedServerVersion 2 goes through General1v80, which lists only the selected
        ' assemblies.
        If documenter.FormattedServerVersion >= SqlServerVersion.Sql2005 Then
            Return g1v90()
        ElseIf documenter.FormattedServerVersion = 2 Then
            Return General1v80()
        End If
        ' Reached when the version is below Sql2005 and not 2; no page is written, and callers
        ' must accept Nothing.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the index over every row of Assemblies_Documentation, with no selection filter, and
    ''' saves it as assembliesindex.xml. It returns PathConcat's result, or PathConcat's result for
    ''' an error page if anything in the Try throws.
    ''' </summary>
    Private Function g1v90() As String
        Try
            ' The QueryList is fetched once and passed to every g1v90Layer2 call, so the index and
            ' all detail pages read from the same list.
            Dim queries As QueryList = documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Assemblies)
            If queries Is Nothing Then
                ' No queries means no index file at all, not even the empty-index page; General
                ' passes this Nothing on to its caller.
                Return Nothing
            End If
            'General assembly info
            Dim qr As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_Documentation", queries, QueryType.SimpleQuery, documenter.DbName, Nothing)
            ' If ProcessQuery failed and returned Nothing, qr.Count throws on the next line, and
            ' the Catch below writes the error page instead.
            Dim tableel As XElement
            If qr.Count = 0 Then
                ' An empty result still produces a page under the same file name, so a link to
                ' assembliesindex.xml has a target.
                tableel = <html>
                                  <head>
                                      <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                      <link rel="stylesheet" href="styles/documenter.css" type="text/css"/>
                                      <title>Assembly documentation</title>
                                  </head>
                                  <body>
                                      <h1>Assemblies</h1>No assemblies were found in this database.</body>
                              </html>
                Return DocumenterHelper.PathConcat(documenter.DbName, tableel, documenter.StoreDirectory.FullName, "assembliesindex.xml", False)
            End If
            ' The embedded LINQ query creates one row per result entry. Evaluating each row's href
            ' calls g1v90Layer2, which writes that assembly's detail page before the row exists.
            ' Column headers come from the query definition through ProcessQueryHeader, not from
            ' the result rows, so a failed header read leaves its th element empty rather than
            ' stopping the page.
            tableel = <html>
                              <head>
                                  <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                  <link rel="stylesheet" href="styles/documenter.css" type="text/css"/>
                                  <title>Assembly documentation</title>
                              </head>
                              <body>
                                  <h1>Assemblies</h1>
                                  <table id="sys.assemblies">
                                      <tr>
                                          <th></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "name", queries) %></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "owner", queries) %></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "permission_set_desc", queries) %></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "is_visible", queries) %></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "modify_date", queries) %></th>
                                      </tr>
                                      <%= From Result In qr Select <tr>
                                                                       <td><img src="images/assembly.png" alt="assembly"/></td>
                                                                       <td><!--assembly page link--><a href=<%= g1v90Layer2(Result, queries) %>><%= ResultSetColumn.GetValue(ProcessColumn("name", Result)) %></a></td>
                                                                       <td><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("principal_id", Result)), ResultSetColumn.GetValue(ProcessColumn("principal_type", Result)), ResultSetColumn.GetValue(ProcessColumn("owner", Result)), documenter.QueriesProxy, 1) %></td>
                                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("permission_set_desc", Result)) %></td>
                                                                       <td><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("is_visible", Result)), 2) %></td>
                                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", Result)) %></td>
                                                                   </tr> %>
                                  </table>
                              </body>
                          </html>
            ' Saved only after every detail page has been written by the href evaluations inside
            ' the literal above.
            Return DocumenterHelper.PathConcat(documenter.DbName, tableel, documenter.StoreDirectory.FullName, "assembliesindex.xml", False)
        Catch ex As Exception
            ' HasErrors is set through the type name, so it is shared, and one failure here marks
            ' the whole documentation run.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("Assembly documentation unavailable", "An error occurred building the assemblies index.", ex))
            ' The fallback still writes assembliesindex.xml so that links to the index resolve; if
            ' this PathConcat throws as well, the exception leaves General unhandled.
            Return DocumenterHelper.PathConcat(documenter.DbName, DocumenterHelper.ReturnErrorPage("Assembly documentation"), documenter.StoreDirectory.FullName, "assembliesindex.xml", False)
        End Try
    End Function

    ''' <summary>
    ''' Builds and writes the detail page for one index row and returns its link relative to the
    ''' index. sr is one entry of the Assemblies_Documentation dictionary, and its assembly_id is
    ''' used to cut every database-wide result set down to this assembly. For example, an
    ''' assembly_id of 5 gives the file assembly_dir\5.xml and the returned href assembly_dir/5.xml.
    ''' </summary>
    Private Function g1v90Layer2(ByVal sr As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Try
            ' objectKey is just the assembly name, because String.Concat over a one-element array
            ' returns that element. It keys the per-object results of the two ComplexQuery
            ' dependency lookups; in the SimpleQuery calls below, ProcessQuery ignores it.
            Dim objectKey As String = String.Concat(New String() {ResultSetColumn.GetValue(ProcessColumn("name", sr))})
            ' Kept as a string for the two BuildATree calls; the page itself reads assembly_id
            ' from sr again wherever it needs it.
            Dim assemblyId As String = ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr))
            ' The files and permissions result sets cover the whole database and are fetched again
            ' on every call, then filtered to this assembly, so with n assemblies each full set is
            ' scanned n times.
            Dim files As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_FilesFromClr", queries, QueryType.SimpleQuery, documenter.DbName, Nothing)
            Dim permissions As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_Permissions", queries, QueryType.SimpleQuery, documenter.DbName, Nothing)
            ' Keeps the permission rows whose major_id equals this assembly's assembly_id, sorts
            ' them by grantee, and reduces each to a grantee, permission name and state triple.
            ' Arrays compare by reference, so Distinct leaves equal triples in place, and the loop
            ' below removes them by value.
            Dim permissionRows As IEnumerable(Of String()) = From p In permissions
                                                             Where ResultSetColumn.GetValue(ProcessColumn("major_id", p)) = ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr))
                                                             Order By ResultSetColumn.GetValue(ProcessColumn("grantee", p))
                                                             Select New String() {ResultSetColumn.GetValue(ProcessColumn("grantee", p)), ResultSetColumn.GetValue(ProcessColumn("permission_name", p)), ResultSetColumn.GetValue(ProcessColumn("state_desc", p))}
                                                             Distinct
            ' Collects each distinct triple once, in first-seen order, so the grantee sort
            ' survives. For example, (dbo, EXECUTE, GRANT) twice and then (public, REFERENCES,
            ' DENY) give two entries.
            Dim permissionList As New List(Of List(Of String))
            For Each row As String() In permissionRows
                Dim values As New List(Of String)
                For Each value As String In row
                    values.Add(value)
                Next
                ' A linear SequenceEqual scan over the triples kept so far; this is quadratic in
                ' the number of rows, which stays small for one assembly's permissions.
                Dim found As Boolean = False
                For Each existing As List(Of String) In permissionList
                    If existing.SequenceEqual(values) Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    permissionList.Add(values)
                End If
            Next
            ' This fixed list of five permission names goes with permissionList and the full
            ' permissions set to ReturnObjectLevelPermissions; a name added here reaches only that
            ' call.
            Dim permissionNames As New List(Of String)
            permissionNames.Add("CONTROL")
            permissionNames.Add("REFERENCES")
            permissionNames.Add("TAKE OWNERSHIP")
            permissionNames.Add("VIEW DEFINITION")
            permissionNames.Add("ALTER")
            ' Both stay Nothing when dependency documentation is switched off. BuildATree then
            ' receives Nothing, while the two dependency headings are still emitted.
            Dim dependsOn As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependedOnBy As Dictionary(Of Integer, ResultSet) = Nothing
            'develop the trees for dependency documentation
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                ' ComplexQuery results are looked up by objectKey, the assembly name. If that
                ' lookup throws, ProcessQuery logs the error and returns Nothing, and the tree is
                ' built from Nothing as if the switch were off.
                dependsOn = ProcessQuery("assembly dependencies", queries, QueryType.ComplexQuery, documenter.DbName, objectKey)
                dependedOnBy = ProcessQuery("Assemblies_DependantObjects", queries, QueryType.ComplexQuery, documenter.DbName, objectKey)
            End If
            ' Module rows are matched by comparing their major_id with this assembly's
            ' assembly_id; the objectKey argument has no effect for a SimpleQuery.
            Dim modules As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_LocalFilesLooq", queries, QueryType.SimpleQuery, documenter.DbName, objectKey)
            Dim moduleRows As List(Of KeyValuePair(Of Integer, ResultSet)) = (From m In modules
                                                                              Where ResultSetColumn.GetValue(ProcessColumn("major_id", m)) = ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr))
                                                                              Select m).ToList
            ' Type rows are matched on their own assembly_id column, unlike modules and
            ' permissions, which match on major_id.
            Dim types As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_Properties", queries, QueryType.SimpleQuery, documenter.DbName, objectKey)
            Dim typeRows As List(Of KeyValuePair(Of Integer, ResultSet)) = (From t In types
                                                                            Where ResultSetColumn.GetValue(ProcessColumn("assembly_id", t)) = ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr))
                                                                            Select t).ToList
            ' References are matched with ResultSetColumn.Equals on the two column objects rather
            ' than with = on their GetValue results as in the filters above.
            Dim references As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_FilesFromComputer", queries, QueryType.SimpleQuery, documenter.DbName, Nothing)
            Dim referenceRows As List(Of KeyValuePair(Of Integer, ResultSet)) = (From rf In references
                                                                                 Where ResultSetColumn.Equals(ProcessColumn("assembly_id", sr), ProcessColumn("assembly_id", rf))
                                                                                 Select rf).ToList
            ' The page is stored in assembly_dir, so its stylesheets, scripts, image and back link
            ' all use ../ paths. Every ProcessColumn call repeats the column lookup, so a missing
            ' column is logged once for each place it is used on the page.
            Dim outerel As XElement = <html>
                                              <head>
                                                  <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                                  <link rel="stylesheet" href="../styles/documenter.css" type="text/css"/>
                                                  <link rel="stylesheet" href="../styles/tree.css"/>
                                                  <script src="../scripts/jquery.js" type="text/javascript"></script>
                                                  <script src="../scripts/tree.js" type="text/javascript"></script>
                                                  <script src="../scripts/documenter.js" type="text/javascript"></script>
                                                  <script type="text/javascript">initTrees();</script>
                                                  <title>Assembly</title>
                                              </head>
                                              <body>
                                                  <h1><img src="../images/assembly.png" alt="assembly"/>Assembly: <%= ResultSetColumn.GetValue(ProcessColumn("name", sr)) %></h1>
                                                  <h2>assembly</h2>
                                                  <table id="sys.assemblies">
                                                      <tr>
                                                          <th>property</th>
                                                          <th>value</th>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("name", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("name", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("assembly_id", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("owner", sr)) %></td>
                                                          <td><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("principal_id", sr)), ResultSetColumn.GetValue(ProcessColumn("principal_type", sr)), ResultSetColumn.GetValue(ProcessColumn("owner", sr)), documenter.QueriesProxy, 2) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("permission_set_desc", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("permission_set_desc", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("clr_name", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("clr_name", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("is_visible", sr)) %></td>
                                                          <td><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("is_visible", sr)), 3) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("create_date", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("create_date", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("modify_date", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", sr)) %></td>
                                                      </tr>
                                                  </table>
                                                  <h2>modules</h2>
                                                  <%= BuildTwoColumnTable(moduleRows) %>
                                                  <h2>files for assembly</h2>
                                                  <table id="sys.assembly_files">
                                                      <tr>
                                                          <th><%= ProcessQueryHeader("Assemblies_FilesFromClr", "file_id", queries) %></th>
                                                          <th><%= ProcessQueryHeader("Assemblies_FilesFromClr", "name", queries) %></th>
                                                      </tr>
                                                      <%= From f In files Where ResultSetColumn.Equals(ProcessColumn("assembly_id", sr), ProcessColumn("assembly_id", f)) Select <tr>
                                                                                                                                                                             <td><%= ResultSetColumn.GetValue(ProcessColumn("file_id", f)) %></td>
                                                                                                                                                                             <td><%= ResultSetColumn.GetValue(ProcessColumn("name", f)) %></td>
                                                                                                                                                                         </tr> %>
                                                  </table>
                                                  <h2>referenced assemblies</h2>
                                                  <%= BuildReferencesTable(referenceRows, queries) %>
                                                  <h2>types</h2>
                                                  <%= BuildFourColumnTable(typeRows, queries) %>
                                                  <h2>permissions</h2>
                                                  <%= DocumenterHelper.ReturnObjectLevelPermissions(permissionList, sr, permissions, permissionNames, documenter.QueriesProxy, DocumenterHtml.HasErrors, "ASSEMBLY", documenter.DbName, documenter.ServerVersion, "assembly_id") %>
                                                  <h2>Objects that <%= ResultSetColumn.GetValue(ProcessColumn("name", sr)) %> depends on</h2>
                                                  <%= DocumenterHelper.BuildATree(dependsOn, assemblyId, queries, documenter, "dependson") %>
                                                  <h2>Objects that depend on <%= ResultSetColumn.GetValue(ProcessColumn("name", sr)) %>:</h2>
                                                  <%= DocumenterHelper.BuildATree(dependedOnBy, assemblyId, queries, documenter, "dependedonby") %>
                                                  <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("Script", sr))) %>
                                                  <div class="footer">Generated by the documenter.</div>
                                                  <a href="../assembliesindex.xml">Assemblies</a>
                                              </body>
                                          </html>
            ' The file path uses a backslash for the stored location, and the returned href uses a
            ' forward slash for the page link; both come from the same assembly_id. PathConcat's
            ' own result is discarded because the index row needs the relative link.
            DocumenterHelper.PathConcat(documenter.DbName, outerel, documenter.StoreDirectory.FullName, "assembly_dir\" & ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)).ToString & ".xml", False)
            Return "assembly_dir/" & ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)).ToString & ".xml"
        Catch ex As Exception
            ' The error is logged and flagged, and then an error page is written under the same
            ' name so the index row's link still resolves.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("Assembly documentation unavailable", "An error occurred building the assembly page.", ex))
            Try
                ' Reading assembly_id again can itself throw, for example when sr holds no usable
                ' ResultSet; the inner Try catches that case.
                DocumenterHelper.PathConcat(documenter.DbName, DocumenterHelper.ReturnErrorPage("The assembly page could not be built."), documenter.StoreDirectory.FullName, "assembly_dir\" & ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)).ToString & ".xml", False)
                Return "assembly_dir/" & ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)).ToString & ".xml"
            Catch inner As Exception
                ' Last resort when even the error page cannot be written; the returned value
                ' becomes the href of this assembly's index row.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Finds a column by name in the row's ResultSet and returns it, or Nothing. A missing or
    ''' unreadable column is logged with the query name, database and server version, and HasErrors
    ''' is set, but nothing is thrown. The Nothing is passed on to ResultSetColumn.GetValue or
    ''' GetHeader, which decide what the cell shows.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Declared before the Try so the Catch message can include the query name when it was read
        ' before the failure.
        Dim qn As String = String.Empty
        Try
            ' rs.Value is dereferenced here without ?., so a Nothing ResultSet throws at this line
            ' and is reported by the Catch with qn not yet set.
            qn = rs.Value.QueryName
            Dim handle = rs.Value?.GetColumnByName(column)
            ' A missing column is logged without an exception object, and the method still returns
            ' Nothing normally.
            If handle Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("Column unavailable",
                                                        String.Format("Column {0} was not found in query {1} for database {2} (server version {3}).",
                                                          column, qn, documenter.DbName, documenter.ServerVersion), Nothing))

            End If
            Return handle
        Catch e As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("Column unavailable",
                                                    String.Format("Column {0} could not be read from query {1} for database {2} (server version {3}).",
                                                      column, qn, documenter.DbName, documenter.ServerVersion), e))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored result rows of the named query for one database. SimpleQuery results are
    ''' indexed by database only; ComplexQuery results are indexed again by key, here an assembly
    ''' name. Any other QueryType leaves rl Nothing. Every failure, including an unknown query name,
    ''' is logged, sets HasErrors and returns Nothing. In this class that Nothing then fails at the
    ''' caller's first Count or enumeration, and that caller's Catch writes an error page.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList,
                                  qt As QueryType, ByRef DbName As String, ByRef key As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim rl As Dictionary(Of Integer, ResultSet) = Nothing
            If qt = QueryType.SimpleQuery Then
                ' QueryAs gives the stored query as its simple-result form; the Results indexer
                ' then selects this database's dictionary.
                rl = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery).Results(DbName)
            End If
            If qt = QueryType.ComplexQuery Then
                ' The second indexer selects one object's rows by key; an absent key surfaces as
                ' an exception handled below.
                rl = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.ComplexResultQuery).Results(DbName)(key)
            End If
            ' Also reached when the query exists but holds Nothing for this database or key; this
            ' case is logged without an inner exception.
            If rl Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("Query unavailable",
                                                        "The query returned no results.", Nothing))
            End If
            Return rl
        Catch e As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("Query unavailable",
                                                    String.Format("Query {0} could not be read (server version {1}).",
                                                                  query, documenter.ServerVersion), e))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads a column's display header from the query definition (QueryDetails) rather than from
    ''' result rows, so headers are available even when the query returned no rows. known is the
    ''' column name. On failure the error is logged and Nothing is returned, which leaves the th
    ''' element empty.
    ''' </summary>
    Private Function ProcessQueryHeader(ByRef query As String, ByRef known As String, ByRef queries As QueryList) As String
        Try
            Dim rl As String = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(known).Header
            Return rl
        Catch e As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("Query column unavailable",
                                                        String.Format("The header of query {0} column {1} could not be read for database {2} (server version {3}).",
                                                                      query, known, documenter.DbName, documenter.ServerVersion), e))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the same index as g1v90 but limits it to the assemblies whose ids are in the selected
    ''' object list, and links each row to a page built by General1v80_Layer2.
    ''' </summary>
    Private Function General1v80() As String
        Try
            Dim queries As QueryList = documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Assemblies)
            If queries Is Nothing Then
                Return Nothing
            End If
            ' These are the ids of the assemblies chosen for documentation; the join below
            ' compares them with each row's assembly_id.
            Dim selectedIds As List(Of String) = documenter.QueriesProxy.GetSelectedObjectIds("Assemblies")
            'General assembly info
            Dim qr As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery("Assemblies_Documentation", queries, QueryType.SimpleQuery, documenter.DbName, Nothing)
            ' The Join keeps only rows whose assembly_id equals a selected id, and a row appears
            ' once per matching id. A duplicated id therefore yields a duplicated index row and
            ' writes the detail page twice. With an empty selection, the no-assemblies page is
            ' written even if the database has assemblies.
            qr = (From Result In qr
                  Join id In selectedIds On ResultSetColumn.GetValue(ProcessColumn("assembly_id", Result)) Equals id
                  Select Result).AsEnumerable
            Dim tableel As XElement
            ' Count runs the join once, and the table literal runs it again. Only the second pass
            ' calls General1v80_Layer2, so each detail page is written during the literal.
            If qr.Count = 0 Then
                tableel = <html>
                                  <head>
                                      <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                      <link rel="stylesheet" href="styles/documenter.css" type="text/css"/>
                                      <title>Assembly documentation</title>
                                  </head>
                                  <body>
                                      <h1>Assemblies</h1>No assemblies were found in this database.</body>
                              </html>
                Return DocumenterHelper.PathConcat(documenter.DbName, tableel, documenter.StoreDirectory.FullName, "assembliesindex.xml", False)
            End If
            ' Same columns and row layout as g1v90's table; keep the two in step so both server
            ' versions render the same index.
            tableel = <html>
                              <head>
                                  <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                  <link rel="stylesheet" href="styles/documenter.css" type="text/css"/>
                                  <title>Assembly documentation</title>
                              </head>
                              <body>
                                  <h1>Assemblies</h1>
                                  <table id="sys.assemblies">
                                      <tr>
                                          <th></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "name", queries) %></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "owner", queries) %></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "permission_set_desc", queries) %></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "is_visible", queries) %></th>
                                          <th><%= ProcessQueryHeader("Assemblies_Documentation", "modify_date", queries) %></th>
                                      </tr>
                                      <%= From Result In qr Select <tr>
                                                                       <td><img src="images/assembly.png" alt="assembly"/></td>
                                                                       <td><!--assembly page link--><a href=<%= General1v80_Layer2(Result, queries) %>><%= ResultSetColumn.GetValue(ProcessColumn("name", Result)) %></a></td>
                                                                       <td><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("principal_id", Result)), ResultSetColumn.GetValue(ProcessColumn("principal_type", Result)), ResultSetColumn.GetValue(ProcessColumn("owner", Result)), documenter.QueriesProxy, 1) %></td>
                                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("permission_set_desc", Result)) %></td>
                                                                       <td><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("is_visible", Result)), 2) %></td>
                                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", Result)) %></td>
                                                                   </tr> %>
                                  </table>
                              </body>
                          </html>
            ' As in g1v90, this is saved only after each row's detail page has been written.
            Return DocumenterHelper.PathConcat(documenter.DbName, tableel, documenter.StoreDirectory.FullName, "assembliesindex.xml", False)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("Assembly documentation unavailable", "An error occurred building the assemblies index.", ex))
            ' The fallback still writes assembliesindex.xml so that links to the index resolve.
            Return DocumenterHelper.PathConcat(documenter.DbName, DocumenterHelper.ReturnErrorPage("Assembly documentation"), documenter.StoreDirectory.FullName, "assembliesindex.xml", False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same detail page as g1v90Layer2 plus one extra property row, is_user_defined. The
    ''' Assemblies_Documentation rows for this version need that column, or ProcessColumn logs it as
    ''' missing.
    ''' </summary>
    Private Function General1v80_Layer2(ByVal sr As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Try
            ' KeyValuePair is a structure, so current is a copy with the same key and the same
            ' ResultSet reference as sr; the file and reference filters use it in place of sr.
            Dim current As KeyValuePair(Of Integer, ResultSet) = sr
            Dim objectKey As String = String.Concat(New String() {ResultSetColumn.GetValue(ProcessColumn("name", sr))})
            Dim assemblyId As String = ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr))
            Dim files As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_FilesFromClr", queries, QueryType.SimpleQuery, documenter.DbName, Nothing)
            Dim permissions As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_Permissions", queries, QueryType.SimpleQuery, documenter.DbName, Nothing)
            ' Same permission filtering as g1v90Layer2; the loop below again removes repeated
            ' triples that the array Distinct keeps.
            Dim permissionRows As IEnumerable(Of String()) = From p In permissions
                                                             Where ResultSetColumn.GetValue(ProcessColumn("major_id", p)) = ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr))
                                                             Order By ResultSetColumn.GetValue(ProcessColumn("grantee", p))
                                                             Select New String() {ResultSetColumn.GetValue(ProcessColumn("grantee", p)), ResultSetColumn.GetValue(ProcessColumn("permission_name", p)), ResultSetColumn.GetValue(ProcessColumn("state_desc", p))}
                                                             Distinct
            Dim permissionList As New List(Of List(Of String))
            For Each row As String() In permissionRows
                Dim values As New List(Of String)
                For Each value As String In row
                    values.Add(value)
                Next
                Dim found As Boolean = False
                For Each existing As List(Of String) In permissionList
                    If existing.SequenceEqual(values) Then
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    permissionList.Add(values)
                End If
            Next
            Dim permissionNames As New List(Of String)
            permissionNames.Add("CONTROL")
            permissionNames.Add("REFERENCES")
            permissionNames.Add("TAKE OWNERSHIP")
            permissionNames.Add("VIEW DEFINITION")
            permissionNames.Add("ALTER")
            Dim dependsOn As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependedOnBy As Dictionary(Of Integer, ResultSet) = Nothing
            'develop the trees for dependency documentation
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                ' Same per-name lookups as in g1v90Layer2; a failed lookup gives Nothing and an
                ' empty tree.
                dependsOn = ProcessQuery("assembly dependencies", queries, QueryType.ComplexQuery, documenter.DbName, objectKey)
                dependedOnBy = ProcessQuery("Assemblies_DependantObjects", queries, QueryType.ComplexQuery, documenter.DbName, objectKey)
            End If
            Dim modules As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_LocalFilesLooq", queries, QueryType.SimpleQuery, documenter.DbName, objectKey)
            Dim moduleRows As List(Of KeyValuePair(Of Integer, ResultSet)) = (From m In modules
                                                                              Where ResultSetColumn.GetValue(ProcessColumn("major_id", m)) = ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr))
                                                                              Select m).ToList
            Dim types As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_Properties", queries, QueryType.SimpleQuery, documenter.DbName, objectKey)
            Dim typeRows As List(Of KeyValuePair(Of Integer, ResultSet)) = (From t In types
                                                                            Where ResultSetColumn.GetValue(ProcessColumn("assembly_id", t)) = ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr))
                                                                            Select t).ToList
            Dim references As Dictionary(Of Integer, ResultSet) = ProcessQuery("Assemblies_FilesFromComputer", queries, QueryType.SimpleQuery, documenter.DbName, Nothing)
            ' References are matched on current's assembly_id, which is the same value as sr's.
            Dim referenceRows As List(Of KeyValuePair(Of Integer, ResultSet)) = (From rf In references
                                                                                 Where ResultSetColumn.Equals(ProcessColumn("assembly_id", current), ProcessColumn("assembly_id", rf))
                                                                                 Select rf).ToList
            ' This page differs from the g1v90Layer2 page only by the is_user_defined row and the
            ' two generated-section comments, which become XML comment nodes in the stored file.
            Dim outerel As XElement = <html>
                                              <head>
                                                  <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                                  <link rel="stylesheet" href="../styles/documenter.css" type="text/css"/>
                                                  <link rel="stylesheet" href="../styles/tree.css"/>
                                                  <script src="../scripts/jquery.js" type="text/javascript"></script>
                                                  <script src="../scripts/tree.js" type="text/javascript"></script>
                                                  <script src="../scripts/documenter.js" type="text/javascript"></script>
                                                  <script type="text/javascript">initTrees();</script>
                                                  <title>Assembly</title>
                                              </head>
                                              <body>
                                                  <h1><img src="../images/assembly.png" alt="assembly"/>Assembly: <%= ResultSetColumn.GetValue(ProcessColumn("name", sr)) %></h1>
                                                  <h2>assembly</h2>
                                                  <table id="sys.assemblies">
                                                      <tr>
                                                          <th>property</th>
                                                          <th>value</th>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("name", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("name", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("assembly_id", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("owner", sr)) %></td>
                                                          <td><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("principal_id", sr)), ResultSetColumn.GetValue(ProcessColumn("principal_type", sr)), ResultSetColumn.GetValue(ProcessColumn("owner", sr)), documenter.QueriesProxy, 2) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("permission_set_desc", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("permission_set_desc", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("clr_name", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("clr_name", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("is_visible", sr)) %></td>
                                                          <td><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("is_visible", sr)), 3) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("is_user_defined", sr)) %></td>
                                                          <td><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("is_user_defined", sr)), 3) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("create_date", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("create_date", sr)) %></td>
                                                      </tr>
                                                      <tr>
                                                          <td><%= ResultSetColumn.GetHeader(ProcessColumn("modify_date", sr)) %></td>
                                                          <td><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", sr)) %></td>
                                                      </tr>
                                                  </table>
                                                  <h2>modules</h2>
                                                  <%= BuildTwoColumnTable(moduleRows) %>
                                                  <h2>files for assembly</h2>
                                                  <!--generated section-->
                                                  <table id="sys.assembly_files">
                                                      <tr>
                                                          <th><%= ProcessQueryHeader("Assemblies_FilesFromClr", "file_id", queries) %></th>
                                                          <th><%= ProcessQueryHeader("Assemblies_FilesFromClr", "name", queries) %></th>
                                                      </tr>
                                                      <%= From f In files Where ResultSetColumn.Equals(ProcessColumn("assembly_id", current), ProcessColumn("assembly_id", f)) Select <tr>
                                                                                                                                                                                  <td><%= ResultSetColumn.GetValue(ProcessColumn("file_id", f)) %></td>
                                                                                                                                                                                  <td><%= ResultSetColumn.GetValue(ProcessColumn("name", f)) %></td>
                                                                                                                                                                              </tr> %>
                                                  </table>
                                                  <h2>referenced assemblies</h2>
                                                  <!--generated section-->
                                                  <%= BuildReferencesTable(referenceRows, queries) %>
                                                  <h2>types</h2>
                                                  <%= BuildFourColumnTable(typeRows, queries) %>
                                                  <h2>permissions</h2>
                                                  <%= DocumenterHelper.ReturnObjectLevelPermissions(permissionList, sr, permissions, permissionNames, documenter.QueriesProxy, DocumenterHtml.HasErrors, "ASSEMBLY", documenter.DbName, documenter.ServerVersion, "assembly_id") %>
                                                  <h2>Objects that <%= ResultSetColumn.GetValue(ProcessColumn("name", sr)) %> depends on</h2>
                                                  <%= DocumenterHelper.BuildATree(dependsOn, assemblyId, queries, documenter, "dependson") %>
                                                  <h2>Objects that depend on <%= ResultSetColumn.GetValue(ProcessColumn("name", sr)) %>:</h2>
                                                  <%= DocumenterHelper.BuildATree(dependedOnBy, assemblyId, queries, documenter, "dependedonby") %>
                                                  <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("Script", sr))) %>
                                                  <div class="footer">Generated by the documenter.</div>
                                                  <a href="../assembliesindex.xml">Assemblies</a>
                                              </body>
                                          </html>
            ' Same file name and returned href scheme as the other version, so the index links and
            ' the ./id.xml reference links match either way.
            DocumenterHelper.PathConcat(documenter.DbName, outerel, documenter.StoreDirectory.FullName, "assembly_dir\" & ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)).ToString & ".xml", False)
            Return "assembly_dir/" & ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)).ToString & ".xml"
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("Assembly documentation unavailable", "An error occurred building the assembly page.", ex))
            Try
                ' Writes an error page under the same name as the detail page so the index link
                ' still resolves; a second failure falls through to ReturnMainErrorPage.
                DocumenterHelper.PathConcat(documenter.DbName, DocumenterHelper.ReturnErrorPage("The assembly page could not be built."), documenter.StoreDirectory.FullName, "assembly_dir\" & ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)).ToString & ".xml", False)
                Return "assembly_dir/" & ResultSetColumn.GetValue(ProcessColumn("assembly_id", sr)).ToString & ".xml"
            Catch inner As Exception
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Shows the module rows as object and class columns, or a "no modules" span when the list is
    ''' empty. And evaluates both operands, so rows must not be Nothing; the callers pass lists
    ''' built with ToList.
    ''' </summary>
    Private Function BuildTwoColumnTable(ByRef rows As List(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        If Not (rows Is Nothing) And rows.Count > 0 Then
            ' Unlike the other tables, the header cells are fixed text and are not read through
            ' ProcessQueryHeader; each data row takes object_name and assembly_class from its own
            ' row.
            Dim table As XElement = New XElement(XmlXNames.Table,
                                                 New XElement(XmlXNames.Tr, New XElement(XmlXNames.Th, "object"), New XElement(XmlXNames.Th, "class")),
                                                 From row In rows Select New XElement(XmlXNames.Tr,
                                                                                      New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn("object_name", row))),
                                                                                      New XElement(XmlXNames.Td, ResultSetColumn.GetValue(ProcessColumn("assembly_class", row)))))
            Return table
        End If
        Return New XElement(XmlXNames.Span, "no modules")
    End Function

    Private Function BuildReferencesTable(ByRef rows As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef queries As QueryList) As XElement
        If Not (rows Is Nothing) And rows.Count > 0 Then
            ' Lists the referenced assemblies. A name becomes a link only when GetObjectIdCount
            ' for its referenced_assembly_id under the Assemblies type is above zero; otherwise it
            ' stays plain text. The link is a sibling file in assembly_dir, so id 7 gives ./7.xml.
            ' objectCount is computed once per row. IIf evaluates both branches, so the A element
            ' is built for every row and is discarded when the count is zero.
            Dim table As XElement = New XElement(XmlXNames.Table,
                                                 New XElement(XmlXNames.Tr, New XElement(XmlXNames.Th), New XElement(XmlXNames.Th, ProcessQueryHeader("Assemblies_FilesFromComputer", "referenced_assembly_name", queries))),
                                                 From row In rows
                                                 Let objectCount = documenter.QueriesProxy.GetObjectIdCount(ObjectSelectorComponent.DocumentedTypes.Assemblies, ResultSetColumn.GetValue(ProcessColumn("referenced_assembly_id", row)))
                                                 Select New XElement(XmlXNames.Tr,
                                                                     New XElement(XmlSharedElements.AssemblyImageLevel3),
                                                                     New XElement(XmlXNames.Td, IIf(objectCount > 0,
                                                                                                    New XElement(XmlXNames.A, New XAttribute("href", "./" & ResultSetColumn.GetValue(ProcessColumn("referenced_assembly_id", row)) & ".xml"), ResultSetColumn.GetValue(ProcessColumn("referenced_assembly_name", row))),
                                                                                                    ResultSetColumn.GetValue(ProcessColumn("referenced_assembly_name", row))))))
            Return table
        End If
        ' Returned as an element so the page's embedded expression puts this message where the
        ' table would be.
        Return New XElement(XmlXNames.Span, "no referenced assemblies")
    End Function

    ''' <summary>
    ''' Builds the types table by hand: four headers from the Assemblies_Properties definition, then
    ''' one row per type with cells in the same order. A new column needs both a header and a cell
    ''' added at matching positions. rows must not be Nothing, because Count is read directly.
    ''' </summary>
    Private Function BuildFourColumnTable(ByVal rows As List(Of KeyValuePair(Of Integer, ResultSet)), ByVal queries As QueryList) As XElement
        If rows.Count > 0 Then
            Dim table As New XElement("table")
            Dim headerRow As New XElement("tr")
            ' Headers come from the query definition, so they show even when a column is missing
            ' from the result rows; a failed header read leaves that th element empty.
            Dim header1 As New XElement("th", ProcessQueryHeader("Assemblies_Properties", "type_name", queries))
            Dim header2 As New XElement("th", ProcessQueryHeader("Assemblies_Properties", "assembly_class", queries))
            Dim header3 As New XElement("th", ProcessQueryHeader("Assemblies_Properties", "schema_name", queries))
            Dim header4 As New XElement("th", ProcessQueryHeader("Assemblies_Properties", "max_length", queries))
            headerRow.Add(header1)
            headerRow.Add(header2)
            headerRow.Add(header3)
            headerRow.Add(header4)
            table.Add(headerRow)
            ' Each cell reads its column through ProcessColumn, so a missing column is logged once
            ' per row and the cell gets whatever GetValue returns for Nothing.
            For Each row As KeyValuePair(Of Integer, ResultSet) In rows
                Dim dataRow As New XElement("tr")
                Dim cell1 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("type_name", row)))
                Dim cell2 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("assembly_class", row)))
                Dim cell3 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("schema_name", row)))
                Dim cell4 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("max_length", row)))
                dataRow.Add(cell1)
                dataRow.Add(cell2)
                dataRow.Add(cell3)
                dataRow.Add(cell4)
                table.Add(dataRow)
            Next
            Return table
        End If
        ' Reached when no type row matched this assembly; the span takes the table's place on the
        ' page.
        Dim emptyMessage As XElement = <span>no types</span>
        Return emptyMessage
    End Function

End Class
