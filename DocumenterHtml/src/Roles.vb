' Renders database roles into HTML documentation pages, built as XElement trees and written out
' through DocumenterHelper.PathConcat. General runs the roles query and keeps only roles whose
' principal id appears among the ids selected under SelectedObjects.ExtendedProperty or
' SelectedObjects.MsDescription. It then emits a list page, and while each list row is built it
' calls Details, which writes that role's own page and returns the relative link placed on the
' row. Details runs three further queries for each role and filters their rows in memory by the
' role's principal id to fill its property and permission sections. ProcessQuery, ProcessColumn
' and ReturnHeader wrap every lookup so that a failure is logged, sets the shared
' DocumenterHtml.HasErrors flag and yields Nothing instead of an exception.
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports SqlDocQueries
Imports SqlDocQueries.Query
Imports SqlDocQueries.Query.Queries
Imports DocumenterTypes
Imports System.Globalization
Imports System.Xml.Linq

''' <summary>
''' Keeps no state of its own beyond the documenter reference; every page method reads the database
''' name, server version, query proxy and output directory from it.
''' </summary>
Public Class Roles
    ''' <summary>
    ''' Must be non-Nothing before any method runs, because error messages and output paths read
    ''' from it without a check.
    ''' </summary>
    Private Documenter As DocumenterHtml = Nothing
    ''' <summary>
    ''' doc is ByRef but is only copied into the field, so the caller's variable is never reassigned
    ''' here.
    ''' </summary>
    Sub New(ByRef doc As DocumenterHtml)
        Documenter = doc
    End Sub

