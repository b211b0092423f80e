' Builds the HTML error-list page and one detail page per logged error for the documented
' database, and writes them under the documenter's store directory. General fetches the error
' query set, runs the ErrorList query through ProcessQuery and keeps the rows whose Id is among
' the selected database objects. It then renders those rows as XML, and each row's link comes from
' a call to Details, which writes that row's detail page and returns its relative path.
' ProcessColumn resolves every cell by column name. Failures set the shared
' DocumenterHtml.HasErrors flag and are logged, and the methods fall back to error pages instead
' of throwing.
Option Strict On
Imports System.Xml.Linq
Imports DocumenterTypes
Imports ErrorLibrary
Imports SqlDocQueries
Imports ObjectSelectorComponent
Public Class RemoteServiceBindings
    ''' <summary>
    ''' Supplies DbName, ServerVersion, StoreDirectory and QueriesProxy to every method; it is
    ''' assigned only by the constructor.
    ''' </summary>
    Private RemoteServiceBindingsDocumenter As DocumenterHtml = Nothing

    Public Sub New(ByRef doc As DocumenterHtml)
        RemoteServiceBindingsDocumenter = doc
    End Sub

    ''' <summary>
    ''' Looks up a column by name on the result set held in the pair's Value. It is called afresh
    ''' for every cell, so one row triggers many lookups. A missing column and an exception are both
    ''' logged under code 100088 with the column, query name, DbName and ServerVersion, and the
    ''' caller then receives Nothing.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        Dim queryName As String = String.Empty
        Try
            ' When rs.Value is Nothing, this line throws before the If below is reached, so the
            ' Catch logs the error with queryName still empty.
            queryName = rs.Value.QueryName
            Dim c = If(rs.Value IsNot Nothing, rs.Value.GetColumnByName(column), Nothing)
            ' A column name absent from the result set is logged, but it does not stop the page;
            ' Nothing is returned and passed on to ResultSetColumn.GetValue.
            If c Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("100088", String.Format("The column '{0}' could not be located on the resultset query '{1}' on table localized table DbName '{2}' server version '{3}'", column, queryName, RemoteServiceBindingsDocumenter.DbName, RemoteServiceBindingsDocumenter.ServerVersion), Nothing))
            End If
            Return CType(c, SqlDocQueries.ResultSetColumn)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("100088", String.Format("The column '{0}' could not be located on the resultset query '{1}' on table localized table DbName '{2}' server version '{3}'", column, queryName, RemoteServiceBindingsDocumenter.DbName, RemoteServiceBindingsDocumenter.ServerVersion), ex))
        End Try
        ' Reached only after the Catch, because the Try always returns.
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the named query against DbName and returns its rows keyed by Integer. Only SimpleQuery
    ''' is handled: the query is looked up by name in QueryDictionary, viewed as a
    ''' SimpleResultQuery, and its Results for DbName are taken.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, ByVal qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim res As Dictionary(Of Integer, ResultSet) = Nothing
            ' Any other QueryType leaves res as Nothing, which the check below logs as error
            ' 100092.
            If qt = QueryType.SimpleQuery Then
                res = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName)
            End If
            ' A Nothing result is logged but still returned, so callers must cope with Nothing.
            If res Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("100092", "A result set was not acquired. Details:", Nothing))
            End If
            Return res
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("100092", String.Format("A result set was not acquired for query name '{0}'. Server Version '{1}'. Details:", query, RemoteServiceBindingsDocumenter.ServerVersion), ex))
        End Try
        ' Reached only when the lookup or the cast threw; the Catch message includes the query
        ' name and ServerVersion.
        Return Nothing
    End Function

    ''' <summary>
    ''' Produces the Errors.html list page and returns whatever PathConcat returns for it. If no
    ''' query set exists for DocumentedTypes.Errors, it returns Nothing and writes no page.
    ''' </summary>
    Public Function General() As String
        Try
            Dim q = RemoteServiceBindingsDocumenter.QueriesProxy.GetQueries(DocumentedTypes.Errors)
            If q Is Nothing Then Return Nothing
            ' The Ids of the objects selected under "Database"; only error rows whose Id matches
            ' one of these are shown.
            Dim ObjectsToProcess As List(Of String) = RemoteServiceBindingsDocumenter.QueriesProxy.GetSelectedObjectIds("Database")
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery("ErrorList", q, QueryType.SimpleQuery, RemoteServiceBindingsDocumenter.DbName)
            ' The Join keeps the result order and yields a row once per equal id. Example: rows
            ' with Id 3, 7 and 9 against selected {"7","3"} give rows 3 then 7. A Nothing from
            ' ProcessQuery makes Join throw, which sends control to the Catch and the error page.
            results = (From keyValue In results Join idStr In ObjectsToProcess On ResultSetColumn.GetValue(ProcessColumn("Id", keyValue)) Equals idStr Select keyValue).AsEnumerable()
            Dim errorsResults As XElement
            ' The join is deferred, so Count enumerates it here and the embedded query below
            ' enumerates it again. Each pass calls ProcessColumn once more for every row.
            If results.Count = 0 Then
                errorsResults = <ErrorLogged>
                                        <Header>
                                            <Settings Name="Page" Content="Errors"/>
                                            <Type DisplayName="Localized Db name" Key="LocalizedDbName" Caption="The localized DbName associated with the messages that follow."/>
                                            <Title>Error list</Title>
                                        </Header>
                                        <Value><Info>Errors</Info>No errors were logged. If you think this is a mistake, verify that the documentation generation user has select permission to all database objects and that the database is compatible with this version of Documenter for SQL server.</Value>
                                    </ErrorLogged>
            Else
                ' Each row's Link Key calls Details, so building this list also writes one detail
                ' page per row and reruns the ErrorDetail query each time.
                errorsResults = <ErrorLogged>
                                        <Header>
                                            <Settings Name="Page" Content="Errors"/>
                                            <Type DisplayName="Localized Db name" Key="LocalizedDbName" Caption="The localized DbName associated with the messages that follow."/>
                                            <Title>Error list</Title>
                                        </Header>
                                        <Value>
                                            <Info>Errors</Info>
                                            <Rows>
                                                <Row>
                                                    <Column></Column>
                                                    <Column>Database</Column>
                                                    <Column>Object</Column>
                                                    <Column>Logged</Column>
                                                    <Column>Message</Column>
                                                    <Column>Exception type</Column>
                                                </Row>
                                                <%= From keyValue In results
                                                    Select <Row>
                                                               <Cell><Image Source="error.png" Text="Error"/></Cell>
                                                               <Cell><Link Key=<%= Details(keyValue, q) %>><%= ResultSetColumn.GetValue(ProcessColumn("LocalizedDbName", keyValue)) %></Link></Cell>
                                                               <Cell><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("SchemaName", keyValue)), ResultSetColumn.GetValue(ProcessColumn("ObjectName", keyValue)), ResultSetColumn.GetValue(ProcessColumn("type_name", keyValue)), RemoteServiceBindingsDocumenter.QueriesProxy, 1) %></Cell>
                                                               <Cell><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("IsLogged", keyValue)), 2) %></Cell>
                                                               <Cell><%= ResultSetColumn.GetValue(ProcessColumn("Message", keyValue)) %></Cell>
                                                               <Cell><%= ResultSetColumn.GetValue(ProcessColumn("ExceptionType", keyValue)) %></Cell>
                                                           </Row> %>
                                            </Rows>
                                        </Value>
                                    </ErrorLogged>
            End If
            ' Writes the page as Errors.html under StoreDirectory; the final False argument is
            ' passed to PathConcat unchanged.
            Return DocumenterHelper.PathConcat(RemoteServiceBindingsDocumenter.DbName, errorsResults, RemoteServiceBindingsDocumenter.StoreDirectory.FullName, "Errors.html", False)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ' Any exception in building the page is logged as 100135, and an error page replaces
            ' the list at the same file name, so links to Errors.html still resolve.
            ErrorLogger.Log(New SqlDocException("100135", "S100104: There was a critical error when generating errors page. Details:", ex))
            Return DocumenterHelper.PathConcat(RemoteServiceBindingsDocumenter.DbName, DocumenterHelper.ReturnErrorPage("100135"), RemoteServiceBindingsDocumenter.StoreDirectory.FullName, "Errors.html", False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the detail page for one ErrorList row and returns its path relative to Errors.html,
    ''' for use as that row's link. Example: Id 42 is written to ErrorDetails\ErrorDetail_42.html
    ''' and "ErrorDetails/ErrorDetail_42.html" is returned.
    ''' </summary>
    Public Function Details(ByRef row As KeyValuePair(Of Integer, ResultSet), ByRef Queries As QueryList) As String
        Try
            Dim currentRow As KeyValuePair(Of Integer, ResultSet) = row
            Dim results As Dictionary(Of Integer, ResultSet) = ProcessQuery("ErrorDetail", Queries, QueryType.SimpleQuery, RemoteServiceBindingsDocumenter.DbName)
            ' Keeps the ErrorDetail rows whose LogId equals this row's Id, sorts them by
            ' DatabaseName, and reduces each one to {DatabaseName, ErrorId, ObjectFullName}.
            Dim errorRows As IEnumerable(Of String()) = results.Where(Function(r) ResultSetColumn.GetValue(ProcessColumn("LogId", r)) = ResultSetColumn.GetValue(ProcessColumn("Id", currentRow))) _
            .OrderBy(Function(r) ResultSetColumn.GetValue(ProcessColumn("DatabaseName", r))) _
            .Select(Function(r) New String() {ResultSetColumn.GetValue(ProcessColumn("DatabaseName", r)), ResultSetColumn.GetValue(ProcessColumn("ErrorId", r)), ResultSetColumn.GetValue(ProcessColumn("ObjectFullName", r))}) _
            .Distinct()

            ' Distinct on String arrays compares references, so equal triples survive it. This
            ' loop removes them by content with SequenceEqual, keeps the first occurrence and
            ' preserves the DatabaseName order. Example: {"db1","5","x"} twice plus
            ' {"db2","6","y"} leaves two lists.
            Dim errorList As New List(Of List(Of String))
            For Each i In errorRows
                Dim l As New List(Of String)
                For Each value In i
                    l.Add(value)
                Next
                Dim duplicate As Boolean = False
                For Each li In errorList
                    ' The check is linear over the lists kept so far, so the whole loop is
                    ' quadratic in the number of detail rows.
                    If li.SequenceEqual(l) Then
                        duplicate = True
                        Exit For
                    End If
                Next
                If duplicate = False Then
                    errorList.Add(l)
                End If
            Next
            ' Column names handed to ReturnObjectLevelPermissions together with errorList, this
            ' row, the full detail results and "Id" as both key arguments.
            Dim l2 As New List(Of String)
            l2.Add("LocalizedDbName")
            l2.Add("ObjectName")
            l2.Add("QueryName")
            l2.Add("Id")
            ' The Summary rows pair each column's header with its value. FullObjectName goes
            ' through this class's two-argument LinkByOwner, while the other links use
            ' DocumenterHelper.LinkByOwner.
            Dim detailsPage As XElement = <ErrorLogged>
                                                  <Header>
                                                      <Settings Name="Page" Content="Errors"/>
                                                      <Type DisplayName="Localized Db name" Key="ErrorDetail" Caption="The localized DbName associated with the messages that follow."/>
                                                      <Title>Error details</Title>
                                                  </Header>
                                                  <Value>
                                                      <Info><Image Source="error_large.png" Text="Error"/>Database: <%= ResultSetColumn.GetValue(ProcessColumn("LocalizedDbName", row)) %></Info>
                                                      <Section>Summary</Section>
                                                      <Rows Style="details">
                                                          <Row>
                                                              <Column>Property</Column>
                                                              <Column>Value</Column>
                                                          </Row>
                                                          <Row>
                                                              <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("LocalizedDbName", row)) %></Cell>
                                                              <Cell><%= ResultSetColumn.GetValue(ProcessColumn("LocalizedDbName", row)) %></Cell>
                                                          </Row>
                                                          <Row>
                                                              <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("Id", row)) %></Cell>
                                                              <Cell><%= ResultSetColumn.GetValue(ProcessColumn("Id", row)) %></Cell>
                                                          </Row>
                                                          <Row>
                                                              <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("type_name", row)) %></Cell>
                                                              <Cell><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("SchemaName", row)), ResultSetColumn.GetValue(ProcessColumn("ObjectName", row)), ResultSetColumn.GetValue(ProcessColumn("type_name", row)), RemoteServiceBindingsDocumenter.QueriesProxy, 2) %></Cell>
                                                          </Row>
                                                          <Row>
                                                              <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("Message", row)) %></Cell>
                                                              <Cell><%= ResultSetColumn.GetValue(ProcessColumn("Message", row)) %></Cell>
                                                          </Row>
                                                          <Row>
                                                              <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("IsLogged", row)) %></Cell>
                                                              <Cell><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("IsLogged", row)), 3) %></Cell>
                                                          </Row>
                                                          <Row>
                                                              <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("FullObjectName", row)) %></Cell>
                                                              <Cell><%= LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("ObjectTypeName", row)), ResultSetColumn.GetValue(ProcessColumn("FullObjectName", row))) %></Cell>
                                                          </Row>
                                                          <Row>
                                                              <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("original_type_name", row)) %></Cell>
                                                              <Cell><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("OriginalSchemaName", row)), ResultSetColumn.GetValue(ProcessColumn("FullOriginalName", row)), ResultSetColumn.GetValue(ProcessColumn("original_type_name", row)), RemoteServiceBindingsDocumenter.QueriesProxy, 2) %></Cell>
                                                          </Row>
                                                      </Rows>
                                                      <Section>Exception</Section>
                                                      <%= DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("level_one_name", row)), ResultSetColumn.GetValue(ProcessColumn("ExceptionType", row))) %>
                                                      <Section>Permissions</Section>
                                                      <%= DocumenterHelper.ReturnObjectLevelPermissions(errorList, row, results, l2, RemoteServiceBindingsDocumenter.QueriesProxy, DocumenterHtml.HasErrors, "Id", RemoteServiceBindingsDocumenter.DbName, RemoteServiceBindingsDocumenter.ServerVersion, "Id") %>
                                                      <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("sql_text", row))) %>
                                                      <Note Kind="info">Attempt log, worklog</Note>
                                                      <Link Key="../Errors.html">Errors</Link>
                                                  </Value>
                                              </ErrorLogged>
            ' The detail page sits in the ErrorDetails subfolder, which is why its back link is
            ' "../Errors.html"; the return value of this call is discarded.
            DocumenterHelper.PathConcat(RemoteServiceBindingsDocumenter.DbName, detailsPage, RemoteServiceBindingsDocumenter.StoreDirectory.FullName, "ErrorDetails\ErrorDetail_" & ResultSetColumn.GetValue(ProcessColumn("Id", row)).ToString() & ".html", False)
            ' Uses a forward slash, unlike the file path above, because the string becomes a link
            ' key inside the Errors page.
            Return "ErrorDetails/ErrorDetail_" & ResultSetColumn.GetValue(ProcessColumn("Id", row)).ToString() & ".html"
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("100135", "S100104: There was a critical error when generating the error details page for object view. Details:", ex))
            ' Writes an error page to the same detail file name, so the link on Errors.html still
            ' leads somewhere.
            Try
                DocumenterHelper.PathConcat(RemoteServiceBindingsDocumenter.DbName, DocumenterHelper.ReturnErrorPage("100135"), RemoteServiceBindingsDocumenter.StoreDirectory.FullName, "ErrorDetails\ErrorDetail_" & ResultSetColumn.GetValue(ProcessColumn("Id", row)).ToString() & ".html", False)
                Return "ErrorDetails/ErrorDetail_" & ResultSetColumn.GetValue(ProcessColumn("Id", row)).ToString() & ".html"
            Catch ex2 As Exception
                ' Used when even the fallback fails, for example when this row's Id cannot be read
                ' to build the file name.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Renders an object name as a Link to its type when documented objects of that type exist, and
    ''' as a plain Object element otherwise. The markup is built by string concatenation and parsed,
    ''' so a TypeName or id containing XML markup characters such as &lt; or &amp; makes Parse
    ''' throw. That exception is caught by Details.
    ''' </summary>
    Private Function LinkByOwner(ByRef TypeName As String, ByRef id As String) As XElement
        If String.IsNullOrEmpty(TypeName) OrElse TypeName = "None" Then
            ' A missing type name, or the literal "None", yields unlinked text.
            Return XElement.Parse("<Object>" + id + "</Object>")
        End If
        ' Counts the object ids registered under DocumentedTypes.TableColumn for this type name;
        ' zero means there is no target to link to.
        Dim count As Integer = RemoteServiceBindingsDocumenter.QueriesProxy.GetObjectIdCount(DocumentedTypes.TableColumn, TypeName)
        If count = 0 Then
            Return XElement.Parse("<Object>" + id + "</Object>")
        End If
        ' The quotes are doubled in VB, so this produces <Link to="TypeName">id</Link>.
        Return XElement.Parse("<Link to=""" + TypeName + """>" + id + "</Link>")
    End Function
End Class
