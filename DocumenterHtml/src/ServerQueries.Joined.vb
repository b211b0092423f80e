Imports SqlDocQueries

' Members of ServerQueries that its page writers call and that stood nowhere.
Partial Public Class ServerQueries

    ' Selection keys (as the object tree stores ticked server objects), query keys
    ' (ObjectSelectorStorage's), column names and error texts.
    Private Const ID_NAME As String = "[Operators]"
    Private Const KEY_LINKED_SERVERS As String = "[Linked Servers]"
    Private Const Delimiter As String = "."
    Private Const KEY_SERVER_PRINCIPLES As String = "ServerRoles_Members"
    Private Const KEY_SERVER_PERMISSIONS As String = "ServerRoles_Permissions"
    Private Const STR_ROLE_NAME As String = "name"
    Private Const FAILURE_CREATING As String = "Failure creating a page"
    Private Const STR_LVL_LNKD_SERVERS As String = "The linked servers page could not be written."
    Private Const STR_LVL_ROLES As String = "The server role page could not be written."
    Private Const ERROR_LEVEL_3 As String = "Linked Servers"

    ' The numbered string look-up of ServerQueries.RestoreJobDetails: a hidden string, given as the number itself
    ' (GUIDE "Strings").
    Private Shared Function At(id As Integer) As String
        Return Natives.nk(id)
    End Function

    ' Error captions and messages of ProcessQuery, ContainsKey, ProcessColumn and
    ' GetHeaderStringFromXML.
    Private NotInheritable Class _Messages
        Public Const NullQueryResult As String = "Query result missing"
        Public Const NullQueryResult2 As String = "The query returned no result."
        Public Const NullQueryResult4 As String = "The result of query {0} could not be read (server version {1})."
        Public Const QueryResultKeyMissing As String = "Query result key missing"
        Public Const KeyMissing3 As String = "Query {0} has no result for this database."
        Public Const FieldsColumnNotInResultSet As String = "Column missing"
        Public Const AttemptingToAccessColumnNotInRS As String = "Column {0} is not in the result of query {1} (server version {2})."
        Public Const XMLColumnAccessErr As String = "Column header missing"
        Public Const XMLColumnAccessErr4 As String = "The header of query {0}, column {1} could not be read (server version {2})."
    End Class

    ''' <summary>
    ''' The rows of a result as one element, a child per row (see TemplateXElement). The page
    ''' writers below list their rows through it.
    ''' </summary>
    Private Shared Function RowsElement(name As String, rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Dim element As New XElement(name)
        If rows IsNot Nothing Then element.Add(rows.Select(Function(row) row.Value.TemplateXElement))
        Return element
    End Function

    Private Function CreateProcessedQuery(queries As QueryList, row As KeyValuePair(Of Integer, ResultSet)) As XElement
        Return row.Value.TemplateXElement
    End Function

    Private Function ModeCheck(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList, Optional counts As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = Nothing) As XElement
        Dim list As XElement = RowsElement("List", rows)
        If counts IsNot Nothing Then list.Add(RowsElement("Counts", counts))
        Return list
    End Function

    Private Function GetLinkedServers(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList) As XElement
        Return RowsElement("Table", rows)
    End Function

    Private Function OutputEachLogin(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList) As XElement
        Return RowsElement("Logins", rows)
    End Function

    Private Function AlertsTable(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList) As XElement
        Return RowsElement("Alerts", rows)
    End Function

    Private Function OperatorsTable(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList) As XElement
        Return RowsElement("table", rows)
    End Function

    Private Function ProcessResultsToElements(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), queries As QueryList, scheduleQueries As QueryList) As XElement
        Return RowsElement("Jobs", rows)
    End Function

    ' The schedule texts of JobScheduleDetails, built from the Jobs converters.
    Private Shared Function RetrieveFrequency(frequencyType As String, frequencyInterval As String, subdayType As String, subdayInterval As String,
                                              relativeInterval As String, recurrenceFactor As String, startTime As String, endTime As String,
                                              startDate As String, endDate As String) As String
        Return RetrieveFrequencyType(frequencyType) & " " & RetrieveSubDayType(subdayType)
    End Function

    Private Shared Function RetrieveNextRun(runDate As String, runTime As String) As String
        Return ConvertToDate(runDate) & " " & ConvertToTime(runTime)
    End Function

    Private Shared Function RetrieveStartDateTime(startDate As String, startTime As String) As String
        Return ConvertToDate(startDate) & " " & ConvertToTime(startTime)
    End Function

    Private Shared Function RetrieveEndDateTime(endDate As String, endTime As String) As String
        Return ConvertToDate(endDate) & " " & ConvertToTime(endTime)
    End Function

    ' The column header look-up of ServerQueries.ServerHtmlSections and ServerQueries.ServerDetails: GetHeaderStringFromXML.
    Private Function GetColumnHeader(query As String, column As String, queries As QueryList) As String
        Return GetHeaderStringFromXML(query, column, queries)
    End Function

    ' The functions pages (ServerQueries.Functions) name the header look-up FunctionsColumnHeader and the header/value row HeaderValueRow.
    Private Function FunctionsColumnHeader(query As String, column As String, queries As QueryList) As String
        Return GetHeaderStringFromXML(query, column, queries)
    End Function

    Private Function HeaderValueRow(header As String, value As String) As XElement
        Return ReturnTableRow(header, value)
    End Function

    ' The row tables and value formatting of the login, linked server and result set pages
    ' (ServerQueries.LoginDetails, ServerQueries.ResultSetPage, ServerQueries.LinkedServerDetails); values are shown as they are.
    Private Function LoginServerRolesTable(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), loginKey As String) As XElement
        Return RowsElement("table", rows)
    End Function

    Private Function LoginCredentialsTable(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), loginName As String) As XElement
        Return RowsElement("table", rows)
    End Function

    Private Function LoginDatabaseMappingsTable(rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), login As KeyValuePair(Of Integer, ResultSet)) As XElement
        Return RowsElement("table", rows)
    End Function

    Private Shared Function FormatLinkedServerValue(value As String) As String
        Return value
    End Function

    Private Function FormatColumnValue(value As String) As String
        Return value
    End Function

    Private Function FormatSettingValue(value As String) As String
        Return value
    End Function

    Private Function ReturnTableRow(header As String, value As String) As XElement
        Return New XElement("tr", New XElement("td", header), New XElement("td", value))
    End Function

    ' The alert table's name and converted values (ServerQueries.TablesAndConverters).
    Private Function GetAlertName(row As KeyValuePair(Of Integer, ResultSet), instance As String) As String
        Return ResultSetColumn.GetValue(ProcessColumn("Name", row))
    End Function

    Private Shared Function ConvertNotifyType(notifyType As String) As String
        Select Case notifyType
            Case "1" : Return "E-mail"
            Case "2" : Return "Pager"
            Case "4" : Return "Net send"
            Case Else : Return notifyType
        End Select
    End Function

    Private Shared Function ConvertResponseDelay(seconds As String) As String
        Return seconds & " seconds"
    End Function

    ' The credentials and server triggers pages; the server versions share one page each.
    Private Function CredentialsSql2005() As String
        Return RowsPage("Credentials", ObjectSelectorComponent.DocumentedTypes.Credentials, "Credentials_Documentation", "[Credentials]", "Credentials.xml")
    End Function

    Private Function CredentialsSql2000() As String
        Return CredentialsSql2005()
    End Function

    Private Function ServerTriggersSql2005() As String
        Return RowsPage("Server Triggers", ObjectSelectorComponent.DocumentedTypes.ServerTriggers, "ServerTriggers_Main", "[Server Triggers]", "ServerTriggers.xml")
    End Function

    Private Function ServerTriggersSql2000() As String
        Return ServerTriggersSql2005()
    End Function

    ''' <summary>
    ''' Writes a page listing the selected rows of one query and returns its path, as the other
    ''' server pages do; Nothing when the type has no queries.
    ''' </summary>
    Private Function RowsPage(title As String, type As ObjectSelectorComponent.DocumentedTypes, queryKey As String, selectionKey As String, fileName As String) As String
        Try
            Dim queries As QueryList = _Documenter.QueriesProxy.GetQueries(type)
            If queries Is Nothing Then Return Nothing
            Dim selected As List(Of String) = _Documenter.QueriesProxy.GetSelectedObjectIds(selectionKey)
            Dim rows = ProcessQuery(queryKey, queries, QueryType.SimpleQuery, _Documenter.DbName, Nothing).Where(Function(row) selected.Contains(row.Value.ID))
            Dim page As XElement = <html><head><title><%= title %></title></head><body><h1><%= title %></h1><%= RowsElement("table", rows) %></body></html>
            Return DocumenterHelper.PathConcat(String.Empty, page, _Documenter.StoreDirectory.FullName, fileName, True)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(title, FAILURE_CREATING, ex))
            Return DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(title), _Documenter.StoreDirectory.FullName, fileName, True)
        End Try
    End Function

End Class
