' Builds the certificate permission pages of the HTML documentation for one database. General
' picks a builder pair by the document's formatted server version. The summary builder fetches the
' certificate query results through ProcessQuery, keeps only rows whose crt_name is among the
' selected certificate ids, and lays them out as an XElement. While that summary is still being
' built, it calls the per-certificate builder once for each row. Row values are read through
' ProcessColumn plus ResultSetColumn.GetValue or GetHeader, and each Try block reports trouble by
' setting the shared DocumenterHtml.HasErrors flag and logging to ErrorLogger, so callers get
' Nothing or an error page instead of an exception.
Imports System.Xml.Linq
Imports ErrorLibrary
Imports DocumenterTypes
Imports SqlDocQueries
Imports SqlDocQueries.Query.Queries
Imports ObjectSelectorComponent
Imports SqlTools

Public Class Certificates
    ''' <summary>
    ''' Owning document; every builder reads DbName, ServerVersion, FormattedServerVersion,
    ''' QueriesProxy and StoreDirectory from it, so it must be set before any method runs.
    ''' </summary>
    Private doc As DocumenterHtml = Nothing

    ''' <summary>
    ''' Keeps the document reference for later calls; ByRef has no effect beyond this assignment
    ''' because only the reference is stored.
    ''' </summary>
    Public Sub New(ByRef doc As DocumenterHtml)
        Me.doc = doc
    End Sub

    ''' <summary>
    ''' Looks up one named column in the result set carried by the pair's Value. It returns the
    ''' column or Nothing, and never throws: a missing column and any exception both set HasErrors
    ''' and log, with the query name in the message when it could be read.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As SqlDocQueries.ResultSetColumn
        Dim queryName As String = String.Empty
        Try
            queryName = rs.Value.QueryName
            ' A pair whose Value is Nothing yields Nothing here and is then reported by the
            ' not-found branch below.
            Dim col = If(rs.Value IsNot Nothing, rs.Value.GetColumnByName(column), Nothing)
            ' A column name absent from the result set is logged, but Nothing is still returned,
            ' so callers must accept a Nothing column.
            If col Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("-421637300",
                                                        String.Format("Could not locate the column '{0}' in the {1} query result for the '{2}' database on Server version {3}",
                                                                      column, queryName, doc.DbName, doc.ServerVersion)))
            End If
            Return col
        Catch ex As Exception
            ' Any failure during the lookup is logged with the inner exception attached, then
            ' control falls through to the Nothing return below.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("-421637300",
                                                    String.Format("There was an issue attempting to pull the column '{0}' from the {1} query within the '{2}' database on Server version {3}",
                                                                  column, queryName, doc.DbName, doc.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the per-row results of one named query for the given database, as a dictionary from
    ''' integer key to ResultSet. Nothing comes back when the query type is not handled, the lookup
    ''' returns nothing, or anything throws; each case sets HasErrors and logs.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As SqlDocQueries.QueryList, ByVal qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim queryResults As Dictionary(Of Integer, ResultSet) = Nothing
            ' Only QueryType.SimpleQuery is handled; any other type leaves queryResults as Nothing
            ' and goes to the error branch below.
            If qt = QueryType.SimpleQuery Then
                ' A query name missing from QueryDictionary throws here and is caught below, so an
                ' unknown name gives Nothing rather than an exception.
                queryResults = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery)().Results(DbName)
            End If

            ' An empty lookup is logged, but Nothing is still returned; callers joining or
            ' iterating over the result will raise inside their own Try blocks.
            If queryResults Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("-421637348",
                                                        "The results for the query returned nothing for the database"))
            End If

            Return queryResults
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("-421637348",
                                                    String.Format("There was an issue gathering the query results for the '{0}' query on Server version {1}",
                                                                  query, doc.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the Header text of one column from a query's declared result set, not from live
    ''' results. The first argument names the query in qs and the second names the column. It is
    ''' used for the column captions of the summary table.
    ''' </summary>
    Private Function ReturnObjectLevelPermissionHeader(ByRef queries As String, ByRef query As String, ByRef qs As SqlDocQueries.QueryList) As String
        Try
            ' Any link in this chain that is missing throws; the Catch logs and the method returns
            ' Nothing, which leaves an empty text cell.
            Dim colHeader As String = qs.QueryDictionary(queries).QueryDetails.ResultSet.GetColumnByName(query).Header
            Return colHeader
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("-421637331",
                                                    String.Format("There was an issue locating the column '{0}' in the header's collection for the query {1} in the DB {2} on Server version {3}",
                                                                  queries, query, doc.DbName, doc.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Dispatches on the document's formatted server version: Sql2008 goes to _03 and Sql2005 goes
    ''' to _05.
    ''' </summary>
    Public Function General() As String
        Dim rv As String = Nothing
        If doc.FormattedServerVersion = SqlServerVersion.Sql2008 Then
            rv = _03()

        ElseIf doc.FormattedServerVersion = SqlServerVersion.Sql2005 Then
            rv = _05()

        End If

        ' Any other version matches neither branch, so the result is Nothing and no certificate
        ' page is built.
        Return rv
    End Function

    ''' <summary>
    ''' Builds the summary page of all selected certificates and returns the value of
    ''' DocumenterHelper.PathConcat for it. Each summary row calls _05(r, queries), which builds
    ''' that certificate's detail page and returns the text placed in the row's TrusteeType
    ''' attribute.
    ''' </summary>
    Private Function _05() As String
        Try

            ' No query list for certificates means there is nothing to document, so the method
            ' returns Nothing without writing either page.
            Dim queries As QueryList = doc.QueriesProxy.GetQueries(DocumentedTypes.Certificates)

            If queries Is Nothing Then
                Return Nothing
            End If

            ' Only certificates the user selected under "[Certificates]" are kept by the join
            ' below.
            Dim certificateIds As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds("[Certificates]")

            ' Nothing from ProcessQuery makes the join on the next line raise, and the Catch then
            ' returns the error page.
            Dim rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery("Certificates_Documentation", queries, QueryType.SimpleQuery, doc.DbName)

            ' Inner join on crt_name: with the selection {"CertA"} and result rows named CertA,
            ' CertB and CertA, two rows remain in result order. The query is deferred, so each
            ' later enumeration runs it again, calling ProcessColumn again.
            rs = (From r In rs Join c In certificateIds On ResultSetColumn.GetValue(ProcessColumn("crt_name", r)) Equals c Select r).AsEnumerable

            ' Count enumerates the join once; the embedded query in the summary enumerates it a
            ' second time.
            If rs.Count > 0 Then

                ' First Message holds the column captions; then each remaining row adds one
                ' Message. Building that Message calls _05(r, queries), so detail pages are
                ' produced during construction of this element, before the summary itself is
                ' passed on.
                Dim window As XElement = <ObjectLevelPermissions>
                                             <PermissionHeader>
                                                 <cell headertext="Certificates" type="text"/>
                                                 <Permission ObjectName="Certificate Name" TrusteeType="Certificate Type" Permissions="Permissions"/>
                                                 <row>-421637480</row>
                                             </PermissionHeader>
                                             <PermissionName>
                                                 <ComplianceControl>-421637499</ComplianceControl>
                                                 <Messages Permission_Name="GetCertificates">
                                                     <Message>
                                                         <text></text>
                                                         <text><%= ReturnObjectLevelPermissionHeader("Certificates_Documentation", "-421641816", queries) %></text>
                                                         <text><%= ReturnObjectLevelPermissionHeader("Certificates_Documentation", "-421637197", queries) %></text>
                                                         <text><%= ReturnObjectLevelPermissionHeader("Certificates_Documentation", "-421638430", queries) %></text>
                                                     </Message>
                                                     <%= From r In rs Select <Message>
                                                                                 <value><NestedComplianceChecks Permission_State="-421637133" Count="-421637238"/></value>
                                                                                 <value><NestedComplianceCheck TrusteeType=<%= _05(r, queries) %>><%= ResultSetColumn.GetValue(ProcessColumn("-421641816", r)) %></NestedComplianceCheck></value>
                                                                                 <value><%= ResultSetColumn.GetValue(ProcessColumn("-421637197", r)) %></value>
                                                                                 <value><%= ResultSetColumn.GetValue(ProcessColumn("-421638430", r)) %></value>
                                                                             </Message> %>
                                                 </Messages>
                                             </PermissionName>
                                         </ObjectLevelPermissions>

                ' The same "PermissionsDataSource" name is used by the populated, empty and error
                ' forms, so exactly one of them is produced per call.
                Return DocumenterHelper.PathConcat(doc.DbName, window, doc.StoreDirectory.FullName, "PermissionsDataSource", False)
            End If

            ' Reached when no selected certificate matches any result row: the same header, with
            ' no Messages block.
            Dim emptyWindow As XElement = <ObjectLevelPermissions>
                                              <PermissionHeader>
                                                  <cell headertext="Certificates" type="text"/>
                                                  <Permission ObjectName="Certificate Name" TrusteeType="Certificate Type" Permissions="Permissions"/>
                                                  <row>-421637480</row>
                                              </PermissionHeader>
                                              <PermissionName><ComplianceControl>-421637499</ComplianceControl>-421637554</PermissionName>
                                          </ObjectLevelPermissions>

            Return DocumenterHelper.PathConcat(doc.DbName, emptyWindow, doc.StoreDirectory.FullName, "PermissionsDataSource", False)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("-421637580", "There was an issue creating the certificate permission files",
                                                ex))
            ' On any failure the summary slot still receives a page, the error page, so the caller
            ' gets a string rather than an exception.
            Return DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage("-421637480"), doc.StoreDirectory.FullName, "PermissionsDataSource", False)
        End Try
    End Function

#Region " 2005 "
    ''' <summary>
    ''' Builds the detail page for one certificate row and returns the text used as that row's
    ''' TrusteeType attribute in the summary. It runs its query afresh for every certificate, keeps
    ''' the rows tied to this certificate's crt_name, removes duplicates, and passes them to
    ''' DocumenterHelper.ReturnObjectLevelPermissions together with the five column names.
    ''' </summary>
    Private Function _05(ByVal r As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Try

            ' Run once per summary row, so N selected certificates mean N executions of the same
            ' query lookup.
            Dim results As Dictionary(Of Integer, ResultSet) = ProcessQuery("-421636640", queries, QueryType.SimpleQuery, doc.DbName)
            ' Rows are matched on crt_name and sorted by usr_name, and each becomes a
            ' three-element string array. Distinct compares arrays by reference, so equal contents
            ' survive it; the loop below removes those.
            Dim certificateRows As IEnumerable(Of String()) = (From rows In results
                                                              Where ResultSetColumn.GetValue(ProcessColumn("-421642021", rows)) = ResultSetColumn.GetValue(ProcessColumn("crt_name", r))
                                                              Order By ResultSetColumn.GetValue(ProcessColumn("usr_name", rows))
                                                              Select New String() {ResultSetColumn.GetValue(ProcessColumn("usr_name", rows)), ResultSetColumn.GetValue(ProcessColumn("-421638753", rows)), ResultSetColumn.GetValue(ProcessColumn("login_name", rows))}).Distinct

            ' Content-based dedupe that keeps the usr_name order: arrays {"u1","r","l1"},
            ' {"u1","r","l1"}, {"u2","r","l2"} give two lists, since the second matches the first.
            Dim objects As List(Of List(Of String)) = New List(Of List(Of String))
            For Each o As String() In certificateRows

                Dim newObj As List(Of String) = New List(Of String)
                For Each s As String In o
                    newObj.Add(s)
                Next

                ' Set when an equal list is already in objects; only lists with no match are
                ' added.
                Dim unique As Boolean = False
                For Each lst As List(Of String) In objects
                    If lst.SequenceEqual(newObj) Then
                        unique = True
                        Exit For
                    End If
                Next

                If Not unique Then
                    objects.Add(newObj)

                End If

            Next

            ' Column names handed to ReturnObjectLevelPermissions along with the deduplicated
            ' rows; their order is the order in which they are passed.
            Dim columns As List(Of String) = New List(Of String)
            columns.Add("ColumnOwner")
            columns.Add("ColumnPermissionDenied")
            columns.Add("ColumnPermissionGranted")
            columns.Add("ColumnPermissionGrantedWithGrantOption")
            columns.Add("ColumnPermissionRevoked")

            ' Detail layout: a header, a name/value Message per certificate column, two rows left
            ' to ReturnRowIfHasValue, then the permission table built from objects and results,
            ' with a footer.
            Dim window As XElement = <ObjectLevelPermissions>
                                         <PermissionHeader>
                                             <cell headertext="Certificates" type="text"/>
                                             <Permission ObjectName="Certificate Name" TrusteeType="-421640931" Permissions="Permissions"/>
                                             <row>-421636736</row>
                                         </PermissionHeader>
                                         <PermissionName>
                                             <ComplianceControl><NestedComplianceChecks Permission_State="-421636686" Count="-421637238"/>-421636794<%= ResultSetColumn.GetValue(ProcessColumn("-421641816", r)) %></ComplianceControl>
                                             <Heading>-421640334</Heading>
                                             <Messages Permission_Name="GetCertificates">
                                                 <Message><text>-421640430</text><text>-421638418</text></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421641816", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421641816", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("crt_name", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("crt_name", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421641867", r)) %></value><value><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("-421641891", r)), ResultSetColumn.GetValue(ProcessColumn("login_name", r)), ResultSetColumn.GetValue(ProcessColumn("-421641867", r)), doc.QueriesProxy, 2) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421638430", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421638430", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636750", r)) %></value><value><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("-421636750", r)), 3) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421637197", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421637197", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636851", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421636851", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636801", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421636801", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636826", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421636826", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636911", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421636911", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421638482", r)) %></value><value><Detail Kind="-421638496"><%= ResultSetColumn.GetValue(ProcessColumn("-421638482", r)) %></Detail></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421638573", r)) %></value><value><Detail Kind="-421638496"><%= ResultSetColumn.GetValue(ProcessColumn("-421638573", r)) %></Detail></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421638465", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421638465", r)) %></value></Message>
                                                 <%= DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("-421638640", r)), ResultSetColumn.GetValue(ProcessColumn("-421638640", r))) %>
                                                 <%= DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("-421636925", r)), ResultSetColumn.GetValue(ProcessColumn("-421636925", r))) %>
                                             </Messages>
                                             <Heading>-421640565</Heading>
                                             <%= DocumenterHelper.ReturnObjectLevelPermissions(objects, r, results, columns, doc.QueriesProxy, DocumenterHtml.HasErrors, "-421636896", doc.DbName, doc.ServerVersion, "crt_name") %>
                                             <Footer Kind="-421639736">-421639682</Footer>
                                             <NestedComplianceCheck TrusteeType="-421639697">-421637499</NestedComplianceCheck>
                                         </PermissionName>
                                     </ObjectLevelPermissions>

            ' The value returned by PathConcat is discarded here; the caller gets the separate
            ' string built on the next line.
            DocumenterHelper.PathConcat(doc.DbName, window, doc.StoreDirectory.FullName, "-421636935" & ResultSetColumn.GetValue(ProcessColumn("crt_name", r)).ToString & "-421639756", False)
            ' The certificate name sits between two fixed pieces; the summary places this string
            ' in the row's TrusteeType attribute.
            Return "-421639768" & ResultSetColumn.GetValue(ProcessColumn("crt_name", r)).ToString & "-421639756"

        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("-421637580", "-421637030",
                                                ex))
            ' Second attempt with the error page under the same certificate-based name; it needs
            ' crt_name to be readable from r.
            Try
                DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage("-421637480"), doc.StoreDirectory.FullName, "-421636935" & ResultSetColumn.GetValue(ProcessColumn("crt_name", r)).ToString & "-421639756", False)
                Return "-421639768" & ResultSetColumn.GetValue(ProcessColumn("crt_name", r)).ToString & "-421639756"
            Catch exc As Exception
                ' If even the error page cannot be produced, the row receives the main error page
                ' text instead.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Same steps as _05() in the same order, reached for Sql2008; its summary rows call _03(r,
    ''' queries) for their detail pages, so a change to one builder generally needs matching in the
    ''' other.
    ''' </summary>
    Private Function _03() As String
        Try

            Dim queries As QueryList = doc.QueriesProxy.GetQueries(DocumentedTypes.Certificates)

            If queries Is Nothing Then
                Return Nothing
            End If

            ' Only certificates the user selected under "[Certificates]" are documented. An empty
            ' selection leads to the empty page below.
            Dim certificateIds As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds("[Certificates]")

            ' Nothing here makes the join below raise, and the Catch returns the error page.
            Dim rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery("Certificates_Documentation", queries, QueryType.SimpleQuery, doc.DbName)

            ' Deferred join on crt_name against the selection; each enumeration re-runs it along
            ' with its ProcessColumn calls.
            rs = (From r In rs Join c In certificateIds On ResultSetColumn.GetValue(ProcessColumn("crt_name", r)) Equals c Select r).AsEnumerable

            ' Count enumerates once, and the embedded query in the summary enumerates again.
            If rs.Count > 0 Then
                ' Each row Message calls _03(r, queries) while this element is being built, so
                ' per-certificate pages come before the summary.
                Dim window As XElement = <ObjectLevelPermissions>
                                             <PermissionHeader>
                                                 <cell headertext="Certificates" type="text"/>
                                                 <Permission ObjectName="Certificate Name" TrusteeType="Certificate Type" Permissions="Permissions"/>
                                                 <row>-421637480</row>
                                             </PermissionHeader>
                                             <PermissionName>
                                                 <ComplianceControl>-421637499</ComplianceControl>
                                                 <Messages Permission_Name="GetCertificates">
                                                     <Message>
                                                         <text></text>
                                                         <text><%= ReturnObjectLevelPermissionHeader("Certificates_Documentation", "-421641816", queries) %></text>
                                                         <text><%= ReturnObjectLevelPermissionHeader("Certificates_Documentation", "-421637197", queries) %></text>
                                                         <text><%= ReturnObjectLevelPermissionHeader("Certificates_Documentation", "-421638430", queries) %></text>
                                                     </Message>
                                                     <%= From r In rs Select <Message>
                                                                                 <value><NestedComplianceChecks Permission_State="-421637133" Count="-421637238"/></value>
                                                                                 <value><NestedComplianceCheck TrusteeType=<%= _03(r, queries) %>><%= ResultSetColumn.GetValue(ProcessColumn("-421641816", r)) %></NestedComplianceCheck></value>
                                                                                 <value><%= ResultSetColumn.GetValue(ProcessColumn("-421637197", r)) %></value>
                                                                                 <value><%= ResultSetColumn.GetValue(ProcessColumn("-421638430", r)) %></value>
                                                                             </Message> %>
                                                 </Messages>
                                             </PermissionName>
                                         </ObjectLevelPermissions>

                ' Populated, empty and error forms all go to "PermissionsDataSource", so one of
                ' them is produced per call.
                Return DocumenterHelper.PathConcat(doc.DbName, window, doc.StoreDirectory.FullName, "PermissionsDataSource", False)
            End If

            ' No selected certificate matched a result row, so only the header is laid out,
            ' without Messages.
            Dim emptyWindow As XElement = <ObjectLevelPermissions>
                                              <PermissionHeader>
                                                  <cell headertext="Certificates" type="text"/>
                                                  <Permission ObjectName="Certificate Name" TrusteeType="Certificate Type" Permissions="Permissions"/>
                                                  <row>-421637480</row>
                                              </PermissionHeader>
                                              <PermissionName><ComplianceControl>-421637499</ComplianceControl>-421637554</PermissionName>
                                          </ObjectLevelPermissions>

            Return DocumenterHelper.PathConcat(doc.DbName, emptyWindow, doc.StoreDirectory.FullName, "PermissionsDataSource", False)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("-421637580", "There was an issue creating the certificate permission files",
                                                ex))
            ' Any failure still yields the error page under the summary name, so the caller gets a
            ' string.
            Return DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage("-421637480"), doc.StoreDirectory.FullName, "PermissionsDataSource", False)
        End Try
    End Function

