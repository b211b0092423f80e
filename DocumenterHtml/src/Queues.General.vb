' Builds the list page of selected queues and, while doing so, creates each queue's detail page
' through Details. It runs the queue query and keeps only rows whose queue id is among the ids
' selected in doc.QueriesProxy. It writes one table row per queue with an image, a linked name, a
' schema link, two dates and the enqueue state. With no matching queues it writes the same page
' shell with the none-found text. Any failure writes an error page under the same file name. The
' result of PathConcat is returned, or Nothing when no queue query list exists.
Imports SqlDocQueries

Partial Public Class Queues
    ''' <summary>
    ''' Every branch reads doc.QueriesProxy, doc.DbName and doc.StoreDirectory, so they must be set
    ''' before this is called.
    ''' </summary>
    Public Function General() As String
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
        Dim xnValue As XName = ns.GetName(ResourceStrings.XmlRowCellValue)
        Dim xnHyperLinkDescription As XName = ns.GetName(ResourceStrings.XmlHyperLinkDescription)
        Dim xnHyperLinkResource As XName = ns.GetName(ResourceStrings.XmlHyperLinkResource)
        Dim xnHyperLinkQueryId As XName = ns.GetName(ResourceStrings.XmlHyperLinkQueryId)
        Dim xnHyperLinkQueryName As XName = ns.GetName(ResourceStrings.XmlHyperLinkQueryName)
        Dim xnCodeBlock As XName = ns.GetName(ResourceStrings.XmlCodeBlock)
        Dim xnCodeBlockDescription As XName = ns.GetName(ResourceStrings.XmlCodeBlockDescription)
        Dim xnNoValue As XName = ns.GetName(ResourceStrings.XmlNoValue)

        Try
            ' A missing queue query list returns Nothing without writing any page or setting the
            ' error flag.
            Dim queries As QueryList = doc.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.DatabaseQueues)
            If queries Is Nothing Then
                Return Nothing 'NO QUEUE QUERIES
            End If
            Dim selectedQueues As List(Of String) = doc.QueriesProxy.GetSelectedObjectIds(ResourceStrings.QueueSelectedObjectsKey)
            Dim rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(ResourceStrings.GetQueueQueryResults, queries, QueryType.SimpleQuery, doc.DbName)
            ' Join emits one row per match between a queue id and a selected id, in the order of
            ' the query results. An unselected queue is dropped, and an id listed twice yields two
            ' rows. If either the results or the selection is Nothing, Join throws and the catch
            ' writes the error page.
            rs = rs.Join(selectedQueues, Function(a) ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueQueueId, a)), Function(b) b, Function(a, b) a).AsEnumerable

            ' Count runs the join once, and the Select below runs it again when the tree is built.
            If rs.Count > 0 Then
                ' The XElement constructor enumerates the Select at once, so each queue's Details
                ' call, which writes that queue's page, happens while this tree is built and
                ' before the list page is saved. The header row starts with an empty cell for the
                ' image column. Then come five headers read from the query definition, in the same
                ' order as the cells each queue row adds.
                Dim topNode As New XElement(xnRoot,
                    New XElement(xnResultSets,
                        New XElement(xnResultSet,
                            New XAttribute(xnResultSetId, "-1"),
                            New XAttribute(xnResultSetQuery, ResourceStrings.QueueResultSetQuery)),
                        New XElement(xnResultSetQueryName,
                            New XAttribute(xnResultSetQueryArguments, ResourceStrings.QueueResultSetQueryName),
                            New XAttribute(xnRows, ResourceStrings.QueueRowsLink),
                            New XAttribute(xnRow, ResourceStrings.QueueRowType)),
                        New XElement(xnRowCells, ResourceStrings.QueueTitle)),
                    New XElement(xnRowCell,
                        New XElement(xnHeader, ResourceStrings.QueueHeading),
                        New XElement(xnValue,
                            New XElement(xnHyperLinkDescription,
                                New XElement(xnHyperLinkResource, String.Empty),
                                New XElement(xnHyperLinkResource, ReturnQueryDetailingCriteriaReturnTypePair(ResourceStrings.GetQueueQueryResults, ResourceStrings.QueueName, queries)),
                                New XElement(xnHyperLinkResource, ReturnQueryDetailingCriteriaReturnTypePair(ResourceStrings.GetQueueQueryResults, ResourceStrings.QueueSchema, queries)),
                                New XElement(xnHyperLinkResource, ReturnQueryDetailingCriteriaReturnTypePair(ResourceStrings.GetQueueQueryResults, ResourceStrings.QueueCreateDate, queries)),
                                New XElement(xnHyperLinkResource, ReturnQueryDetailingCriteriaReturnTypePair(ResourceStrings.GetQueueQueryResults, ResourceStrings.QueueModifiedDate, queries)),
                                New XElement(xnHyperLinkResource, ReturnQueryDetailingCriteriaReturnTypePair(ResourceStrings.GetQueueQueryResults, ResourceStrings.QueueEnqueueEnabled, queries))),
                            rs.Select(Function(a)
                                          ' Each row's first cell holds the queue image; the other
                                          ' five cells are appended in header order.
                                          Dim queueRow As New XElement(xnHyperLinkDescription,
                                              New XElement(xnHyperLinkQueryId,
                                                  New XElement(xnHyperLinkQueryName,
                                                      New XAttribute(xnCodeBlock, ResourceStrings.QueueRowImage),
                                                      New XAttribute(xnCodeBlockDescription, ResourceStrings.QueueImageDescription))))
                                          ' Details returns a link even when it fails, so the list
                                          ' row still points somewhere. A Nothing result leaves
                                          ' out the link attribute, because XElement ignores
                                          ' Nothing content, and the name shows as plain text.
                                          Dim detailsPage As String = Details(a, queries)
                                          queueRow.Add(New XElement(xnHyperLinkQueryId,
                                              New XElement(xnNoValue,
                                                  If(detailsPage Is Nothing, Nothing, New XAttribute(xnRows, detailsPage)),
                                                  ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueName, a)))))
                                          ' The schema and enqueue cells use the same helpers as
                                          ' the detail page, but with trailing integers 1 and 2
                                          ' instead of 2 and 3.
                                          queueRow.Add(New XElement(xnHyperLinkQueryId,
                                              DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueSchemaId, a)), ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueSchema, a)), doc.QueriesProxy, 1)))
                                          queueRow.Add(New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueCreateDate, a))))
                                          queueRow.Add(New XElement(xnHyperLinkQueryId, ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueModifiedDate, a))))
                                          queueRow.Add(New XElement(xnHyperLinkQueryId,
                                              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ResourceStrings.QueueEnqueueEnabled, a)), 2)))
                                          Return queueRow
                                      End Function))))

                ' The list page is saved under Queue_mainHtml, and PathConcat's result is what the
                ' caller receives.
                Return DocumenterHelper.PathConcat(doc.DbName, topNode, doc.StoreDirectory.FullName, ResourceStrings.Queue_mainHtml, False)
            Else
                ' With no selected queues, the page keeps the same page data and heading but shows
                ' QueueNoneFound in place of the table.
                Dim topNode As New XElement(xnRoot,
                    New XElement(xnResultSets,
                        New XElement(xnResultSet,
                            New XAttribute(xnResultSetId, "-1"),
                            New XAttribute(xnResultSetQuery, ResourceStrings.QueueResultSetQuery)),
                        New XElement(xnResultSetQueryName,
                            New XAttribute(xnResultSetQueryArguments, ResourceStrings.QueueResultSetQueryName),
                            New XAttribute(xnRows, ResourceStrings.QueueRowsLink),
                            New XAttribute(xnRow, ResourceStrings.QueueRowType)),
                        New XElement(xnRowCells, ResourceStrings.QueueTitle)),
                    New XElement(xnRowCell,
                        New XElement(xnHeader, ResourceStrings.QueueHeading),
                        ResourceStrings.QueueNoneFound))

                Return DocumenterHelper.PathConcat(doc.DbName, topNode, doc.StoreDirectory.FullName, ResourceStrings.Queue_mainHtml, False)
            End If
        Catch ex As Exception
            ' An exception anywhere above, including one raised by a helper while the rows are
            ' built, is logged here. The list is then replaced by an error page under the same
            ' name.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(ErrorStringOutput, ErrorStringGeneral, ex))
            Return DocumenterHelper.PathConcat(doc.DbName, DocumenterHelper.ReturnErrorPage(ResourceStrings.QueueTitle), doc.StoreDirectory.FullName, ResourceStrings.Queue_mainHtml, False)
        End Try
    End Function
End Class
