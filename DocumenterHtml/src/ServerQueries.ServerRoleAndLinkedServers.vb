' Builds XML documentation pages for server-level security objects. ProcessRowSecurityGet turns
' one server role row into a page of properties and members, writes it under LevelsBase\Roles
' named by the role's principal_id, and returns that page's relative path. LinkedServers runs the
' server-level linked server query, keeps only the selected rows, and writes a single
' LinkedServers.xml page. Both set DocumenterHtml.HasErrors, log the failure, and write an error
' page in place of the document, so callers still get a path.
Imports SqlDocQueries
Imports ErrorLibrary
Imports DocumenterTypes

Partial Public Class ServerQueries

    ''' <summary>
    ''' rsKVP is one row from the role result set and r supplies the queries to run. The result is
    ''' "\Roles\&lt;principal_id&gt;.xml", or the value of ReturnMainErrorPage if even the error
    ''' page cannot be written.
    ''' </summary>
    Private Function ProcessRowSecurityGet(ByRef rsKVP As KeyValuePair(Of Integer, ResultSet), ByRef r As QueryList) As String
        Dim res As String
        Try
            ' Both queries run again for every role against _Documenter.DbName. dbUsers feeds the
            ' member list and dbLevelRoles feeds the description lookup by role name.
            Dim dbUsers As Dictionary(Of Integer, ResultSet) = ProcessQuery(KEY_SERVER_PRINCIPLES, r, QueryType.SimpleQuery, _Documenter.DbName, Nothing)
            Dim dbLevelRoles As Dictionary(Of Integer, ResultSet) = ProcessQuery(KEY_SERVER_PERMISSIONS, r, QueryType.SimpleQuery, _Documenter.DbName, Nothing)

            ' Each property row pairs a column header with its value, both read from the same role
            ' row through ProcessColumn. The role name is read again for the header, description
            ' and members.
            Dim dstRoot As XElement = <Results>
                                          <Columns>
                                              <Column Name="Role" Description="Please click SQL Security Documentation for more information about Object Permissions."/>
                                              <Style Kind="stylesheet" Source="..\Style.css" Media="text/css"/>
                                              <Title>Server Role</Title>
                                          </Columns>
                                          <Data>
                                              <Header><Image Path="..\Images\Role.png" Text="Role"/>Server Role: <%= ResultSetColumn.GetValue(ProcessColumn(STR_ROLE_NAME, rsKVP)) %></Header>
                                              <Caption>Properties</Caption>
                                              <Table Key=<%= KEY_SERVER_PRINCIPLES %>>
                                                  <Row>
                                                      <HeaderCell>Property</HeaderCell>
                                                      <HeaderCell>Value</HeaderCell>
                                                  </Row>
                                                  <Row>
                                                      <Cell><%= ResultSetColumn.GetHeader(ProcessColumn(STR_ROLE_NAME, rsKVP)) %></Cell>
                                                      <Cell><%= ResultSetColumn.GetValue(ProcessColumn(STR_ROLE_NAME, rsKVP)) %></Cell>
                                                  </Row>
                                                  <Row>
                                                      <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("principal_id", rsKVP)) %></Cell>
                                                      <Cell><%= ResultSetColumn.GetValue(ProcessColumn("principal_id", rsKVP)) %></Cell>
                                                  </Row>
                                                  <Row>
                                                      <Cell>Description</Cell>
                                                      <Cell><%= GetServerRoleDescription(dbLevelRoles, ResultSetColumn.GetValue(ProcessColumn(STR_ROLE_NAME, rsKVP))) %></Cell>
                                                  </Row>
                                                  <Row>
                                                      <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("type_desc", rsKVP)) %></Cell>
                                                      <Cell><%= ResultSetColumn.GetValue(ProcessColumn("type_desc", rsKVP)) %></Cell>
                                                  </Row>
                                                  <Row>
                                                      <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("create_date", rsKVP)) %></Cell>
                                                      <Cell><%= ResultSetColumn.GetValue(ProcessColumn("create_date", rsKVP)) %></Cell>
                                                  </Row>
                                                  <Row>
                                                      <Cell><%= ResultSetColumn.GetHeader(ProcessColumn("modify_date", rsKVP)) %></Cell>
                                                      <Cell><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", rsKVP)) %></Cell>
                                                  </Row>
                                              </Table>
                                              <Caption>Members</Caption>
                                              <%= GetServerRoleMembers(dbUsers, ResultSetColumn.GetValue(ProcessColumn(STR_ROLE_NAME, rsKVP))) %>
                                              <Link Target="#top">Back to top</Link>
                                              <Script Source="..\Script.js">Script</Script>
                                          </Data>
                                      </Results>

            ' The page lives in the Roles subfolder, which is why its stylesheet and script are
            ' referenced with "..\". For example, principal_id 3 is written to
            ' StoreDirectory\LevelsBase\Roles\3.xml.
            DocumenterHelper.PathConcat(String.Empty, dstRoot, _Documenter.StoreDirectory.FullName, "\LevelsBase\Roles\" & ResultSetColumn.GetValue(ProcessColumn("principal_id", rsKVP)) & ".xml", True)

            ' The returned path leaves out LevelsBase and must stay in step with the file name
            ' written above. With principal_id 3 it is "\Roles\3.xml".
            res = "\Roles\" & ResultSetColumn.GetValue(ProcessColumn("principal_id", rsKVP)) & ".xml"

        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(FAILURE_CREATING, STR_LVL_ROLES, ex))
            ' An error page is written to the same file name, so a link built from the returned
            ' path still resolves. If principal_id itself cannot be read here, the inner catch
            ' takes over.
            Try
                DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage("Server role documentation could not be created."), _Documenter.StoreDirectory.FullName, "\LevelsBase\Roles\" & ResultSetColumn.GetValue(ProcessColumn("principal_id", rsKVP)).ToString & ".xml", False)
                res = "\Roles\" & ResultSetColumn.GetValue(ProcessColumn("principal_id", rsKVP)).ToString & ".xml"
            Catch innerEx As Exception
                ' No role path is returned in this case, only what ReturnMainErrorPage gives for
                ' location 2.
                Dim errLoc As Integer = 2
                res = DocumenterHelper.ReturnMainErrorPage(errLoc)
            End Try
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Returns whatever PathConcat returns for LinkedServers.xml, or Nothing when no server-level
    ''' queries are available.
    ''' </summary>
    Public Function LinkedServers() As String
        Dim res As String
        Try
            Dim r As XElement
            Dim q As QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.ServerLevelQueries)
            ' Nothing is returned before any file is written, so callers must handle a Nothing
            ' result.
            If q Is Nothing Then
                Return Nothing
            End If

            ' Each key is compared with KEY_LINKED_SERVERS, Delimiter and the row's first column
            ' value joined together.
            Dim selects As List(Of String) = _Documenter.QueriesProxy.GetSelectedObjectIds(KEY_LINKED_SERVERS)

            Dim dbLinkedServers As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery("LinkedServers_Documentation", q, QueryType.SimpleQuery, _Documenter.DbName, Nothing)

            ' An inner join keeps only rows whose composed key matches a selected id. If selects
            ' is empty, no rows remain. If a key appears twice in selects, its row appears twice.
            dbLinkedServers = From de As KeyValuePair(Of Integer, ResultSet) In dbLinkedServers Join key As String In selects On KEY_LINKED_SERVERS & Delimiter & ResultSetColumn.GetValue(de.Value.ResultSetColumns(0)) Equals key Select de

            r = <Results>
                    <Columns>
                        <Column Name="Role" Description="Please click SQL Security Documentation for more information about Object Permissions."/>
                        <Style Kind="stylesheet" Source="Style.css" Media="text/css"/>
                        <Title>Linked Servers</Title>
                    </Columns>
                    <Data>
                        <Header>Linked SQL Servers</Header>
                        <%= GetLinkedServers(dbLinkedServers, q) %>
                    </Data>
                </Results>

            ' This file sits directly in LevelsBase, so "Style.css" points to the same stylesheet
            ' the role pages reach with "..\Style.css". Unlike the role pages, the method returns
            ' PathConcat's own result.
            res = DocumenterHelper.PathConcat(String.Empty, r, _Documenter.StoreDirectory.FullName, "LevelsBase\LinkedServers.xml", True)

        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(FAILURE_CREATING, STR_LVL_LNKD_SERVERS, ex))
            ' No inner handler wraps this call, so a failure while writing the error page
            ' propagates to the caller.
            res = DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(ERROR_LEVEL_3), _Documenter.StoreDirectory.FullName, "LevelsBase\LinkedServers.xml", True)
        End Try


        Return res

    End Function

End Class
