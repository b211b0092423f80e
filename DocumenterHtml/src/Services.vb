' Generates the HTML documentation for one database's Service Broker services: a list page, plus
' one detail page per service. General loads the service query set and keeps only the rows whose
' ServiceId is among the selected object ids. It builds the list page from XML literals, and while
' building each row's link it calls Details, which writes that service's page and returns its
' relative path. ProcessQuery, ProcessColumn and ProcessHeader wrap lookups: on failure they log,
' set the shared DocumenterHtml.HasErrors flag and return Nothing instead of throwing. All
' database, version, proxy and output-folder values come from the DocumenterHtml given to the
' constructor.
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports SqlDocQueries
Public Class Services

#Region "Constructor"
    ''' <summary>
    ''' Supplies DbName, ServerVersion, QueriesProxy and StoreDirectory to every method; only the
    ''' constructor sets it, so every other member depends on a non-null documenter having been
    ''' passed in.
    ''' </summary>
    Dim ServicesDocumenter As DocumenterHtml = Nothing
    Sub New(ByRef doc As DocumenterHtml)
        ServicesDocumenter = doc
    End Sub
#End Region

#Region "ProcessColumn"
    ''' <summary>
    ''' Returns the named column of one result row, or Nothing after logging. Callers chain
    ''' .GetValue straight onto the result, so a missing column surfaces as an exception in the
    ''' caller; General and Details catch that and fall back to an error page.
    ''' </summary>
    Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Int32, ResultSet)) As SqlDocQueries.ResultSetColumn
        Dim rsName As String = String.Empty
        Try
            ' When rs.Value is Nothing, this read throws before the check below, so that case is
            ' logged by the Catch with rsName still empty.
            rsName = rs.Value.QueryName
            Dim src = If(rs.Value Is Nothing, Nothing, rs.Value.GetColumnByName(column))
            If src Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("ProcessColumn", String.Format("Couldn't find column {0} in query {1} for database {2} and SQL Server version {3}", column, rsName, ServicesDocumenter.DbName, ServicesDocumenter.ServerVersion), Nothing))
            End If
            Return src
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("ProcessColumn", String.Format("Couldn't find column {0} in query {1} for database {2} and SQL Server version {3}", column, rsName, ServicesDocumenter.DbName, ServicesDocumenter.ServerVersion), ex))
        End Try
        ' Reached only through the Catch.
        Return Nothing
    End Function
#End Region