#Region " Private Category Methods "

    ''' <summary>
    ''' Looks up one named column in a single result-set entry and returns it. When the column is
    ''' absent, or the lookup throws, the problem is logged with the query name, database name and
    ''' server version, HasErrors is set and Nothing is returned, so callers never receive an
    ''' exception from here.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As SqlDocQueries.ResultSetColumn
        Dim QueryName As String = String.Empty
        Try
            ' QueryName is captured before the column lookup so the catch branch can still name
            ' the query; it stays empty if reading rs.Value.QueryName is itself what throws.
            QueryName = rs.Value.QueryName
            Dim ResultSetColumn = If(rs.Value IsNot Nothing, rs.Value.GetColumnByName(column), Nothing)

            ' A missing column is not an exception: it is reported under the same identifier as
            ' the catch branch, but with the non-catch message text and no inner exception.
            If ResultSetColumn Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim Identifier As String = "NullResultSetColumn"
                Dim Message As String = String.Format(ErrorMessages.NullResultSetColumn, column, QueryName, Documenter.DbName, Documenter.ServerVersion)
                Dim ex As Exception = Nothing
                ErrorLogger.Log(New DocumenterException(Identifier, Message, ex))
            Else
                Return ResultSetColumn
            End If

        Catch ex As Exception
            ' Exceptions from the lookup are logged with the catch-specific message and the
            ' original exception attached, then control falls through to the final Return Nothing.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("NullResultSetColumn", String.Format(ErrorMessages.NullResultSetColumnInCatch, column, QueryName, Documenter.DbName, Documenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves a named query from the list and returns its results for the given database as a
    ''' dictionary keyed by integer. Each value is a ResultSet that the rest of this file reads
    ''' columns from as one record. Failures are logged and produce Nothing rather than an empty
    ''' dictionary, so every caller must cope with Nothing.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As SqlDocQueries.QueryList, qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, SqlDocQueries.ResultSet)
        Try
            Dim Results As Dictionary(Of Integer, SqlDocQueries.ResultSet) = Nothing
            ' Only SimpleQuery is handled; any other QueryType leaves Results as Nothing and falls
            ' into the logged NullResultSet path below.
            If qt = QueryType.SimpleQuery Then
                Results = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery)().Results(DbName)
            End If
            If Results Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim Identifier As String = "NullResultSet"
                Dim Message As String = ErrorMessages.NullResultSet
                Dim ex As Exception = Nothing
                ErrorLogger.Log(New DocumenterException(Identifier, Message, ex))
            Else
                Return Results
            End If
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("NullResultSet", String.Format(ErrorMessages.NullResultSetInCatch, query, Documenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column's display header from the query definition (QueryDetails.ResultSet) rather
    ''' than from executed results, so it needs no rows. Any failure along the chained lookups is
    ''' logged as NullResultSetColumnHeader and Nothing is returned; XElement.Add ignores Nothing,
    ''' so the header cell is left empty.
    ''' </summary>
    Private Function ReturnHeader(ByRef query As String, ByRef column As String, ByRef queries As SqlDocQueries.QueryList) As String
        Try
            Dim Header = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(column).Header
            Return Header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("NullResultSetColumnHeader", String.Format(ErrorMessages.NullResultSetColumnHeader, query, column, Documenter.DbName, Documenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

#End Region

#Region " General "

    ''' <summary>
    ''' Builds the roles overview page and returns whatever PathConcat yields for it. It returns
    ''' Nothing without writing anything when no query list exists for roles. Detail pages for every
    ''' listed role are written as a side effect of this call.
    ''' </summary>
    Public Function General() As String
        ' All names come from the empty namespace, so every element and attribute is serialized
        ' unqualified. Several variables share a local name (div, class, target, Strong) and
        ' differ only in the place they take in the layout.
        Dim StartingNamespace As XNamespace = XNamespace.Get(String.Empty)
        Dim Root As XName = StartingNamespace.GetName("div")
        Dim MainContainer As XName = StartingNamespace.GetName("div")
        Dim MainContainerRow As XName = StartingNamespace.GetName("div")
        Dim MainContainerRowClass As XName = StartingNamespace.GetName("class")
        Dim MainContainerRowTarget As XName = StartingNamespace.GetName("target")
        Dim MainContainerStrA As XName = StartingNamespace.GetName("a")
        Dim MainContainerStrClass As XName = StartingNamespace.GetName("class")
        Dim LinkSource As XName = StartingNamespace.GetName("src")
        Dim MainContainerStrTarget As XName = StartingNamespace.GetName("target")
        Dim MainContainerStr As XName = StartingNamespace.GetName("Strong")
        Dim SubContainer As XName = StartingNamespace.GetName("div")
        Dim SubContainerStr As XName = StartingNamespace.GetName("Strong")
        Dim SubContainerBlockQuote As XName = StartingNamespace.GetName("p")
        Dim SubContainerData As XName = StartingNamespace.GetName("data")
        Dim SubContainerRow As XName = StartingNamespace.GetName("div")
        Dim ChildContainerStr As XName = StartingNamespace.GetName("Strong")
        Dim ObjectDiv As XName = StartingNamespace.GetName("span")
        Dim ObjectImg As XName = StartingNamespace.GetName("img")
        Dim ObjectImgSrc As XName = StartingNamespace.GetName("src")
        Dim ObjectImgTarget As XName = StartingNamespace.GetName("target")
        Dim SubContainerStrA As XName = StartingNamespace.GetName("a")

        Try
            Dim direct As SqlDocQueries.QueryList = Documenter.QueriesProxy.GetQueries(DocumentedTypes.Roles)
            If direct Is Nothing Then Return Nothing

            ' The two selected-id lists are merged with Union, which also drops ids present in
            ' both: ExtendedProperty ids {5, 9} and MsDescription ids {9, 16} give the set {5, 9,
            ' 16}.
            Dim master = Documenter.QueriesProxy.GetSelectedObjectIds(SelectedObjects.ExtendedProperty)
            Dim master2 = Documenter.QueriesProxy.GetSelectedObjectIds(SelectedObjects.MsDescription)
            Dim master3 = master.Union(master2)
            ' The dictionary is consumed as a sequence of its key/value pairs. If ProcessQuery
            ' returns Nothing, the join below throws and control goes to the catch, which writes
            ' the error page.
            Dim Rs As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = ProcessQuery(QueryNames.GetRoles, direct, QueryType.SimpleQuery, Documenter.DbName)

            ' The inner join keeps a role row for each selected id equal to its principal id
            ' value; because Union removed duplicate ids, each role row appears at most once. With
            ' role principal ids 5, 7 and 16 and the set above, roles 5 and 16 survive. The query
            ' is deferred and is evaluated again on each enumeration, including Count below and
            ' the row projection later.
            Rs = (From t In Rs
                  Join mas In master3 On ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PrincipalId, t)) Equals mas
                  Select t).AsEnumerable()

            ' Count enumerates the join; zero matches switch to the placeholder page, which has no
            ' table.
            If Rs.Count > 0 Then

                ' The banner block is a div holding a styled div, a targeted anchor and a Strong
                ' caption. The same structure opens the empty-result page and, with different
                ' values, the detail page.
                Dim rootNode = New XElement(Root)

                Dim newchildNode = New XElement(MainContainer)
                Dim newNode = New XElement(MainContainerRow)
                newNode.Add(New XAttribute(MainContainerRowClass, "woohoo"))
                newNode.Add(New XAttribute(MainContainerRowTarget, "new_"))
                newchildNode.Add(newNode)
                newNode = New XElement(MainContainerStrA)
                newNode.Add(New XAttribute(MainContainerStrClass, "or"))
                newNode.Add(New XAttribute(LinkSource, "main"))
                newNode.Add(New XAttribute(MainContainerStrTarget, "new_"))
                newchildNode.Add(newNode)
                newNode = New XElement(MainContainerStr)
                ' The caption is ErrorFor.SimpleDirectory, the same value the catch below uses to
                ' choose its error page.
                newNode.Add(ErrorFor.SimpleDirectory)
                newchildNode.Add(newNode)
                rootNode.Add(newchildNode)

                newchildNode = New XElement(SubContainer)
                newNode = New XElement(SubContainerStr)
                newNode.Add("Select Category")
                newchildNode.Add(newNode)

                ' The table is a p element tagged with a data attribute naming the roles query;
                ' its first child is the header row and the remaining children are role rows.
                newNode = New XElement(SubContainerBlockQuote)
                newNode.Add(New XAttribute(SubContainerData, QueryNames.GetRoles))
                ' Header cells follow the same order as the cells built for each role below: an
                ' empty cell over the image column, then Role, Type, CreationDate, IsFixedRole and
                ' ModifyDate. Adding or reordering a column means changing both places.
                Dim HeaderRow = New XElement(SubContainerRow)
                Dim HeaderCell = New XElement(ChildContainerStr)
                HeaderCell.Add(String.Empty)
                HeaderRow.Add(HeaderCell)
                HeaderCell = New XElement(ChildContainerStr)
                HeaderCell.Add(ReturnHeader(QueryNames.GetRoles, ColumnNames.Role, direct))
                HeaderRow.Add(HeaderCell)
                HeaderCell = New XElement(ChildContainerStr)
                HeaderCell.Add(ReturnHeader(QueryNames.GetRoles, ColumnNames.Type, direct))
                HeaderRow.Add(HeaderCell)
                HeaderCell = New XElement(ChildContainerStr)
                HeaderCell.Add(ReturnHeader(QueryNames.GetRoles, ColumnNames.CreationDate, direct))
                HeaderRow.Add(HeaderCell)
                HeaderCell = New XElement(ChildContainerStr)
                HeaderCell.Add(ReturnHeader(QueryNames.GetRoles, ColumnNames.IsFixedRole, direct))
                HeaderRow.Add(HeaderCell)
                HeaderCell = New XElement(ChildContainerStr)
                HeaderCell.Add(ReturnHeader(QueryNames.GetRoles, ColumnNames.ModifyDate, direct))
                HeaderRow.Add(HeaderCell)
                newNode.Add(HeaderRow)

                ' XElement.Add enumerates the projected sequence immediately, so Details runs here
                ' for each role, and its page is written before this list page is saved.
                newNode.Add(Rs.Select(Function(Result As KeyValuePair(Of Integer, SqlDocQueries.ResultSet))
                                          Dim ResultRow = New XElement(SubContainerRow)
                                          ' The first cell holds only an icon image, matching the
                                          ' empty header cell.
                                          Dim ResultCell = New XElement(ObjectDiv)
                                          Dim ResultImage = New XElement(ObjectImg)
                                          ResultImage.Add(New XAttribute(ObjectImgSrc, "row"))
                                          ResultImage.Add(New XAttribute(ObjectImgTarget, "new_"))
                                          ResultCell.Add(ResultImage)
                                          ResultRow.Add(ResultCell)

                                          ResultCell = New XElement(ObjectDiv)
                                          ResultCell.Add(New XComment("details"))
                                          Dim ResultLink = New XElement(SubContainerStrA)
                                          ' Details returns the relative link to the page it has
                                          ' just written. The anchor gets a src attribute only
                                          ' when that link is not Nothing, while the role name is
                                          ' shown either way.
                                          Dim DetailsPage = Details(Result, direct)
                                          If DetailsPage IsNot Nothing Then ResultLink.Add(New XAttribute(LinkSource, DetailsPage))
                                          ResultLink.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Role, Result)))
                                          ResultCell.Add(ResultLink)
                                          ResultRow.Add(ResultCell)

                                          ResultCell = New XElement(ObjectDiv)
                                          ' The Type text is lowercased before ToTitleCase because
                                          ' ToTitleCase leaves words that are entirely uppercase
                                          ' unchanged. With the invariant culture, "DATABASE ROLE"
                                          ' becomes "database role" and then "Database Role".
                                          ResultCell.Add(CultureInfo.InvariantCulture.TextInfo.ToTitleCase(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Type, Result)).ToLower(CultureInfo.InvariantCulture)))
                                          ResultRow.Add(ResultCell)

                                          ResultCell = New XElement(ObjectDiv)
                                          ' Dates are added exactly as GetValue returns them; no
                                          ' culture-specific formatting is applied here.
                                          ResultCell.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.CreationDate, Result)))
                                          ResultRow.Add(ResultCell)

                                          ResultCell = New XElement(ObjectDiv)
                                          ' The IsFixedRole value is rendered as an image by
                                          ' ReturnTrueFalseImage rather than as text.
                                          ResultCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.IsFixedRole, Result)), 2))
                                          ResultRow.Add(ResultCell)

                                          ResultCell = New XElement(ObjectDiv)
                                          ResultCell.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ModifyDate, Result)))
                                          ResultRow.Add(ResultCell)
                                          Return ResultRow
                                      End Function))

                newchildNode.Add(newNode)
                rootNode.Add(newchildNode)

                ' Writes the finished list page into the store directory through PathConcat and
                ' returns that call's result as General's result.
                Return DocumenterHelper.PathConcat(Documenter.DbName, rootNode, Documenter.StoreDirectory.FullName, Overview, False)

            Else
                ' No role matched the selected ids, so the same banner is written with a fixed
                ' text message in place of the table.
                Dim rootNode = New XElement(Root)

                Dim newchildNode = New XElement(MainContainer)
                Dim newNode = New XElement(MainContainerRow)
                newNode.Add(New XAttribute(MainContainerRowClass, "woohoo"))
                newNode.Add(New XAttribute(MainContainerRowTarget, "new_"))
                newchildNode.Add(newNode)
                newNode = New XElement(MainContainerStrA)
                newNode.Add(New XAttribute(MainContainerStrClass, "or"))
                newNode.Add(New XAttribute(LinkSource, "main"))
                newNode.Add(New XAttribute(MainContainerStrTarget, "new_"))
                newchildNode.Add(newNode)
                newNode = New XElement(MainContainerStr)
                newNode.Add(ErrorFor.SimpleDirectory)
                newchildNode.Add(newNode)
                rootNode.Add(newchildNode)

                newchildNode = New XElement(SubContainer)
                newNode = New XElement(SubContainerStr)
                newNode.Add("Select Category")
                newchildNode.Add(newNode)
                ' The message goes straight into the div as a text node; the doubled quotes are VB
                ' escaping and render as a single pair of quotes.
                newchildNode.Add("Error no roles to """" on")
                rootNode.Add(newchildNode)

                Return DocumenterHelper.PathConcat(Documenter.DbName, rootNode, Documenter.StoreDirectory.FullName, Overview, False)
            End If
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("ModulesGeneral", "Failed to open queries for modules", ex))
            Return DocumenterHelper.PathConcat(Documenter.DbName, DocumenterHelper.ReturnErrorPage(ErrorFor.SimpleDirectory), Documenter.StoreDirectory.FullName, Overview, False)
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Builds and writes the page for one role row and returns the relative link to it; both the
    ''' file name and the link embed the role's principal id. Each call re-runs the principals,
    ''' class column reference and extended property queries and filters them in memory, so total
    ''' work grows with the number of roles times the size of those results.
    ''' </summary>
    Public Function Details(row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByRef queries As SqlDocQueries.QueryList) As String
        Dim StartingNamespace As XNamespace = XNamespace.Get(String.Empty)
        Dim Root As XName = StartingNamespace.GetName("div")
        Dim MainContainer As XName = StartingNamespace.GetName("div")
        Dim MainContainerRow As XName = StartingNamespace.GetName("div")
        Dim MainContainerRowClass As XName = StartingNamespace.GetName("class")
        Dim MainContainerRowTarget As XName = StartingNamespace.GetName("target")
        Dim MainContainerStrA As XName = StartingNamespace.GetName("a")
        Dim MainContainerStrClass As XName = StartingNamespace.GetName("class")
        Dim LinkSource As XName = StartingNamespace.GetName("src")
        Dim MainContainerStrTarget As XName = StartingNamespace.GetName("target")
        Dim MainContainerStr As XName = StartingNamespace.GetName("Strong")
        Dim SubContainer As XName = StartingNamespace.GetName("div")
        Dim SubContainerStr As XName = StartingNamespace.GetName("Strong")
        Dim ObjectImg As XName = StartingNamespace.GetName("img")
        Dim ObjectImgSrc As XName = StartingNamespace.GetName("src")
        Dim ObjectImgTarget As XName = StartingNamespace.GetName("target")
        Dim HeaderRowData As XName = StartingNamespace.GetName("p")
        Dim SubContainerBlockQuote As XName = StartingNamespace.GetName("p")
        Dim SubContainerData As XName = StartingNamespace.GetName("data")
        Dim SubContainerRow As XName = StartingNamespace.GetName("div")
        Dim ChildContainerStr As XName = StartingNamespace.GetName("Strong")
        Dim ObjectDiv As XName = StartingNamespace.GetName("span")
        Dim DefaultSh As XName = StartingNamespace.GetName("span")
        Dim DefaultShClass As XName = StartingNamespace.GetName("class")
        Dim DefaultTable As XName = StartingNamespace.GetName("table")
        Dim SubContainerStrA As XName = StartingNamespace.GetName("a")

        Try
            ' Data is a copy of row, passed on to the extended-properties section.
            Dim Data As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) = row
            ' Each of these may be Nothing after a logged failure. A Nothing source makes the From
            ' queries below throw as they are built, which sends control to the catch at the end.
            Dim Principals As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(QueryNames.GetRolePrincipals, queries, QueryType.SimpleQuery, Documenter.DbName)
            Dim ClassColumnReferences As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(QueryNames.GetClassColumnReferences, queries, QueryType.SimpleQuery, Documenter.DbName)
            Dim QueryExtendedProperties As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(QueryNames.GetExtendedProperties, queries, QueryType.SimpleQuery, Documenter.DbName)

            ' Collects object-level permissions granted to this role: rows whose grantee principal
            ' id equals the role's principal id, ordered by class id and projected into
            ' PrincipalPermissionRow. For a role with principal id 7, a grant to 7 is kept and a
            ' grant to 12 is skipped. Distinct drops repeats according to PrincipalPermissionRow's
            ' equality, and the query is deferred behind AsQueryable, so it runs only when
            ' enumerated, not here.
            Dim pr As IQueryable(Of PrincipalPermissionRow) = (From p In Principals
                     Where ResultSetColumn.GetValue(ProcessColumn(ColumnNames.GranteePrincipalId, p)) = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PrincipalId, row))
                     Order By ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ClassId, p))
                     Select New PrincipalPermissionRow With {
                         .ClassId = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ClassId, p)),
                         .MajorId = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.MajorId, p)),
                         .SchemaName = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.SchemaName, p)),
                         .ObjectName = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ObjectName, p)),
                         .TypeDesc = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Type, p)),
                         .TypeShortcut = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.TypeShortcut, p)),
                         .GranteePrincipalId = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.GranteePrincipalId, p)),
                         .PermissionName = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PermissionName, p)),
                         .State = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.State, p)),
                         .Grantor = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Grantor, p))
                     } Distinct).AsQueryable()

            ' Collects column-level permissions for the same grantee, ordered by schema, object
            ' and then column name so that the columns of one object sit together; otherwise it is
            ' built like pr.
            Dim schemaColumn As IQueryable(Of PrincipalColumnPermissionRow) = (From pcc In ClassColumnReferences
                               Where ResultSetColumn.GetValue(ProcessColumn(ColumnNames.GranteePrincipalId, pcc)) = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PrincipalId, row))
                               Order By ResultSetColumn.GetValue(ProcessColumn(ColumnNames.SchemaName, pcc)),
                                    ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ObjectName, pcc)),
                                    ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ColumnName, pcc))
                               Select New PrincipalColumnPermissionRow With {
                                   .ColumnName = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ColumnName, pcc)),
                                   .GranteePrincipalId = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.GranteePrincipalId, pcc)),
                                   .Grantor = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Grantor, pcc)),
                                   .MajorId = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.MajorId, pcc)),
                                   .MinorId = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.MinorId, pcc)),
                                   .ObjectName = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ObjectName, pcc)),
                                   .ObjectType = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ObjectType, pcc)),
                                   .PermissionName = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PermissionName, pcc)),
                                   .SchemaId = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.SchemaId, pcc)),
                                   .SchemaName = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.SchemaName, pcc)),
                                   .State = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.State, pcc))
                               } Distinct).AsQueryable()

            ' The banner matches the list page, but its anchor points at the nested location and
            ' the caption reads Role.
            Dim rootNode = New XElement(Root)

            Dim newchildNode = New XElement(MainContainer)
            Dim newNode = New XElement(MainContainerRow)
            newNode.Add(New XAttribute(MainContainerRowClass, "woohoo"))
            newNode.Add(New XAttribute(MainContainerRowTarget, "new_"))
            newchildNode.Add(newNode)
            newNode = New XElement(MainContainerStrA)
            newNode.Add(New XAttribute(MainContainerStrClass, "or"))
            newNode.Add(New XAttribute(LinkSource, "nested"))
            newNode.Add(New XAttribute(MainContainerStrTarget, "new_"))
            newchildNode.Add(newNode)
            newNode = New XElement(MainContainerStr)
            newNode.Add("Role")
            newchildNode.Add(newNode)
            rootNode.Add(newchildNode)

            ' The title line is an icon, the word Role and the role name read from the row.
            newchildNode = New XElement(SubContainer)
            newNode = New XElement(SubContainerStr)
            Dim HeaderImage = New XElement(ObjectImg)
            HeaderImage.Add(New XAttribute(ObjectImgSrc, "name"))
            HeaderImage.Add(New XAttribute(ObjectImgTarget, "new_"))
            newNode.Add(HeaderImage)
            newNode.Add("Role ")
            newNode.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Role, row)))
            newchildNode.Add(newNode)

            newNode = New XElement(HeaderRowData)
            newNode.Add("General")
            newchildNode.Add(newNode)

            ' In this two-column property table, each row pairs the column's header from GetHeader
            ' with its value from the same role row, so the labels follow the query definition.
            Dim PropertyTable = New XElement(SubContainerBlockQuote)
            PropertyTable.Add(New XAttribute(SubContainerData, QueryNames.GetRoles))

            Dim TableRow = New XElement(SubContainerRow)
            Dim TableCell = New XElement(ChildContainerStr)
            TableCell.Add("Property")
            TableRow.Add(TableCell)
            TableCell = New XElement(ChildContainerStr)
            TableCell.Add("Value")
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.Role, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Role, row)))
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.PrincipalId, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PrincipalId, row)))
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.Owner, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            ' An empty or missing owner id yields an empty cell; otherwise LinkByOwner builds the
            ' owner link from the owner's name, id and owner text. IIf evaluates both branches, so
            ' LinkByOwner is still called when the id is empty and its result is discarded.
            TableCell.Add(IIf(String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.OwnerId, row))), String.Empty, DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.OwnerName, row)), ResultSetColumn.GetValue(ProcessColumn(ColumnNames.OwnerId, row)), ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Owner, row)), Documenter.QueriesProxy, 2)))
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.Type, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Type, row)))
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.CreationDate, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.CreationDate, row)))
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.IsFixedRole, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            ' Uses the same true/false image rendering as the list page, but with a different
            ' second argument.
            TableCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.IsFixedRole, row)), 3))
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.Sid, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            ' The SID value is wrapped in a span with the sh_definition class rather than placed
            ' as plain text.
            Dim SidNode = New XElement(DefaultSh)
            SidNode.Add(New XAttribute(DefaultShClass, "sh_definition"))
            SidNode.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Sid, row)))
            TableCell.Add(SidNode)
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.DefaultSchema, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.DefaultSchema, row)))
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            TableRow = New XElement(SubContainerRow)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.ModifyDate, row)))
            TableRow.Add(TableCell)
            TableCell = New XElement(ObjectDiv)
            TableCell.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ModifyDate, row)))
            TableRow.Add(TableCell)
            PropertyTable.Add(TableRow)

            newchildNode.Add(PropertyTable)

            newNode = New XElement(HeaderRowData)
            newNode.Add("Definition")
            newchildNode.Add(newNode)

            ' The Definition section uses the extended property name and value carried on the role
            ' row itself, not the separate extended-properties query.
            newchildNode.Add(DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ExtendedPropertyName, row)), ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ExtendedPropertyValue, row))))

            newNode = New XElement(HeaderRowData)
            newNode.Add("Extended Properties")
            newchildNode.Add(newNode)

            ' Extended properties come from the dedicated query and are matched to this role
            ' inside DetailExtendedProperties.
            newchildNode.Add(DetailExtendedProperties(queries, Data, QueryExtendedProperties))

            '------------------principals rows--------------------------------'
            newNode = New XElement(HeaderRowData)
            newNode.Add("Principals")
            newchildNode.Add(newNode)

            ' The helper receives pr together with the query and result-set names it needs for its
            ' own lookups, plus the current HasErrors value.
            newchildNode.Add(DocumenterHelper.ReturnPermissionsForPrincipal(pr, Documenter.QueriesProxy, DocumenterHtml.HasErrors, QueryNames.GetColumnLevelPermissionsForPrincipal, ResultSetNames.PrincipalColumnPermission, Documenter.DbName, Documenter.ServerVersion))

            '------------------column in class level rows--------------------------------'
            newNode = New XElement(HeaderRowData)
            newNode.Add("Object Level Permissions")
            newchildNode.Add(newNode)

            ' The column-level section uses schemaColumn plus the two by-class query names, with
            ' exceptionClassDescription passed through unchanged.
            newchildNode.Add(DocumenterHelper.ReturnColumnLevelPermissionsForPrincipal(schemaColumn, Documenter.QueriesProxy, DocumenterHtml.HasErrors, QueryNames.GetColumnLevelPermissionsByClassForPrincipal, QueryNames.GetClassDescriptionsByClassForPrincipal, Documenter.DbName, Documenter.ServerVersion, exceptionClassDescription))

            newchildNode.Add(DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.SqlDefinition, row))))

            'xml definition provided by
            newNode = New XElement(DefaultTable)
            ' The footer is a table element whose class attribute and text come from
            ' exceptionProvider and exceptionProvidedBy, followed by an anchor whose src is
            ' exceptionVersion.
            newNode.Add(New XAttribute(DefaultShClass, exceptionProvider))
            newNode.Add(exceptionProvidedBy)
            newchildNode.Add(newNode)

            newNode = New XElement(SubContainerStrA)
            newNode.Add(New XAttribute(LinkSource, exceptionVersion))
            newNode.Add("Select Category")
            newchildNode.Add(newNode)

            rootNode.Add(newchildNode)

            ' The page is written under exceptionNestedDirectory with the principal id as its name
            ' stem, and the link returned next uses exceptionNested with the same id and suffix.
            ' For principal id 7, both paths therefore end in 7 followed by exceptionDotHtml.
            ' PathConcat's own return value is not used here.
            DocumenterHelper.PathConcat(Documenter.DbName, rootNode, Documenter.StoreDirectory.FullName, String.Concat(exceptionNestedDirectory, ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PrincipalId, row)).ToString, exceptionDotHtml), False)
            Return String.Concat(exceptionNested, ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PrincipalId, row)).ToString, exceptionDotHtml)

        Catch ex As Exception
            ' Any failure while building the page still writes an error page under the same file
            ' name and returns the same link, so the list row's link and the written file still
            ' match. If even the principal id cannot be read in this recovery step,
            ' ReturnMainErrorPage(2) supplies the returned value instead.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("ModulesGeneral", exceptionDetailsGeneral, ex))
            Try
                DocumenterHelper.PathConcat(Documenter.DbName, DocumenterHelper.ReturnErrorPage(ErrorFor.CouldHaveBeenMainOrNested), Documenter.StoreDirectory.FullName, String.Concat(exceptionNestedDirectory, ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PrincipalId, row)).ToString, exceptionDotHtml), False)
                Return String.Concat(exceptionNested, ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PrincipalId, row)).ToString, exceptionDotHtml)
            Catch exc As Exception
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the extended-properties block for one role. Property rows are matched by
    ''' ResultSetColumn.Equals between the role's principal id column and each property row's
    ''' MajorName column. Matches become a p block with a header div and one div per property; when
    ''' nothing matches, the result is a data element holding exceptionAdditionalProperties.
    ''' </summary>
    Private Function DetailExtendedProperties(queries As SqlDocQueries.QueryList, KeyPair As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ExtendedProperties As Dictionary(Of Integer, SqlDocQueries.ResultSet)) As Object

        Dim StartingNamespace As XNamespace = XNamespace.Get(String.Empty)
        Dim DefaultProperty As XName = StartingNamespace.GetName("data")

        ' ToList fixes the matches once, so Count and the loop do not rerun the filter.
        ' ProcessColumn is called on the role row once per property row, so a missing PrincipalId
        ' column is logged once for every property.
        Dim properties = (From z In ExtendedProperties
                          Where ResultSetColumn.Equals(ProcessColumn(ColumnNames.PrincipalId, KeyPair), ProcessColumn(ColumnNames.MajorName, z))
                          Select z).ToList()

        If properties.Count > 0 Then
            ' These elements are created from plain strings, which, like the empty-namespace names
            ' elsewhere, produce unqualified tags.
            Dim div As XElement = New XElement("p")
            Dim div1 As XElement = New XElement("div")
            ' Headers come from the query definition through ReturnHeader, which is the only use
            ' of queries in this method.
            Dim NameHeader As XElement = New XElement("Strong", ReturnHeader(QueryNames.GetExtendedProperties, ColumnNames.Name, queries))
            Dim ValueHeader As XElement = New XElement("Strong", ReturnHeader(QueryNames.GetExtendedProperties, ColumnNames.Value, queries))
            div1.Add(NameHeader)
            div1.Add(ValueHeader)
            div.Add(div1)

            For Each PropertyRow In properties
                Dim div1_1 As XElement = New XElement("div")
                Dim NameCell As XElement = New XElement("span", ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Name, PropertyRow)))
                ' The value cell goes through LinkByOwner with the property's name, id and value,
                ' the same helper used for the owner cell on the role page.
                Dim ValueCell As XElement = New XElement("span", DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Name, PropertyRow)), ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PropertyId, PropertyRow)), ResultSetColumn.GetValue(ProcessColumn(ColumnNames.Value, PropertyRow)), Documenter.QueriesProxy, 2))
                div1_1.Add(NameCell)
                div1_1.Add(ValueCell)
                div.Add(div1_1)
            Next
            Return div
        Else
            Dim DefaultPropertyNode As XElement = New XElement(DefaultProperty)
            DefaultPropertyNode.Add(exceptionAdditionalProperties)
            Return DefaultPropertyNode
        End If

    End Function
End Class
