' Builds an XHTML documentation page from the USER_VIEW_FUNCTIONS query results for the
' documenter's current database. General picks the builder. Sql2005Up fetches the query list and
' result sets, keeps only those whose ID the user selected, and turns each into table content
' through the Return* helpers. Those helpers read single values through the public ProcessColumn,
' while the private overload supplies header captions from each query's declared columns. Failures
' are logged through ErrorLogger and set the DocumenterHtml.HasErrors flag instead of propagating,
' so callers get Nothing or an error page.
Imports DocumenterTypes
Imports ErrorLibrary
Imports SqlDocQueries
Imports SqlDocQueries.Query
Imports SqlDocQueries.Query.Queries
Imports SqlTools
Imports ObjectSelectorComponent
Imports System.Xml.Linq


Partial Public Class TableQueries

#Region " Private Fields "

	''' <summary>
	''' Source of the database name, server version, query proxy and output directory that every
	''' method reads; set only by the constructor.
	''' </summary>
	Private documenter As DocumenterHtml

#End Region

#Region " Constructors "

	''' <summary>
	''' Stores the same documenter instance in three members.
	''' </summary>
	Public Sub New(ByRef doc As DocumenterHtml)
		documenter = doc
		TableQueriesDocumenter = doc
		_documenter = doc
	End Sub

#End Region

#Region " Query Methods "

	''' <summary>
	''' Looks up one column of a result set by name and returns it as a ResultSetColumn, or Nothing
	''' when it is absent or the lookup throws; both cases are logged and set HasErrors.
	''' </summary>
	Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet), ByRef query As String) As ResultSetColumn
		Try

			' The caller's query argument is overwritten with the result set's own QueryName. Once
			' this line runs, the log messages below report that name rather than the one passed
			' in.
			query = rs.Value.QueryName

			Dim value As Object = Nothing

			If Not rs.Value Is Nothing Then
				value = rs.Value.GetColumnByName(column)
			End If

			' A missing column is logged as NoColumnInQuery, and the Nothing then passes through
			' DirectCast unchanged.
			If value Is Nothing Then
				DocumenterHtml.HasErrors = True

				ErrorLogger.Log(New DocumenterException(ExceptionMessages.ColumnInvalid, String.Format(ExceptionMessages.NoColumnInQuery, column, query, documenter.DbName, documenter.ServerVersion), Nothing))
			End If

			Return DirectCast(value, ResultSetColumn)

		Catch ex As Exception
			DocumenterHtml.HasErrors = True

			ErrorLogger.Log(New DocumenterException(ExceptionMessages.ColumnInvalid, String.Format(ExceptionMessages.ColumnError, column, query, documenter.DbName, documenter.ServerVersion), ex))
		End Try

		Return Nothing
	End Function

	''' <summary>
	''' Returns one query's result sets for a database, indexed by integer. Simple queries are found
	''' by database name alone; complex ones by database name and then key.
	''' </summary>
	Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef dbName As String, ByRef key As String) As Dictionary(Of Integer, ResultSet)
		Try

			Dim rs As Dictionary(Of Integer, ResultSet) = Nothing

			If qt = QueryType.SimpleQuery Then
				rs = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery)().Results(dbName)
			End If

			' Complex results hold a dictionary keyed by string, so key selects one entry; a key
			' absent from it throws KeyNotFoundException and lands in the catch block.
			If qt = QueryType.ComplexQuery Then
				rs = DirectCast(queries.QueryDictionary(query).QueryAs(Of ComplexResultQuery)().Results(dbName), Dictionary(Of String, Dictionary(Of Integer, ResultSet)))(key)
			End If

			' Any other QueryType leaves rs as Nothing, which is logged as NoResultSet and still
			' returned.
			If rs Is Nothing Then
				DocumenterHtml.HasErrors = True

				ErrorLogger.Log(New DocumenterException(ExceptionMessages.NoResultSets, ExceptionMessages.NoResultSet, Nothing))
			End If

			Return rs

		Catch ex As Exception
			DocumenterHtml.HasErrors = True

			ErrorLogger.Log(New DocumenterException(ExceptionMessages.NoResultSets, String.Format(ExceptionMessages.NoDatabaseFound, query, documenter.ServerVersion), ex))
		End Try

		Return Nothing
	End Function

#End Region

#Region " Private Methods "

	''' <summary>
	''' Overload chosen by its (String, String, QueryList) parameters: it reads a column caption
	''' from the query's declared result set in QueryDetails, not from fetched rows. On failure it
	''' returns Nothing and logs ColumnNotFound.
	''' </summary>
	Private Function ProcessColumn(ByRef qn As String, ByRef rsc As String, ByRef queries As QueryList) As String
		Try
			Dim title As String = queries.QueryDictionary(qn).QueryDetails.ResultSet.GetColumnByName(rsc).Header

			Return title
		Catch ex As Exception
			DocumenterHtml.HasErrors = True
			ErrorLogger.Log(New DocumenterException(ExceptionMessages.ColumnHeaderInvalid, String.Format(ExceptionMessages.ColumnNotFound, qn, rsc, documenter.DbName, documenter.ServerVersion), ex))
		End Try

		Return Nothing
	End Function

