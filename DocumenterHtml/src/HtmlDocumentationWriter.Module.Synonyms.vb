''' <summary>
''' Builds the synonyms section of the database documentation as XML page documents. General runs
''' the synonyms query, keeps only the rows whose Id is among the selected objects, and builds an
''' index table. For each row it calls WriteOneSynonym, which produces that synonym's detail page
''' and returns the file name used as the row's link. ProcessQuery, ProcessColumn and the header
''' lookup turn failures into a raised DocumenterHtml.HasErrors flag, a logged exception and a
''' Nothing result, so a bad column costs one cell rather than the page. Database name, server
''' version, query proxy and output directory all come from the owning DocumenterHtml given to the
''' constructor.
''' </summary>
Public Class Synonyms
    ''' <summary>
    ''' Owner set once by the constructor; every method reads DbName, ServerVersion, QueriesProxy or
    ''' StoreDirectory from it, including inside the catch blocks that build error messages.
    ''' </summary>
    Dim m_owner As DocumenterHtml = Nothing

    Public Sub New(ByRef doc As DocumenterHtml)
        m_owner = doc
    End Sub


    ''' <summary>
    ''' Looks up one named column in a single result-set entry. A missing column and any thrown
    ''' exception are handled the same way: the shared error flag is raised, a message naming the
    ''' column, query, database and server version is logged, and Nothing is returned. Callers
    ''' therefore never see an exception from here and pass the possibly-Nothing column straight to
    ''' ResultSetColumn.GetValue or GetHeader.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As SqlDocQueries.ResultSetColumn
        ' Starts empty so the catch can still format its message when the failure happens before
        ' the query name is read.
        Dim queryName As String = String.Empty
        Try
            queryName = rs.Value.QueryName
            Dim rsColumn As SqlDocQueries.ResultSetColumn = rs.Value?.GetColumnByName(column)

            ' A column absent from this row's result set is logged as an invalid query result but
            ' not thrown, so page building carries on.
            If rsColumn Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim ex As DocumenterException = New DocumenterException(My.Resources.Resource.InvalidQueryResult, String.Format(My.Resources.Resource.CannotProcessColumnFromQuery, column, queryName, m_owner.DbName, m_owner.ServerVersion), Nothing)
                ErrorLibrary.ErrorLogger.Log(ex)
            End If
            Return rsColumn
        Catch ex As Exception
            ' Same logging as the not-found case, with the caught exception attached as the inner
            ' error.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException(My.Resources.Resource.InvalidQueryResult, String.Format(My.Resources.Resource.CannotProcessColumnFromQuery, column, queryName, m_owner.DbName, m_owner.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the cached results of a named query for the given database, keyed by integer,
    ''' through the query list. Only QueryType.SimpleQuery is handled; any other type leaves the
    ''' result Nothing and is reported as a missing result.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As SqlDocQueries.QueryList, ByVal qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, SqlDocQueries.ResultSet)
        Try
            Dim queryResult As Dictionary(Of Integer, SqlDocQueries.ResultSet) = Nothing

            ' The query is cast to SimpleResultQuery before its results are read for DbName.
            If qt = QueryType.SimpleQuery Then
                queryResult = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery).Results(DbName)
            End If

            ' Covers both an unsupported query type and a query that returned no result
            ' dictionary; the caller still receives Nothing.
            If queryResult Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim ex As DocumenterException = New DocumenterException(My.Resources.Resource.InvalidQueryResult, My.Resources.Resource.CannotFindQueryResult, Nothing)
                ErrorLibrary.ErrorLogger.Log(ex)
            End If

            Return queryResult
        Catch ex As Exception
            ' Unlike the Nothing case above, this message names the query and the server version.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException(My.Resources.Resource.InvalidQueryResult, String.Format(My.Resources.Resource.CannotFindObjectQueryResult, query, m_owner.ServerVersion), ex))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column header from the query's declared result-set description rather than from a
    ''' result row. Any break in the chain (query, details, result set or column) ends up in the
    ''' catch, which logs the error and returns Nothing; as embedded content a Nothing is ignored,
    ''' so the header cell stays empty.
    ''' </summary>
    Private Function ReturnColumnHeaderFromSelectedQuery(ByRef query As String, ByRef column As String, ByRef queries As SqlDocQueries.QueryList) As String
        Try
            Dim header = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(column).Header()
            Return header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException(My.Resources.Resource.InvalidQueryResult, String.Format(My.Resources.Resource.CannotProcessColumnFromQuery, column, query, m_owner.DbName, m_owner.ServerVersion), ex))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Produces the synonyms index page and, through WriteOneSynonym, one detail page per listed
    ''' synonym. The returned value is whatever PathConcat gives back for SynonymsDoc.xml, or
    ''' Nothing when no query list exists for synonyms.
    ''' </summary>
    Public Function General() As String
        'Collect last results from queries
        Try

            Dim queryResult As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))
            Dim queries As SqlDocQueries.QueryList = m_owner.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Synonyms)
            ' Without a query list no page is produced at all, not even the "No synonyms" page.
            If queries Is Nothing Then Return Nothing

            ' Ids of the synonyms chosen for documentation; these are compared with the Id column
            ' values of the query rows.
            Dim selectedObjectIds As List(Of String) = m_owner.QueriesProxy.GetSelectedObjectIds("[Synonyms]")
            queryResult = ProcessQuery(My.Resources.Resource.SynonymsQueryID, queries, QueryType.SimpleQuery, m_owner.DbName)

            ' Inner join, yielding the result entry itself for each match. A row whose Id is not
            ' selected is dropped, and an Id that appears twice in the selection makes that
            ' synonym appear twice. If ProcessQuery returned Nothing, Join throws and the catch
            ' writes the error page instead.
            queryResult = queryResult.Join(selectedObjectIds, Function(item) SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, item)), Function(item) item, Function(item1, item2) item1).AsEnumerable()

            ' The join is deferred, so Count runs it once and the From clause below runs it again,
            ' calling ProcessColumn for every row on both passes.
            If queryResult.Count > 0 Then
                ' Each row's href is computed by calling WriteOneSynonym, so building this table
                ' is also what produces every detail page; a detail page that fails still yields a
                ' link through that method's fallback.
                Dim queryElem As XElement =
                    <root>
                            <header>
                                <topic value="" priority=""/>
                                <Link class="" href="" tc=""/>
                                <Title><%= My.Resources.Resource.SynonymsCategory %></Title>
                            </header>
                            <Query>
                                <h1>Synonyms</h1>
                                <table Name=<%= My.Resources.Resource.SynonymsQueryID %>>
                                    <tr>
                                        <th></th>
                                        <th><%= ReturnColumnHeaderFromSelectedQuery(My.Resources.Resource.SynonymsQueryID, My.Resources.Resource.NameColumnName, queries) %></th>
                                        <th><%= ReturnColumnHeaderFromSelectedQuery(My.Resources.Resource.SynonymsQueryID, My.Resources.Resource.ColumnDeclaration, queries) %></th>
                                        <th><%= ReturnColumnHeaderFromSelectedQuery(My.Resources.Resource.SynonymsQueryID, My.Resources.Resource.ColumnCreateDate, queries) %></th>
                                        <th><%= ReturnColumnHeaderFromSelectedQuery(My.Resources.Resource.SynonymsQueryID, My.Resources.Resource.ColumnObjectID, queries) %></th>
                                    </tr>
                                    <%= From sy In queryResult Select
                                        <tr>
                                            <!-- This is special comment representing Synonym -->
                                            <td>
                                                <img src="SynonymGraphic" caption=""/>
                                            </td>
                                            <td>
                                                <a href=<%= WriteOneSynonym(sy, queries) %>><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.NameColumnName, sy)) %></a>
                                            </td>
                                            <td><%= DocumenterHelper.LinkBySchema(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnSchema, sy)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnDeclaration, sy)), m_owner.QueriesProxy, 1) %></td>
                                            <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnCreateDate, sy)) %></td>
                                            <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnObjectID, sy)) %></td>
                                        </tr> %>
                                </table>
                            </Query>
                        </root>

                ' Index file name is fixed, so each run produces the same name for the synonyms
                ' index.
                Return DocumenterHelper.PathConcat(m_owner.DbName, queryElem, m_owner.StoreDirectory.FullName, "SynonymsDoc.xml", False)
            Else

                ' Reached when the query ran but none of its rows matched a selected Id.
                Dim queryElem As XElement =
                    <root>
                            <header>
                                <topic value="" priority=""/>
                                <Link class="" href="" tc=""/>
                                <Title><%= My.Resources.Resource.SynonymsCategory %></Title>
                            </header>
                            <Query>
                                <h1>Synonyms</h1>No synonyms defined in the database.</Query>
                        </root>

                Return DocumenterHelper.PathConcat(m_owner.DbName, queryElem, m_owner.StoreDirectory.FullName, "SynonymsDoc.xml", False)
            End If

        Catch ex As Exception
            ' Any failure while building the index is logged and replaced by an error page under
            ' the same SynonymsDoc.xml name, so links to the index keep a target.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(My.Resources.Resource.ErrorWritingXml, My.Resources.Resource.SelectedSynonymDocumentationIsNotCreated, ex))

            Dim ret = DocumenterHelper.ReturnErrorPage(My.Resources.Resource.SynonymsCategory)
            Return DocumenterHelper.PathConcat(m_owner.DbName, ret, m_owner.StoreDirectory.FullName, "SynonymsDoc.xml", False)

        End Try
    End Function

    ''' <summary>
    ''' Writes one synonym
    ''' </summary>
    Private Function WriteOneSynonym(ByVal rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByRef queries As SqlDocQueries.QueryList) As String
        ' Builds the detail page for one synonym row and returns its relative file name,
        ' SynonymsPrefix followed by the row's Id and ".xml"; General uses that return value as
        ' the link href.
        Try
            ' Permission results are fetched again on every call, once per synonym row in the
            ' index.
            Dim pronameRs As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("GetSynonymPermissions", queries, QueryType.SimpleQuery, m_owner.DbName)

            ' Keeps the permission rows whose object-id column equals this synonym's Id and orders
            ' them by their own Id. Each is projected to a string array of Id, class and
            ' max-columns values. Distinct compares these arrays by reference, so rows with equal
            ' contents survive it.
            Dim synCols As IEnumerable(Of String()) =
                From pr In pronameRs
                Where SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnObjectID, pr)) = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, rs))
                Order By SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, pr))
                Select New String() {SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, pr)),
                                     SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnClass, pr)),
                                     SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnMaxColumns, pr))}
                Distinct

            ' Removes duplicates element by element while keeping first-seen order. For example,
            ' arrays {"5","A","0"}, {"5","A","0"} and {"7","B","2"} give two lists. The scan is
            ' quadratic in the number of permission rows, which stays small per synonym.
            Dim uniqueObjects As New List(Of List(Of String))

            For Each item In synCols
                Dim l As New List(Of String)
                l.AddRange(item)
                Dim isFound As Boolean = False
                For Each i In uniqueObjects
                    If i.SequenceEqual(l) Then
                        isFound = True
                        Exit For
                    End If
                Next
                If isFound = False Then
                    uniqueObjects.Add(l)
                End If
            Next

            ' The eight column names are handed to ReturnObjectLevelPermissions together with the
            ' permission rows and the de-duplicated list.
            Dim attr As List(Of String) = New List(Of String)
            attr.Add(My.Resources.Resource.ColumnCreateDate)
            attr.Add(My.Resources.Resource.ColumnOwner)
            attr.Add(My.Resources.Resource.ColumnDeclaration)
            attr.Add(My.Resources.Resource.ColumnSchema)
            attr.Add(My.Resources.Resource.ColumnObjectID)
            attr.Add(My.Resources.Resource.ColumnID)
            attr.Add(My.Resources.Resource.ColumnProductVersion)
            attr.Add(My.Resources.Resource.ColumnLastModifiedDate)

            ' Every attribute row pairs the column's header with its value from this synonym's own
            ' result entry. Several column names are string literals rather than resources, so a
            ' query that renames them makes ProcessColumn log an error for that row instead of
            ' failing the page.
            Dim query As XElement =
                <root>
                        <header>
                            <topic value="" priority=""/>
                            <Link class="" href="" tc=""/>
                            <Title></Title>
                        </header>
                        <Query>
                            <h1><img src="" caption=""/><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.NameColumnName, rs)) %></h1>
                            <h2></h2>
                            <table Name=<%= My.Resources.Resource.SynonymsQueryID %>>
                                <tr>
                                    <th>Attributes</th>
                                    <th>Values</th>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(My.Resources.Resource.NameColumnName, rs)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.NameColumnName, rs)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(My.Resources.Resource.IdColumnName, rs)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, rs)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(My.Resources.Resource.ColumnDeclaration, rs)) %></td>
                                    <td><%= DocumenterHelper.LinkBySchema(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnSchema, rs)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnDeclaration, rs)), m_owner.QueriesProxy, 2) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(My.Resources.Resource.ColumnOwner, rs)) %></td>
                                    <td><%= DocumenterHelper.LinkByOwner(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("base_object_name", rs)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("objecttype", rs)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnOwner, rs)), m_owner.QueriesProxy, 2) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(My.Resources.Resource.ColumnCreateDate, rs)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnCreateDate, rs)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("is_schema_bound", rs)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("is_schema_bound", rs)), 3) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("product_version", rs)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("product_version", rs)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("modify_date", rs)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("modify_date", rs)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(My.Resources.Resource.ColumnObjectID, rs)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnObjectID, rs)) %></td>
                                </tr>
                            </table>
                            <h2></h2>
                            <%= DocumenterHelper.ReturnExtendedProperty(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnName, rs)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnValue, rs))) %>
                            <h2>Database Permissions</h2>
                            <%= DocumenterHelper.ReturnObjectLevelPermissions(uniqueObjects, rs, pronameRs, attr, m_owner.QueriesProxy, DocumenterHtml.HasErrors, "GetSynonymPermissions", m_owner.DbName, m_owner.ServerVersion, My.Resources.Resource.IdColumnName) %>
                            <h2></h2>
                            <%= CommonHtmlDocumentationHelper.ReturnFormatedSql(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.ColumnDefinition, rs))) %>
                            <small width=""></small>
                            <a href="">Synonyms</a>
                        </Query>
                    </root>

            ' The value returned by PathConcat is discarded here; only the file name built from
            ' the Id is passed back to the caller.
            DocumenterHelper.PathConcat(m_owner.DbName, query, m_owner.StoreDirectory.FullName, My.Resources.Resource.SynonymsPrefix & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, rs)).ToString & ".xml", False)
            ' Rebuilt from the same Id, so the link General writes matches the detail file name;
            ' with Id 42 it is SynonymsPrefix followed by "42.xml".
            Return My.Resources.Resource.SynonymsPrefix & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, rs)).ToString & ".xml"
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(My.Resources.Resource.ErrorWritingXml, My.Resources.Resource.SelectedSynonymWasNotDocumented, ex))
            ' Second attempt: writes an error page under the same file name so the index link
            ' still resolves.
            Try
                Dim ret = DocumenterHelper.ReturnErrorPage(My.Resources.Resource.ErrorCreatedThisPageIsError)
                DocumenterHelper.PathConcat(m_owner.DbName, ret, m_owner.StoreDirectory.FullName, My.Resources.Resource.SynonymsPrefix & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, rs)).ToString & ".xml", False)
                Return My.Resources.Resource.SynonymsPrefix & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(My.Resources.Resource.IdColumnName, rs)).ToString & ".xml"
            Catch ex2 As Exception
                ' When even the error page cannot be produced, the main error page's reference
                ' becomes the link target in the index row.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try

    End Function

End Class
