' Produces the HTML documentation pages for contracts: one summary page listing the selected
' contracts and one details page per listed contract. General runs the database query set and
' keeps the rows whose catalog id is among the selected object ids. While building each table row,
' General calls Details, which writes that row's own page and returns the link used as the row's
' href. Details reruns the source and permission queries for every row and filters them by the
' same catalog id. ProcessQuery, ProcessColumn and GetColumnHeader wrap query and column access;
' on failure they log, set the shared DocumenterHtml.HasErrors flag and return Nothing, and pages
' here are written through PathConcat into the documenter's store directory.
Imports DocumenterTypes
Imports ObjectSelectorComponent
Imports SqlDocQueries
Imports ErrorLibrary
Imports DocumenterHtml.DocumenterHelper

''' <summary>
''' Page builder whose only state is the owning DocumenterHtml; QueriesProxy, DbName, ServerVersion
''' and StoreDirectory are all read from it.
''' </summary>
Public Class Contracts

    ' Private Fields
    ''' <summary>
    ''' reference to the DocumenterHtml class that is using the current class
    ''' </summary>
    Private documenter As DocumenterHtml = Nothing

    ' Constructors
    ''' <summary>
    ''' initializes a new instance of the <see cref="Contracts" /> class
    ''' </summary>
    ''' <param name="doc">
    ''' An instance of <see cref="DocumenterHtml" /> class that is referenced globally. 
    ''' </param>
    ''' <remarks>
    ''' This constructor is invoked from the <see cref="DocumenterHtml"/> instance the object is
    ''' to be attached to   
    ''' </remarks>
    Public Sub New(ByRef doc As DocumenterHtml)
        ' Members dereference documenter without a check, so doc must not be Nothing for any page
        ' to be built.
        documenter = doc
    End Sub

    ''' <summary>
    ''' Looks up one named column in one result-set entry, which callers treat as a row from
    ''' ProcessQuery. A missing column raises no exception: it is logged with texts.infCN, HasErrors
    ''' is set and Nothing is returned, so a caller that chains .GetValue throws and lands in its
    ''' own Catch. Any exception raised inside is logged with texts.infCE and also yields Nothing.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Int32, ResultSet)) As ResultSetColumn
        Dim queryName As String = String.Empty
        Try
            queryName = rs.Value.QueryName
            Dim col As Object = Nothing
            If rs.Value IsNot Nothing Then
                col = rs.Value.GetColumnByName(column)
            End If
            If col Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(texts.err025, String.Format(texts.infCN, column, queryName, documenter.DbName, documenter.ServerVersion), Nothing))
            End If
            ' CType of Nothing is Nothing, so after the missing-column case is logged, it reaches
            ' the caller as Nothing.
            Return CType(col, ResultSetColumn)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(texts.err025, String.Format(texts.infCE, column, queryName, documenter.DbName, documenter.ServerVersion), ex))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the named query and returns its results for DbName as a dictionary with one ResultSet
    ''' per Int32 key, each of which callers iterate as a row. Only QueryType.SimpleQuery is
    ''' handled. Any other type leaves results Nothing, which is logged with texts.infQN and
    ''' returned. Exceptions from the lookup, the cast or the query are logged with texts.infQE.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String) As Dictionary(Of Int32, ResultSet)
        Try
            Dim results As Dictionary(Of Int32, ResultSet) = Nothing
            If qt = QueryType.SimpleQuery Then
                results = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName)
            End If
            If results Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(texts.err024, texts.infQN, Nothing))
            End If
            Return results
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(texts.err024, String.Format(texts.infQE, query, documenter.ServerVersion), ex))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the header from the query's declared result-set definition in QueryDetails rather than
    ''' from returned rows, so it does not depend on the query returning data. A failure anywhere in
    ''' the chain is logged with texts.infCQ and gives Nothing, which adds no content to the th
    ''' element it is embedded in.
    ''' </summary>
    Private Function GetColumnHeader(ByRef query As String, ByRef column As String, ByRef queries As QueryList) As String
        Dim header As String
        Try
            header = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(column).Header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(texts.err026, String.Format(texts.infCQ, query, column, documenter.DbName, documenter.ServerVersion), ex))
            Return Nothing
        End Try
        Return header
    End Function

    ''' <summary>
    ''' Builds and writes Resumen.html and returns what PathConcat returns for it. Three outcomes
    ''' share that file name: a table of contracts when filtered rows exist, a page holding
    ''' texts.general03 when none do, and a ReturnErrorPage page if anything throws. When the query
    ''' list for DocumentedTypes.Database is Nothing, no file is written and Nothing is returned.
    ''' </summary>
    Public Function General() As String
        Dim fname As String

        Try
            Dim Queries As QueryList = documenter.QueriesProxy.GetQueries(DocumentedTypes.Database)

            If Queries Is Nothing Then Return Nothing

            ' Ids selected under texts.conttst003; only contracts whose ownCatalog value is in
            ' this list appear on the summary.
            Dim cppks As List(Of String) = documenter.QueriesProxy.GetSelectedObjectIds(texts.conttst003)
            Dim rs As IEnumerable(Of KeyValuePair(Of Int32, ResultSet)) = ProcessQuery(texts.contDet01, Queries, QueryType.SimpleQuery, documenter.DbName)
            ' Inner join on the ownCatalog value. Rows without a matching id drop out, and a row
            ' is yielded once per matching id, so a repeated id lists it twice. The query is
            ' deferred, so both the Count below and the page's For expression evaluate the join
            ' and ProcessColumn again. If ProcessQuery returned Nothing, enumeration throws and
            ' the Catch writes the error page.
            rs = (From pRS In rs Join lkv In cppks On ProcessColumn(texts.ownCatalog, pRS).GetValue Equals lkv Select pRS).AsEnumerable

            If rs.Count > 0 Then

                ' Each row's href calls Details, so every detail page is written to disk while
                ' this element is being built, before PathConcat writes the summary itself.
                Dim page As XElement = <html>
                                               <head>
                                                   <meta http-equiv=<%= texts.html01 %> content=<%= texts.html02 %>/>
                                                   <link rel=<%= texts.html03 %> href=<%= texts.html04 %> type=<%= texts.html06 %>/>
                                                   <title><%= texts.general01 %></title>
                                               </head>
                                               <body>
                                                   <h1><%= texts.general02 %></h1>
                                                   <table>
                                                       <tr>
                                                           <th></th>
                                                           <th><%= GetColumnHeader(texts.contDet01, texts.contDet02, Queries) %></th>
                                                           <th><%= GetColumnHeader(texts.contDet01, texts.contDet03, Queries) %></th>
                                                       </tr>
                                                       <%= From i As KeyValuePair(Of Int32, ResultSet) In rs
                                                           Select <tr>
                                                                      <td><img src=<%= texts.contMain08 %> alt=<%= texts.contMain07 %>/></td>
                                                                      <td><a href=<%= Details(i, Queries) %>><%= ProcessColumn(texts.contDet02, i).GetValue %></a></td>
                                                                      <td><%= LinkByOwner(ProcessColumn(texts.contDet04, i).GetValue, ProcessColumn(texts.contDet05, i).GetValue, ProcessColumn(texts.contDet03, i).GetValue, documenter.QueriesProxy, 1) %></td>
                                                                  </tr> %>
                                                   </table>
                                               </body>
                                           </html>

                ' Returning here means the empty page below is produced only when no row survived
                ' the filter.
                Return PathConcat(documenter.DbName, page, documenter.StoreDirectory.FullName, "Resumen.html", False)

            End If

            Dim emptyPage As XElement = <html>
                                                <head>
                                                    <meta http-equiv=<%= texts.html01 %> content=<%= texts.html02 %>/>
                                                    <link rel=<%= texts.html03 %> href=<%= texts.html04 %> type=<%= texts.html06 %>/>
                                                    <title><%= texts.general01 %></title>
                                                </head>
                                                <body>
                                                    <h1><%= texts.general02 %></h1>
                                                    <%= texts.general03 %>
                                                </body>
                                            </html>

            fname = PathConcat(documenter.DbName, emptyPage, documenter.StoreDirectory.FullName, "Resumen.html", False)

        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(texts.err001, texts.genOut04, ex))
            ' The error page is written under the same Resumen.html name, so a file by that name
            ' exists on every path that reaches the Try.
            fname = PathConcat(documenter.DbName, ReturnErrorPage(texts.general01), documenter.StoreDirectory.FullName, "Resumen.html", False)
        End Try

        Return fname
    End Function

    ''' <summary>
    ''' Builds and writes the page for one contract row and returns the relative name the summary
    ''' uses as its href. The page shows the row's properties, its extended property, the security
    ''' rows from texts.contDet11 with the same ownCatalog, the object-level permissions from
    ''' texts.contDet21 for this catalog id, and the row's SQL text. Both queries run again on every
    ''' call, which means once per summary row.
    ''' </summary>
    Public Function Details(ByRef row As KeyValuePair(Of Int32, ResultSet), ByRef Queries As QueryList) As String

        Dim fname As String

        Try
            Dim current As KeyValuePair(Of Int32, ResultSet) = row

            Dim srcs As Dictionary(Of Int32, ResultSet) = ProcessQuery(texts.contDet11, Queries, QueryType.SimpleQuery, documenter.DbName)
            ' ToList materializes the filtered entries so that ReturnDetailSecurity gets a list it
            ' can count and enumerate without re-running the filter.
            Dim rs As List(Of KeyValuePair(Of Int32, ResultSet)) = (From i In srcs
                                                                     Where ResultSetColumn.Equals(ProcessColumn(texts.ownCatalog, current), ProcessColumn(texts.ownCatalog, i))
                                                                     Select i).ToList

            Dim perms As Dictionary(Of Int32, ResultSet) = ProcessQuery(texts.contDet21, Queries, QueryType.SimpleQuery, documenter.DbName)
            ' Keeps permission rows whose texts.contDet22 value equals this contract's catalog id,
            ' sorted by texts.contDet24 and projected to three strings. Distinct on String()
            ' compares array references, so it leaves rows with equal content in place; the loop
            ' below handles that.
            Dim grants As IEnumerable(Of String()) = From i In perms
                                                     Where ProcessColumn(texts.contDet22, i).GetValue = ProcessColumn(texts.ownCatalog, current).GetValue
                                                     Order By ProcessColumn(texts.contDet24, i).GetValue
                                                     Select New String() {ProcessColumn(texts.contDet24, i).GetValue,
                                                                          ProcessColumn(texts.contDet25, i).GetValue,
                                                                          ProcessColumn(texts.contDet26, i).GetValue}
                                                     Distinct

            Dim PermissionsGrid As New List(Of List(Of String))

            For Each grant As String() In grants
                Dim values As New List(Of String)
                For Each value As String In grant
                    values.Add(value)
                Next

                ' The linear scan with SequenceEqual removes duplicates by content and keeps the
                ' sorted order. For example, if two grants hold the same three values, the first
                ' is added and the second finds an equal list and is skipped. Cost grows with the
                ' square of the grant count.
                Dim found As Boolean = False
                For Each existing As List(Of String) In PermissionsGrid
                    If existing.SequenceEqual(values) Then
                        found = True
                        Exit For
                    End If
                Next

                If Not found Then
                    PermissionsGrid.Add(values)
                End If
            Next

            ' Five column labels, passed to ReturnObjectLevelPermissions together with the
            ' three-value grid rows and the raw perms dictionary.
            Dim permissionHeaders As New List(Of String)
            permissionHeaders.Add(texts.perm01)
            permissionHeaders.Add(texts.perm02)
            permissionHeaders.Add(texts.perm03)
            permissionHeaders.Add(texts.perm04)
            permissionHeaders.Add(texts.perm05)

            Dim page As XElement = <html>
                                           <head>
                                               <meta http-equiv=<%= texts.html01 %> content=<%= texts.html02 %>/>
                                               <link rel=<%= texts.html03 %> href=<%= texts.html05 %> type=<%= texts.html06 %>/>
                                               <title><%= texts.contMain05 %></title>
                                           </head>
                                           <body>
                                               <h1><img src=<%= texts.contMain06 %> alt=<%= texts.contMain07 %>/><%= texts.contMain09 %><%= ProcessColumn(texts.contDet02, row).GetValue %></h1>
                                               <h2><%= texts.contMain10 %></h2>
                                               <%= New XComment(texts.contMain11) %>
                                               <table class=<%= texts.contMain12 %>>
                                                   <tr>
                                                       <th><%= texts.contMain13 %></th>
                                                       <th><%= texts.contMain14 %></th>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ProcessColumn(texts.contDet02, row).GetHeader %></td>
                                                       <td><%= ProcessColumn(texts.contDet02, row).GetValue %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ProcessColumn(texts.ownCatalog, row).GetHeader %></td>
                                                       <td><%= ProcessColumn(texts.ownCatalog, row).GetValue %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ProcessColumn(texts.contDet03, row).GetHeader %></td>
                                                       <td><%= LinkByOwner(ProcessColumn(texts.contDet04, row).GetValue, ProcessColumn(texts.contDet05, row).GetValue, ProcessColumn(texts.contDet03, row).GetValue, documenter.QueriesProxy, 2) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ProcessColumn(texts.contDet06, row).GetHeader %></td>
                                                       <td><%= ReturnTrueFalseImage(ProcessColumn(texts.contDet06, row).GetValue, 3) %></td>
                                                   </tr>
                                               </table>
                                               <h2><%= texts.contMain15 %></h2>
                                               <%= ReturnExtendedProperty(ProcessColumn(texts.contDet07, row).GetValue, ProcessColumn(texts.contDet08, row).GetValue) %>
                                               <h2><%= texts.contMain16 %></h2>
                                               <%= ReturnDetailSecurity(rs, Queries) %>
                                               <h2><%= texts.contMain18 %></h2>
                                               <%= ReturnObjectLevelPermissions(PermissionsGrid, row, perms, permissionHeaders, documenter.QueriesProxy, DocumenterHtml.HasErrors, texts.contMain24, documenter.DbName, documenter.ServerVersion, texts.ownCatalog) %>
                                               <%= ReturnSql(ProcessColumn(texts.contDet29, row).GetValue) %>
                                               <p style=<%= texts.contMain20 %>><%= texts.contMain21 %></p>
                                               <a href=<%= texts.contMain22 %>><%= texts.general02 %></a>
                                           </body>
                                       </html>

            ' The file is written under texts.contMain23 plus the catalog id, while the returned
            ' link uses texts.contMain17 with the same id and suffix. The return value of
            ' PathConcat is not used here.
            PathConcat(documenter.DbName, page, documenter.StoreDirectory.FullName, texts.contMain23 & ProcessColumn(texts.ownCatalog, row).GetValue.ToString & "_details.html", False)
            fname = texts.contMain17 & ProcessColumn(texts.ownCatalog, row).GetValue.ToString & "_details.html"

        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(texts.err001, texts.err017, ex))
            ' Fallback: an error page is written under the same file name so the summary's link
            ' still points to a file. If even the catalog id cannot be read,
            ' ReturnMainErrorPage(2) supplies the link instead.
            Try
                PathConcat(documenter.DbName, ReturnErrorPage(texts.general01), documenter.StoreDirectory.FullName, texts.contMain23 & ProcessColumn(texts.ownCatalog, row).GetValue.ToString & "_details.html", False)
                fname = texts.contMain17 & ProcessColumn(texts.ownCatalog, row).GetValue.ToString & "_details.html"

            Catch ex2 As Exception
                fname = ReturnMainErrorPage(2)
            End Try
        End Try

        Return fname
    End Function

    ''' <summary>
    ''' Renders the matched security rows as a four-column table whose headers come from the
    ''' texts.contDet11 query definition. The second column links by owner, and the last two show
    ''' true/false images.
    ''' </summary>
    Private Function ReturnDetailSecurity(ByRef rs As List(Of KeyValuePair(Of Int32, ResultSet)), ByRef Queries As QueryList) As XElement
        If Not rs Is Nothing And rs.Count > 0 Then
            Dim table As XElement = New XElement(XmlXNames.Table,
                                                 New XElement(XmlXNames.Tr,
                                                              New XElement(XmlXNames.Th, GetColumnHeader(texts.contDet11, texts.contDet12, Queries)),
                                                              New XElement(XmlXNames.Th, GetColumnHeader(texts.contDet11, texts.contDet13, Queries)),
                                                              New XElement(XmlXNames.Th, GetColumnHeader(texts.contDet11, texts.contDet14, Queries)),
                                                              New XElement(XmlXNames.Th, GetColumnHeader(texts.contDet11, texts.contDet15, Queries))),
                                                 From i As KeyValuePair(Of Int32, ResultSet) In rs
                                                 Select New XElement(XmlXNames.Tr,
                                                                     New XElement(XmlXNames.Td, ProcessColumn(texts.contDet12, i).GetValue),
                                                                     New XElement(XmlXNames.Td, LinkByOwner(ProcessColumn(texts.contDet04, i).GetValue, ProcessColumn(texts.contDet16, i).GetValue, ProcessColumn(texts.contDet13, i).GetValue, documenter.QueriesProxy, 2)),
                                                                     New XElement(XmlXNames.Td, ReturnTrueFalseImage(ProcessColumn(texts.contDet14, i).GetValue, 3)),
                                                                     New XElement(XmlXNames.Td, ReturnTrueFalseImage(ProcessColumn(texts.contDet15, i).GetValue, 3))))
            Return table
        End If

        ' Reached when the list has no entries; a span with texts.contMain19 replaces the table.
        Return New XElement(XmlXNames.Span, texts.contMain19)
    End Function

End Class
