' Builds HTML pages with LINQ to XML describing the users of the documented database. General
' writes a list page of the users whose ids appear in any of five selection lists. For each listed
' user it calls Details, which writes that user's own page and returns the string General uses as
' the row's link. Data reaches both pages through ProcessQuery and ProcessColumn, which look up
' query results and columns by name. When a lookup fails they log it and set the shared
' DocumenterHtml.HasErrors flag rather than throwing, so a bad column leaves an empty value
' instead of aborting the page.
Imports System.Xml.Linq

''' <summary>
''' One instance works for one DocumenterHtml and reads its DbName, ServerVersion, QueriesProxy and
''' StoreDirectory.
''' </summary>
Public Class Users

	''' <summary>
	''' Set only by the constructor. General, Details and PopulateSQLPermissions dereference it
	''' directly, and the error paths of the lookup helpers read its DbName and ServerVersion, so an
	''' instance needs a non-Nothing documenter.
	''' </summary>
	Private UsersDocumenter As DocumenterHtml = Nothing

	''' <summary>
	''' Only the reference is stored; ByRef has no effect because the parameter is never reassigned.
	''' </summary>
	Sub New(ByRef doc As DocumenterHtml)
		UsersDocumenter = doc
	End Sub

	''' <summary>
	''' Returns the column with the given name from the result set held in the pair's Value, or
	''' Nothing when it cannot be found. Every cell on both pages is read through this method,
	''' usually wrapped in ResultSetColumn.GetValue or GetHeader.
	''' </summary>
	Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As SqlDocQueries.ResultSetColumn

		' Starts empty so the Catch message still has a value if the failure happens before the
		' query name is read.
		Dim queryName As String = String.Empty

		Try
			' get column and return it
			queryName = rs.Value.QueryName
			' Declared as Object and converted at the return, so a lookup that yields Nothing
			' passes through CType unchanged.
			Dim c As Object = Nothing
			If Not rs.Value Is Nothing Then
				c = rs.Value.GetColumnByName(column)
			End If
			' A missing column is not an exception: it is logged with the column, query, database
			' and server version, the shared flag is raised, and Nothing is still returned below.
			If c Is Nothing Then
				DocumenterHtml.HasErrors = True
				Dim msg As New DocumenterException(n.nk(-421575164), String.Format(n.nk(-421639974), column, queryName, UsersDocumenter.DbName, UsersDocumenter.ServerVersion), Nothing)
				ErrorLibrary.ErrorLogger.Log(msg)
			End If
			Return CType(c, SqlDocQueries.ResultSetColumn)
		Catch ex As Exception
			' Any exception in the lookup ends here, and callers get Nothing just as for a missing
			' column, so only the two different log messages tell the cases apart.
			DocumenterHtml.HasErrors = True
			ErrorLibrary.ErrorLogger.Log(New DocumenterException(n.nk(-421575164), String.Format(n.nk(-421640058), column, queryName, UsersDocumenter.DbName, UsersDocumenter.ServerVersion), ex))
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Finds the named query in the list, views it as a SimpleResultQuery and returns its results
	''' for the given database name, as a dictionary of result sets keyed by Integer.
	''' </summary>
	Public Function ProcessQuery(ByRef query As String, ByRef queries As SqlDocQueries.QueryList, ByVal qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, SqlDocQueries.ResultSet)

		Try
			Dim r As Dictionary(Of Integer, SqlDocQueries.ResultSet) = Nothing
			' Only SimpleQuery is handled; any other QueryType leaves r as Nothing and takes the
			' logging path below.
			If qt = QueryType.SimpleQuery Then
				r = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName)
			End If
			' A Nothing result is logged but still returned. Callers that enumerate or join on it
			' then throw, and their own Catch blocks handle that.
			If r Is Nothing Then
				DocumenterHtml.HasErrors = True
				Dim msg As New DocumenterException(n.nk(-421574177), n.nk(-421640139), Nothing)
				ErrorLibrary.ErrorLogger.Log(msg)
			End If
			Return r
		Catch ex As Exception
			DocumenterHtml.HasErrors = True
			ErrorLibrary.ErrorLogger.Log(New DocumenterException(n.nk(-421574177), String.Format(n.nk(-421637930), query, UsersDocumenter.ServerVersion), ex))
			Return Nothing
		End Try

	End Function


	''' <summary>
	''' Reads a column's Header from the query's declared result set (QueryDetails.ResultSet), not
	''' from returned rows, so table headings are available even when a query yields no rows. Any
	''' Nothing along the chain lands in the Catch and gives Nothing, which XElement treats as no
	''' content, leaving an empty heading cell.
	''' </summary>
	Private Function GetTypeColumnHeader(ByRef query As String, ByRef colName As String, ByRef queries As SqlDocQueries.QueryList) As String

		Try
			Dim name As String = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(colName).Header

			Return name
		Catch ex As Exception
			DocumenterHtml.HasErrors = True
			ErrorLibrary.ErrorLogger.Log(New DocumenterException(n.nk(-421574153), String.Format(n.nk(-421639241), query, colName, UsersDocumenter.DbName, UsersDocumenter.ServerVersion), ex))
			Return Nothing
		End Try

	End Function

	''' <summary>
	''' Writes the user list page and returns whatever PathConcat returns for it. It returns Nothing
	''' when the proxy has no query list, and an error page's PathConcat result when any step
	''' throws.
	''' </summary>
	Public Function General() As String

		' define these here for use with linq2xml
		Dim nspace As XNamespace = XNamespace.Get(String.Empty)
		' All names use the empty namespace, so the generated elements carry no XML namespace.
		Dim htmlName As XName = nspace.GetName(n.nk(-421642040))
		Dim headName As XName = nspace.GetName(n.nk(-421641987))
		Dim metaName As XName = nspace.GetName(n.nk(-421641994))
		Dim httpEquivName As XName = nspace.GetName(n.nk(-421642005))
		Dim contentName As XName = nspace.GetName(n.nk(-421642086))
		Dim linkName As XName = nspace.GetName(n.nk(-421642104))
		Dim relName As XName = nspace.GetName(n.nk(-421642051))
		Dim hrefName As XName = nspace.GetName(n.nk(-421642057))
		Dim typeName As XName = nspace.GetName(n.nk(-421642072))
		Dim titleName As XName = nspace.GetName(n.nk(-421642147))
		Dim bodyName As XName = nspace.GetName(n.nk(-421642159))
		Dim headingName As XName = nspace.GetName(n.nk(-421642166))
		Dim tableName As XName = nspace.GetName(n.nk(-421642115))
		Dim idName As XName = nspace.GetName(n.nk(-421642127))
		Dim rowName As XName = nspace.GetName(n.nk(-421642136))
		Dim headerCellName As XName = nspace.GetName(n.nk(-421642141))
		Dim cellName As XName = nspace.GetName(n.nk(-421642214))
		Dim imageName As XName = nspace.GetName(n.nk(-421642227))
		Dim imageSourceName As XName = nspace.GetName(n.nk(-421642233))
		Dim imageTextName As XName = nspace.GetName(n.nk(-421642183))
		Dim anchorName As XName = nspace.GetName(n.nk(-421642189))

		Try
			' get all users
			Dim queries As SqlDocQueries.QueryList = UsersDocumenter.QueriesProxy.GetQueries(CType(37, ObjectSelectorComponent.DocumentedTypes))
			If queries Is Nothing Then
				Return Nothing
			End If

			' Five selection lists are read under different keys. Union merges them and drops
			' duplicates, so an id selected under several keys yields one row. Union throws on a
			' Nothing list, which sends control to the error page.
			Dim idList1 As List(Of String) = UsersDocumenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421657710))
			Dim idList2 As List(Of String) = UsersDocumenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421657611))
			Dim idList3 As List(Of String) = UsersDocumenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421657658))
			Dim idList4 As List(Of String) = UsersDocumenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421657624))
			Dim idList5 As List(Of String) = UsersDocumenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421657697))
			Dim us As IEnumerable(Of String) = idList1.Union(idList2).Union(idList3).Union(idList4).Union(idList5)

			' apply filter to users
			Dim fillist As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = ProcessQuery(n.nk(-421650044), queries, QueryType.SimpleQuery, UsersDocumenter.DbName)
			' Keeps only result rows whose id column value equals a selected id, returning the row
			' itself. Join preserves the row order of the query results, and because us has no
			' duplicates each row appears at most once. Example: if the lists give {"5","7"} and
			' {"7"}, us is {"5","7"}, and rows with ids 5, 7 and 9 reduce to rows 5 and 7.
			fillist = fillist.Join(us, Function(p As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), p)), Function(q As String) q, Function(p As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), q As String) p).AsEnumerable()
			' create xml
			If fillist.Count() > 0 Then
				' Select is lazy: this lambda, and therefore Details writing each user's page,
				' runs only when the XElement constructor below enumerates userRows. Each row
				' holds an icon cell and a name cell linking to the details page, followed by the
				' value cells.
				Dim userRows As IEnumerable(Of XElement) = fillist.Select(
					Function(user As KeyValuePair(Of Integer, SqlDocQueries.ResultSet))
						Dim tr As New XElement(rowName)
						tr.Add(New XElement(cellName,
							New XElement(imageName, New XAttribute(imageSourceName, n.nk(-421574862)), New XAttribute(imageTextName, n.nk(-421574964)))))
						Dim nameCell As New XElement(cellName)
						nameCell.Add(New XComment(n.nk(-421574920)))
						Dim link As New XElement(anchorName)
						' Called once per listed row, so each user's detail page is written while
						' the list page is being assembled.
						Dim detailsPage As String = Details(user, queries)
						' Without a link target the anchor is still emitted, holding only the name
						' text.
						If detailsPage IsNot Nothing Then
							link.Add(New XAttribute(hrefName, detailsPage))
						End If
						link.Add(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), user)))
						nameCell.Add(link)
						tr.Add(nameCell)
						' Cell order must match the heading row built below: icon, name, this
						' column, login link, a comment node, then the last two columns. The
						' comment node sits at the same position in both rows.
						tr.Add(New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421603906), user))))
						tr.Add(New XElement(cellName, DocumenterHelper.LinkToLogin(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421574979), user)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421599533), user)), 2)))
						tr.Add(New XComment(n.nk(-421574990)))
						tr.Add(New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641975), user))))
						tr.Add(New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421640407), user))))
						Return tr
					End Function)

				' Building this element enumerates userRows, which triggers all the Details calls.
				' The String.Empty content on the first heading cell makes it serialize with
				' separate start and end tags rather than as a self-closing element.
				Dim doc As New XElement(htmlName,
					New XElement(headName,
						New XElement(metaName, New XAttribute(httpEquivName, n.nk(-421641261)), New XAttribute(contentName, n.nk(-421641223))),
						New XElement(linkName, New XAttribute(relName, n.nk(-421641230)), New XAttribute(hrefName, n.nk(-421641315)), New XAttribute(typeName, n.nk(-421641340))),
						New XElement(titleName, n.nk(-421649999))),
					New XElement(bodyName,
						New XElement(headingName, n.nk(-421574258)),
						New XElement(tableName, New XAttribute(idName, n.nk(-421650044)),
							New XElement(rowName,
								New XElement(headerCellName, String.Empty),
								New XElement(headerCellName, GetTypeColumnHeader(n.nk(-421650044), n.nk(-421641816), queries)),
								New XElement(headerCellName, GetTypeColumnHeader(n.nk(-421650044), n.nk(-421603906), queries)),
								New XElement(headerCellName, GetTypeColumnHeader(n.nk(-421650044), n.nk(-421599533), queries)),
								New XComment(n.nk(-421574214)),
								New XElement(headerCellName, GetTypeColumnHeader(n.nk(-421650044), n.nk(-421641975), queries)),
								New XElement(headerCellName, GetTypeColumnHeader(n.nk(-421650044), n.nk(-421640407), queries))),
							userRows)))
				' The file name argument is the same in the empty branch and in the Catch, so
				' whichever branch runs writes to one page name.
				Return DocumenterHelper.PathConcat(UsersDocumenter.DbName, doc, UsersDocumenter.StoreDirectory.FullName, n.nk(-421574282), False)
			Else
				' No selected users: the same head and heading are written, with a text message in
				' place of the table.
				Dim doc As New XElement(htmlName,
					New XElement(headName,
						New XElement(metaName, New XAttribute(httpEquivName, n.nk(-421641261)), New XAttribute(contentName, n.nk(-421641223))),
						New XElement(linkName, New XAttribute(relName, n.nk(-421641230)), New XAttribute(hrefName, n.nk(-421641315)), New XAttribute(typeName, n.nk(-421641340))),
						New XElement(titleName, n.nk(-421649999))),
					New XElement(bodyName,
						New XElement(headingName, n.nk(-421574258)),
						n.nk(-421574375)))
				Return DocumenterHelper.PathConcat(UsersDocumenter.DbName, doc, UsersDocumenter.StoreDirectory.FullName, n.nk(-421574282), False)
			End If
		Catch ex As Exception
			' Logged as an ErrorLibrary.SqlDocException, unlike the lookup helpers. An error page
			' built by ReturnErrorPage is handed to PathConcat under the normal page name.
			DocumenterHtml.HasErrors = True
			ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421574450), n.nk(-421574412), ex))
			Return DocumenterHelper.PathConcat(UsersDocumenter.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421649999)), UsersDocumenter.StoreDirectory.FullName, n.nk(-421574282), False)
		End Try

	End Function

	''' <summary>
	''' Writes the detail page for one user row and returns the link string General places in the
	''' row's anchor. Several permission queries are filtered to this user's id column, and each
	''' section of the page is filled from one of them.
	''' </summary>
	Public Function Details(ByVal row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByRef Queries As SqlDocQueries.QueryList) As String

		' define these here for use with linq2xml
		Dim nspace As XNamespace = XNamespace.Get(String.Empty)
		Dim htmlName As XName = nspace.GetName(n.nk(-421642040))
		Dim headName As XName = nspace.GetName(n.nk(-421641987))
		Dim metaName As XName = nspace.GetName(n.nk(-421641994))
		Dim httpEquivName As XName = nspace.GetName(n.nk(-421642005))
		Dim contentName As XName = nspace.GetName(n.nk(-421642086))
		Dim linkName As XName = nspace.GetName(n.nk(-421642104))
		Dim relName As XName = nspace.GetName(n.nk(-421642051))
		Dim hrefName As XName = nspace.GetName(n.nk(-421642057))
		Dim typeName As XName = nspace.GetName(n.nk(-421642072))
		Dim titleName As XName = nspace.GetName(n.nk(-421642147))
		Dim bodyName As XName = nspace.GetName(n.nk(-421642159))
		Dim headingName As XName = nspace.GetName(n.nk(-421642166))
		Dim imageName As XName = nspace.GetName(n.nk(-421642227))
		Dim imageSourceName As XName = nspace.GetName(n.nk(-421642233))
		Dim imageTextName As XName = nspace.GetName(n.nk(-421642183))
		Dim sectionName As XName = nspace.GetName(n.nk(-421641540))
		Dim tableName As XName = nspace.GetName(n.nk(-421642115))
		Dim idName As XName = nspace.GetName(n.nk(-421642127))
		Dim rowName As XName = nspace.GetName(n.nk(-421642136))
		Dim headerCellName As XName = nspace.GetName(n.nk(-421642141))
		Dim cellName As XName = nspace.GetName(n.nk(-421642214))
		Dim labelName As XName = nspace.GetName(n.nk(-421638321))
		Dim className As XName = nspace.GetName(n.nk(-421641554))
		Dim blockName As XName = nspace.GetName(n.nk(-421641545))
		Dim anchorName As XName = nspace.GetName(n.nk(-421642189))

		Try
			' KeyValuePair is a structure, so row and userRow are independent copies with the same
			' content, and both are used below.
			Dim userRow As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) = row

			' populate
			Dim permissions As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(n.nk(-421574524), Queries, QueryType.SimpleQuery, UsersDocumenter.DbName)
			Dim userPermissions As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = From p In permissions Where SqlDocQueries.ResultSetColumn.Equals(ProcessColumn(n.nk(-421641891), userRow), ProcessColumn(n.nk(-421641891), p)) Select p
			Dim PrincPermissions As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(n.nk(-421574494), Queries, QueryType.SimpleQuery, UsersDocumenter.DbName)
			' Here the user's id is matched against a different column of this query. The matching
			' rows feed the role membership section, whose headings come from the same query.
			Dim dbPermissions As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = From p In PrincPermissions Where SqlDocQueries.ResultSetColumn.Equals(ProcessColumn(n.nk(-421641891), userRow), ProcessColumn(n.nk(-421642021), p)) Select p
			' The results of these two queries feed the two views built next. Each view keeps rows
			' whose grantee column equals the user's id, comparing with = on GetValue rather than
			' ResultSetColumn.Equals, then sorts them, projects them into row objects, applies
			' Distinct and wraps the result with AsQueryable for the DocumenterHelper calls.
			Dim principalPermissions As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(n.nk(-421574535), Queries, QueryType.SimpleQuery, UsersDocumenter.DbName)
			Dim colPermissions As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(n.nk(-421574640), Queries, QueryType.SimpleQuery, UsersDocumenter.DbName)

			' get permissions
			Dim PrincipalPermissionView As IQueryable(Of PrincipalPermissionRow) = (From p In principalPermissions
																					 Where SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638753), p)) = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row))
																					 Order By SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641554), p))
																					 Select New PrincipalPermissionRow() With {
																						 .ClassId = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641554), p)),
																						 .MajorId = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642021), p)),
																						 .SchemaName = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), p)),
																						 .ObjectName = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629299), p)),
																						 .TypeDesc = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633483), p)),
																						 .TypeShortcut = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421635315), p)),
																						 .GranteePrincipalId = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638753), p)),
																						 .PermissionName = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421654040), p)),
																						 .State = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421654140), p)),
																						 .Grantor = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421654122), p))}).Distinct.AsQueryable
			' get columnlevel permissions
			Dim PrincipalColumnPermissionsView As IQueryable(Of PrincipalColumnPermissionRow) = (From p In colPermissions
																								  Where SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638753), p)) = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row))
																								  Order By SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), p)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629299), p)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), p))
																								  Select New PrincipalColumnPermissionRow() With {
																									  .ColumnName = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), p)),
																									  .GranteePrincipalId = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638753), p)),
																									  .Grantor = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421654122), p)),
																									  .MajorId = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642021), p)),
																									  .MinorId = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421602913), p)),
																									  .ObjectName = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629299), p)),
																									  .ObjectType = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628060), p)),
																									  .PermissionName = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421654040), p)),
																									  .SchemaId = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), p)),
																									  .SchemaName = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), p)),
																									  .State = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421654140), p))}).Distinct.AsQueryable
			' get roles
			Dim RoleMembers As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(n.nk(-421574613), Queries, QueryType.SimpleQuery, UsersDocumenter.DbName)
			' Role member rows match when this query's member column equals the user's id. They
			' feed PopulateBuiltInPermissions, which reads its headings from the same query.
			Dim roles As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = From p In RoleMembers Where SqlDocQueries.ResultSetColumn.Equals(ProcessColumn(n.nk(-421641891), userRow), ProcessColumn(n.nk(-421603795), p)) Select p

			' The properties table pairs each column's header, taken from the user's own row by
			' GetHeader, with its value. After it come the section titles, each followed by the
			' table or helper output for that section.
			Dim doc As New XElement(htmlName,
				New XElement(headName,
					New XElement(metaName, New XAttribute(httpEquivName, n.nk(-421641261)), New XAttribute(contentName, n.nk(-421641223))),
					New XElement(linkName, New XAttribute(relName, n.nk(-421641230)), New XAttribute(hrefName, n.nk(-421640931)), New XAttribute(typeName, n.nk(-421641340))),
					New XElement(titleName, n.nk(-421573677))),
				New XElement(bodyName,
					New XElement(headingName,
						New XElement(imageName, New XAttribute(imageSourceName, n.nk(-421573692)), New XAttribute(imageTextName, n.nk(-421574964))),
						n.nk(-421573661),
						SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), row))),
					New XElement(sectionName, n.nk(-421640334)),
					New XElement(tableName, New XAttribute(idName, n.nk(-421650044)),
						New XElement(rowName,
							New XElement(headerCellName, n.nk(-421640419)),
							New XElement(headerCellName, n.nk(-421638418))),
						New XElement(rowName,
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), row))),
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), row)))),
						New XElement(rowName,
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641891), row))),
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row)))),
						New XElement(rowName,
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633483), row))),
							New XElement(cellName, CommonHtmlDocumentationHelper.ConvertToTitleCase(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633483), row))))),
						New XElement(rowName,
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421603906), row))),
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421603906), row)))),
						New XElement(rowName,
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421638482), row))),
							New XElement(cellName,
								New XElement(labelName, New XAttribute(className, n.nk(-421638496)),
									SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638482), row))))),
						New XElement(rowName,
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421599533), row))),
							New XElement(cellName, DocumenterHelper.LinkToLogin(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421574979), row)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421599533), row)), 3))),
						New XElement(rowName,
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421640407), row))),
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421640407), row)))),
						New XElement(rowName,
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641975), row))),
							New XElement(cellName, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641975), row))))),
					New XElement(sectionName, n.nk(-421640485)),
					PopulateRoleMembership(Queries, dbPermissions),
					New XElement(sectionName, n.nk(-421600579)),
					PopulateSQLPermissions(Queries, userPermissions),
					New XElement(sectionName, n.nk(-421603571)),
					DocumenterHelper.ReturnPermissionsForPrincipal(PrincipalPermissionView, UsersDocumenter.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421573743), n.nk(-421603636), UsersDocumenter.DbName, UsersDocumenter.ServerVersion),
					New XElement(sectionName, n.nk(-421603608)),
					DocumenterHelper.ReturnColumnLevelPermissionsForPrincipal(PrincipalColumnPermissionsView, UsersDocumenter.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421573712), n.nk(-421603680), UsersDocumenter.DbName, UsersDocumenter.ServerVersion, n.nk(-421634344)),
					New XElement(sectionName, n.nk(-421657121)),
					PopulateBuiltInPermissions(Queries, roles),
					DocumenterHelper.ReturnSql(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421639716), row))),
					New XElement(blockName, New XAttribute(className, n.nk(-421639736)), n.nk(-421639682)),
					New XElement(anchorName, New XAttribute(hrefName, n.nk(-421639697)), n.nk(-421574258))))
			' PathConcat's return value is discarded here. The file name and the returned link are
			' built from different leading parts but the same user id and suffix, so each user
			' gets a distinct name only while ids differ.
			DocumenterHelper.PathConcat(UsersDocumenter.DbName, doc, UsersDocumenter.StoreDirectory.FullName, n.nk(-421657545) & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row)).ToString & n.nk(-421639756), False)
			Return n.nk(-421639768) & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row)).ToString & n.nk(-421639756)
		Catch ex As Exception
			' The error page is written under the same user-based name and the same link is
			' returned, so General's row still receives a link target.
			DocumenterHtml.HasErrors = True
			ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421574450), n.nk(-421573813), ex))
			' Nested because building the name itself reads the id column; if that also fails, the
			' ReturnMainErrorPage(2) result becomes the returned link.
			Try
				DocumenterHelper.PathConcat(UsersDocumenter.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421573861)), UsersDocumenter.StoreDirectory.FullName, n.nk(-421657545) & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row)).ToString & n.nk(-421639756), False)
				Return n.nk(-421639768) & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641891), row)).ToString & n.nk(-421639756)
			Catch ex2 As Exception
				Return DocumenterHelper.ReturnMainErrorPage(2)
			End Try
		End Try

	End Function

	''' <summary>
	''' Builds the role membership table: one heading row, then one row of two column values per
	''' matching row. With no rows it returns a single element holding a message, so the section is
	''' never left without content.
	''' </summary>
	Private Function PopulateRoleMembership(ByVal queries As SqlDocQueries.QueryList, ByVal roleQuery As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))) As XElement

		' get namespace for linq2xml
		Dim nspace As XNamespace = XNamespace.Get(String.Empty)
		Dim emptyName As XName = nspace.GetName(n.nk(-421639572))

		' convert to list
		Dim roles As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = roleQuery.ToList
		' ToList runs the deferred filter once, so the count check and the loop see the same rows.
		If roles.Count > 0 Then
			' create xml
			Dim doc As New XElement(n.nk(-421642115))
			Dim thead As New XElement(n.nk(-421642136))
			' Headings come from the definition of the query whose filtered rows were passed in as
			' roleQuery.
			Dim h1 As New XElement(n.nk(-421642141), GetTypeColumnHeader(n.nk(-421574494), n.nk(-421641816), queries))
			Dim h2 As New XElement(n.nk(-421642141), GetTypeColumnHeader(n.nk(-421574494), n.nk(-421631893), queries))
			thead.Add(h1)
			thead.Add(h2)
			doc.Add(thead)
			For Each role As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In roles
				Dim row As New XElement(n.nk(-421642136))
				Dim c1 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), role)))
				Dim c2 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421631893), role)))
				row.Add(c1)
				row.Add(c2)
				doc.Add(row)
			Next
			Return doc
		Else
			' Returned in place of an empty table.
			Return New XElement(emptyName, n.nk(-421639535))
		End If

	End Function

	''' <summary>
	''' Builds the SQL permissions table with three columns: a plain value, a link built by schema
	''' id and name, and an object link built from the object id, type and name columns. With no
	''' rows it returns a message element instead.
	''' </summary>
	Private Function PopulateSQLPermissions(ByVal queries As SqlDocQueries.QueryList, ByVal permissionQuery As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))) As XElement

		' get namespace for linq2xml
		Dim nspace As XNamespace = XNamespace.Get(String.Empty)
		Dim emptyName As XName = nspace.GetName(n.nk(-421639572))

		' convert to list
		Dim permissions As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = permissionQuery.ToList
		' Count applies to the list, so the deferred filter passed in has already run exactly
		' once.
		If permissions.Count > 0 Then
			' create xml
			Dim doc As New XElement(n.nk(-421642115))
			Dim thead As New XElement(n.nk(-421642136))
			' All three headings come from the definition of the query whose rows Details filtered
			' into permissionQuery.
			Dim h1 As New XElement(n.nk(-421642141), GetTypeColumnHeader(n.nk(-421574524), n.nk(-421633483), queries))
			Dim h2 As New XElement(n.nk(-421642141), GetTypeColumnHeader(n.nk(-421574524), n.nk(-421630789), queries))
			Dim h3 As New XElement(n.nk(-421642141), GetTypeColumnHeader(n.nk(-421574524), n.nk(-421641816), queries))
			thead.Add(h1)
			thead.Add(h2)
			thead.Add(h3)
			doc.Add(thead)
			For Each permission As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In permissions
				Dim row As New XElement(n.nk(-421642136))
				Dim rowCell1 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633483), permission)))
				Dim rowCell2 As New XElement(n.nk(-421642214), DocumenterHelper.LinkBySchema(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630837), permission)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421630789), permission)), UsersDocumenter.QueriesProxy, 2))
				' The object link receives the shared HasErrors value along with two message keys
				' used by the helper.
				Dim rowCell3 As New XElement(n.nk(-421642214), DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), permission)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642072), permission)), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), permission)), UsersDocumenter.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421573884), n.nk(-421573853), 2))
				row.Add(rowCell1)
				row.Add(rowCell2)
				row.Add(rowCell3)
				doc.Add(row)
			Next
			Return doc
		Else
			' Shares the element name of the empty-result element in PopulateRoleMembership, with
			' its own message text.
			Return New XElement(emptyName, n.nk(-421573946))
		End If

	End Function

	''' <summary>
	''' Builds the built-in permissions table. Unlike the other two helpers it always returns a
	''' table, and it ends with a fixed extra row even when there are no rows at all.
	''' </summary>
	Private Function PopulateBuiltInPermissions(ByVal queries As SqlDocQueries.QueryList, ByVal permissionQuery As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))) As XElement

		Dim doc As New XElement(n.nk(-421642115))
		Dim thead As New XElement(n.nk(-421642136))
		Dim h1 As New XElement(n.nk(-421642141), GetTypeColumnHeader(n.nk(-421574613), n.nk(-421604863), queries))
		Dim h2 As New XElement(n.nk(-421642141), GetTypeColumnHeader(n.nk(-421574613), n.nk(-421573986), queries))
		thead.Add(h1)
		thead.Add(h2)
		doc.Add(thead)
		' This query list is fetched only to decide how the second cell is rendered. It is fetched
		' once, before the loop, so every row gets the same treatment.
		Dim roles As SqlDocQueries.QueryList = UsersDocumenter.QueriesProxy.GetQueries(CType(28, ObjectSelectorComponent.DocumentedTypes))
		For Each permission As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In permissionQuery
			Dim row As New XElement(n.nk(-421642136))
			' When the list exists, the second cell becomes an anchor whose href is a format
			' string filled with the first column's value, with the second column's value as its
			' text; otherwise both cells hold plain values.
			If Not roles Is Nothing Then
				Dim link As New XElement(n.nk(-421642189))
				link.Add(New XAttribute(n.nk(-421642057), String.Format(n.nk(-421574002), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421604863), permission)))))
				link.Add(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421573986), permission)))
				Dim rowCell1 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421604863), permission)))
				Dim rowCell2 As New XElement(n.nk(-421642214))
				rowCell2.Add(link)
				row.Add(rowCell1)
				row.Add(rowCell2)
			Else
				Dim rowCell1 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421604863), permission)))
				Dim rowCell2 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421573986), permission)))
				row.Add(rowCell1)
				row.Add(rowCell2)
			End If
			doc.Add(row)
		Next
		Dim blankRow As New XElement(n.nk(-421642136))
		' An explicit empty XText makes the cell serialize with separate start and end tags
		' instead of as a self-closing element.
		Dim bc1 As New XElement(n.nk(-421642214), New XText(String.Empty))
		Dim bc2 As New XElement(n.nk(-421642214), New XText(n.nk(-421573984)))
		blankRow.Add(bc1)
		blankRow.Add(bc2)
		doc.Add(blankRow)
		Return doc

	End Function

End Class