#End Region

#Region " General Tables "

	''' <summary>
	''' SQL Server 2000, and 2005 or later, write the page; any other version returns Nothing.
	''' </summary>
	Public Function General() As String
		' 2000 is matched by equality and later versions by >=, so the enum's ordering decides
		' which versions get Nothing.
		If documenter.FormattedServerVersion = SqlServerVersion.Sql2000 Then
			Return Sql2005Up()
		ElseIf documenter.FormattedServerVersion >= SqlServerVersion.Sql2005Up Then
			Return Sql2005Up()
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Returns a bold heading plus a two-column table when FUNC_IS_UDF equals True.ToString
	''' ("True"). Any other value, including an empty one, yields Nothing, so Sql2005Up adds nothing
	''' for that result set.
	''' </summary>
	Private Function ReturnFunctions(rs As KeyValuePair(Of Integer, ResultSet)) As List(Of XElement)
		Dim value As String = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.FUNC_IS_UDF, rs, QueryNames.FUNCTION_DETAILS))

		If value = True.ToString Then
			Dim x As New List(Of XElement)

			x.Add(New XElement(XhtmlElement.Bold, CodeHasSystemFunctions))

			Dim table As New XElement(XhtmlElement.Table, New XAttribute(XhtmlAttribute.clss, QueryNames.FUNCTION_DETAILS))

			Dim el As New XElement(XhtmlNamespace.tr)

			el.Add(New XElement(XhtmlNamespace.th, UserDefined))
			el.Add(New XElement(XhtmlNamespace.th, SystemFn))

			table.Add(el)

			' Data row: the first cell links NAME by FUNC_SCHEMA, and the second links
			' SYSTEM_FUNCTION by its ID with ObjectTypes.FUNCTION.
			el = New XElement(XhtmlNamespace.tr)

			el.Add(New XElement(XhtmlNamespace.td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.NAME, rs, QueryNames.FUNCTION_DETAILS)), ResultSetColumn.GetValue(ProcessColumn(ColumnNames.FUNC_SCHEMA, rs, QueryNames.FUNCTION_DETAILS)), documenter.QueriesProxy, 3)))
			el.Add(New XElement(XhtmlNamespace.td, DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.SYSTEM_FUNCTION, rs, QueryNames.FUNCTION_DETAILS)), ObjectTypes.FUNCTION, ResultSetColumn.GetValue(ProcessColumn(ColumnNames.ID, rs, QueryNames.FUNCTION_DETAILS)), documenter.QueriesProxy, DocumenterHtml.HasErrors, FnUpper, FnLower, 3)))

			table.Add(el)

			x.Add(table)

			Return x
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Same layout as ReturnFunctions, gated on PROPERTY_IS_SET equalling XproSetValue, with a
	''' Description column and links built from the PROPERTY_* columns.
	''' </summary>
	Private Function ReturnExtProperties(rs As KeyValuePair(Of Integer, ResultSet)) As List(Of XElement)
		Dim value As String = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PROPERTY_IS_SET, rs, QueryNames.FUNCTION_DETAILS))
		If value = XproSetValue Then
			Dim x As New List(Of XElement)

			x.Add(New XElement(XhtmlElement.Bold, XproHead))

			Dim table As New XElement(XhtmlElement.Table, New XAttribute(XhtmlAttribute.clss, QueryNames.FUNCTION_DETAILS))

			Dim el As New XElement(XhtmlNamespace.tr)

			el.Add(New XElement(XhtmlNamespace.th, UserDefined))
			el.Add(New XElement(XhtmlNamespace.th, Description))

			table.Add(el)

			el = New XElement(XhtmlNamespace.tr)

			el.Add(New XElement(XhtmlNamespace.td, DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PROPERTY_NAME, rs, QueryNames.FUNCTION_DETAILS)), ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PROPERTY_SCHEMA, rs, QueryNames.FUNCTION_DETAILS)), documenter.QueriesProxy, 3)))
			el.Add(New XElement(XhtmlNamespace.td, DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PROPERTY_SQL, rs, QueryNames.FUNCTION_DETAILS)), ObjectTypes.PROPERTY, ResultSetColumn.GetValue(ProcessColumn(ColumnNames.PROPERTY_ID, rs, QueryNames.FUNCTION_DETAILS)), documenter.QueriesProxy, DocumenterHtml.HasErrors, XproUpper, XproLower, 3)))

			table.Add(el)

			x.Add(table)

			Return x
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Declared As Object but returns either a List(Of XElement) or Nothing. The list holds a
	''' heading and a property/value table and is built only when FUNC_DETAIL is non-empty.
	''' </summary>
	Private Function ReturnFunctionDetails(rs As KeyValuePair(Of Integer, ResultSet)) As Object
		Dim value As String = ResultSetColumn.GetValue(ProcessColumn(ColumnNames.FUNC_DETAIL, rs, QueryNames.FUNCTION_DETAILS))

		If Not String.IsNullOrEmpty(value) Then
			Dim x As New List(Of XElement)

			x.Add(New XElement(XhtmlElement.Bold, DetailsHead))

			Dim table As New XElement(XhtmlElement.Table, New XAttribute(XhtmlAttribute.clss, QueryNames.FUNCTION_DETAILS))

			Dim el As New XElement(XhtmlNamespace.tr)

			el.Add(New XElement(XhtmlNamespace.th, PropertyHeader))
			el.Add(New XElement(XhtmlNamespace.th, ValueHeader))

			table.Add(el)

			el = New XElement(XhtmlNamespace.tr)

			el.Add(New XElement(XhtmlNamespace.td, ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.FUNC_DETAIL, rs, QueryNames.FUNCTION_DETAILS))))
			el.Add(New XElement(XhtmlNamespace.td, ResultSetColumn.GetValue(ProcessColumn(ColumnNames.FUNC_DETAIL, rs, QueryNames.FUNCTION_DETAILS))))

			table.Add(el)

			el = New XElement(XhtmlNamespace.tr)

			' The FUNC_FLAG row shows the column header as the property and renders its value
			' through ReturnTrueFalseImage instead of as text.
			el.Add(New XElement(XhtmlNamespace.td, ResultSetColumn.GetHeader(ProcessColumn(ColumnNames.FUNC_FLAG, rs, QueryNames.FUNCTION_DETAILS))))
			el.Add(New XElement(XhtmlNamespace.td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnNames.FUNC_FLAG, rs, QueryNames.FUNCTION_DETAILS)), 4)))

			table.Add(el)

			x.Add(table)

			Return x
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Returns Nothing when there is no query list for DocumentedTypes.Links. Otherwise it writes a
	''' filled page, a NoObjects page when no selected result set remains, or an error page if
	''' anything throws.
	''' </summary>
	Private Function Sql2005Up() As String
		Try

			Dim queries As QueryList = documenter.QueriesProxy.GetQueries(DocumentedTypes.Links)

			If queries Is Nothing Then
				Return Nothing
			End If

			Dim qList As List(Of String) = documenter.QueriesProxy.GetSelectedObjectIds(QueryKeyNames.USER_VIEW_FUNCTIONS)
			' key is Nothing because simple queries need only the database name. If this returns
			' Nothing, the join below throws and the catch block writes the error page.
			Dim result As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(QueryNames.USER_VIEW_FUNCTIONS, queries, QueryType.SimpleQuery, documenter.DbName, Nothing)

			' The inner join keeps only result sets whose ID is in the selection. For example, if
			' results carry IDs 5 and 9 and only 9 is selected, one result set remains, and an ID
			' listed twice in qList yields that result set twice. The query stays deferred, so it
			' runs again at Count and when rows are added.
			result = (From r In result
					  Join q In qList On r.Value.ID Equals q
					  Select r).AsEnumerable()

			If result.Count > 0 Then
				Dim xml As New XElement(XhtmlElement.Html)

				Dim xHead As New XElement(XhtmlElement.Head)

				xHead.Add(New XElement(XhtmlElement.Meta, New XAttribute(XhtmlAttribute.HttpEquiv, HtmlHeader.MetaHttpEquiv), New XAttribute(XhtmlAttribute.Content, HtmlHeader.MetaContent)))
				xHead.Add(New XElement(XhtmlElement.Link, New XAttribute(XhtmlAttribute.Rel, HtmlHeader.LinkRel), New XAttribute(XhtmlAttribute.Type, HtmlHeader.LinkType), New XAttribute(XhtmlAttribute.Href, HtmlHeader.LinkHref)))
				xHead.Add(New XElement(XhtmlElement.Title, PageTitle))

				xml.Add(xHead)

				Dim xBody As New XElement(XhtmlElement.Body)

				xBody.Add(New XElement(XhtmlElement.Heading, HdrFunctions5))

				Dim xTable As New XElement(XhtmlElement.Table, New XAttribute(XhtmlAttribute.clss, QueryNames.USER_VIEW_FUNCTIONS))

				Dim xTr As New XElement(XhtmlNamespace.tr)

				' The first header cell is left empty; the other five captions come from the
				' query's declared columns.
				xTr.Add(New XElement(XhtmlNamespace.th, String.Empty))
				xTr.Add(New XElement(XhtmlNamespace.th, ProcessColumn(QueryNames.USER_VIEW_FUNCTIONS, ColumnNames.VIEW_NAME, queries)))
				xTr.Add(New XElement(XhtmlNamespace.th, ProcessColumn(QueryNames.USER_VIEW_FUNCTIONS, ColumnNames.VIEW_SCHEMA, queries)))
				xTr.Add(New XElement(XhtmlNamespace.th, ProcessColumn(QueryNames.USER_VIEW_FUNCTIONS, ColumnNames.FUNCTION_NAME, queries)))
				xTr.Add(New XElement(XhtmlNamespace.th, ProcessColumn(QueryNames.USER_VIEW_FUNCTIONS, ColumnNames.FUNCTION_SCHEMA, queries)))
				xTr.Add(New XElement(XhtmlNamespace.th, ProcessColumn(QueryNames.USER_VIEW_FUNCTIONS, ColumnNames.FUNCTION_TYPE, queries)))

				xTable.Add(xTr)

				' Each ReturnFunctions call yields a list or Nothing. XElement.Add enumerates
				' nested sequences and skips Nothing, so non-matching result sets add nothing, and
				' matching ones place their heading and table inside xTable.
				xTable.Add((From r In result
							Select ReturnFunctions(r)))

				xBody.Add(xTable)

				xml.Add(xBody)

				' PathConcat receives the database name, the page, the output directory and the
				' chapter title, and its string becomes the result.
				Return DocumenterHelper.PathConcat(documenter.DbName, xml, documenter.StoreDirectory.FullName, ChapterTitles.USER_VIEW_FUNCTIONS, False)
			End If

			' With no selected result sets, the page keeps the same head and heading but shows
			' NoObjects in place of the table.
			Dim xmlEmpty As New XElement(XhtmlElement.Html)

			Dim xHeadEmpty As New XElement(XhtmlElement.Head)

			xHeadEmpty.Add(New XElement(XhtmlElement.Meta, New XAttribute(XhtmlAttribute.HttpEquiv, HtmlHeader.MetaHttpEquiv), New XAttribute(XhtmlAttribute.Content, HtmlHeader.MetaContent)))
			xHeadEmpty.Add(New XElement(XhtmlElement.Link, New XAttribute(XhtmlAttribute.Rel, HtmlHeader.LinkRel), New XAttribute(XhtmlAttribute.Type, HtmlHeader.LinkType), New XAttribute(XhtmlAttribute.Href, HtmlHeader.LinkHref)))
			xHeadEmpty.Add(New XElement(XhtmlElement.Title, PageTitle))

			xmlEmpty.Add(xHeadEmpty)

			Dim xBodyEmpty As New XElement(XhtmlElement.Body)

			xBodyEmpty.Add(New XElement(XhtmlElement.Heading, HdrFunctions5))
			xBodyEmpty.Add(NoObjects)

			xmlEmpty.Add(xBodyEmpty)

			Return DocumenterHelper.PathConcat(documenter.DbName, xmlEmpty, documenter.StoreDirectory.FullName, ChapterTitles.USER_VIEW_FUNCTIONS, False)

		Catch ex As Exception
			' Any failure is logged as a SqlDocException and replaced by an error page for the
			' same chapter, so the caller still receives PathConcat's string.
			DocumenterHtml.HasErrors = True

			ErrorLogger.Log(New SqlDocException(ErrorTitle, LogMessage, ex))

			Return DocumenterHelper.PathConcat(documenter.DbName, DocumenterHelper.ReturnErrorPage(PageTitle), documenter.StoreDirectory.FullName, ChapterTitles.USER_VIEW_FUNCTIONS, False)
		End Try
	End Function

#End Region

End Class