#Region " 2008 "
    ''' <summary>
    ''' Detail builder paired with _03(), with the same steps as _05(r, queries): re-run the query,
    ''' filter by crt_name, dedupe, lay out the detail page, and return the TrusteeType text.
    ''' </summary>
    Private Function _03(ByVal r As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Try

            ' Executed once for each summary row, not once in total.
            Dim results As Dictionary(Of Integer, ResultSet) = ProcessQuery("-421636640", queries, QueryType.SimpleQuery, doc.DbName)
            Dim certificateRows As IEnumerable(Of String()) = (From rows In results
                                                              Where ResultSetColumn.GetValue(ProcessColumn("-421642021", rows)) = ResultSetColumn.GetValue(ProcessColumn("crt_name", r))
                                                              Order By ResultSetColumn.GetValue(ProcessColumn("usr_name", rows))
                                                              Select New String() {ResultSetColumn.GetValue(ProcessColumn("usr_name", rows)), ResultSetColumn.GetValue(ProcessColumn("-421638753", rows)), ResultSetColumn.GetValue(ProcessColumn("login_name", rows))}).Distinct

            ' Distinct above keeps equal-content arrays apart because it compares references; this
            ' loop keeps the first of each equal sequence in usr_name order.
            Dim objects As List(Of List(Of String)) = New List(Of List(Of String))
            For Each o As String() In certificateRows

                Dim newObj As List(Of String) = New List(Of String)
                For Each s As String In o
                    newObj.Add(s)
                Next

                Dim unique As Boolean = False
                ' The flag is set when an equal list is already present; such duplicates are
                ' skipped.
                For Each lst As List(Of String) In objects
                    If lst.SequenceEqual(newObj) Then
                        unique = True
                        Exit For
                    End If
                Next

                If Not unique Then
                    objects.Add(newObj)

                End If

            Next

            ' Five column names, in the order passed to ReturnObjectLevelPermissions.
            Dim columns As List(Of String) = New List(Of String)
            columns.Add("ColumnOwner")
            columns.Add("ColumnPermissionDenied")
            columns.Add("ColumnPermissionGranted")
            columns.Add("ColumnPermissionGrantedWithGrantOption")
            columns.Add("ColumnPermissionRevoked")

            ' A header, the certificate's name/value rows, two rows left to ReturnRowIfHasValue,
            ' the permission table built from objects, then a footer.
            Dim window As XElement = <ObjectLevelPermissions>
                                         <PermissionHeader>
                                             <cell headertext="Certificates" type="text"/>
                                             <Permission ObjectName="Certificate Name" TrusteeType="-421640931" Permissions="Permissions"/>
                                             <row>-421636736</row>
                                         </PermissionHeader>
                                         <PermissionName>
                                             <ComplianceControl><NestedComplianceChecks Permission_State="-421636686" Count="-421637238"/>-421636794<%= ResultSetColumn.GetValue(ProcessColumn("-421641816", r)) %></ComplianceControl>
                                             <Heading>-421640334</Heading>
                                             <Messages Permission_Name="GetCertificates">
                                                 <Message><text>-421640430</text><text>-421638418</text></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421641816", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421641816", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("crt_name", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("crt_name", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421641867", r)) %></value><value><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("-421641891", r)), ResultSetColumn.GetValue(ProcessColumn("login_name", r)), ResultSetColumn.GetValue(ProcessColumn("-421641867", r)), doc.QueriesProxy, 2) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421638430", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421638430", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636750", r)) %></value><value><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("-421636750", r)), 3) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421637197", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421637197", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636851", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421636851", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636801", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421636801", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636826", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421636826", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421636911", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421636911", r)) %></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421638482", r)) %></value><value><Detail Kind="-421638496"><%= ResultSetColumn.GetValue(ProcessColumn("-421638482", r)) %></Detail></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421638573", r)) %></value><value><Detail Kind="-421638496"><%= ResultSetColumn.GetValue(ProcessColumn("-421638573", r)) %></Detail></value></Message>
                                                 <Message><value><%= ResultSetColumn.GetHeader(ProcessColumn("-421638465", r)) %></value><value><%= ResultSetColumn.GetValue(ProcessColumn("-421638465", r)) %></value></Message>
                                                 <%= DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("-421638640", r)), ResultSetColumn.GetValue(ProcessColumn("-421638640", r))) %>
                                                 <%= DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("-421636925", r)), ResultSetColumn.GetValue(ProcessColumn("-421636925", r))) %>
                                             </Messages>
                                             <Heading>-421640565</Heading>
                                             <%= DocumenterHelper.ReturnObjectLevelPermissions(objects, r, results, columns, doc.QueriesProxy, DocumenterHtml.HasErrors, "-421636896", doc.DbName, doc.ServerVersion, "crt_name") %>
                                             <Footer Kind="-421639736">-421639682</Footer>
                                             <NestedComplianceCheck TrusteeType="-421639697">-421637499</NestedComplianceCheck>
                                         </PermissionName>
                                     </ObjectLevelPermissions>

            ' The return of PathConcat is not used; the string on the next line goes back to the
            ' summary row.
            DocumenterHelper.PathConcat(doc.DbName, window, doc.StoreDirectory.FullName, "-421636935" & ResultSetColumn.GetValue(ProcessColumn("crt_name", r)).ToString & "-421639756", False)
            Return "-421639768" & ResultSetColumn.GetValue(ProcessColumn("crt_name", r)).ToString & "-421639756"
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("-421637580", "-421637030",
                                                ex))
            ' Retries with the error page under the certificate-based name, which only works if
            ' crt_name can still be read from r.
            Try
                DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage("-421637480"), doc.StoreDirectory.FullName, "-421636935" & ResultSetColumn.GetValue(ProcessColumn("crt_name", r)).ToString & "-421639756", False)
                Return "-421639768" & ResultSetColumn.GetValue(ProcessColumn("crt_name", r)).ToString & "-421639756"
            Catch exc As Exception
                ' Final fallback when the error page also fails: the summary attribute gets the
                ' main error page text.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function
#End Region
End Class
