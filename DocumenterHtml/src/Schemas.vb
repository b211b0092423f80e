' Builds the schema pages of the generated documentation from query results supplied through the
' owning DocumenterHtml. General keeps the rows of a schema query whose id is among the user's
' selected ids. It turns them into an XML page description and hands it to
' DocumenterHelper.PathConcat along with the store directory. While that list markup is built,
' Details runs once per row: it writes a separate detail page and returns the name stored on that
' row. ProcessQuery and ProcessColumn do the lookups into the QueryList and into a row's
' ResultSet; on failure they log, set the shared DocumenterHtml.HasErrors flag and yield Nothing
' rather than throw.
Imports ErrorLibrary
Imports SqlDocQueries

Public Class Schemas
    ''' <summary>
    ''' Supplies the database name, server version, query proxy and output directory that every page
    ''' builder reads; it stays Nothing until the constructor assigns it.
    ''' </summary>
    Private documenter As DocumenterHtml = Nothing

    ''' <summary>
    ''' The documenter must be passed here before any other method is called, since all of them
    ''' dereference it, at least on their error paths.
    ''' </summary>
    Public Sub New(ByRef doc As DocumenterHtml)
        documenter = doc
    End Sub

    ''' <summary>
    ''' Returns the named column of one result row, or Nothing. Callers wrap the result in
    ''' ResultSetColumn.GetValue or GetHeader, so a missing column reaches those helpers as Nothing
    ''' instead of stopping the page.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Declared outside the Try so the Catch message can include it; it is still empty if the
        ' failure happens before the query name is read.
        Dim queryname As String = String.Empty
        Try

            queryname = rs.Value.QueryName
            Dim result As Object = Nothing

            ' Held as Object and converted on return; CType of Nothing gives Nothing, so the
            ' not-found path below also returns Nothing.
            If rs.Value IsNot Nothing Then result = rs.Value.GetColumnByName(column)

            ' A missing column is logged with the column, query, database and server version and
            ' flagged through HasErrors, but execution continues.
            If result Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim txtError As String = n.nk(-421639974)
                ErrorLogger.Log(New DocumenterException(n.nk(-421601039), String.Format(txtError, column, queryname, documenter.DbName, documenter.ServerVersion), Nothing))
            End If

            Return CType(result, ResultSetColumn)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            Dim txtError As String = n.nk(-421640058)
            ErrorLogger.Log(New DocumenterException(n.nk(-421601039), String.Format(txtError, column, queryname, documenter.DbName, documenter.ServerVersion), ex))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the result rows of a named query for one database, keyed by integer, with one
    ''' ResultSet per row that ProcessColumn reads from. Only QueryType.SimpleQuery is handled; any
    ''' other value leaves the result Nothing, which is logged as an error.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim result As Dictionary(Of Integer, ResultSet) = Nothing

            ' The query is converted with QueryAs to SimpleResultQuery and its Results are indexed
            ' by DbName; an exception from any step of this chain is handled by the Catch below.
            If qt = QueryType.SimpleQuery Then result = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName)

            ' A Nothing result is logged without format arguments and still returned, so callers
            ' must cope with Nothing.
            If result Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim txtError As String = n.nk(-421640139)
                ErrorLogger.Log(New DocumenterException(n.nk(-421601142), txtError, Nothing))
            End If

            Return result
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            Dim txtError As String = n.nk(-421637930)
            ErrorLogger.Log(New DocumenterException(n.nk(-421601142), String.Format(txtError, query, documenter.ServerVersion), ex))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column's display header from the query's definition in QueryDetails, not from result
    ''' rows, so it does not depend on any data having been returned.
    ''' </summary>
    Private Function GetColumnHeader(ByRef QueryName As String, ByRef ColumnName As String, ByRef queries As QueryList) As String
        Try
            Dim queryResult As String = queries.QueryDictionary(QueryName).QueryDetails.ResultSet.GetColumnByName(ColumnName).Header
            Return queryResult
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            Dim txtError As String = n.nk(-421639241)
            ErrorLogger.Log(New DocumenterException(n.nk(-421601188), String.Format(txtError, QueryName, ColumnName, documenter.DbName, documenter.ServerVersion), ex))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the schema list page and returns whatever PathConcat returns, or Nothing when no
    ''' schema queries exist. The XNames are in the empty namespace and the same keyed names recur
    ''' in Details, so both pages share one element vocabulary.
    ''' </summary>
    Public Function General() As String
        Dim xnSchemas As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642040))
        Dim xnqueryList As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421641987))
        Dim xnqueryName As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421641994))
        Dim xnNameKey As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642005))
        Dim xnkey As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642086))
        Dim xnValue As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642104))
        Dim xnRow As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642051))
        Dim xnHeader As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642057))
        Dim xnName As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642072))
        Dim xnid As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642147))
        Dim xnreferer As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642159))
        Dim xnLink As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642166))
        Dim xnColumn As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642115))
        Dim xnColumnKey As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642127))
        Dim xnValues As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642136))
        Dim xnValueItem As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642141))
        Dim xnCell As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642214))
        Dim xnHeaderItem As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642227))
        Dim xncellClass As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642233))
        Dim xncellType As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642183))
        Dim xnSchema As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642189))
        Try
            ' When there is no schema query set, no file is written and Nothing is returned.
            Dim schemaQueries As QueryList = documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Schemas)
            If schemaQueries Is Nothing Then Return Nothing
            ' Ids of the objects chosen for documentation; they are matched against one column
            ' value of each schema row.
            Dim selected As List(Of String) = documenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421657639))

            ' An inner join: rows whose id is not selected are dropped, and a row appears once per
            ' matching selected id. With ids 5, 7 and 9 in the data and {"5","9"} selected, two
            ' rows remain. The query is deferred, so it runs again at Count and inside the markup.
            ' A Nothing result from ProcessQuery makes the join throw, which lands in the Catch.
            Dim rows = From row In ProcessQuery(n.nk(-421650627), schemaQueries, QueryType.SimpleQuery, documenter.DbName)
                       Join selectedId In selected On ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), row)) Equals selectedId
                       Select row

            ' If no selected row remains, the second branch writes the page with a text node in
            ' place of the table.
            If rows.Count > 0 Then
                ' The table's first values row has an empty item followed by three headers taken
                ' from the query definition. Each row then gets four cells: a header-item marker,
                ' a schema element, an owner link built by LinkByOwner at level 1, and one column
                ' value. The schema element's header attribute comes from Details, so building
                ' this literal also writes every detail page as a side effect.
                Return DocumenterHelper.PathConcat(documenter.DbName,
                                                   <<%= xnSchemas %>>
                                                       <<%= xnqueryList %>>
                                                           <<%= xnqueryName %> <%= xnNameKey %>=<%= n.nk(-421641261) %> <%= xnkey %>=<%= n.nk(-421641223) %>/>
                                                           <<%= xnValue %> <%= xnRow %>=<%= n.nk(-421641230) %> <%= xnHeader %>=<%= n.nk(-421641315) %> <%= xnName %>=<%= n.nk(-421641340) %>/>
                                                           <<%= xnid %>><%= n.nk(-421658056) %></>
                                                       </>
                                                       <<%= xnreferer %>>
                                                           <<%= xnLink %>><%= n.nk(-421601167) %></>
                                                           <<%= xnColumn %> <%= xnColumnKey %>=<%= n.nk(-421650627) %>>
                                                               <<%= xnValues %>>
                                                                   <<%= xnValueItem %>></>
                                                                   <<%= xnValueItem %>><%= GetColumnHeader(n.nk(-421650627), n.nk(-421630789), schemaQueries) %></>
                                                                   <<%= xnValueItem %>><%= GetColumnHeader(n.nk(-421650627), n.nk(-421641867), schemaQueries) %></>
                                                                   <<%= xnValueItem %>><%= GetColumnHeader(n.nk(-421650627), n.nk(-421601078), schemaQueries) %></>
                                                               </>
                                                               <%= From row In rows
                                                                   Select <<%= xnValues %>>
                                                                              <<%= xnCell %>>
                                                                                  <<%= xnHeaderItem %> <%= xncellClass %>=<%= n.nk(-421600964) %> <%= xncellType %>=<%= n.nk(-421601064) %>/>
                                                                              </>
                                                                              <<%= xnCell %>>
                                                                                  <<%= xnSchema %> <%= xnHeader %>=<%= Details(row, schemaQueries) %>><%= ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), row)) %></>
                                                                              </>
                                                                              <<%= xnCell %>><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641906), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641867), row)), documenter.QueriesProxy, 1) %></>
                                                                              <<%= xnCell %>><%= ResultSetColumn.GetValue(ProcessColumn(n.nk(-421601078), row)) %></>
                                                                          </> %>
                                                           </>
                                                       </>
                                                   </>, documenter.StoreDirectory.FullName, n.nk(-421601249), False)

            Else
                ' Same header block as above, but the referer holds the link and a fixed text
                ' node, and Details is never called, so no detail pages are written.
                Return DocumenterHelper.PathConcat(documenter.DbName,
                                                   <<%= xnSchemas %>>
                                                       <<%= xnqueryList %>>
                                                           <<%= xnqueryName %> <%= xnNameKey %>=<%= n.nk(-421641261) %> <%= xnkey %>=<%= n.nk(-421641223) %>/>
                                                           <<%= xnValue %> <%= xnRow %>=<%= n.nk(-421641230) %> <%= xnHeader %>=<%= n.nk(-421641315) %> <%= xnName %>=<%= n.nk(-421641340) %>/>
                                                           <<%= xnid %>><%= n.nk(-421658056) %></>
                                                       </>
                                                       <<%= xnreferer %>>
                                                           <<%= xnLink %>><%= n.nk(-421601167) %></>
                                                           <%= n.nk(-421601280) %>
                                                       </>
                                                   </>, documenter.StoreDirectory.FullName, n.nk(-421601249), False)
            End If

        Catch ex As Exception
            ' Any failure, such as a Nothing query result reaching the join, is logged as a
            ' SqlDocException. An error page is then written under the same file name, so the list
            ' page still exists.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421600269), n.nk(-421600357), ex))

            Return DocumenterHelper.PathConcat(documenter.DbName,
                                               DocumenterHelper.ReturnErrorPage(n.nk(-421658056)), documenter.StoreDirectory.FullName, n.nk(-421601249), False)
        End Try
    End Function

    ''' <summary>
    ''' Writes one schema's detail page and returns the name General stores on the list row. The
    ''' written file name and the returned string share the schema id and trailing string but start
    ''' with different keyed strings.
    ''' </summary>
    Public Function Details(ByVal row As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Dim xnSchemas As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642040))
        Dim xnqueryList As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421641987))
        Dim xnqueryName As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421641994))
        Dim xnNameKey As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642005))
        Dim xnkey As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642086))
        Dim xnValue As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642104))
        Dim xnRow As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642051))
        Dim xnHeader As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642057))
        Dim xnName As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642072))
        Dim xnid As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642147))
        Dim xnreferer As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642159))
        Dim xnLink As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642166))
        Dim xnHeaderItem As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642227))
        Dim xncellClass As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642233))
        Dim xncellType As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642183))
        Dim xncss As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421641540))
        Dim xnColumn As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642115))
        Dim xnColumnKey As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642127))
        Dim xnValues As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642136))
        Dim xnValueItem As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642141))
        Dim xnCell As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642214))
        Dim xnclass As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421641545))
        Dim xntype As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421641554))
        Dim xnSchema As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421642189))
        Try
            ' The full permission rows are used twice: filtered to this schema below, and passed
            ' whole to ReturnObjectLevelPermissions.
            Dim defaultPermissions = ProcessQuery(n.nk(-421600347), queries, QueryType.SimpleQuery, documenter.DbName)

            ' Keeps permission rows whose matching column equals this schema's id, sorts them by
            ' their first field and projects each to a three-string array. Distinct compares
            ' arrays by reference, so triples with the same content survive it; the loop below
            ' removes them.
            Dim defaultpermissionValues = (From permission In defaultPermissions
                                           Where ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642021), permission)) = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), row))
                                           Order By ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638679), permission))
                                           Select New String() {ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638679), permission)),
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638753), permission)),
                                                                ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638784), permission))}).Distinct

            ' Each triple is added once, in sorted order, so (A,x,1), (A,x,1), (B,y,2) becomes two
            ' entries. Every new triple is checked against all kept ones, so the cost grows
            ' quadratically.
            Dim objectPermissions = New List(Of List(Of String))
            For Each t In defaultpermissionValues
                Dim objectPermissionById As New List(Of String)
                ' Copied into a List so SequenceEqual can compare the triples element by element.
                For Each value In t : objectPermissionById.Add(value) : Next

                'Remove Duplicates
                Dim isDuplicate As Boolean = False
                For Each loPerm In objectPermissions
                    If loPerm.SequenceEqual(objectPermissionById) Then
                        isDuplicate = True
                        Exit For
                    End If
                Next

                If Not isDuplicate Then objectPermissions.Add(objectPermissionById)
            Next

            ' Eleven keyed strings, in this order, passed unchanged to
            ' ReturnObjectLevelPermissions.
            Dim endpoints As New List(Of String)
            endpoints.Add(n.nk(-421641625))
            endpoints.Add(n.nk(-421641701))
            endpoints.Add(n.nk(-421600439))
            endpoints.Add(n.nk(-421643905))
            endpoints.Add(n.nk(-421600388))
            endpoints.Add(n.nk(-421641719))
            endpoints.Add(n.nk(-421605454))
            endpoints.Add(n.nk(-421641672))
            endpoints.Add(n.nk(-421600397))
            endpoints.Add(n.nk(-421600410))
            endpoints.Add(n.nk(-421641689))

            ' Rows of a further query for the whole database; ReturnSubSchemaDetails narrows them
            ' to this schema.
            Dim tables = ProcessQuery(n.nk(-421600501), queries, QueryType.SimpleQuery, documenter.DbName)

            ' The page header uses its own header attribute and id, unlike the list page. The
            ' column table pairs the header and value of three columns; the owner row uses
            ' LinkByOwner at level 2, where the list page uses 1. Sections follow in fixed order,
            ' each led by a css element: extended property, object permissions, sub-object table,
            ' then the SQL block.
            Dim schemaXml As XElement = <<%= xnSchemas %>>
                                            <<%= xnqueryList %>>
                                                <<%= xnqueryName %> <%= xnNameKey %>=<%= n.nk(-421641261) %> <%= xnkey %>=<%= n.nk(-421641223) %>/>
                                                <<%= xnValue %> <%= xnRow %>=<%= n.nk(-421641230) %> <%= xnHeader %>=<%= n.nk(-421640931) %> <%= xnName %>=<%= n.nk(-421641340) %>/>
                                                <<%= xnid %>><%= n.nk(-421655415) %></>
                                            </>
                                            <<%= xnreferer %>>
                                                <<%= xnLink %>><<%= xnHeaderItem %> <%= xncellClass %>=<%= n.nk(-421600461) %> <%= xncellType %>=<%= n.nk(-421601064) %>/><%= n.nk(-421600568) %><%= ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), row)) %></>
                                                <<%= xncss %>><%= n.nk(-421640334) %></>
                                                <<%= xnColumn %> <%= xnColumnKey %>=<%= n.nk(-421650627) %>>
                                                    <<%= xnValues %>>
                                                        <<%= xnValueItem %>><%= n.nk(-421640430) %></>
                                                        <<%= xnValueItem %>><%= n.nk(-421638418) %></>
                                                    </>
                                                    <<%= xnValues %>>
                                                        <<%= xnCell %>><%= ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630789), row)) %></>
                                                        <<%= xnCell %>><%= ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), row)) %></>
                                                    </>
                                                    <<%= xnValues %>>
                                                        <<%= xnCell %>><%= ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421630837), row)) %></>
                                                        <<%= xnCell %>><%= ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), row)) %></>
                                                    </>
                                                    <<%= xnValues %>>
                                                        <<%= xnCell %>><%= ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641867), row)) %></>
                                                        <<%= xnCell %>><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641906), row)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641867), row)), documenter.QueriesProxy, 2) %></>
                                                    </>
                                                </>
                                                <<%= xncss %>><%= n.nk(-421640485) %></>
                                                <%= DocumenterHelper.ReturnExtendedProperty(n.nk(-421600520), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421601078), row))) %>
                                                <<%= xncss %>><%= n.nk(-421640565) %></>
                                                <%= DocumenterHelper.ReturnObjectLevelPermissions(objectPermissions, row, defaultPermissions, endpoints, documenter.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421600537), documenter.DbName, documenter.ServerVersion, n.nk(-421630837)) %>
                                                <<%= xncss %>><%= n.nk(-421600579) %></>
                                                <%= ReturnSubSchemaDetails(tables, row) %>
                                                <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639716), row))) %>
                                                <<%= xnclass %> <%= xntype %>=<%= n.nk(-421639736) %>><%= n.nk(-421639682) %></>
                                                <<%= xnSchema %> <%= xnHeader %>=<%= n.nk(-421639697) %>><%= n.nk(-421601167) %></>
                                            </>
                                        </>

            DocumenterHelper.PathConcat(documenter.DbName, schemaXml, documenter.StoreDirectory.FullName, n.nk(-421656701) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), row)).ToString & n.nk(-421639756), False)
            ' PathConcat's return value above is discarded. The caller receives a string rebuilt
            ' from the schema id; for id 7 it is the leading string, then "7", then the trailing
            ' string.
            Return n.nk(-421639768) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), row)).ToString & n.nk(-421639756)
        Catch ex As Exception
            ' The exception is logged, then an error page is written under the same file name, so
            ' the link on the list page still resolves.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421600269), n.nk(-421600589), ex))
            ' The error path reads the id and writes a file again; if that throws too, the main
            ' error page result for level 2 is returned in place of a file name.
            Try
                DocumenterHelper.PathConcat(documenter.DbName,
                                            DocumenterHelper.ReturnErrorPage(n.nk(-421600643)), documenter.StoreDirectory.FullName, n.nk(-421656701) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), row)).ToString & n.nk(-421639756), False)
                Return n.nk(-421639768) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), row)).ToString & n.nk(-421639756)
            Catch ex2 As Exception
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the table of objects whose id column matches the schema row, or a fallback element
    ''' when there are none. The return type is Object because the two paths return different
    ''' elements. The elements are created from strings with the same keys as the Column, Values,
    ''' ValueItem and Cell names in the literals, so the table matches the others. The outer element
    ''' gets no key attribute.
    ''' </summary>
    Private Function ReturnSubSchemaDetails(schemaDetails As Dictionary(Of Integer, ResultSet), special As KeyValuePair(Of Integer, ResultSet)) As Object
        Dim xnSchemas As XName = XNamespace.Get(String.Empty).GetName(n.nk(-421639572))

        ' ToList evaluates the filter once, so Count and the loop see the same rows. There is no
        ' Catch here, so any exception propagates to Details, which then writes its error page.
        Dim relatedRows = (From row In schemaDetails
                           Where ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), row)) = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), special))).ToList

        ' The header row holds two value items; each related row then adds a link cell and a type
        ' cell.
        If relatedRows.Count > 0 Then
            Dim xnReferer As XElement = New XElement(n.nk(-421642115))
            Dim xnValue As XElement = New XElement(n.nk(-421642136))
            Dim xncell0 As XElement = New XElement(n.nk(-421642141), n.nk(-421640430))
            Dim xncell2 As XElement = New XElement(n.nk(-421642141), n.nk(-421655471))
            xnValue.Add(xncell0)
            xnValue.Add(xncell2)
            xnReferer.Add(xnValue)

            For Each related As KeyValuePair(Of Integer, ResultSet) In relatedRows
                Dim values As XElement = New XElement(n.nk(-421642136))
                ' The link uses three columns of the related row, the query proxy, the error flag,
                ' two keyed message strings and level 2.
                Dim link As XElement = New XElement(n.nk(-421642214),
                                                    DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), related)),
                                                                                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642072), related)),
                                                                                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), related)), documenter.QueriesProxy,
                                                                                                        DocumenterHtml.HasErrors, n.nk(-421600269), n.nk(-421600661), 2))
                ' The same column passed as the link's second argument is resolved to a type name.
                ' If the resolver returns null or empty, the value of another column is shown
                ' instead.
                Dim typeName As String = DocumenterHelper.ResolveSysObjectsTypeToName(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642072), related)))
                If String.IsNullOrEmpty(typeName) Then typeName = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633483), related))
                Dim typeCell As XElement = New XElement(n.nk(-421642214), typeName)
                values.Add(link)
                values.Add(typeCell)
                xnReferer.Add(values)
            Next

            Return xnReferer
        End If

        ' Returned when no related row matches: a single element holding a fixed text.
        Return <<%= xnSchemas %>><%= n.nk(-421600727) %></>
    End Function
End Class