#Region "ProcessQuery"

    ''' <summary>
    ''' Only QueryType.SimpleQuery is resolved; any other type leaves rs as Nothing and is logged as
    ''' "Query is empty". An unknown query name makes the dictionary lookup throw, which the Catch
    ''' logs with the query name.
    ''' </summary>
    Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String) As Dictionary(Of Int32, ResultSet)
        Try
            Dim rs As Dictionary(Of Int32, ResultSet) = Nothing

            If qt = QueryType.SimpleQuery Then
                ' Results is keyed by DbName, and each dictionary entry is one row of the result
                ' set.
                rs = queries.QueryDictionary.Item(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery).Results(DbName)
            End If
            If rs Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("ProcessQuery", "Query is empty", Nothing))
            End If
            Return rs
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("ProcessQuery", String.Format("Error processing query {0} for SQL Server version {1}", query, ServicesDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function
#End Region

#Region "ProcessHeader"
    ''' <summary>
    ''' Reads the header from the query definition's result-set metadata, not from a data row, so
    ''' headers are available even when no rows come back.
    ''' </summary>
    Private Function ProcessHeader(ByRef queryName As String, ByRef columnName As String, ByRef queries As SqlDocQueries.QueryList) As String
        Try
            Dim t As String = queries.QueryDictionary(queryName).QueryDetails.ResultSet.GetColumnByName(columnName).Header
            Return t
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("ProcessHeader", String.Format("Couldn't find column {0} in query {1} for database {2} and SQL Server version {3}", queryName, columnName, ServicesDocumenter.DbName, ServicesDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function
#End Region

#Region "General List"
    Public Function General() As String
        Try
            ' With no query set, General returns Nothing and writes no Services.html.
            Dim queries As SqlDocQueries.QueryList = ServicesDocumenter.QueriesProxy.GetQueries(DocumentedTypes.Services)
            If queries Is Nothing Then
                Return Nothing
            End If
            Dim prc = ServicesDocumenter.QueriesProxy.GetSelectedObjectIds("[Services]")
            ' Inner join of the query rows with the selected ids on ServiceId, keeping the row
            ' itself. For example, rows with ServiceId 5, 7 and 9 joined with ids {7, 9} give two
            ' rows. A Nothing result from ProcessQuery makes Join throw, which sends control to
            ' the error page below.
            Dim tbl = Me.ProcessQuery("Services_Documentation", queries, QueryType.SimpleQuery, ServicesDocumenter.DbName).Join(prc, Function(a) Me.ProcessColumn("ServiceId", a).GetValue, Function(b) b, Function(b, x) b)
            Dim l As XElement = Nothing
            ' Count enumerates the lazy join, and the embedded query below enumerates it again, so
            ' the join and its ProcessColumn calls run twice.
            If tbl.Count > 0 Then
                ' Building each row's href calls Details, so every detail file is written as a
                ' side effect of constructing this page.
                l = <html>
                        <head>
                            <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                            <link rel="stylesheet" href="Styles/List.css" type="text/css"/>
                            <title>Services</title>
                        </head>
                        <body>
                            <h1>Service Broker Services</h1>
                            <table>
                                <tr>
                                    <th></th>
                                    <th><%= Me.ProcessHeader("Services_Documentation", "Name", queries) %></th>
                                    <th><%= Me.ProcessHeader("Services_Documentation", "OwnerName", queries) %></th>
                                    <th><%= Me.ProcessHeader("Services_Documentation", "Description", queries) %></th>
                                    <th><%= Me.ProcessHeader("Services_Documentation", "QueueName", queries) %></th>
                                </tr>
                                <%= From x In tbl
                                    Select <tr>
                                               <td><img src="Images/Service16.png" alt="Service"/></td>
                                               <td><a href=<%= Me.Details(x, queries) %>><%= Me.ProcessColumn("Name", x).GetValue %></a></td>
                                               <td><%= DocumenterHelper.LinkByOwner(Me.ProcessColumn("OwnerId", x).GetValue, Me.ProcessColumn("OwnerType", x).GetValue, Me.ProcessColumn("OwnerName", x).GetValue, ServicesDocumenter.QueriesProxy, 1) %></td>
                                               <td><%= Me.ProcessColumn("Description", x).GetValue %></td>
                                               <td><%= Me.ProcessColumn("QueueName", x).GetValue %></td>
                                           </tr> %>
                            </table>
                        </body>
                    </html>
                Return DocumenterHelper.PathConcat(ServicesDocumenter.DbName, l, ServicesDocumenter.StoreDirectory.FullName, "Services.html", False)
            Else
                ' Same page shell without the table, shown when nothing in the selection matched.
                l = <html>
                        <head>
                            <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                            <link rel="stylesheet" href="Styles/List.css" type="text/css"/>
                            <title>Services</title>
                        </head>
                        <body>
                            <h1>Service Broker Services</h1>
                            <%= "No data returned, objects may not be indexed please run a full reindex on the database," %>
                        </body>
                    </html>
                Return DocumenterHelper.PathConcat(ServicesDocumenter.DbName, l, ServicesDocumenter.StoreDirectory.FullName, "Services.html", False)
            End If
        Catch ex As Exception
            ' Any failure still writes a Services.html (the error page) under the same name, so
            ' links pointing to the list page keep resolving.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException("Services", "Error processing queries", ex))
            Return DocumenterHelper.PathConcat(ServicesDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Services"), ServicesDocumenter.StoreDirectory.FullName, "Services.html", False)
        End Try
    End Function
#End Region

#Region "Details"
    ''' <summary>
    ''' Writes the detail page for one service row and returns its path relative to the list page,
    ''' for use as the link target.
    ''' </summary>
    Function Details(ByRef row As KeyValuePair(Of Int32, ResultSet), ByRef Queries As SqlDocQueries.QueryList) As String
        Dim l As XElement

        Try
            Dim serviceRow As KeyValuePair(Of Int32, ResultSet) = row
            ' Loads every permission row for the database; the rows for this service are picked
            ' out below by matching ObjectId to ServiceId.
            Dim permissions As Dictionary(Of Int32, ResultSet) = Me.ProcessQuery("GetServicePermissions", Queries, QueryType.SimpleQuery, ServicesDocumenter.DbName)
            ' Projects each matching row to a (principal, permission, state) string array, ordered
            ' by principal name. Distinct on arrays compares references, so it does not merge
            ' equal triples.
            Dim permissionRows = (From x In permissions
                                  Where Me.ProcessColumn("ObjectId", x).GetValue = Me.ProcessColumn("ServiceId", serviceRow).GetValue
                                  Order By Me.ProcessColumn("PrincipalName", x).GetValue
                                  Select New String() {Me.ProcessColumn("PrincipalName", x).GetValue, Me.ProcessColumn("PermissionName", x).GetValue, Me.ProcessColumn("StateDesc", x).GetValue}).Distinct
            Dim columns As New List(Of List(Of String))
            For Each x In permissionRows
                Dim l1 As New List(Of String)
                For Each m In x
                    l1.Add(m)
                Next
                ' Removes repeated triples by value with SequenceEqual, keeping the first in
                ' principal order. For example, ("public", "SEND", "GRANT") appearing twice ends
                ' up once in columns. The check is quadratic in the number of triples.
                Dim alreadyin As Boolean = False
                For Each y In columns
                    If y.SequenceEqual(l1) Then
                        alreadyin = True
                        Exit For
                    End If
                Next
                If Not alreadyin Then
                    columns.Add(l1)
                End If
            Next
            ' Header labels handed to ReturnObjectLevelPermissions together with the de-duplicated
            ' triples.
            Dim hdrs As List(Of String) = New List(Of String) From {"Column", "Description", "Constraint name", "Constraint Type", "Constraint description"}
            ' Keeps the reference rows whose ServiceId column equals this service's, using
            ' ResultSetColumn.Equals rather than comparing raw values.
            Dim q As List(Of KeyValuePair(Of Integer, ResultSet)) = (From x In Me.ProcessQuery("Services_ObjectReferences", Queries, QueryType.SimpleQuery, ServicesDocumenter.DbName)
                                                                     Where ResultSetColumn.Equals(Me.ProcessColumn("ServiceId", serviceRow), Me.ProcessColumn("ServiceId", x))
                                                                     Select x).ToList
            ' Asset paths start with ../ because this page is written into the Services subfolder,
            ' one level below the list page.
            l = <html>
                    <head>
                        <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                        <link rel="stylesheet" href="../Styles/Details.css" type="text/css"/>
                        <title>Service</title>
                    </head>
                    <body>
                        <h1><img src="../Images/Service32.png" alt="Service"/>Service <%= Me.ProcessColumn("Name", row).GetValue %></h1>
                        <h2>Properties</h2>
                        <table class="details">
                            <tr>
                                <th>Property</th>
                                <th>Value</th>
                            </tr>
                            <tr>
                                <td><%= Me.ProcessColumn("Name", row).GetHeader %></td>
                                <td><%= Me.ProcessColumn("Name", row).GetValue %></td>
                            </tr>
                            <tr>
                                <td><%= Me.ProcessColumn("ServiceId", row).GetHeader %></td>
                                <td><%= Me.ProcessColumn("ServiceId", row).GetValue %></td>
                            </tr>
                            <tr>
                                <td><%= Me.ProcessColumn("OwnerName", row).GetHeader %></td>
                                <td><%= DocumenterHelper.LinkByOwner(Me.ProcessColumn("OwnerId", row).GetValue, Me.ProcessColumn("OwnerType", row).GetValue, Me.ProcessColumn("OwnerName", row).GetValue, ServicesDocumenter.QueriesProxy, 2) %></td>
                            </tr>
                            <tr>
                                <td><%= Me.ProcessColumn("QueueName", row).GetHeader %></td>
                                <td><%= DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(Me.ProcessColumn("QueueId", row).GetValue, "Queue", Me.ProcessColumn("QueueName", row).GetValue, ServicesDocumenter.QueriesProxy, DocumenterHtml.HasErrors, "Services", "There was an error generating the link to the queue of this service.", 2) %></td>
                            </tr>
                            <tr>
                                <td><%= Me.ProcessColumn("QueueSchemaName", row).GetHeader %></td>
                                <td><%= DocumenterHelper.LinkBySchema(Me.ProcessColumn("QueueSchemaId", row).GetValue, Me.ProcessColumn("QueueSchemaName", row).GetValue, ServicesDocumenter.QueriesProxy, 2) %></td>
                            </tr>
                        </table>
                        <h2>Extended properties</h2>
                        <%= DocumenterHelper.ReturnExtendedProperty(Me.ProcessColumn("ExtendedProperties", row).GetValue, Me.ProcessColumn("Description", row).GetValue) %>
                        <h2>Permissions</h2>
                        <%= DocumenterHelper.ReturnObjectLevelPermissions(columns, row, permissions, hdrs, ServicesDocumenter.QueriesProxy, DocumenterHtml.HasErrors, "Service", ServicesDocumenter.DbName, ServicesDocumenter.ServerVersion, "ServiceId") %>
                        <h2>References</h2>
                        <%= Me.ReturnReferenceList(q) %>
                        <%= DocumenterHelper.ReturnSql(Me.ProcessColumn("Script", row).GetValue) %>
                        <script src="../Scripts/Details.js"><%= " " %></script>
                        <a href="../Services.html">Service Broker Services</a>
                    </body>
                </html>
            ' Writes the page to Services\Service_<ServiceId>.html under StoreDirectory,
            ' discarding PathConcat's result.
            DocumenterHelper.PathConcat(ServicesDocumenter.DbName, l, ServicesDocumenter.StoreDirectory.FullName, "Services\Service_" & Me.ProcessColumn("ServiceId", row).GetValue & ".html", False)
            ' Returns the same location with a forward slash for use as an href. For example,
            ' ServiceId 65536 gives "Services/Service_65536.html".
            Return "Services/Service_" & Me.ProcessColumn("ServiceId", row).GetValue & ".html"
        Catch ex As Exception
            ' Any failure above writes an error page at the service's usual path, so the link on
            ' the list page still resolves.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("Services", "Error processing queries", ex))
            Try
                DocumenterHelper.PathConcat(ServicesDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Details"), ServicesDocumenter.StoreDirectory.FullName, "Services\Service_" & Me.ProcessColumn("ServiceId", row).GetValue.ToString & ".html", False)
                Return "Services/Service_" & Me.ProcessColumn("ServiceId", row).GetValue.ToString & ".html"
            Catch exx As Exception
                ' If even the ServiceId cannot be read or the error page cannot be written, the
                ' link falls back to the main error page.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function
#End Region

#Region "PublicFunctions"

    ''' <summary>
    ''' Builds the "Referenced by" table as a string and parses it into an XElement; a Nothing or
    ''' empty list yields a "No Data Returned" paragraph instead.
    ''' </summary>
    Private Function ReturnReferenceList(ByRef list As IEnumerable(Of KeyValuePair(Of Int32, ResultSet))) As XElement
        If list Is Nothing OrElse list.Count = 0 Then
            Return XElement.Parse("<p>No Data Returned</p>")
        End If
        Dim template As String = String.Empty
        template &= "<table>"
        template &= "<tr>"
        template &= "<th>Referenced by</th>"
        template &= "</tr>"
        For Each x In list
            template &= "<tr>"
            ' Each link is turned into text with ToString and concatenated, so every fragment must
            ' be well-formed XML or the Parse below throws; Details catches that failure.
            template &= "<td>" & DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ProcessColumn("ReferencingId", x).GetValue, "Service", ProcessColumn("ReferencingName", x).GetValue, ServicesDocumenter.QueriesProxy, DocumenterHtml.HasErrors, "Services", "There was an error generating the list of functions referenced by this function.", 2).ToString & "</td>"
            template &= "</tr>"
        Next
        template &= "</table>"
        ' Parsing the assembled string turns the whole table into one element that can be embedded
        ' directly in the detail page's XML literal.
        Dim TL As XElement = XElement.Parse(template)
        Return TL
    End Function

#End Region


End Class
