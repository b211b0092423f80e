' Builds the XML result blocks for six kinds of documented objects and writes a fixed schema file
' to the store directory. Each builder follows the same path: it gets the query list for its
' object type from QueriesProxy and asks a per-type helper, built around this instance, for a link
' name. It then runs the helper's query against DbName and keeps only the rows whose id is among
' the selected object ids for that category. Those rows go under a Results/ResultCtrl header that
' carries the link name. A missing query list or link name returns Nothing quietly, while an
' exception sets the shared HasErrors flag, is logged and also returns Nothing.
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports System.Xml.Linq
Imports System.IO
Imports SqlDocQueries.QueryFactory
Imports SqlDocQueries
Imports System.Runtime.InteropServices
Imports SqlDocQueries.XDocHelpers
Imports System.Security.Permissions
Imports DocumenterTypes

Partial Public Class DocumenterHtml

    '#1089 Begin #1093
    Private Function CreateDocHost_Services() As XElement
        ' Stays Nothing until the header is built, and the method returns Nothing on every early
        ' exit and after any exception.
        Dim xResultCtrl As XElement = Nothing
        Try
            Dim VarRemoteServiceBindings As New RemoteServiceBindings(Me)
            Dim Queries As QueryList = QueriesProxy.GetQueries(DocumentedTypes.cRemoteServiceBinding)

            ' No query list for this type means there is nothing to document; this exit does not
            ' set HasErrors, so it differs from a failure only in that flag.
            If Queries Is Nothing Then
                Return Nothing
            End If

            ' General supplies the Name written on the ResultSchema header, and a Nothing result
            ' ends the section before any query runs.
            Dim LinkName As String = VarRemoteServiceBindings.General()

            If LinkName Is Nothing Then
                Return Nothing
            End If

            ' A row survives the join below only when its ID equals one of these ids.
            Dim SelectedIds As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Remote Service Bindings]")
            ' Each entry pairs an integer key with a ResultSet; the ResultSet's ID drives the join
            ' and its TemplateXElement becomes the output.
            Dim RSet As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = VarRemoteServiceBindings.ProcessQuery(DocQueries_QueryPathName_dbo_DocSelectServices, Queries, QueryType.ExcludeColumn, DbName)
            'add join on the row's id, which the selection holds
            Dim Joinedrset = (From query In RSet
                                    Join
                                    selection In SelectedIds On
                                    query.Value.ID Equals (selection)
                                Select query)

            '#2299 Add Service Header
            xResultCtrl = <Results>
                              <ResultCtrl>
                                  <ResultSchema Name=<%= LinkName %> ResultSchemaId="25BDF648-4265-49f4-96FA-B15EC47B967E">DBO.DocSelectServices</ResultSchema>
                              </ResultCtrl>
                          </Results>
            ' The join is an inner join that runs lazily here. With selected ids "5" and "9" and
            ' rows whose IDs are "5", "7" and "9", only the rows for "5" and "9" pass, in RSet
            ' order. An empty selection leaves only the header, and an id listed twice emits its
            ' row twice. Both arguments come from the same deferred query, so the join runs again
            ' each time either is enumerated.
            xResultCtrl.Add(CreateTemplateXElements(Joinedrset.Select(Function(qb) qb.Value.TemplateXElement), Joinedrset))
            Return xResultCtrl
        Catch ex As Exception
            ' The failure is recorded on the shared flag and logged rather than rethrown.
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        ' Reached only after an exception, because every other path returns inside the Try.
        Return Nothing
    End Function
    '#1089 End

    '#1090 Begin #1094
    Private Function CreateDocHost_Routes() As XElement
        Dim xResultCtrl As XElement = Nothing
        Try
            ' Despite the variable name, this helper is a Routes instance; it plays the same role
            ' as the services helper.
            Dim VarRemoteServiceBindings As New Routes(Me)
            Dim Queries As QueryList = QueriesProxy.GetQueries(DocumentedTypes.cRoute)

            If Queries Is Nothing Then
                Return Nothing
            End If

            Dim LinkName As String = VarRemoteServiceBindings.General()

            If LinkName Is Nothing Then
                Return Nothing
            End If

            ' Route selections come from the [Routes] category and are matched against each row's
            ' ID.
            Dim SelectedIds As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Routes]")
            Dim RSet As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = VarRemoteServiceBindings.ProcessQuery(DocQueries_QueryPathName_dbo_DocSelectRoutes, Queries, QueryType.ExcludeColumn, DbName)
            'add join on the row's id, which the selection holds
            Dim Joinedrset = (From query In RSet
                                    Join
                                    selection In SelectedIds On
                                    query.Value.ID Equals (selection)
                                Select query)

            '#2299 Add Service Header
            xResultCtrl = <Results>
                              <ResultCtrl>
                                  <ResultSchema Name=<%= LinkName %> ResultSchemaId="25BDF648-4265-49f4-96FA-B15EC47B967E">DBO.DocSelectRoutes</ResultSchema>
                              </ResultCtrl>
                          </Results>
            ' Filtering and assembly are the same as in the services section; only the query path,
            ' the selection category and the schema text differ.
            xResultCtrl.Add(CreateTemplateXElements(Joinedrset.Select(Function(qb) qb.Value.TemplateXElement), Joinedrset))
            Return xResultCtrl
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function
    '#1090 End

    '#1096 Begin #1100
    Private Function CreateDocHost_Triggers() As XElement
        Dim xResultCtrl As XElement = Nothing
        Try
            ' This Triggers helper supplies both the link name and the trigger query.
            Dim VarRemoteTriggerBindings As New Triggers(Me)
            'Specify the Queries we want to Process
            Dim Queries As QueryList = QueriesProxy.GetQueries(DocumentedTypes.cTrigger)
            If Queries Is Nothing Then
                Return Nothing
            End If
            Dim LinkName As String = VarRemoteTriggerBindings.General()
            If LinkName Is Nothing Then
                Return Nothing
            End If
            Dim SelectedIds As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Triggers]")
            ' This call passes one more trailing Nothing argument than the other sections do.
            Dim RSet As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = VarRemoteTriggerBindings.ProcessQuery(DocQueries_QueryPathName_dbo_DocSelectTriggers, Queries, QueryType.ExcludeColumn, DbName, Nothing)
            'add join on the row's id, which the selection holds
            Dim Joinedrset = (From query In RSet
                                    Join
                                    selection In SelectedIds On
                                    query.Value("object_id") Equals (selection)
                                Select query)
            '#2299 Add Job Name Header
            xResultCtrl = <Results>
                              <ResultCtrl>
                                  <ResultSchema Name=<%= LinkName %> ResultSchemaId="25BDF648-4265-49f4-96FA-B15EC47B967E">DBO.DocSelectTriggers</ResultSchema>
                              </ResultCtrl>
                          </Results>
            ' Unlike every other section, trigger rows are matched on the value of their object_id
            ' column instead of the ID property, so the selected trigger ids must equal object_id
            ' values.
            xResultCtrl.Add(CreateTemplateXElements(Joinedrset.Select(Function(qb) qb.Value.TemplateXElement), Joinedrset))
            Return xResultCtrl
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function
    '#1096 End

    '#1091 Begin #1101
    Private Function CreateDocHost_Services_BrokerServices() As XElement
        Dim xResultCtrl As XElement = Nothing
        Try
            ' Despite the variable name, this helper is a Services instance that drives the broker
            ' services query.
            Dim VarLocks As New Services(Me)
            Dim Queries As QueryList = QueriesProxy.GetQueries(DocumentedTypes.cService)

            If Queries Is Nothing Then
                Return Nothing
            End If

            Dim LinkName As String = VarLocks.General()

            If LinkName Is Nothing Then
                Return Nothing
            End If

            ' Selections are read from the [Services] category and matched against each row's ID.
            Dim SelectedIds As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Services]")
            Dim RSet As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = VarLocks.ProcessQuery(DocQueries_QueryPathName_dbo_DocSelectBrokerServices, Queries, QueryType.ExcludeColumn, DbName)
            'add join on the row's id, which the selection holds
            Dim Joinedrset = (From query In RSet
                                    Join
                                    selection In SelectedIds On
                                    query.Value.ID Equals (selection)
                                Select query)

            '#2299 Add Service Header
            xResultCtrl = <Results>
                              <ResultCtrl>
                                  <ResultSchema Name=<%= LinkName %> ResultSchemaId="25BDF648-4265-49f4-96FA-B15EC47B967E">dbo.DocSelectBrokerServices</ResultSchema>
                              </ResultCtrl>
                          </Results>
            ' The header text here uses a lowercase dbo prefix, while the other sections write
            ' DBO.
            xResultCtrl.Add(CreateTemplateXElements(Joinedrset.Select(Function(qb) qb.Value.TemplateXElement), Joinedrset))
            Return xResultCtrl
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function
    '#1091 End

    '#1097 Begin #1102
    Private Function CreateDocHost_MessageTypes() As XElement
        Dim xResultCtrl As XElement = Nothing
        Try
            ' The MessageTypes helper supplies the link name and runs the message type query.
            Dim VarMessageTypes As New MessageTypes(Me)
            Dim Queries As QueryList = QueriesProxy.GetQueries(DocumentedTypes.cMessageType)

            If Queries Is Nothing Then
                Return Nothing
            End If

            Dim LinkName As String = VarMessageTypes.General()

            If LinkName Is Nothing Then
                Return Nothing
            End If

            ' Selections come from the [Message Types] category; an empty list yields a header
            ' with no rows.
            Dim SelectedIds As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Message Types]")
            Dim RSet As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = VarMessageTypes.ProcessQuery(DocQueries_QueryPathName_dbo_DocSelectMessageTypes, Queries, QueryType.ExcludeColumn, DbName)
            'add join on the row's id, which the selection holds
            Dim Joinedrset = (From query In RSet
                                    Join
                                    selection In SelectedIds On
                                    query.Value.ID Equals (selection)
                                Select query)

            '#1984 Begin #2300 Add MessageTypes header
            xResultCtrl = <Results>
                              <ResultCtrl>
                                  <ResultSchema Name=<%= LinkName %> ResultSchemaId="25BDF648-4265-49f4-96FA-B15EC47B967E">DBO.DocSelectMessageTypes</ResultSchema>
                              </ResultCtrl>
                          </Results>
            ' Joined rows become template elements under the header, in the order the query
            ' returned them.
            xResultCtrl.Add(CreateTemplateXElements(Joinedrset.Select(Function(qb) qb.Value.TemplateXElement), Joinedrset))
            Return xResultCtrl
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function
    '#1097 End

    '#1104 Begin #1110
    Private Function CreateDocHost_EventNotifications() As XElement
        Dim xResultCtrl As XElement = Nothing
        Try
            ' The EventNotifications helper supplies the link name and runs the event notification
            ' query.
            Dim VarEventNotifications As New EventNotifications(Me)
            Dim Queries As QueryList = QueriesProxy.GetQueries(DocumentedTypes.cEventNotification)

            If Queries Is Nothing Then
                Return Nothing
            End If

            Dim LinkName As String = VarEventNotifications.General()

            If LinkName Is Nothing Then
                Return Nothing
            End If

            ' Selections come from the [Event Notifications] category and are matched against each
            ' row's ID.
            Dim SelectedIds As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Event Notifications]")
            Dim RSet As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = VarEventNotifications.ProcessQuery(DocQueries_QueryPathName_dbo_DocSelectEventNotifications, Queries, QueryType.ExcludeColumn, DbName)
            'add join on the row's id, which the selection holds
            Dim Joinedrset = (From query In RSet
                                    Join
                                    selection In SelectedIds On
                                    query.Value.ID Equals (selection)
                                Select query)

            '#1960 Begin #1985 Add Event Notification
            xResultCtrl = <Results>
                              <ResultCtrl>
                                  <ResultSchema Name=<%= LinkName %> ResultSchemaId="25BDF648-4265-49f4-96FA-B15EC47B967E">DBO.DocSelectEventNotifications</ResultSchema>
                              </ResultCtrl>
                          </Results>
            ' As in the other sections, rows that no selected id matches are left out of the
            ' output.
            xResultCtrl.Add(CreateTemplateXElements(Joinedrset.Select(Function(qb) qb.Value.TemplateXElement), Joinedrset))
            Return xResultCtrl
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function
    '#1104 End #1110 End

    Private Function CreateDocSchema() As String
        ' Holds the schema document that is saved to disk below.
        Dim xSchemaNode As XElement
        Try
            ' The content is fixed and does not depend on the documented database, so every call
            ' writes the same document.
            xSchemaNode = <Schemas>
                              <Schema>
                                  <Adc ID="Enabled" Value="0"/>
                                  <Para Type="String" Name="StreamServer" Default=""/>
                                  <AdcValue>Adc</AdcValue>
                              </Schema>
                              <Objects>
                                  <Object ObjectId="0">
                                      <Link Target="Adc"/>
                                      <Description>Selective</Description>
                                  </Object>
                              </Objects>
                          </Schemas>
            ' If XSchemaFileName contains a subfolder, GetDirectoryName includes it, and
            ' CreateDirectory makes every missing level.
            Dim SchemaPath As String = Path.Combine(StoreDirectory.FullName, XSchemaFileName)
            If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(SchemaPath)) Then
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(SchemaPath))
            End If
            ' Save replaces any file already at this path.
            xSchemaNode.Save(SchemaPath)
            ' Only the file name is returned, not the full path under StoreDirectory.
            Return XSchemaFileName
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
            ' This path returns the same name as success, so the return value alone does not show
            ' whether the file was written; HasErrors is the only sign of failure.
            Return XSchemaFileName
        End Try
    End Function

End Class
