' Builds three server-level documentation pages (parameters, backup devices and fixed server
' roles) as XML literals, and hands each to PathConcat with a fixed relative path under the
' documenter's store directory. Every method takes the same steps in order: fetch the query list
' for its documented type, return Nothing if there is none, run its named queries through
' ProcessQuery, embed the rows in the page, and return PathConcat's result. The backup device and
' role pages first inner-join their rows against the user's selected object ids, then pass them to
' ModeCheck for rendering. Any exception sets the shared DocumenterHtml.HasErrors flag and is
' logged, and an error page goes to PathConcat under the same relative path instead.
Imports System.Xml.Linq
Imports SqlDocQueries
Imports ErrorLibrary
Partial Public Class ServerQueries

#Region "Parameters"

    Public Function Parameters() As String
        Dim qryList As QueryList = Nothing

        Try
            qryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Parameters)

            ' A Nothing query list means this type has no queries, so the method stops before the
            ' definitions lookup and before anything reaches PathConcat.
            If qryList Is Nothing Then Return Nothing
            ' The definitions list only decides whether a Definitions element appears on the page;
            ' none of its queries are run here.
            Dim definitions As QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Definitions)

            Dim objDef As XElement = Nothing

            ' When definitions exist, an empty Definitions element is embedded after the footer
            ' note. Otherwise objDef stays Nothing, and an embedded Nothing adds no content to the
            ' XML literal.
            If definitions IsNot Nothing Then
                objDef = XElement.Parse("<Definitions/>")
            End If

            ' Rows are fetched with the query name, the query list and the "Server" scope, with no
            ' extra argument, just as the other two pages fetch theirs.
            Dim results = ProcessQuery("ServerParameters_Documentation", qryList, QueryType.GetData, "Server", Nothing)
            ' The Select runs while this literal is built, which is inside the Try. A failure in
            ' CreateProcessedQuery for any single row therefore sends the whole page down the
            ' error branch, not just that row.
            Dim xml As XElement = <ServerProperties>
                                      <Props>
                                          <Prop Name="ImageType" Value="smSpecialDataImageType"/>
                                          <Option Key="Style" Kind="Default" Path="styles/default.css"/>
                                          <Title>Parameters</Title>
                                      </Props>
                                      <Body>
                                          <Heading>Server parameters</Heading>
                                          <Section Id="prm_Query_1">
                                              <List>
                                                  <Item>Name</Item>
                                                  <Item>Value</Item>
                                                  <Item>Description</Item>
                                              </List>
                                              <%= results.Select(Function(x) CreateProcessedQuery(qryList, x)) %>
                                          </Section>
                                          <Note Type="footer">Values are read from the server configuration.</Note>
                                          <%= objDef %>
                                      </Body>
                                  </ServerProperties>
            ' The success and error branches pass the same relative path, so the caller gets a
            ' result for public/parameters.xhtml either way.
            Return PathConcat(String.Empty, xml, _Documenter.StoreDirectory.FullName, "public/parameters.xhtml", True)
        Catch ex As Exception
            ' HasErrors is shared across DocumenterHtml, so setting it records this failure beyond
            ' the current method and page.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("ServerQueries", "Parameters", ex))
            ' The error page is built with "mnu_server", the same argument all three server pages
            ' use.
            Return PathConcat(String.Empty,
                              ReturnErrorPage("mnu_server"),
                              _Documenter.StoreDirectory.FullName, "public/parameters.xhtml", True)
        End Try

    End Function

#End Region

#Region "Backup devices"

    Public Function BackupDevices() As String
        Dim qryList As QueryList = Nothing

        Try
            qryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.BackupDevices)

            If qryList Is Nothing Then Return Nothing

            ' The ids come from the "[Backup Devices]" group and are compared with x.Value.ID
            ' using plain equality.
            Dim selbackups = _Documenter.QueriesProxy.GetSelectedObjectIds("[Backup Devices]")

            ' The join keeps only rows whose ID (the device's name) matches a selected id. A duplicate id yields a
            ' duplicate row, and with no selection the page has no entries. The join runs lazily
            ' inside ModeCheck, so failures there are still caught below.
            Dim results = From
                      x In ProcessQuery("BackupDevices_Documentation", qryList, QueryType.GetData, "Server", Nothing)
                      Join t In selbackups On x.Value.ID Equals t
                      Select x

            ' ModeCheck receives rows already narrowed to the selection, together with the query
            ' list.
            Dim xml As XElement = <ServerProperties>
                                      <Props>
                                          <Prop Name="ImageType" Value="smSpecialDataImageType"/>
                                          <Option Key="Style" Kind="Default" Path="styles/default.css"/>
                                          <Title>Backup Devices</Title>
                                      </Props>
                                      <Body>
                                          <Heading>Server backup devices</Heading>
                                          <%= ModeCheck(results, qryList) %>
                                      </Body>
                                  </ServerProperties>
            Return PathConcat(String.Empty, xml, _Documenter.StoreDirectory.FullName, "public/backupdevices.xhtml", True)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("ServerQueries", "BackupDevices", ex))
            Return PathConcat(String.Empty,
                              ReturnErrorPage("mnu_server"),
                       _Documenter.StoreDirectory.FullName, "public/backupdevices.xhtml", True)
        End Try

    End Function

#End Region

#Region "Server roles"

    Public Function ServerRoles() As String
        Dim qryList As QueryList = Nothing

        Try
            qryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.ServerRoles)

            If qryList Is Nothing Then Return Nothing
            ' The ids come from the "[Server Roles]" group; despite the variable's name, they are
            ' matched against role rows.
            Dim selusers = _Documenter.QueriesProxy.GetSelectedObjectIds("[Server Roles]")

            ' This is the same inner join as on the backup device page. Only selected roles
            ' appear, a duplicate id repeats a row, and an empty selection yields no rows.
            Dim results = From
                      x In ProcessQuery("ServerRoles_Documentation", qryList, QueryType.GetData, "Server", Nothing)
                      Join t In selusers On x.Value.ID Equals t
                      Select x

            ' The count query runs on its own and is not joined against the selected ids.
            Dim getcounts = ProcessQuery("srl_Count_1", qryList, QueryType.GetData, "Server", Nothing)

            ' This page uses the ModeCheck overload that also receives the count rows alongside
            ' the filtered role rows.
            Dim xml As XElement = <ServerProperties>
                                      <Props>
                                          <Prop Name="ImageType" Value="smSpecialDataImageType"/>
                                          <Option Key="Style" Kind="Default" Path="styles/default.css"/>
                                          <Title>Server Roles</Title>
                                      </Props>
                                      <Body>
                                          <Heading>Fixed server roles</Heading>
                                          <%= ModeCheck(results, qryList, getcounts) %>
                                      </Body>
                                  </ServerProperties>
            Return PathConcat(String.Empty, xml, _Documenter.StoreDirectory.FullName, "public/serverroles.xhtml", True)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("ServerQueries", "ServerRoles", ex))
            Return PathConcat(String.Empty,
                              ReturnErrorPage("mnu_server"),
                       _Documenter.StoreDirectory.FullName, "public/serverroles.xhtml", True)
        End Try

    End Function

#End Region

End Class
