' Builds and saves the detail page for one queue row, then returns the relative link to that page
' for the list page. It runs the permission query and keeps this queue's rows as distinct
' principal, permission and state triples. It then assembles an XElement tree of page data, a
' property table, the extended property, permissions, the definition SQL and a note.
' DocumenterHelper.PathConcat stores the tree under the database's output directory, in a file
' named from the queue id. If any step fails, an error page is written under the same name, or the
' main error page result is returned if even that fails.
Imports SqlDocQueries

Partial Public Class Queues

    ''' <summary>
    ''' row is one queue row from General's join, and Queries is the queue query list; both are
    ''' ByRef, but neither is reassigned here. General uses the returned string as the link target
    ''' for the queue name.
    ''' </summary>
    Public Function Details(ByRef row As KeyValuePair(Of Integer, ResultSet), ByRef Queries As QueryList) As String
        ' The empty namespace leaves every name below unqualified. Each element and attribute name
        ' comes from ResourceStrings, so the XML vocabulary is set there, not here.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim xnRoot As XName = ns.GetName(ResourceStrings.XmlRootName)
        Dim xnResultSets As XName = ns.GetName(ResourceStrings.XmlResultSetsName)
        Dim xnResultSet As XName = ns.GetName(ResourceStrings.XmlResultSetName)
        Dim xnResultSetId As XName = ns.GetName(ResourceStrings.XmlResultSetIdName)
        Dim xnResultSetQuery As XName = ns.GetName(ResourceStrings.XmlResultSetQueryName)
        Dim xnResultSetQueryName As XName = ns.GetName(ResourceStrings.XmlResultSetQueryNameName)
        Dim xnResultSetQueryArguments As XName = ns.GetName(ResourceStrings.XmlResultSetQueryArgumentsName)
        Dim xnRows As XName = ns.GetName(ResourceStrings.XmlRowsName)
        Dim xnRow As XName = ns.GetName(ResourceStrings.XmlRowName)
        Dim xnRowCells As XName = ns.GetName(ResourceStrings.XmlRowCellsName)
        Dim xnRowCell As XName = ns.GetName(ResourceStrings.XmlRowCellName)
        Dim xnHeader As XName = ns.GetName(ResourceStrings.XmlRowCellHeader)
        Dim xnHyperLinkQueryName As XName = ns.GetName(ResourceStrings.XmlHyperLinkQueryName)
        Dim xnCodeBlock As XName = ns.GetName(ResourceStrings.XmlCodeBlock)
        Dim xnCodeBlockDescription As XName = ns.GetName(ResourceStrings.XmlCodeBlockDescription)
        Dim xnSection As XName = ns.GetName(ResourceStrings.XmlSectionName)
        Dim xnValue As XName = ns.GetName(ResourceStrings.XmlRowCellValue)
        Dim xnTableAttribute As XName = ns.GetName(ResourceStrings.XmlTableAttributeName)
        Dim xnHyperLinkDescription As XName = ns.GetName(ResourceStrings.XmlHyperLinkDescription)
        Dim xnHyperLinkResource As XName = ns.GetName(ResourceStrings.XmlHyperLinkResource)
        Dim xnHyperLinkQueryId As XName = ns.GetName(ResourceStrings.XmlHyperLinkQueryId)
        Dim xnNote As XName = ns.GetName(ResourceStrings.XmlNoteName)
        Dim xnNoteAttribute As XName = ns.GetName(ResourceStrings.XmlNoteAttributeName)
        Dim xnNoValue As XName = ns.GetName(ResourceStrings.XmlNoValue)

        Try
            ' A local copy is needed because Visual Basic does not let a lambda use a ByRef
            ' parameter, and the filter below compares each permission row against this row's
            ' queue id.
            Dim currentRow As KeyValuePair(Of Integer, ResultSet) = row
            ' The permission query runs against doc.DbName each time a detail page is built. If it
            ' yields Nothing, the Where call below throws and control goes to the catch, which
            ' writes the error page.
            Dim rs As Dictionary(Of Integer, ResultSet) = ProcessQuery(ResourceStrings.GetUserPermissionResults, Queries, QueryType.SimpleQuery, doc.DbName)
            ' Keeps permission rows whose object id equals this queue's id and orders them by
            ' principal name. Each row becomes a three-string array of principal, permission name
            ' and state. Distinct on arrays compares references, so rows with equal contents still
            ' pass through this call.
            Dim s As IEnumerable(Of String()) = rs.Where(Function(a) ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.PermissionObjectId, a)) = ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueQueueId, currentRow))).OrderBy(Function(a) ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.PermissionPrincipalName, a))).[Select](Function(a) New String() {ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.PermissionPrincipalName, a)), ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.PermissionName, a)), ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.PermissionState, a))}).Distinct
            Dim actualStrings As New List(Of List(Of String))
            ' Copies each array into a list and adds it only if no earlier list holds the same
            ' strings in the same order, so the first occurrence and the name order are kept. For
            ' example, two rows that both give principal u1, SELECT, GRANT end up as one entry.
            ' Each new row is checked against every list kept so far, so the cost grows with the
            ' square of the row count.
            For Each strArr As String() In s
                Dim newList As List(Of String) = New List(Of String)
                For Each str As String In strArr
                    newList.Add(str)
                Next
                Dim added As Boolean = False
                For Each lst As List(Of String) In actualStrings
                    If lst.SequenceEqual(newList) Then
                        added = True
                        Exit For
                    End If
                Next
                If Not added Then
                    actualStrings.Add(newList)
                End If
            Next
            ' Seven column titles for the permissions table, passed as they are to
            ' ReturnObjectLevelPermissions together with the deduplicated triples and the full
            ' permission result set.
            Dim cellValues As List(Of String) = New List(Of String)
            cellValues.Add(ResourceStrings.UserTitleName)
            cellValues.Add(ResourceStrings.TheadTextGrantor)
            cellValues.Add(ResourceStrings.DbStatisticsSchema)
            cellValues.Add(ResourceStrings.TheadTextGrant)
            cellValues.Add(ResourceStrings.EndPointColumnDatabase)
            cellValues.Add(ResourceStrings.EndpointColumnServer)
            cellValues.Add(ResourceStrings.TheadTextState)

            ' The first child carries the page data: a result set id of -1, the query, arguments,
            ' link and row type attributes, and the QueueDetailTitle text. The second child holds
            ' the visible content in this order: a header with image and queue name, the property
            ' table, the description, the permissions, the definition SQL, a note and a link back
            ' to the main page.
            Dim topNode As New XElement(xnRoot,
                New XElement(xnResultSets,
                    New XElement(xnResultSet,
                        New XAttribute(xnResultSetId, "-1"),
                        New XAttribute(xnResultSetQuery, ResourceStrings.QueueResultSetQuery)),
                    New XElement(xnResultSetQueryName,
                        New XAttribute(xnResultSetQueryArguments, ResourceStrings.QueueResultSetQueryName),
                        New XAttribute(xnRows, ResourceStrings.QueueDetailRowsLink),
                        New XAttribute(xnRow, ResourceStrings.QueueRowType)),
                    New XElement(xnRowCells, ResourceStrings.QueueDetailTitle)),
                New XElement(xnRowCell,
                    New XElement(xnHeader,
                        New XElement(xnHyperLinkQueryName,
                            New XAttribute(xnCodeBlock, ResourceStrings.QueueHeaderImage),
                            New XAttribute(xnCodeBlockDescription, ResourceStrings.QueueImageDescription)),
                        ResourceStrings.QueueDetailHeader,
                        ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueName, row))),
                    New XElement(xnSection, ResourceStrings.QueuePropertiesHeader),
                    New XElement(xnValue,
                        New XAttribute(xnTableAttribute, ResourceStrings.QueueTableStyle),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkResource, ResourceStrings.QueuePropertyHeader),
                            New XElement(xnHyperLinkResource, ResourceStrings.QueueValueHeader)),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueName, row))),
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueName, row)))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueQueueId, row))),
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueQueueId, row)))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueSchema, row))),
                            New XElement(xnHyperLinkQueryId, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueSchemaId, row)), ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueSchema, row)), doc.QueriesProxy, 2))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueExecuteAs, row))),
                            New XElement(xnHyperLinkQueryId, DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueExecuteAsPrincipalId, row)), ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueExecuteAsPrincipalType, row)), ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueExecuteAs, row)), doc.QueriesProxy, 2))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueRetention, row))),
                            New XElement(xnHyperLinkQueryId, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueRetention, row)), 3))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueuePoisonMessageHandlingStatus, row))),
                            New XElement(xnHyperLinkQueryId, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueuePoisonMessageHandlingStatus, row)), 3))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueActivation, row))),
                            New XElement(xnHyperLinkQueryId, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueActivation, row)), 3))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueProcedureName, row))),
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueProcedureName, row)))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueMaxQueueReaders, row))),
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueMaxQueueReaders, row)))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueStatus, row))),
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueStatus, row)))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueEnqueueEnabled, row))),
                            New XElement(xnHyperLinkQueryId, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueEnqueueEnabled, row)), 3))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueCreateDate, row))),
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueCreateDate, row)))),
                        New XElement(xnHyperLinkDescription,
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetHeader(ProcessColumn(ResourceStrings.QueueModifiedDate, row))),
                            New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueModifiedDate, row))))),
                    New XElement(xnSection, ResourceStrings.QueueDescriptionHeader),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.ExtendedPropertyName, row)), ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.ExtendedPropertyValue, row))),
                    New XElement(xnSection, ResourceStrings.QueuePermissionHeader),
                    DocumenterHelper.ReturnObjectLevelPermissions(actualStrings, row, rs, cellValues, doc.QueriesProxy, DocumenterHtml.HasErrors, ResourceStrings.ErrorStringDependencies, doc.DbName, doc.ServerVersion, ResourceStrings.QueueQueueId),
                    DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueDefinition, row))),
                    New XElement(xnNote,
                        New XAttribute(xnNoteAttribute, ResourceStrings.QueueNoteAttributeValue),
                        ResourceStrings.QueueNoteText),
                    New XElement(xnNoValue,
                        New XAttribute(xnRows, ResourceStrings.QueueMainLink),
                        ResourceStrings.QueueHeading)))

            ' Writes the page to StoreDirectory under ResourceQueueUrl plus the queue id plus
            ' HtmlExtention; for queue id 17 that is ResourceQueueUrl & "17" & HtmlExtention.
            ' PathConcat's return value is not used here.
            DocumenterHelper.PathConcat(doc.DbName, topNode, doc.StoreDirectory.FullName, ResourceStrings.ResourceQueueUrl & ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueQueueId, row)).ToString & ResourceStrings.HtmlExtention, False)
            ' The returned link uses the QueueUrl prefix rather than ResourceQueueUrl, with the
            ' same id and extension. General makes it the link attribute of the queue's name cell.
            Return ResourceStrings.QueueUrl & ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueQueueId, row)).ToString & ResourceStrings.HtmlExtention
        Catch ex As Exception
            ' Any failure above sets the shared error flag and is logged with the output and
            ' details error strings before the fallback runs.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(ErrorStringOutput, ErrorStringDetails, ex))
            ' Writes the error page under the same name, so the link General records still points
            ' at a file. This needs the queue id column to be readable.
            Try
                DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage(ResourceStrings.QueueTitle), doc.StoreDirectory.FullName, ResourceStrings.ResourceQueueUrl & ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueQueueId, row)).ToString & ResourceStrings.HtmlExtention, False)
                Return ResourceStrings.QueueUrl & ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueQueueId, row)).ToString & ResourceStrings.HtmlExtention
            Catch ex1 As Exception
                ' If the fallback also throws, the main error page result is returned instead, and
                ' General uses it as the link.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

End Class
