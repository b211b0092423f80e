' Generates HTML pages for the selected database objects: a home page listing them and one detail
' page per object. General fetches the query list and inner-joins the object-list query rows to
' the selected object ids. For each row that remains, it calls Details, which writes that object's
' page and returns the link placed in the home table. Details gathers the related column, index,
' represents, permission and optional dependency rows by matching object ids, then assembles the
' page from XElement trees and string-built tables. ProcessQuery and ProcessColumn wrap each
' lookup, setting the shared DocumenterHtml.HasErrors flag and logging instead of throwing, so a
' missing value yields Nothing and page building continues.
Imports SqlDocQueries
Imports SqlDocQueries.Query
Imports SqlDocQueries.Query.Queries
Imports DocumenterHtml.CommonHtmlDocumentationHelper
Imports DocumenterTypes
Imports ErrorLibrary
Imports TestSwiches

Public Class XmlCollections

    ''' <summary>
    ''' Owning documenter, set once by the constructor and shared by every method. It supplies the
    ''' database name and server version (used in error messages), the query proxy and the store
    ''' directory, and is passed itself to BuildATree.
    ''' </summary>
    Dim XmlCollectionsDocumenter As DocumenterHtml = Nothing
    ''' <summary>
    ''' Keeps the documenter. ByRef would only let this method reassign the caller's variable, which
    ''' it never does.
    ''' </summary>
    Public Sub New(ByRef doc As DocumenterHtml)
        XmlCollectionsDocumenter = doc
    End Sub

    ''' <summary>
    ''' Looks up one named column in a row's result set and returns it as a ResultSetColumn, or
    ''' Nothing when absent. Callers pass the result straight to ResultSetColumn.GetValue, GetHeader
    ''' or Equals, so how those treat Nothing decides what appears on the page. Each miss sets
    ''' HasErrors and logs a ColumnNotFound error naming the column, query, database and server
    ''' version.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        Dim queryName As String = String.Empty
        Try
            ' QueryName is read before the null check below, so a row whose Value is Nothing
            ' throws here and is logged by the catch with the query name still empty.
            queryName = rs.Value.QueryName
            Dim rsc As Object = Nothing
            If rs.Value IsNot Nothing Then
                rsc = rs.Value.GetColumnByName(column)
            End If
            If rsc Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(StandardMessages.ColumnNotFound, $"Column {column} NOT Found for Query {queryName} Database - {XmlCollectionsDocumenter.DbName} Server Version - {XmlCollectionsDocumenter.ServerVersion}. Contact Support.", Nothing))
            End If
            ' CType of Nothing is Nothing, so a column that was not found is returned as Nothing
            ' after being logged; this path never throws to the caller.
            Return CType(rsc, ResultSetColumn)
        Catch ex As Exception
            ' Any exception in the lookup is logged with the same message as a plain miss, and the
            ' method then falls through to return Nothing.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(StandardMessages.ColumnNotFound, $"Column {column} NOT Found for Query {queryName} Database - {XmlCollectionsDocumenter.DbName} Server Version - {XmlCollectionsDocumenter.ServerVersion}. Contact Support.", ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the row dictionary of a named query for one database. SimpleQuery results are
    ''' reached by database name alone; ComplexQuery results hold a further dictionary indexed by
    ''' the key argument, which Details fills with "name.schema". Any other QueryType leaves the
    ''' result Nothing. Exceptions and empty results both set HasErrors, log QueryNameNotFound and
    ''' return Nothing.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String, ByRef key As String) As Dictionary(Of Integer, ResultSet)
        Dim returnval As Dictionary(Of Integer, ResultSet)
        Try
            returnval = Nothing

            If qt = QueryType.SimpleQuery Then
                returnval = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery).Results(DbName)
            End If
            If qt = QueryType.ComplexQuery Then
                ' The complex result is cast to a dictionary of per-key row dictionaries and
                ' indexed by key; a key with no entry makes the Dictionary indexer throw, which
                ' the catch below handles.
                returnval = CType(queries.QueryDictionary(query).QueryAs(Of ComplexResultQuery).Results(DbName), Dictionary(Of String, Dictionary(Of Integer, ResultSet)))(key)
            End If
            ' Reached both for an unhandled QueryType and for a lookup that produced Nothing; the
            ' error is logged, but Nothing is still returned rather than raised.
            If returnval Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(StandardMessages.QueryNameNotFound, "Query Result NOT Found. Contact Support.", Nothing))
            End If

            Return returnval
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(StandardMessages.QueryNameNotFound, $"Query {query}  Server Version - {XmlCollectionsDocumenter.ServerVersion}  Contact Support.", ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the display header configured for a column in a query's result-set definition; it
    ''' supplies the table headings. Any failure in the lookup chain, such as an unknown query or
    ''' column, is logged as ColumnHeaderNotFound and yields Nothing, which leaves that heading cell
    ''' empty.
    ''' </summary>
    Private Function QueryAutoColumnName(ByRef queryName As String, ByRef columnName As String, ByRef queries As QueryList) As String
        Try
            Return queries.QueryDictionary(queryName).QueryDetails.ResultSet.GetColumnByName(columnName).Header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(StandardMessages.ColumnHeaderNotFound, $"Column {columnName} for Query {queryName}  Database - {XmlCollectionsDocumenter.DbName} Server Version - {XmlCollectionsDocumenter.ServerVersion}  Contact Support.", ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds and stores the home page and returns whatever PathConcat returns for it, or Nothing
    ''' when the proxy yields no query list. With matching selected objects it renders one table row
    ''' per object; building each row calls Details, so the detail pages are written as a side
    ''' effect of this method. With no matching rows it writes a page holding only the
    ''' NoObjectsSelected text. On an exception it writes an error page under the same file name.
    ''' </summary>
    Public Function General() As String
        Dim returnval As String
        ' Element names come from the empty namespace, so the output uses plain, unprefixed HTML
        ' tags.
        Dim Ns As XNamespace = XNamespace.Get(String.Empty)
        Dim html As XName = Ns.GetName(StandardStrings.Html)
        Dim head As XName = Ns.GetName(StandardStrings.Head)
        Dim meta As XName = Ns.GetName(StandardStrings.Meta)
        Dim httpEquiv As XName = Ns.GetName(StandardStrings.HttpEquiv)
        Dim content As XName = Ns.GetName(StandardStrings.Content)
        Dim link As XName = Ns.GetName(StandardStrings.Link)
        Dim rel As XName = Ns.GetName(StandardStrings.rel)
        Dim href As XName = Ns.GetName(StandardStrings.href)
        Dim typeName As XName = Ns.GetName(StandardStrings.type)
        Dim title As XName = Ns.GetName(StandardStrings.Title)
        Dim body As XName = Ns.GetName(StandardStrings.Body)
        Dim h1 As XName = Ns.GetName(StandardStrings.H1)
        Dim tableName As XName = Ns.GetName(StandardStrings.Table)
        Dim ID As XName = Ns.GetName(StandardStrings.ID)
        Dim tr As XName = Ns.GetName(StandardStrings.TR)
        Dim th As XName = Ns.GetName(StandardStrings.TH)
        Dim td As XName = Ns.GetName(StandardStrings.TD)
        Dim img As XName = Ns.GetName(StandardStrings.Img)
        Dim src As XName = Ns.GetName(StandardStrings.src)
        Dim alt As XName = Ns.GetName(StandardStrings.alt)
        Dim anchor As XName = Ns.GetName(StandardStrings.Anchor)

        Try
            ' This query list drives every lookup below, including the header lookups and every
            ' Details call.
            Dim queries As QueryList = XmlCollectionsDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.SchemaName)
            If queries Is Nothing Then
                Return Nothing
            End If

            ' Ids chosen for documentation, as strings; the join below compares them with the
            ' ObjectID values, so both sides must have the same type and format.
            Dim objectIDs As List(Of String) = XmlCollectionsDocumenter.QueriesProxy.GetSelectedObjectIds(StandardStrings.SelectedObjectList)
            ' The ObjectList query gives one row per candidate object. If it returns Nothing, the
            ' join below throws and the catch writes the error page.
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(StandardStrings.ObjectList, queries, QueryType.SimpleQuery, XmlCollectionsDocumenter.DbName, Nothing)
            ' Inner join of each row's ObjectID value against the selected ids: rows whose id was
            ' not selected are dropped, and an id listed twice yields its row twice. Example: rows
            ' with ids "5", "7" and "9" and a selection of {"7","9"} leave two rows. The query is
            ' deferred, so it runs again for Count and again while the table is built.
            results = (From result In results
                       Join selectedId In objectIDs
                       On ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectID, result)) Equals selectedId
                       Select result).AsEnumerable()

            ' Count enumerates the joined rows, and building the table enumerates them again,
            ' repeating every ProcessColumn call. In each row, the name cell's href comes from
            ' Details(result, queries), which writes the object's detail page before its returned
            ' link is used.
            If results.Count > 0 Then
                'Loop Through and Build the Results Table
                returnval = DocumenterHelper.PathConcat(XmlCollectionsDocumenter.DbName,
                    New XElement(html,
                        New XElement(head,
                            New XElement(meta,
                                         New XAttribute(httpEquiv, StandardStrings.MetaHttpEquiv),
                                         New XAttribute(content, StandardStrings.MetaContent)),
                            New XElement(link,
                                         New XAttribute(rel, "stylesheet"),
                                         New XAttribute(href, StandardStrings.TbcStylesheetHref),
                                         New XAttribute(typeName, StandardStrings.TextCss)),
                            New XElement(title, StandardStrings.GeneralTitle)),
                        New XElement(body,
                            New XElement(h1, StandardStrings.HomeTitle),
                            New XElement(tableName,
                                         New XAttribute(ID, StandardStrings.ObjectList),
                                         New XElement(tr,
                                                      New XElement(th, String.Empty),
                                                      New XElement(th, QueryAutoColumnName(StandardStrings.ObjectList, StandardStrings.Name, queries)),
                                                      New XElement(th, QueryAutoColumnName(StandardStrings.ObjectList, StandardStrings.SchemaName, queries)),
                                                      New XElement(th, QueryAutoColumnName(StandardStrings.ObjectList, StandardStrings.ObjectType, queries)),
                                                      New XElement(th, QueryAutoColumnName(StandardStrings.ObjectList, StandardStrings.CreateDate, queries)),
                                                      New XElement(th, QueryAutoColumnName(StandardStrings.ObjectList, StandardStrings.LastModifiedDate, queries))),
                                         (From result In results
                                          Select New XElement(tr,
                                                   New XElement(td,
                                                                New XElement(img,
                                                                             New XAttribute(src, StandardStrings.ObjectImageSrc),
                                                                             New XAttribute(alt, StandardStrings.ImageAlt))),
                                                   New XElement(td,
                                                                New XComment(StandardStrings.DetailsLinkComment),
                                                                New XElement(anchor,
                                                                             New XAttribute(href, Details(result, queries)),
                                                                             ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, result)))),
                                                   New XElement(td,
                                                                DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.SchemaID, result)),
                                                                                              ResultSetColumn.GetValue(ProcessColumn(StandardStrings.SchemaName, result)),
                                                                                              XmlCollectionsDocumenter.QueriesProxy,
                                                                                              1)),
                                                   New XElement(td, ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectType, result))),
                                                   New XElement(td, ResultSetColumn.GetValue(ProcessColumn(StandardStrings.CreateDate, result))),
                                                   New XElement(td, ResultSetColumn.GetValue(ProcessColumn(StandardStrings.LastModifiedDate, result)))))))),
                    XmlCollectionsDocumenter.StoreDirectory.FullName,
                    StandardStrings.GeneralFileName,
                    False)
                ' Returning here keeps the empty-selection page below from being written over the
                ' home page just stored.
                Return returnval
            End If

            ' Reached when no selected id matched an ObjectList row. The head is the same as
            ' above; the body holds only the heading and the NoObjectsSelected text.
            returnval = DocumenterHelper.PathConcat(XmlCollectionsDocumenter.DbName,
                New XElement(html,
                    New XElement(head,
                        New XElement(meta,
                                     New XAttribute(httpEquiv, StandardStrings.MetaHttpEquiv),
                                     New XAttribute(content, StandardStrings.MetaContent)),
                        New XElement(link,
                                     New XAttribute(rel, "stylesheet"),
                                     New XAttribute(href, StandardStrings.TbcStylesheetHref),
                                     New XAttribute(typeName, StandardStrings.TextCss)),
                        New XElement(title, StandardStrings.GeneralTitle)),
                    New XElement(body,
                        New XElement(h1, StandardStrings.HomeTitle),
                        StandardStrings.NoObjectsSelected)),
                XmlCollectionsDocumenter.StoreDirectory.FullName,
                StandardStrings.GeneralFileName,
                False)
        Catch ex As Exception
            ' Any exception not handled inside a called method lands here, including one raised
            ' while table rows or their Details links are built. The error page is stored under
            ' the home page's file name, so an entry page still exists.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException(StandardStrings.GeneralErrorSource, StandardStrings.GeneralErrorMessage, ex))
            returnval = DocumenterHelper.PathConcat(XmlCollectionsDocumenter.DbName, DocumenterHelper.ReturnErrorPage(StandardStrings.GeneralErrorTitle), XmlCollectionsDocumenter.StoreDirectory.FullName, StandardStrings.GeneralFileName, False)
        End Try

        Return returnval

    End Function

    ''' <summary>
    ''' Writes the detail page for one object row and returns the link text the home page uses as
    ''' the href (the Details constant, the object id and ".html"). Related rows from the Columns,
    ''' IndexColumns and RepresentsTableIndex queries are those whose ObjectID column equals this
    ''' row's. Permissions are matched by PermissionObjectID. Dependents and superiors are fetched
    ''' only when dependency documentation is switched on. Failures are logged and replaced by an
    ''' error page under the same file name, so a link is still returned.
    ''' </summary>
    Public Function Details(ByRef row As KeyValuePair(Of Integer, ResultSet),
                            ByRef Queries As QueryList
                            ) As String

        Dim returnval As String
        Dim Ns As XNamespace = XNamespace.Get(String.Empty)
        Dim html As XName = Ns.GetName(StandardStrings.Html)
        Dim head As XName = Ns.GetName(StandardStrings.Head)
        Dim meta As XName = Ns.GetName(StandardStrings.Meta)
        Dim httpEquiv As XName = Ns.GetName(StandardStrings.HttpEquiv)
        Dim content As XName = Ns.GetName(StandardStrings.Content)
        Dim link As XName = Ns.GetName(StandardStrings.Link)
        Dim rel As XName = Ns.GetName(StandardStrings.rel)
        Dim href As XName = Ns.GetName(StandardStrings.href)
        Dim typeName As XName = Ns.GetName(StandardStrings.type)
        Dim script As XName = Ns.GetName(StandardStrings.Script)
        Dim src As XName = Ns.GetName(StandardStrings.src)
        Dim title As XName = Ns.GetName(StandardStrings.Title)
        Dim body As XName = Ns.GetName(StandardStrings.Body)
        Dim h1 As XName = Ns.GetName(StandardStrings.H1)
        Dim img As XName = Ns.GetName(StandardStrings.Img)
        Dim alt As XName = Ns.GetName(StandardStrings.alt)
        Dim h2 As XName = Ns.GetName(StandardStrings.H2)
        Dim tableName As XName = Ns.GetName(StandardStrings.Table)
        Dim ID As XName = Ns.GetName(StandardStrings.ID)
        Dim tr As XName = Ns.GetName(StandardStrings.TR)
        Dim th As XName = Ns.GetName(StandardStrings.TH)
        Dim td As XName = Ns.GetName(StandardStrings.TD)
        Dim subTable As XName = Ns.GetName(StandardStrings.SubTable)
        Dim displayStyle As XName = Ns.GetName(StandardStrings.DisplayStyle)
        Dim anchor As XName = Ns.GetName(StandardStrings.Anchor)

        Try
            ' Query expressions compile to lambdas, and Visual Basic forbids ByRef parameters
            ' inside lambdas, so the queries below use this local copy instead of row.
            Dim currentRow As KeyValuePair(Of Integer, ResultSet) = row

            ' The object id as text, passed to BuildATree as the root of both dependency trees.
            Dim ObjectId As String = ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectID, row))

            ' The whole Columns result is filtered in memory. If ProcessQuery returns Nothing, the
            ' query throws and the catch writes the error page; the index, represents and
            ' permissions lookups below follow the same pattern.
            Dim columns As Dictionary(Of Integer, ResultSet) = ProcessQuery(StandardStrings.Columns, Queries, QueryType.SimpleQuery, XmlCollectionsDocumenter.DbName, Nothing)
            ' ResultSetColumn.Equals compares the two ObjectID columns; only this object's rows
            ' are kept, and ToList materializes them so BuildColumnsTable iterates a fixed list.
            Dim column_Rows As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key_value_pair In columns Where ResultSetColumn.Equals(ProcessColumn(StandardStrings.ObjectID, currentRow), ProcessColumn(StandardStrings.ObjectID, key_value_pair)) Select key_value_pair).ToList()
            Dim index_columnss As Dictionary(Of Integer, ResultSet) = ProcessQuery(StandardStrings.IndexColumns, Queries, QueryType.SimpleQuery, XmlCollectionsDocumenter.DbName, Nothing)
            ' Index rows for this object, filtered the same way and passed to BuildIndexesTable.
            Dim index_columns As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key_value_pair In index_columnss Where ResultSetColumn.Equals(ProcessColumn(StandardStrings.ObjectID, currentRow), ProcessColumn(StandardStrings.ObjectID, key_value_pair)) Select key_value_pair).ToList()
            Dim represents_tableIndex As Dictionary(Of Integer, ResultSet) = ProcessQuery(StandardStrings.RepresentsTableIndex, Queries, QueryType.SimpleQuery, XmlCollectionsDocumenter.DbName, Nothing)
            ' Represents rows for this object, filtered the same way and passed to
            ' BuildRepresentsTable.
            Dim represents_table As List(Of KeyValuePair(Of Integer, ResultSet)) = (From key_value_pair In represents_tableIndex Where ResultSetColumn.Equals(ProcessColumn(StandardStrings.ObjectID, currentRow), ProcessColumn(StandardStrings.ObjectID, key_value_pair)) Select key_value_pair).ToList()
            ' The full permissions result is also passed unfiltered to
            ' ReturnObjectLevelPermissions, alongside the rows selected from it below.
            Dim permissions As Dictionary(Of Integer, ResultSet) = ProcessQuery(StandardStrings.Permissions, Queries, QueryType.SimpleQuery, XmlCollectionsDocumenter.DbName, Nothing)

            ' Permission rows for this object become arrays of principal name, permission name and
            ' principal type, ordered by principal name. Distinct compares arrays by reference, so
            ' it removes no content duplicates; the loop below does that.
            Dim permissionResults As IEnumerable(Of String()) = (
                From item In permissions
                Where ResultSetColumn.GetValue(ProcessColumn(StandardStrings.PermissionObjectID, item)) = ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectID, currentRow))
                Order By ResultSetColumn.GetValue(ProcessColumn(StandardStrings.PrincipalName, item))
                Select {ResultSetColumn.GetValue(ProcessColumn(StandardStrings.PrincipalName, item)),
                        ResultSetColumn.GetValue(ProcessColumn(StandardStrings.PermissionName, item)),
                        ResultSetColumn.GetValue(ProcessColumn(StandardStrings.PrincipalType, item))}).Distinct

            ' Six fixed header strings passed to ReturnObjectLevelPermissions together with the
            ' permission rows; the helper receives them in this order.
            Dim permissionHeaders As New List(Of String)
            permissionHeaders.Add("xxxxxxxx")
            permissionHeaders.Add("Х")
            permissionHeaders.Add("Неуникальный индекс")
            permissionHeaders.Add("Х")
            permissionHeaders.Add("Х")
            permissionHeaders.Add("Х")
            ' Each permission array is rebuilt as a list and kept only if no kept list has the
            ' same items in the same order (SequenceEqual). Example: {"p1","SELECT","U"},
            ' {"p1","SELECT","U"}, {"p2","EXECUTE","R"} leave two rows. The first occurrence is
            ' kept, so the principal-name order survives; each check scans every kept row.
            Dim temp_permission_rows = New List(Of List(Of String))
            For Each prop In permissionResults
                Dim tempItem = New List(Of String)
                For Each item In prop
                    tempItem.Add(item)
                Next
                Dim hasmatch As Boolean = False
                For Each varitem In temp_permission_rows
                    If varitem.SequenceEqual(tempItem) Then
                        hasmatch = True
                        Exit For
                    End If
                Next
                If Not hasmatch Then temp_permission_rows.Add(tempItem)
            Next

            ' Key for the complex dependency queries: the object name, a dot, then the schema
            ' name. For example, name "Orders" and schema "dbo" give "Orders.dbo". String.Concat
            ' of this one-element array returns that same string.
            Dim Key As String() = {ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, row)) & "." &
                     ResultSetColumn.GetValue(ProcessColumn(StandardStrings.SchemaName, row))}
            Dim result As String = String.Concat(Key)

            'Check if Query Dependencies is on
            Dim top_level_dependents As Dictionary(Of Integer, ResultSet) = Nothing
            ' Both trees stay Nothing unless the switch below is on; BuildATree then receives
            ' Nothing for each.
            Dim top_level_superiors As Dictionary(Of Integer, ResultSet) = Nothing

            If ExecutorSwitches.DocumentDependencies Then
                ' Dependents and superiors come from ComplexQuery results indexed by the
                ' name.schema key; a missing key is logged by ProcessQuery and gives Nothing.
                top_level_dependents = ProcessQuery(StandardStrings.DependentObjects, Queries, QueryType.ComplexQuery, XmlCollectionsDocumenter.DbName, result)
                top_level_superiors = ProcessQuery(StandardStrings.SuperiorObjects, Queries, QueryType.ComplexQuery, XmlCollectionsDocumenter.DbName, result)
            End If

            ' The page is stored under "Details_", the object id and ".html"; PathConcat's return
            ' value is not used here. The sections run in this order: general properties, extended
            ' properties, columns, indexes, represents, permissions, dependents, superiors, the
            ' definition SQL, a hidden subTable holding SubTRs, and a home link. Each general
            ' property row pairs the header from the query definition with the value from this
            ' row.
            DocumenterHelper.PathConcat(XmlCollectionsDocumenter.DbName,
                New XElement(html,
                    New XElement(head,
                        New XElement(meta,
                                     New XAttribute(httpEquiv, StandardStrings.MetaHttpEquiv),
                                     New XAttribute(content, StandardStrings.MetaContent)),
                        New XElement(link,
                                     New XAttribute(rel, "stylesheet"),
                                     New XAttribute(href, StandardStrings.DetailStylesheetHref),
                                     New XAttribute(typeName, StandardStrings.TextCss)),
                        New XElement(link,
                                     New XAttribute(rel, "stylesheet"),
                                     New XAttribute(href, StandardStrings.PrintStylesheetHref)),
                        New XElement(script,
                                     New XAttribute(src, StandardStrings.DetailScriptSrc1),
                                     New XAttribute(typeName, StandardStrings.TextJavascript),
                                     String.Empty),
                        New XElement(script,
                                     New XAttribute(src, StandardStrings.DetailScriptSrc2),
                                     New XAttribute(typeName, StandardStrings.TextJavascript),
                                     String.Empty),
                        New XElement(script,
                                     New XAttribute(src, StandardStrings.DetailScriptSrc3),
                                     New XAttribute(typeName, StandardStrings.TextJavascript),
                                     String.Empty),
                        New XElement(script,
                                     New XAttribute(typeName, StandardStrings.TextJavascript),
                                     StandardStrings.DetailInlineScript),
                        New XElement(title, StandardStrings.DetailTitle)),
                    New XElement(body,
                        New XElement(h1,
                                     New XElement(img,
                                                  New XAttribute(src, StandardStrings.DetailImageSrc),
                                                  New XAttribute(alt, StandardStrings.ImageAlt)),
                                     StandardStrings.DetailHeading,
                                     ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, row))), '-----------------General------------------
                        New XElement(h2, StandardStrings.GeneralHeading),
                        New XElement(tableName,
                                     New XAttribute(ID, StandardStrings.ObjectList),
                                     New XElement(tr,
                                                  New XElement(th, StandardStrings.PropertyHeader),
                                                  New XElement(th, StandardStrings.ValueHeader)),
                                     New XElement(tr,
                                                  New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(StandardStrings.Name, row))),
                                                  New XElement(td, ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, row)))),
                                     New XElement(tr,
                                                  New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(StandardStrings.ObjectID, row))),
                                                  New XElement(td, ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectID, row)))),
                                     New XElement(tr,
                                                  New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(StandardStrings.SchemaName, row))),
                                                  New XElement(td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.SchemaID, row)),
                                                                                                 ResultSetColumn.GetValue(ProcessColumn(StandardStrings.SchemaName, row)),
                                                                                                 XmlCollectionsDocumenter.QueriesProxy,
                                                                                                 2))),
                                     New XElement(tr,
                                                  New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(StandardStrings.Owner, row))),
                                                  New XElement(td, DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.PrincipalID, row)),
                                                                                                ResultSetColumn.GetValue(ProcessColumn(StandardStrings.PrincipalType, row)),
                                                                                                ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Owner, row)),
                                                                                                XmlCollectionsDocumenter.QueriesProxy,
                                                                                                2))),
                                     New XElement(tr,
                                                  New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(StandardStrings.LastModifiedDate, row))),
                                                  New XElement(td, ResultSetColumn.GetValue(ProcessColumn(StandardStrings.LastModifiedDate, row)))),
                                     New XElement(tr,
                                                  New XElement(td, ResultSetColumn.GetHeader(ProcessColumn(StandardStrings.CreateDate, row))),
                                                  New XElement(td, ResultSetColumn.GetValue(ProcessColumn(StandardStrings.CreateDate, row))))),
                        New XElement(h2, StandardStrings.ExtendedPropertiesHeading),
                        DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ExtendedPropertyLink, row)),
                                                                ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectType, row))), '-----------------Column Detail------------------
                        New XElement(h2,
                                     StandardStrings.HeadingPrefix,
                                     ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, row)),
                                     StandardStrings.ColumnsHeadingSuffix),
                        BuildColumnsTable(column_Rows, Queries),
                        New XElement(h2,
                                     StandardStrings.HeadingPrefix,
                                     ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, row)),
                                     StandardStrings.IndexesHeadingSuffix),
                        BuildIndexesTable(index_columns, Queries),
                        New XElement(h2, StandardStrings.RepresentsHeading),
                        BuildRepresentsTable(represents_table, Queries),
                        New XElement(h2, StandardStrings.PermissionsHeading),
                        DocumenterHelper.ReturnObjectLevelPermissions(temp_permission_rows,
                                                                      row,
                                                                      permissions,
                                                                      permissionHeaders,
                                                                      XmlCollectionsDocumenter.QueriesProxy,
                                                                      DocumenterHtml.HasErrors,
                                                                      StandardStrings.PermissionsSource,
                                                                      XmlCollectionsDocumenter.DbName,
                                                                      XmlCollectionsDocumenter.ServerVersion,
                                                                      StandardStrings.ObjectID),
                        New XElement(h2,
                                     StandardStrings.DependentsHeading,
                                     ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, row)),
                                     StandardStrings.DependentsHeadingSuffix),
                        DocumenterHelper.BuildATree(top_level_dependents, ObjectId, Queries, XmlCollectionsDocumenter, StandardStrings.DependentsTree),
                        New XElement(h2,
                                     StandardStrings.SuperiorsHeading,
                                     ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, row)),
                                     StandardStrings.SuperiorsHeadingSuffix),
                        DocumenterHelper.BuildATree(top_level_superiors, ObjectId, Queries, XmlCollectionsDocumenter, StandardStrings.SuperiorsTree),
                        DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.MainDefinition, row))),
                        New XElement(subTable,
                                     New XAttribute(displayStyle, "none"),
                                     StandardStrings.SubTRs),
                        New XElement(anchor,
                                     New XAttribute(href, StandardStrings.HomeLink),
                                     StandardStrings.HomeTitle))),
                XmlCollectionsDocumenter.StoreDirectory.FullName,
                "Details_" & ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectID, row)).ToString() & ".html",
                False)

            ' The returned link is built separately from the stored file name, from the Details
            ' constant plus the same object id; General places it in the anchor's href.
            returnval = StandardStrings.Details & ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectID, row)).ToString() & ".html"
        Catch ex As Exception
            ' Logs the failure, then tries to store an error page under the detail file name, so a
            ' file still exists where the page was expected.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException("Error in XmlCollections.Columns", "Error Creating Columns.  Contact Support.", ex))
            ' The fallback repeats the ObjectID lookup and the write, and either can fail again;
            ' in that case the inner catch supplies the link from ReturnMainErrorPage.
            Try
                DocumenterHelper.PathConcat(XmlCollectionsDocumenter.DbName,
                                            DocumenterHelper.ReturnErrorPage("Main Error on Column Details"),
                                            XmlCollectionsDocumenter.StoreDirectory.FullName,
                                            "Details_" & ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectID, row)).ToString() & ".html",
                                            False)

                returnval = StandardStrings.Details & ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ObjectID, row)).ToString() & ".html"
            Catch exa As Exception
                ' Last resort when even the error page could not be written; the helper's result
                ' becomes the link returned to General.
                returnval = DocumenterHelper.ReturnMainErrorPage(2)
            End Try

        End Try
        Return returnval

    End Function

    ''' <summary>
    ''' Renders the related column rows as an XHTML string table (schema, table, column) and parses
    ''' it into an XElement. Header cells take the Columns query's configured headers. Each body
    ''' cell embeds a link element from DocumenterHelper, serialized with ToString so the string
    ''' stays markup. With no rows, the NoColumnsAvailable text is parsed instead, so it must be a
    ''' single well-formed element, or XElement.Parse throws into the catch in Details.
    ''' </summary>
    Private Function BuildColumnsTable(ByRef columnRows As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef queries As QueryList) As XElement
        Dim xresult As String = String.Empty
        If Not columnRows Is Nothing And columnRows.Count > 0 Then
            xresult = xresult & "<table>"
            xresult = xresult & "<tr>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.Columns, StandardStrings.SchemaName, queries) & "</pre></td>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.Columns, StandardStrings.TableName, queries) & "</pre></td>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.Columns, StandardStrings.ColumnName, queries) & "</pre></td>"
            xresult = xresult & "</tr>"

            ' One row per related column: a schema link, a parent table link (typed as TableType,
            ' from ColumnsCaller), and a link to the column by parent object id and column id.
            For Each item In columnRows
                xresult = xresult & "<tr>"

                xresult = xresult & "<td><pre>" & DocumenterHelper.LinkBySchema(
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.SchemaID, item)),
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.SchemaName, item)),
                    XmlCollectionsDocumenter.QueriesProxy,
                    2).ToString() & "</pre></td>"

                xresult = xresult & "<td><pre>" & DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ParentObjectID, item)),
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ParentObjectType, item)),
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.TableName, item)),
                    XmlCollectionsDocumenter.QueriesProxy,
                    DocumenterHtml.HasErrors,
                    StandardStrings.TableType,
                    StandardStrings.ColumnsCaller,
                    2).ToString() & "</pre></td>"

                xresult = xresult & "<td><pre>" & DocumenterHelper.LinkToColumn(
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ParentObjectID, item)),
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ColumnID, item)),
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ColumnName, item)),
                    ResultSetColumn.GetValue(ProcessColumn(StandardStrings.ParentObjectType, item)),
                    XmlCollectionsDocumenter.QueriesProxy,
                    False,
                    2).ToString() & "</pre></td>"

                xresult = xresult & "</tr>"
            Next

            xresult = xresult & "</table>"
        Else
            xresult = StandardStrings.NoColumnsAvailable
        End If
        ' XElement.Parse needs exactly one root element; the built string is wrapped in a single
        ' table element, so only the fallback text decides whether parsing can succeed.
        Return XElement.Parse(xresult)
    End Function

    ''' <summary>
    ''' Same pattern for index rows: index type, schema, table, name and descending-key flag. Raw
    ''' values go through SecurityElement.Escape, so characters such as &lt; or &amp; in names
    ''' become entities and the string still parses. The type goes through ConvertToTitleCase, and
    ''' the flag becomes an image element from ReturnTrueFalseImage.
    ''' </summary>
    Private Function BuildIndexesTable(ByRef indexRows As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef queries As QueryList) As XElement
        Dim xresult As String = String.Empty
        If Not indexRows Is Nothing And indexRows.Count > 0 Then
            xresult = xresult & "<table>"
            xresult = xresult & "<tr>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.IndexColumns, StandardStrings.IndexType, queries) & "</pre></td>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.IndexColumns, StandardStrings.SchemaName, queries) & "</pre></td>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.IndexColumns, StandardStrings.TableName, queries) & "</pre></td>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.IndexColumns, StandardStrings.Name, queries) & "</pre></td>"
            ' The literal "IsDescendingKey" is used both for this header lookup and for the value
            ' lookup below; both must match the column name in the IndexColumns query definition.
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.IndexColumns, "IsDescendingKey", queries) & "</pre></td>"
            xresult = xresult & "</tr>"

            For Each item In indexRows
                xresult = xresult & "<tr>"
                xresult = xresult & "<td><pre>" & ConvertToTitleCase(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.IndexType, item))) & "</pre></td>"
                xresult = xresult & "<td><pre>" & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.SchemaName, item))) & "</pre></td>"
                xresult = xresult & "<td><pre>" & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.TableName, item))) & "</pre></td>"
                xresult = xresult & "<td><pre>" & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, item))) & "</pre></td>"
                ' The image element is serialized with ToString before being joined into the
                ' markup string, so it is parsed back as a child of the cell.
                xresult = xresult & "<td><pre>" & DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("IsDescendingKey", item)), 3).ToString() & "</pre></td>"
                xresult = xresult & "</tr>"
            Next

            xresult = xresult & "</table>"
        Else
            xresult = StandardStrings.NoIndexAvailable
        End If
        Return XElement.Parse(xresult)
    End Function

    ''' <summary>
    ''' A two-column table of the represents rows (type and name) with escaped values. It falls back
    ''' to NoRepresentsAvailable, which is parsed as XML like the other fallbacks, so that text must
    ''' also be one well-formed element.
    ''' </summary>
    Private Function BuildRepresentsTable(ByRef representsRows As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef queries As QueryList) As XElement
        Dim xresult As String = String.Empty
        If Not representsRows Is Nothing And representsRows.Count > 0 Then
            xresult = xresult & "<table>"
            xresult = xresult & "<tr>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.RepresentsTableIndex, StandardStrings.RepresentsType, queries) & "</pre></td>"
            xresult = xresult & "<td><pre>" & QueryAutoColumnName(StandardStrings.RepresentsTableIndex, StandardStrings.Name, queries) & "</pre></td>"
            xresult = xresult & "</tr>"

            For Each item In representsRows
                xresult = xresult & "<tr>"
                xresult = xresult & "<td><pre>" & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.RepresentsType, item))) & "</pre></td>"
                xresult = xresult & "<td><pre>" & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(StandardStrings.Name, item))) & "</pre></td>"
                xresult = xresult & "</tr>"
            Next

            xresult = xresult & "</table>"
        Else
            xresult = StandardStrings.NoRepresentsAvailable
        End If
        ' A single root table element, or the fallback text, is parsed here; a malformed header
        ' value or fallback makes Parse throw to the caller.
        Return XElement.Parse(xresult)
    End Function

End Class
