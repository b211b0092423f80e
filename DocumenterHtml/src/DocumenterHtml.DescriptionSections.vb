' Builds the description sections for tables, Service Broker contracts, partition functions,
' partition schemes and queues as XML elements. Every section function follows the same path. It
' gets the queries for its object type from QueriesProxy and takes a section title from a helper
' built with Me. It then runs the helper's description query against DbName and keeps only rows
' whose key matches an id selected for that section. Finally it wraps each row's result1 under a
' Relationship header and hands the elements and the filtered rows to RenderResultSets. A missing
' query set, a missing title or any exception gives Nothing, and an exception also sets the shared
' HasErrors flag and is logged.
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports SqlDocQueries
Imports SqlTools

Partial Public Class DocumenterHtml

    ''' <summary>
    ''' Renders the tables section, the only one whose rows carry a link and a label. For each kept
    ''' row it builds a div holding the href that GetHref makes from the row number, a paragraph
    ''' with that number and a colon, and then result1. A row keyed 3 yields the link, "3:" and the
    ''' description.
    ''' </summary>
    Private Function RenderTables() As XElement
        Try
            Dim t As New TableQueries(Me)
            Dim q = QueriesProxy.GetQueries(DocumentedTypes.Tables)
            ' The query set is checked before General is called, so no title lookup happens when
            ' there are no table queries.
            If q Is Nothing Then
                Return Nothing
            End If
            Dim title As String = t.General()
            If title Is Nothing Then
                Return Nothing
            End If
            ' The bracketed section name picks which list of selected ids applies, and each
            ' section function passes its own.
            Dim selectedIds = QueriesProxy.GetSelectedObjectIds("[Tables]")
            ' Each pair is a row number and a table's result set; result1 of that set becomes the
            ' description.
            Dim tableQuery As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = t.ProcessQuery("Tables_Documentation", q, QueryType.Description, DbName, Nothing)
            ' Inner join on the table id (the row's ID column) as text, because the selected ids
            ' are strings. Id 1045 matches only "1045", so "01045" or " 1045" would drop the
            ' table. Unselected tables drop out, an empty selection leaves no rows, and an id
            ' listed twice gives the table twice. Rows keep the query's order, not the selection's.
            tableQuery = (From tq In tableQuery
                          Join tsel In selectedIds
                          On tq.Value.ID Equals tsel
                          Select tq).AsEnumerable()
            ' The filtered sequence is passed twice: once projected into elements and once as is,
            ' so RenderResultSets gets both the rendered items and their source rows. The join is
            ' deferred and runs when these are enumerated, still inside the Try, and it may run
            ' again for each enumeration.
            Return <element>
                           <Value>
                               <Relationship type=<%= title %> rel=" Of Type ">Tables</Relationship>
                           </Value>
                           <%= RenderResultSets((From r1 In tableQuery
                                                Let href = t.GetHref(r1.Key, DbName, True)
                                                Select <element>
                                                           <Value>
                                                               <div>
                                                                   <%= href %>
                                                                   <p><%= r1.Key %>:</p>
                                                                   <%= r1.Value.result1 %>
                                                               </div>
                                                           </Value>
                                                       </element>), tableQuery) %>
                       </element>
        Catch ex As Exception
            ' Setting HasErrors leaves a mark on the instance, because a failed section otherwise
            ' looks the same as one skipped for lacking queries or a title.
            HasErrors = True
            ErrorLogger.Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renders the contracts section with the same steps as tables, but each kept row shows only
    ''' its result1 inside a Value element, with no link or row label.
    ''' </summary>
    Private Function ServiceBrokerContracts() As XElement
        Try
            Dim t As New Contracts(Me)
            Dim q = QueriesProxy.GetQueries(DocumentedTypes.ServiceBrokerContracts)
            If q Is Nothing Then
                Return Nothing
            End If
            Dim title As String = t.General()
            If title Is Nothing Then
                Return Nothing
            End If
            Dim selectedIds = QueriesProxy.GetSelectedObjectIds("[Contracts]")
            ' Unlike the tables call, this ProcessQuery call passes only four arguments.
            Dim contract As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = t.ProcessQuery("Contracts_Documentation", q, QueryType.Description, DbName)
            ' Same string-keyed inner join on the row's ID as for tables: keeps only selected
            ' ids, in query order, and repeats duplicates.
            contract = (From c In contract
                        Join s In selectedIds
                        On c.Value.ID Equals s
                        Select c).AsEnumerable()
            Return <element>
                           <Value>
                               <Relationship type=<%= title %> rel=" Of Type ">Contracts</Relationship>
                           </Value>
                           <%= RenderResultSets((From r In contract
                                                Select <element>
                                                           <Value><%= r.Value.result1 %></Value>
                                                       </element>), contract) %>
                       </element>
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renders the partition functions section, matching selected ids against ReferenceObject
    ''' instead of ID; output is one Value per kept row.
    ''' </summary>
    Private Function PartitionFunctions() As Object
        Try
            Dim ps As New PartitionFunctions(Me)
            Dim q = QueriesProxy.GetQueries(DocumentedTypes.Extensions)
            If q Is Nothing Then
                Return Nothing
            End If
            Dim title As String = ps.General()
            If title Is Nothing Then
                Return Nothing
            End If
            ' Ids come from the "[Partition Functions]" list, and they must equal the
            ' ReferenceObject text exactly to keep a row.
            Dim selectedIds = QueriesProxy.GetSelectedObjectIds("[Partition Functions]")
            Dim ext As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ps.ProcessQuery("PartitionFunctions_Documentation", q, QueryType.Description, DbName, Nothing)
            ' Same string-keyed inner join as for tables, on the row's ReferenceObject.
            ext = (From e In ext
                   Join t In selectedIds
                   On e.Value.ReferenceObject Equals t
                   Select e).AsEnumerable()
            ' The title from General only fills the type attribute, while the header text stays
            ' fixed. An empty title still renders the section; only Nothing omits it.
            Return <element>
                           <Value>
                               <Relationship type=<%= title %> rel=" Of Type ">Partition Functions</Relationship>
                           </Value>
                           <%= RenderResultSets((From r In ext
                                                Select <element>
                                                           <Value><%= r.Value.result1 %></Value>
                                                       </element>), ext) %>
                       </element>
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renders the partition schemes section with the same steps, taking queries for
    ''' PartitionSchemas and ids from "[Partition Schemes]".
    ''' </summary>
    Private Function PartitionSchemes() As XElement
        Try
            Dim ps As New PartitionSchemes(Me)
            Dim q = QueriesProxy.GetQueries(DocumentedTypes.PartitionSchemas)
            If q Is Nothing Then
                Return Nothing
            End If
            Dim title As String = ps.General()
            If title Is Nothing Then
                Return Nothing
            End If
            Dim selectedIds = QueriesProxy.GetSelectedObjectIds("[Partition Schemes]")
            ' If the rows have ReferenceObject "12", "40" and "12" and the selection holds only
            ' "12", the join below keeps the first and third rows in that order.
            Dim ext As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ps.ProcessQuery("PartitionSchemes_Documentation", q, QueryType.Description, DbName, Nothing)
            ' Same string-keyed inner join as for tables, on the row's ReferenceObject.
            ext = (From e In ext
                   Join t In selectedIds
                   On e.Value.ReferenceObject Equals t
                   Select e).AsEnumerable()
            Return <element>
                           <Value>
                               <Relationship type=<%= title %> rel=" Of Type ">Partition Schemes</Relationship>
                           </Value>
                           <%= RenderResultSets((From r In ext
                                                Select <element>
                                                           <Value><%= r.Value.result1 %></Value>
                                                       </element>), ext) %>
                       </element>
        Catch ex As Exception
            ' On failure the flag is set and the error logged before Nothing is returned, the same
            ' as in every other section here.
            HasErrors = True
            ErrorLogger.Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Renders the queues section like contracts: the ProcessQuery call has four arguments, rows
    ''' are matched on ID, and only result1 is shown per row.
    ''' </summary>
    Private Function Queues() As XElement
        Try
            Dim t As New Queues(Me)
            Dim q = QueriesProxy.GetQueries(DocumentedTypes.Queues)
            If q Is Nothing Then
                Return Nothing
            End If
            Dim title As String = t.General()
            If title Is Nothing Then
                Return Nothing
            End If
            Dim selectedIds = QueriesProxy.GetSelectedObjectIds("[Queues]")
            Dim queue As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = t.ProcessQuery("Queues_Documentation", q, QueryType.Description, DbName)
            ' Same string-keyed inner join on the row's ID as for tables.
            queue = (From qu In queue
                     Join s In selectedIds
                     On qu.Value.ID Equals s
                     Select qu).AsEnumerable()
            ' An empty selection or no matching ids still returns the element with its
            ' Relationship header; only the result sets handed to RenderResultSets are empty.
            Return <element>
                           <Value>
                               <Relationship type=<%= title %> rel=" Of Type ">Queues</Relationship>
                           </Value>
                           <%= RenderResultSets((From r In queue
                                                Select <element>
                                                           <Value><%= r.Value.result1 %></Value>
                                                       </element>), queue) %>
                       </element>
        Catch ex As Exception
            ' Any exception from the helper, the join or the rendering lands here, because all of
            ' them run inside the Try.
            HasErrors = True
            ErrorLogger.Log(ex)
            Return Nothing
        End Try
    End Function

End Class
