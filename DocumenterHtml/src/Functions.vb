' Turns query results for the selected database objects into an HTML index page plus one detail
' page per matching row, built as LINQ to XML trees. General picks a builder by server version.
' The builder loads the database query list, keeps the rows whose key value is among the selected
' ids, and builds the index table. While that table is built, it calls the per-row page builder,
' which assembles a detail page from further queries filtered by the row's key and returns the
' link placed in the index. ProcessQuery, ProcessColumn and ProcessSpecificColumn wrap every
' lookup: they log failures, set the shared DocumenterHtml.HasErrors flag and return Nothing
' instead of throwing.
Imports DocumenterTypes
Imports SqlDocQueries
Imports SqlDocQueries.Query

''' <summary>
''' Builds the role documentation pages for one database. FunctionsDocumenter supplies the database name, server
''' version, query proxy and output directory. Failures are logged and set the shared
''' DocumenterHtml.HasErrors.
''' </summary>
Public Class Functions

#Region "Member Variables"

	''' <summary>
	''' Assigned once by the constructor. The builders read DbName, ServerVersion,
	''' FormattedServerVersion, QueriesProxy and StoreDirectory from it and pass it whole to
	''' DocumenterHelper.BuildATree. The lookup helpers read it only to fill their error messages,
	''' so it must be set before any method runs.
	''' </summary>
	Private FunctionsDocumenter As DocumenterHtml= Nothing

#End Region
	
#Region "Constructors"

	''' <summary>
	''' ByRef has no effect beyond the reference being stored; assigning the field never changes the
	''' caller's variable, and later changes to the documenter's properties are seen here because
	''' both refer to the same object.
	''' </summary>
	Public Sub New(ByRef doc As DocumenterHtml)
	
		FunctionsDocumenter = doc
	
	End Sub
	
#End Region

#Region "Methods"

	''' <summary>
	''' Returns the named column of one result row, or Nothing. Nearly every cell on the pages goes
	''' through this method. A missing column therefore never stops a page; it produces an empty
	''' cell and a log entry instead.
	''' </summary>
	Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
	Dim queryname As String = String.Empty
	Try

		' This is read before the Nothing guard so both error messages can name the query. If the
		' read itself throws, the Catch message carries String.Empty for the query name.
		queryname = rs.Value.QueryName

		Dim col As Object = Nothing
		
		' col stays Nothing when Value is Nothing or when GetColumnByName finds no column with
		' that name, and the check below handles both cases alike.
		If Not (rs.Value Is Nothing) Then
			
			col = rs.Value.GetColumnByName(column)
			
		End If
		
		' A missing column is logged rather than thrown. This happens on each call, so a column
		' absent from the results is logged once per row for every place that reads it. A ten-row
		' table reading it twice gives twenty entries.
		If (col Is Nothing)
			
			' HasErrors is set on the type, not on FunctionsDocumenter, so it records failures for the whole run.
			' Nothing in this class resets it.
			DocumenterHtml.HasErrors = True
			
			Dim error_message As String = ErrorLibrary.ErrorStrings.Retrieve(-421644357)
			Dim error_format As String = ErrorLibrary.ErrorStrings.Retrieve(-421639974)
			' The retrieved format receives its arguments in this order: column name, query name,
			' database name and server version.
			Dim message As String = String.Format(error_format, column, queryname, FunctionsDocumenter.DbName, FunctionsDocumenter.ServerVersion)
			' No exception occurred on this path, so the logged DocumenterException carries
			' Nothing as its inner exception.
			Dim exep As Exception = Nothing
			
			ErrorLibrary.ErrorLogger.Log(new DocumenterException(error_message, message, exep))
			
		End If
		
		' DirectCast of Nothing yields Nothing, so a failed lookup reaches callers as a Nothing
		' column. ResultSetColumn.GetValue and GetHeader receive that Nothing in turn.
		Return DirectCast (col, ResultSetColumn)
	
	Catch ex As Exception
	
		' Any exception thrown inside the Try is turned into a log entry and a Nothing result, so
		' callers building pages keep going with an empty value.
		DocumenterHtml.HasErrors = True
		
		Dim error_message As String = ErrorLibrary.ErrorStrings.Retrieve(-421644357)
		' This message uses a different format from the missing-column case above but the same
		' four arguments. The log therefore shows whether the column was absent or the lookup
		' threw.
		Dim error_format As String = ErrorLibrary.ErrorStrings.Retrieve(-421640058)
		Dim message As String = String.Format(error_format, column, queryname, FunctionsDocumenter.DbName, FunctionsDocumenter.ServerVersion)
		
		ErrorLibrary.ErrorLogger.Log (new DocumenterException(error_message, message, ex))
	
		Return Nothing
	
	End Try
	
	End Function


	''' <summary>
	''' Fetches one query's rows for one database as a dictionary of row number to ResultSet. It
	''' returns Nothing when the rows cannot be found; that failure is logged here, so callers do
	''' not log it again.
	''' </summary>
	Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, queryKind As QueryType, ByRef DbName As String, ByRef key As String) As Dictionary(Of Integer, ResultSet)
	Try
	Dim fintemp As Dictionary (Of Integer, ResultSet) = Nothing
		
		' A simple query stores one row dictionary per database name, so key is not used here and
		' callers pass Nothing for it.
		If (queryKind = QueryType.SimpleQuery)
		
			' The chain is: query by name, then its typed view through QueryAs, then the results
			' for DbName. A name that is not in a dictionary makes Item throw, which lands in the
			' Catch below.
			fintemp = queries.QueryDictionary.Item (query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results.Item (DbName)
	
		End If
		
		' A complex query holds, per database, a second dictionary keyed by a string. Key picks
		' the row dictionary from it. The detail pages pass a key built from two column values of
		' the current row.
		If (queryKind = QueryType.ComplexQuery)
		
			Dim outerdictionary As Dictionary (Of String, Dictionary (Of Integer, ResultSet)) = queries.QueryDictionary.Item (query).QueryAs (Of SqlDocQueries.Query.Queries.ComplexResultQuery)().Results.Item (DbName)
			
			fintemp = outerdictionary.Item (key)
	
		End If

		' This also covers a queryKind that matches neither branch, because fintemp then keeps its
		' initial Nothing.
		If (fintemp Is Nothing) 
		
			DocumenterHtml.HasErrors = True
		
			Dim error_message As String = ErrorLibrary.ErrorStrings.Retrieve(-421644466)
			' This message takes no format arguments, so the log entry does not name the query
			' that came back empty.
			Dim message As String = ErrorLibrary.ErrorStrings.Retrieve (-421640139)
			Dim exep As Exception = Nothing
		
			ErrorLibrary.ErrorLogger.Log (new DocumenterException(error_message, message, exep))
			
		End If

		Return fintemp
	
	Catch ex As Exception
		
		DocumenterHtml.HasErrors = True

		Dim error_message As String = ErrorLibrary.ErrorStrings.Retrieve(-421644466)
		Dim error_format As String = ErrorLibrary.ErrorStrings.Retrieve (-421637930)

		' Only the query name and server version go into this message. The database name and the
		' complex-query key are not recorded.
		Dim message As String = String.Format (error_format, query, FunctionsDocumenter.ServerVersion)
		
		ErrorLibrary.ErrorLogger.Log (new DocumenterException(error_message, message, ex))
	
		Return Nothing
	
	End Try
	
	End Function
	
	''' <summary>
	''' Returns the display header of a column as defined in the query's own ResultSet description,
	''' not from any returned row. The builders use it for table headings, so headings appear even
	''' when a query returns no rows.
	''' </summary>
	Private Function ProcessSpecificColumn (ByRef tempquery As String, ByRef tempcolumn As String, ByRef queries As QueryList) As String
	Try
	' If GetColumnByName finds nothing, reading Header on its result throws, and the Catch logs
	' that case as well.
	Dim col As String = queries.QueryDictionary.Item (tempquery).QueryDetails.ResultSet.GetColumnByName (tempcolumn).Header
	
		Return col
	
	Catch ex As Exception
	
		DocumenterHtml.HasErrors = True
		
		Dim error_message As String = ErrorLibrary.ErrorStrings.Retrieve(-421644446)
		Dim error_format As String = ErrorLibrary.ErrorStrings.Retrieve (-421637984)
		Dim message As String = String.Format (error_format, tempquery, tempcolumn, FunctionsDocumenter.DbName, FunctionsDocumenter.ServerVersion)
		
		ErrorLibrary.ErrorLogger.Log (new DocumenterException(error_message, message, ex))
	
		' A Nothing header becomes an empty th element, because LINQ to XML ignores Nothing
		' content.
		Return Nothing
	
	End Try
		
	End Function
	
	''' <summary>
	''' Dispatches on FormattedServerVersion, and only Ver2000 and Ver2005 write pages; 2008 and
	''' later take the Ver2005 page. Any other value returns Nothing and writes no file.
	''' </summary>
	Public Function General () As String
	
		Select FunctionsDocumenter.FormattedServerVersion
		
			Case SqlTools.SqlServerVersion.Ver2000
			
				Return Build2000DatabaseList()
			
			' Is >= compares the enum values, so any version value above Ver2005 also takes this
			' branch.
			Case Is >= SqlTools.SqlServerVersion.Ver2005
			
				Return Build2005DatabaseList()
			
		End Select
		
		' This return neither logs nor sets HasErrors, so an unmatched version leaves no trace in
		' the error log.
		Return Nothing
		
	End Function
	
	''' <summary>
	''' Builds the table of rows from resultsets that share the current row's key and whose flag
	''' column is True. GetRoleDetailModule takes the rows with the same key where that flag is
	''' False. Example: for rows with keys A, A, B, A and flags True, False, True, False, and a
	''' current key of A, this table gets row 1 and the detail table gets rows 2 and 4.
	''' </summary>
	Private Function GetRoleTypeModule (ByVal queries As QueryList, ByVal resultsets As Dictionary(Of Integer, ResultSet), ByVal tempresultset As KeyValuePair(Of Integer, ResultSet)) As XElement
		' This query is deferred and serves only the Count below. The loop further down checks the
		' same condition again instead of enumerating typerole. VB And evaluates both sides, so
		' the flag column is read even for rows whose key does not match.
		Dim typerole = From temptyperole In resultsets
					Where ResultSetColumn.Equals(ProcessColumn(BuildDocumentation(-421634344), tempresultset), ProcessColumn(BuildDocumentation(-421634344), temptyperole)) And CBool(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421645230), temptyperole)))

		' Count runs the whole filter once. With no matching rows, the placeholder element below
		' is returned in place of a table.
		If (typerole.Count > 0)
		
		Dim TypeRoleTypeTree As New XElement ("table")

		Dim level2headersubnode As New XElement ("tr")
		
		'build level 2 headers
		Dim level2headerstype2 As New XElement ("th", "Type")

		' Every heading comes from the definition of the same query whose rows are passed in by
		' the detail-page builders. The heading order matches the order of the cells added in the
		' loop.
		Dim level2headersowner As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421644591), queries))

		Dim level2headersname As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421644551), queries))

		Dim level2headerstype As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421628423), queries))
		
		Dim level2headersdefault_schema_name As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421638832), queries))

		level2headersubnode.Add(level2headerstype2)
		level2headersubnode.Add(level2headersowner)
		level2headersubnode.Add(level2headersname)
		level2headersubnode.Add(level2headerstype)
		level2headersubnode.Add(level2headersdefault_schema_name)
		
		TypeRoleTypeTree.Add(level2headersubnode)
		
		For Each roletypeelementrow As KeyValuePair(Of Integer, ResultSet) In resultsets

			' This must stay identical to the predicate of typerole. Otherwise the Count test and
			' the rows written would disagree, for example producing a table with only a header
			' row.
			If ResultSetColumn.Equals(ProcessColumn(BuildDocumentation(-421634344), tempresultset), ProcessColumn(BuildDocumentation(-421634344), roletypeelementrow)) And CBool(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421645230), roletypeelementrow))) Then
				Dim typeroletypenode As New XElement ("tr")
	
					' Four column values of the row are combined into one displayed type. A
					' missing column reaches ConvertToNativeDataType as the value of a Nothing
					' column.
					Dim typecell As New XElement("td", CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644571), roletypeelementrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630894), roletypeelementrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630910), roletypeelementrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644651), roletypeelementrow))))

					' The second argument, 3, is the one used on detail pages; the index table
					' passes 2 to the same helper.
					Dim owner As New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644591), roletypeelementrow)), 3))

					Dim name As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644551), roletypeelementrow)))

					Dim roletype As New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421628423), roletypeelementrow)), 3))

					Dim defaultschemaname As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638832), roletypeelementrow)))

				typeroletypenode.Add(typecell)
				typeroletypenode.Add(owner)
				typeroletypenode.Add(name)
				typeroletypenode.Add(roletype)
				typeroletypenode.Add(defaultschemaname)
				
				TypeRoleTypeTree.Add (typeroletypenode)
			End If
		Next
		
		Return TypeRoleTypeTree
		
		Else
			' This element's name and text come from BuildDocumentation. GetRoleDetailModule uses
			' the same element name with different text, so the two empty cases can be told apart
			' on the page.
			Dim emptyelement As New XElement (BuildDocumentation(-421639572))
			emptyelement.Add (BuildDocumentation(-421644672))
				Return emptyelement
		End If
		
	End Function

	''' <summary>
	''' Returns a heading and a table listing every row of resultsets; no key filter is applied
	''' here. The caller adds the result as content, so both items appear in the page in list order.
	''' </summary>
	Private Function GetRoleModule (ByVal queries As QueryList, ByVal resultsets As Dictionary (Of Integer, ResultSet)) As List (Of XElement)

		' A Nothing resultsets throws at Count. That exception reaches the Try of the calling
		' detail-page builder, which then writes its error page instead.
		If (resultsets.Count > 0)

		Dim roleheading As New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421644640))

		Dim roletable As New XElement ("table")

		Dim roleheaderrow As New XElement ("tr")

		' The headings come from the definition of one query. The four cells in the loop read the
		' same four columns from each row, in the same order.
		Dim role1 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644722), BuildDocumentation(-421641925), queries))

		Dim role2 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644722), BuildDocumentation(-421641816), queries)) 
		
		Dim role8 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644722), BuildDocumentation(-421638794), queries))
		
		Dim role9 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644722), BuildDocumentation(-421639505), queries))

		roleheaderrow.Add (role1)
		roleheaderrow.Add (role2)
		roleheaderrow.Add (role8)
		roleheaderrow.Add (role9)

		roletable.Add (roleheaderrow)

		'loop through the results
		For Each rolerow As KeyValuePair(Of Integer, ResultSet) In resultsets

			' Cells are read by column name and not by position, so a row missing a column gives
			' an empty cell rather than shifting the later cells.
			Dim roleparticipant As New XElement ("tr")
			Dim roleparticipant1 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641925), rolerow)))
			Dim roleparticipant2 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641816), rolerow)))
			Dim roleparticipant3 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638794), rolerow)))
			Dim roleparticipant4 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421639505), rolerow)))

			roleparticipant.Add (roleparticipant1)
			roleparticipant.Add (roleparticipant2)
			roleparticipant.Add (roleparticipant3)
			roleparticipant.Add (roleparticipant4)

			roletable.Add (roleparticipant)

		Next

		' The heading goes first so that it sits above the table when the list is added to the
		' page.
		Dim templist As New List(Of XElement)
		
		templist.Add (roleheading)
		templist.Add (roletable)

		Return templist

		End If

		' Two Nothing entries keep the list the same size as in the filled case. When it is added
		' to an XElement, LINQ to XML skips Nothing items, so no heading or table appears.
		Dim emptylist As New List(Of XElement)

		emptylist.Add (Nothing)
		emptylist.Add (Nothing)

		Return emptylist
		
	End Function

	''' <summary>
	''' Builds the index page for 2000-format servers and returns the result of
	''' DocumenterHelper.PathConcat. Each listed row's detail page is built along the way through
	''' BuildErrorPage.
	''' </summary>
	Private Function Build2000DatabaseList () As String
	Dim keeper As String

	Dim fintemp As IEnumerable (Of KeyValuePair (Of Integer, ResultSet)) = Nothing

		Try
		
			' A Nothing query list returns Nothing at once. No page is passed to PathConcat, no
			' log entry is made and HasErrors is not set.
			Dim queries As QueryList = FunctionsDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Database)

			If queries Is Nothing Then
				Return Nothing
			End If
			
			' Each call returns the ids selected for one kind of object. The six lists together
			' decide which rows of the main query reach the index.
			Dim TypeKeyList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421626879))
			Dim RoleKeyList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421625937))
			Dim MemKeyList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421626040))
			Dim PermKeyList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421626082))
			Dim OwnedObjectInfoList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421626070))
			Dim AddKeysList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421658269))

			' Union drops duplicate ids, so an id selected under two kinds is kept once. Example:
			' TypeKeyList {5, 7} and RoleKeyList {7, 9} give {5, 7, 9}. Because of this, a row
			' with key 7 joins once and is not listed twice.
			Dim mainlist As IEnumerable (Of String) = TypeKeyList.Union (RoleKeyList).Union (MemKeyList).Union (MemKeyList).Union (PermKeyList).Union (OwnedObjectInfoList).Union (AddKeysList)

			' If this returns Nothing, the join below throws on a Nothing source, and the Catch
			' then writes the error page in place of the index.
			fintemp = ProcessQuery(BuildDocumentation(-421650889), queries, QueryType.SimpleQuery, FunctionsDocumenter.DbName, Nothing)
			
			' The join keeps the order of the result rows and drops rows whose key value is not
			' selected. It is deferred, so it runs once for the Count and again when the table
			' rows are generated.
			fintemp = From roleselementrow In fintemp
							 Join rolekey In mainlist On
							 ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421634344), roleselementrow)) Equals rolekey
							 Select roleselementrow
			
			' If no selected row matches, a page with a fixed message replaces the table, so the
			' index file is still produced.
			If (fintemp.Count > 0)

		' The XElement constructor enumerates the row query at once. As a result, each row's
		' BuildErrorPage call writes its detail page here, before the index itself is passed to
		' PathConcat. A failing detail page still yields a link string, so one bad row does not
		' stop the index.
		Dim bodylist As New XElement (BuildDocumentation(-421642040),
			New XElement (BuildDocumentation(-421641987),
				New XElement (BuildDocumentation(-421641994), New XAttribute (BuildDocumentation(-421642005), BuildDocumentation(-421641261)), New XAttribute (BuildDocumentation(-421642086), BuildDocumentation(-421641223))),
				New XElement (BuildDocumentation(-421642104), New XAttribute (BuildDocumentation(-421642051), BuildDocumentation(-421641230)), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421641315)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421641340))),
				New XElement (BuildDocumentation(-421642147), BuildDocumentation(-421657694))),
			New XElement (BuildDocumentation(-421642159),
				New XElement (BuildDocumentation(-421642166), BuildDocumentation(-421644692)),
				New XElement ("table", New XAttribute (BuildDocumentation(-421642127), BuildDocumentation(-421650889)),
					New XElement ("tr",
						New XElement ("th", String.Empty),
						New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421653111), queries)),
						New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421630789), queries)),
						New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421638832), queries)),
						New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421644291), queries)),
						New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421644309), queries)),
						New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421644400), queries)),
						New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421641975), queries))),
					(From rolerow In fintemp
					 Select New XElement ("tr",
						New XElement ("td", New XElement (BuildDocumentation(-421642227), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421645246)), New XAttribute (BuildDocumentation(-421642183), BuildDocumentation(-421645288)))),
						New XElement ("td", New XComment (BuildDocumentation(-421645312)), New XElement (BuildDocumentation(-421642189), New XAttribute (BuildDocumentation(-421642057), BuildErrorPage (rolerow, queries)), ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421653111), rolerow)))),
						New XElement ("td", DocumenterHelper.LinkBySchema (ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421630837), rolerow)), ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421630789), rolerow)), FunctionsDocumenter.QueriesProxy, 1)),
						New XElement ("td", ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421638832), rolerow))),
						New XElement ("td", DocumenterHelper.ReturnTrueFalseImage (ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421644291), rolerow)), 2)),
						New XElement ("td", DocumenterHelper.ReturnTrueFalseImage (ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421644309), rolerow)), 2)),
						New XElement ("td", DocumenterHelper.ReturnTrueFalseImage (If(ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421644400), rolerow)) = BuildDocumentation(-421644416), BuildDocumentation(-421628679), BuildDocumentation(-421657351)), 2)),
						New XElement ("td", ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421641975), rolerow))))))))

			' The first argument gives the database name, the third the output directory, and the
			' fourth the page name. Whatever PathConcat returns becomes the return value of
			' General.
			keeper = DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, bodylist, FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421644780), False)

		Else
			' The head section is the same as on the filled page, so both variants share one
			' layout. Only the body content differs.
			Dim emptyelement As New XElement (BuildDocumentation(-421642040),
				New XElement (BuildDocumentation(-421641987),
					New XElement (BuildDocumentation(-421641994), New XAttribute (BuildDocumentation(-421642005), BuildDocumentation(-421641261)), New XAttribute (BuildDocumentation(-421642086), BuildDocumentation(-421641223))),
					New XElement (BuildDocumentation(-421642104), New XAttribute (BuildDocumentation(-421642051), BuildDocumentation(-421641230)), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421641315)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421641340))),
					New XElement (BuildDocumentation(-421642147), BuildDocumentation(-421657694))),
				New XElement (BuildDocumentation(-421642159),
					New XElement (BuildDocumentation(-421642166), BuildDocumentation(-421644692)),
					BuildDocumentation(-421644741)))
				keeper = DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, emptyelement, FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421644780), False)
		End If
			
		Catch ex As Exception
		
		' This catches failures from any step above, including the detail pages built during the
		' table construction, except those the detail-page builder handles itself.
		DocumenterHtml.HasErrors = True
		
		ErrorLibrary.ErrorLogger.Log (New ErrorLibrary.SqlDocException (ErrorLibrary.ErrorStrings.Retrieve(-421643798), ErrorLibrary.ErrorStrings.Retrieve(-421643892), ex))
			
			' The error page is written under the same name as the normal index page, so links to
			' it still resolve. An exception thrown by this call is not caught and leaves General.
			keeper = DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, DocumenterHelper.ReturnErrorPage (BuildDocumentation(-421657694)), FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421644780), False)
			
		End Try
		
		' Every path inside the Try assigns keeper or returns early, so keeper is always set at
		' this point.
		Return keeper
	End Function
	
	''' <summary>
	''' Builds and writes one detail page for a row of the index and returns the link text the index
	''' uses for that row. Its own Catch means the index always receives a string, even when
	''' building the page fails.
	''' </summary>
	Private Function BuildErrorPage (ByVal tempresults As KeyValuePair (Of Integer, ResultSet), ByRef tempqueries As QueryList) As String
		Dim keepr As String
		
			Try

				' The row's key value is used both to filter the permission rows and as the root
				' passed to both dependency trees below.
				Dim rolekeyvalue As String = ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults))
				
				' Three simple queries are loaded for each detail page, not once per index. A
				' query that cannot be found is logged once per row.
				Dim level1nodesservererrors1q As Dictionary(Of Integer, ResultSet) = ProcessQuery(BuildDocumentation(-421644495), tempqueries, QueryType.SimpleQuery, FunctionsDocumenter.DbName, Nothing)
				
				Dim defaultnodesservererrors1 As Dictionary (Of Integer, ResultSet) = ProcessQuery (BuildDocumentation(-421644722), tempqueries, QueryType.SimpleQuery, FunctionsDocumenter.DbName, Nothing)
				
				Dim defaultnodesservererrors2 As Dictionary (Of Integer, ResultSet) = ProcessQuery (BuildDocumentation(-421643944),
																  tempqueries, QueryType.SimpleQuery, FunctionsDocumenter.DbName, Nothing)

		' Keeps the permission rows whose key column equals this row's key, ordered by their first
		' selected column. Distinct compares the String arrays by reference, so it removes nothing
		' here; the loop below removes duplicates by content.
		Dim FULLLIST As IEnumerable (Of String()) = (From servererrors In defaultnodesservererrors2 
								Where ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421642021), servererrors)) = ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)) 
								Order By ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421638679), servererrors)) Ascending
							Select New String(2) {ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638679), servererrors)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641891), servererrors)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641906), servererrors))}).Distinct()

		Dim level5uniquereturnslist As New List (Of List (Of String))
		
		' Each array is copied into a list so that it can be compared with SequenceEqual against
		' the lists already kept. The first copy of each triple is kept, and the sorted order
		' stays as it was.
		For Each element1 As String() In FULLLIST
			Dim templist As New List (Of String)
				For Each element As String In element1
					templist.Add (element)
				Next
				
			Dim flag1 As Boolean = False
			
			' This is a linear search of the kept lists. Example: triples (a, x, y), (a, x, y),
			' (b, x, y) leave two lists: (a, x, y) and (b, x, y).
			For Each item As List(Of String) In level5uniquereturnslist
				If (item.SequenceEqual (templist))
					flag1 = True
					Exit For
				End If
			Next
					
			If (flag1 = False)
				level5uniquereturnslist.Add (templist)
			End If
			
		Next

		' These six strings go unchanged to DocumenterHelper.ReturnObjectLevelPermissions together
		' with the deduplicated triples.
		Dim samplekeer As New List(Of String) From {BuildDocumentation(-421641625), BuildDocumentation(-421641701), BuildDocumentation(-421643905), BuildDocumentation(-421641719), BuildDocumentation(-421641672), BuildDocumentation(-421641689)}

		' String.Concat over a one-element array returns that element, so the key is simply the
		' first value, a separator and the second value joined by &. It must match the inner keys
		' of the complex query results.
		Dim dependencykey As String = String.Concat(New String() {ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults)) & BuildDocumentation(-421635106) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630789), tempresults))})

		Dim invokingdependency1 As Dictionary (Of Integer, ResultSet) = Nothing

		Dim invokingdependency2 As Dictionary (Of Integer, ResultSet) = Nothing
		
		' With the switch off, both trees receive Nothing, and DocumenterHelper.BuildATree decides
		' what to show for them.
		If TestSwiches.ExecutorSwitches.DocumentDependencies Then

			invokingdependency1 = ProcessQuery (BuildDocumentation(-421643923), tempqueries, QueryType.ComplexQuery, FunctionsDocumenter.DbName, dependencykey)

			invokingdependency2 = ProcessQuery (BuildDocumentation(-421644018), tempqueries, QueryType.ComplexQuery, FunctionsDocumenter.DbName, dependencykey)

		End If

		' Sections are added to the page in the order of the constructor's arguments: the property
		' table, extended property, permissions, detail and type tables, two dependency trees, the
		' GetRoleModule list and the SQL text.
		Dim tempstored As New XElement (BuildDocumentation(-421642040),
			New XElement (BuildDocumentation(-421641987),
				New XElement (BuildDocumentation(-421641994), New XAttribute (BuildDocumentation(-421642005), BuildDocumentation(-421641261)), New XAttribute (BuildDocumentation(-421642086), BuildDocumentation(-421641223))),
				New XElement (BuildDocumentation(-421642104), New XAttribute (BuildDocumentation(-421642051), BuildDocumentation(-421641230)), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421640931)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421641340))),
				New XElement (BuildDocumentation(-421642104), New XAttribute (BuildDocumentation(-421642051), BuildDocumentation(-421641230)), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421640959))),
				New XElement (BuildDocumentation(-421641591), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421640994)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421640962)), String.Empty),
				New XElement (BuildDocumentation(-421641591), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421640988)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421640962)), String.Empty),
				New XElement (BuildDocumentation(-421641591), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421641027)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421640962)), String.Empty),
				New XElement (BuildDocumentation(-421641591), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421640962)), BuildDocumentation(-421641132)),
				New XElement (BuildDocumentation(-421642147), BuildDocumentation(-421644000))),
			New XElement (BuildDocumentation(-421642159),
				New XElement (BuildDocumentation(-421642166),
					New XElement (BuildDocumentation(-421642227), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421644079)), New XAttribute (BuildDocumentation(-421642183), BuildDocumentation(-421645288))),
					BuildDocumentation(-421644056),
					ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults))),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640334)),
				New XElement ("table", New XAttribute (BuildDocumentation(-421642127), BuildDocumentation(-421650889)),
					New XElement ("tr", New XElement ("th", BuildDocumentation(-421640419)), New XElement ("th", BuildDocumentation(-421638418))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421653111), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421634344), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421630789), tempresults))), New XElement ("td", DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630837), tempresults)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630789), tempresults)), FunctionsDocumenter.QueriesProxy, 2))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421641867), tempresults))), New XElement ("td", DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641891), tempresults)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641906), tempresults)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641867), tempresults)), FunctionsDocumenter.QueriesProxy, 2))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421639622), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421639622), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421633483), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421633483), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421633288), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421633288), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421633306), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421633306), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644291), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644291), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421627876), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421627876), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421639643), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421639643), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644400), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644400), tempresults)) = BuildDocumentation(-421644416), BuildDocumentation(-421628679), BuildDocumentation(-421657351)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421633239), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421633239), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421632402), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421632402), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644134), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644134), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644309), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644309), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644100), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644100), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644113), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644113), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644202), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644202), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644167), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644167), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421640407), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421640407), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421641975), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641975), tempresults))))),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640485)),
				DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638739), tempresults)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638832), tempresults))),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640565)),
				DocumenterHelper.ReturnObjectLevelPermissions(level5uniquereturnslist, tempresults, defaultnodesservererrors2, samplekeer, FunctionsDocumenter.QueriesProxy, DocumenterHtml.HasErrors, BuildDocumentation(-421644186), FunctionsDocumenter.DbName, FunctionsDocumenter.ServerVersion, BuildDocumentation(-421634344)),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421644285)),
				GetRoleDetailModule (tempqueries, level1nodesservererrors1q, tempresults),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421644238)),
				GetRoleTypeModule (tempqueries, level1nodesservererrors1q, tempresults),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640624), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults)), BuildDocumentation(-421640591)),
				DocumenterHelper.BuildATree(invokingdependency1, rolekeyvalue, tempqueries, FunctionsDocumenter, BuildDocumentation(-421640599)),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640677), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults)), BuildDocumentation(-421640702)),
				DocumenterHelper.BuildATree(invokingdependency2, rolekeyvalue, tempqueries, FunctionsDocumenter, BuildDocumentation(-421640654)),
				GetRoleModule (tempqueries, defaultnodesservererrors1),
				DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421639716), tempresults))),
				New XElement (BuildDocumentation(-421641545), New XAttribute (BuildDocumentation(-421641554), BuildDocumentation(-421639736)), BuildDocumentation(-421639682)),
				New XElement (BuildDocumentation(-421642189), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421639697)), BuildDocumentation(-421644692))))

		' The file name is a prefix, the row's key value and a suffix. Calling ToString on a
		' Nothing value throws here, and the Catch handles that.
		DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, tempstored, FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421643307) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)).ToString() & BuildDocumentation(-421639756), False)

		' The returned link uses the same key and suffix as the file name but its own prefix, so
		' the two strings can be changed separately.
		keepr = BuildDocumentation(-421639768) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)).ToString() & BuildDocumentation(-421639756)
					
		Catch ex As Exception
		
		' Failure is logged with its own message pair, which tells a failed detail page apart from
		' a failed index in the log.
		DocumenterHtml.HasErrors = True
		
		ErrorLibrary.ErrorLogger.Log (New ErrorLibrary.SqlDocException (ErrorLibrary.ErrorStrings.Retrieve(-421643798), ErrorLibrary.ErrorStrings.Retrieve(-421643275), ex))
			
		' The fallback also reads the key to name the file, so it can fail for the same reason as
		' the main path. Hence the second Try.
		Try
		
			DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, DocumenterHelper.ReturnErrorPage (BuildDocumentation(-421657694)), FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421643307) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)).ToString() & BuildDocumentation(-421639756), False)
			
			keepr = BuildDocumentation(-421639768) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)).ToString() & BuildDocumentation(-421639756)
			
		Catch innerex As Exception
			' When even the error page cannot be named, the index links to the string from
			' ReturnMainErrorPage and writes no detail file for this row.
			keepr = DocumenterHelper.ReturnMainErrorPage(2)
		End Try
		End Try

		Return keepr

	End Function

	''' <summary>
	''' Builds the table of rows that share the current row's key and whose flag column is False.
	''' This is the opposite of GetRoleTypeModule, and both receive the same row set from the
	''' detail-page builder.
	''' </summary>
	Private Function GetRoleDetailModule (ByVal queries As QueryList, ByRef resultsets As Dictionary (Of Integer, ResultSet), ByRef tempkeys As KeyValuePair (Of Integer, ResultSet)) As XElement

		Dim keyrow As KeyValuePair (Of Integer, ResultSet) = tempkeys

		' This query is deferred. It is counted once, and the loop below repeats its condition
		' instead of enumerating it.
		Dim detailrows = From detailrow In resultsets
					Where ResultSetColumn.Equals(ProcessColumn(BuildDocumentation(-421634344), keyrow), ProcessColumn(BuildDocumentation(-421634344), detailrow)) And Not CBool(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421645230), detailrow)))

		If (detailrows.Count > 0)

		Dim detailtable As New XElement ("table")

		Dim detailheaderrow As New XElement ("tr")

		' The headings come from the definition of the same query as the rows. The six cells in
		' the loop follow this order.
		Dim detailheader1 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421641816), queries))
		Dim detailheader2 As New XElement ("th", "Type")
		Dim detailheader3 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421644591), queries))
		Dim detailheader4 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421644551), queries))
		Dim detailheader5 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421628423), queries))
		Dim detailheader6 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421638832), queries))

		detailheaderrow.Add (detailheader1)
		detailheaderrow.Add (detailheader2)
		detailheaderrow.Add (detailheader3)
		detailheaderrow.Add (detailheader4)
		detailheaderrow.Add (detailheader5)
		detailheaderrow.Add (detailheader6)

		detailtable.Add (detailheaderrow)

		For Each detailrow As KeyValuePair(Of Integer, ResultSet) In resultsets

			' This must match the detailrows predicate so that the Count test and the rows written
			' agree.
			If ResultSetColumn.Equals(ProcessColumn(BuildDocumentation(-421634344), keyrow), ProcessColumn(BuildDocumentation(-421634344), detailrow)) And Not CBool(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421645230), detailrow))) Then

				Dim detailnode As New XElement ("tr")

				Dim detailcell1 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641816), detailrow)))
				' As in GetRoleTypeModule, the type cell is made from four columns, which is why
				' its heading is a literal.
				Dim detailcell2 As New XElement ("td", CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644571), detailrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630894), detailrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630910), detailrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644651), detailrow))))
				Dim detailcell3 As New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644591), detailrow)), 3))
				Dim detailcell4 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644551), detailrow)))
				Dim detailcell5 As New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421628423), detailrow)), 3))
				Dim detailcell6 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638832), detailrow)))

				detailnode.Add (detailcell1)
				detailnode.Add (detailcell2)
				detailnode.Add (detailcell3)
				detailnode.Add (detailcell4)
				detailnode.Add (detailcell5)
				detailnode.Add (detailcell6)

				detailtable.Add (detailnode)

			End If

		Next

		Return detailtable

		End If

		' The text differs from GetRoleTypeModule's empty case, so a reader can tell which table
		' had no rows.
		Dim emptyelement As New XElement (BuildDocumentation(-421639572))
		emptyelement.Add (BuildDocumentation(-421643391))
		Return emptyelement

	End Function

	''' <summary>
	''' Builds the index page for servers from 2005 on. It works step for step like
	''' Build2000DatabaseList, except that each row's detail page comes from BuildErrorPage2005.
	''' </summary>
	Private Function Build2005DatabaseList () As String

	Dim fintemp As IEnumerable (Of KeyValuePair (Of Integer, ResultSet)) = Nothing
	
	Dim keeper As String
	 
		Try
	
			Dim queries As QueryList = FunctionsDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Database)

			' As in the 2000 builder, a missing query list ends the method silently with Nothing.
			If queries Is Nothing Then
				Return Nothing
			End If

			Dim TypeKeyList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421626879))
			Dim RoleKeyList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421625937))
			Dim MemKeyList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421626040))
			Dim PermKeyList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421626082))
			Dim OwnedObjectInfoList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation(-421626070))
			Dim AddKeysList As IEnumerable (Of String) = FunctionsDocumenter.QueriesProxy.GetSelectedObjectIds (BuildDocumentation (-421658269))

			' Union keeps one copy of an id selected under several kinds, so each joined row
			' appears once in the index.
			Dim mainlist As IEnumerable (Of String) = TypeKeyList.Union (RoleKeyList).Union (MemKeyList).Union (MemKeyList).Union (PermKeyList).Union (OwnedObjectInfoList).Union (AddKeysList)

			' A Nothing result here makes the join throw, and the Catch then writes the error page
			' as the index.
			fintemp = ProcessQuery(BuildDocumentation(-421650889), queries, QueryType.SimpleQuery, FunctionsDocumenter.DbName, Nothing)

			' The join is deferred and keeps the result row order. It runs once for Count and once
			' more while the table is built.
			fintemp = From roleselementrow In fintemp Join rolekey In mainlist On 
							 ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421634344), roleselementrow)) Equals rolekey
							 Select roleselementrow
						
			If (fintemp.Count > 0)

			' Building this element calls BuildErrorPage2005 for each listed row, so all detail
			' pages are produced before the index goes to PathConcat.
			Dim rootnodes As New XElement (BuildDocumentation(-421642040),
				New XElement (BuildDocumentation(-421641987),
					New XElement (BuildDocumentation(-421641994), New XAttribute (BuildDocumentation(-421642005), BuildDocumentation(-421641261)), New XAttribute (BuildDocumentation(-421642086), BuildDocumentation(-421641223))),
					New XElement (BuildDocumentation(-421642104), New XAttribute (BuildDocumentation(-421642051), BuildDocumentation(-421641230)), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421641315)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421641340))),
					New XElement (BuildDocumentation(-421642147), BuildDocumentation(-421657694))),
				New XElement (BuildDocumentation(-421642159),
					New XElement (BuildDocumentation(-421642166), BuildDocumentation(-421644692)),
					New XElement ("table", New XAttribute (BuildDocumentation(-421642127), BuildDocumentation(-421650889)),
						New XElement ("tr",
							New XElement ("th", String.Empty),
							New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421653111), queries)),
							New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421630789), queries)),
							New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421638832), queries)),
							New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421644291), queries)),
							New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421644309), queries)),
							New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421644400), queries)),
							New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421650889), BuildDocumentation(-421641975), queries))),
						(From rolerow In fintemp
						 Select New XElement ("tr",
							New XElement ("td", New XElement (BuildDocumentation(-421642227), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421645246)), New XAttribute (BuildDocumentation(-421642183), BuildDocumentation(-421645288)))),
							New XElement ("td", New XComment (BuildDocumentation(-421645312)), New XElement (BuildDocumentation(-421642189), New XAttribute (BuildDocumentation(-421642057), BuildErrorPage2005 (rolerow, queries)), ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421653111), rolerow)))),
							New XElement ("td", DocumenterHelper.LinkBySchema (ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421630837), rolerow)), ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421630789), rolerow)), FunctionsDocumenter.QueriesProxy, 1)),
							New XElement ("td", ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421638832), rolerow))),
							New XElement ("td", DocumenterHelper.ReturnTrueFalseImage (ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421644291), rolerow)), 2)),
							New XElement ("td", DocumenterHelper.ReturnTrueFalseImage (ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421644309), rolerow)), 2)),
							New XElement ("td", DocumenterHelper.ReturnTrueFalseImage (If(ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421644400), rolerow)) = BuildDocumentation(-421644416), BuildDocumentation(-421628679), BuildDocumentation(-421657351)), 2)),
							New XElement ("td", ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421641975), rolerow))))))))
					
			' Whatever PathConcat returns is passed up through General to its caller.
			keeper = DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, rootnodes, FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421644780), False)
		Else
			' The same placeholder page as in the 2000 builder, used when no selected row matches.
			Dim emptyelement As New XElement (BuildDocumentation(-421642040),
				New XElement (BuildDocumentation(-421641987),
					New XElement (BuildDocumentation(-421641994), New XAttribute (BuildDocumentation(-421642005), BuildDocumentation(-421641261)), New XAttribute (BuildDocumentation(-421642086), BuildDocumentation(-421641223))),
					New XElement (BuildDocumentation(-421642104), New XAttribute (BuildDocumentation(-421642051), BuildDocumentation(-421641230)), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421641315)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421641340))),
					New XElement (BuildDocumentation(-421642147), BuildDocumentation(-421657694))),
				New XElement (BuildDocumentation(-421642159),
					New XElement (BuildDocumentation(-421642166), BuildDocumentation(-421644692)),
					BuildDocumentation(-421644741)))
			keeper = DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, emptyelement, FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421644780), False)
		End If
	
		Catch ex As Exception
	
		' This catches failures of the index and of anything BuildErrorPage2005 did not handle
		' itself.
		DocumenterHtml.HasErrors = True
	
		ErrorLibrary.ErrorLogger.Log (New ErrorLibrary.SqlDocException (ErrorLibrary.ErrorStrings.Retrieve(-421643798), ErrorLibrary.ErrorStrings.Retrieve(-421643892), ex))
		
		' The error page takes the index's own name. An exception from this call is not caught
		' here.
		keeper = DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, DocumenterHelper.ReturnErrorPage (BuildDocumentation(-421657694)), FunctionsDocumenter.StoreDirectory.FullName,
		   BuildDocumentation(-421644780), False)
			
		End Try
		
		Return keeper
	End Function
	
	''' <summary>
	''' Same steps as BuildErrorPage, with two differences: it passes a different string to
	''' ReturnObjectLevelPermissions and uses GetRoleDetailModule2005, whose table has one more
	''' column. On failure it returns a fallback link so that the index can still be built.
	''' </summary>
	Private Function BuildErrorPage2005 (ByVal tempresults As KeyValuePair (Of Integer, ResultSet), ByRef tempqueries As QueryList) As String
	Dim keeerstr As String

	Try

	Dim rolekeyvalue As String = ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults))

	' This one row set feeds both the detail table and the type table. Those tables split it by
	' key and by the flag column.
	Dim fintemp As Dictionary (Of Integer, ResultSet) =
		ProcessQuery(BuildDocumentation(-421644495), tempqueries, 
		   QueryType.SimpleQuery, FunctionsDocumenter.DbName, Nothing)

	Dim defaultnodesservererrors1 As Dictionary (Of Integer, ResultSet) =
		ProcessQuery(BuildDocumentation(-421644722), tempqueries, 
		   QueryType.SimpleQuery, FunctionsDocumenter.DbName, Nothing)

	Dim defaultnodesservererrors2 As Dictionary (Of Integer, ResultSet) =
		ProcessQuery(BuildDocumentation(-421643944), tempqueries, 
		   QueryType.SimpleQuery, FunctionsDocumenter.DbName, Nothing)

	' Distinct compares the arrays by reference and keeps them all. The loop below removes
	' duplicate triples by content and keeps the sorted order.
	Dim level5uniquefilterslist As IEnumerable(Of String()) =
	(From servererrors In defaultnodesservererrors2 Where ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421642021), servererrors)) = ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)) Order By ResultSetColumn.GetValue(ProcessColumn (BuildDocumentation(-421638679), servererrors)) Ascending 
							Select New String(2) {ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638679), servererrors)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641891), servererrors)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641906), servererrors))}).Distinct()

	Dim level5uniquereturnslist As New List(Of List (Of String))

		For Each element5 As String() In level5uniquefilterslist
		
		Dim templist As New List(Of String)
		
		For Each element As String In element5
		
			templist.Add (element)
			
		Next
		
		Dim flag1 As Boolean = False
		
	' The first occurrence of each triple is kept. Example: (a, x, y) seen twice is kept once.
	For Each item As List (Of String) In level5uniquereturnslist
		If (item.SequenceEqual (templist))
			flag1 = True
			Exit For
		End If
	Next

	If (flag1 = False)
		level5uniquereturnslist.Add (templist)
	End If
	
	Next
		
		' Passed unchanged to ReturnObjectLevelPermissions with the deduplicated triples.
		Dim addlatercolumn2 As New List(Of String) From {BuildDocumentation(-421641625), BuildDocumentation(-421641701), BuildDocumentation(-421643905), BuildDocumentation(-421641719), BuildDocumentation(-421641672), BuildDocumentation(-421641689)}

		' The inner key of the complex query results, made of the first column value, a separator
		' and the second column value.
		Dim dependencykey As String = String.Concat(New String() {ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults)) & BuildDocumentation(-421635106) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630789), tempresults))})

		Dim invokingdependency1 As Dictionary (Of Integer, ResultSet) = Nothing

		Dim invokingdependency2 As Dictionary (Of Integer, ResultSet) = Nothing

		' With the switch off, BuildATree receives Nothing for both dependency trees.
		If TestSwiches.ExecutorSwitches.DocumentDependencies Then

			invokingdependency1 = ProcessQuery (BuildDocumentation(-421643923), tempqueries, QueryType.ComplexQuery, FunctionsDocumenter.DbName, dependencykey)

			invokingdependency2 = ProcessQuery (BuildDocumentation(-421644018), tempqueries, QueryType.ComplexQuery, FunctionsDocumenter.DbName, dependencykey)

		End If

		' The page layout matches the 2000 detail page. Sections appear in argument order, and
		' only the permissions string and the detail table differ.
		Dim element5pathrole As New XElement (BuildDocumentation(-421642040),
			New XElement (BuildDocumentation(-421641987),
				New XElement (BuildDocumentation(-421641994), New XAttribute (BuildDocumentation(-421642005), BuildDocumentation(-421641261)), New XAttribute (BuildDocumentation(-421642086), BuildDocumentation(-421641223))),
				New XElement (BuildDocumentation(-421642104), New XAttribute (BuildDocumentation(-421642051), BuildDocumentation(-421641230)), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421640931)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421641340))),
				New XElement (BuildDocumentation(-421642104), New XAttribute (BuildDocumentation(-421642051), BuildDocumentation(-421641230)), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421640959))),
				New XElement (BuildDocumentation(-421641591), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421640994)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421640962)), String.Empty),
				New XElement (BuildDocumentation(-421641591), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421640988)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421640962)), String.Empty),
				New XElement (BuildDocumentation(-421641591), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421641027)), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421640962)), String.Empty),
				New XElement (BuildDocumentation(-421641591), New XAttribute (BuildDocumentation(-421642072), BuildDocumentation(-421640962)), BuildDocumentation(-421641132)),
				New XElement (BuildDocumentation(-421642147), BuildDocumentation(-421644000))),
			New XElement (BuildDocumentation(-421642159),
				New XElement (BuildDocumentation(-421642166),
					New XElement (BuildDocumentation(-421642227), New XAttribute (BuildDocumentation(-421642233), BuildDocumentation(-421644079)), New XAttribute (BuildDocumentation(-421642183), BuildDocumentation(-421645288))),
					BuildDocumentation(-421644056),
					ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults))),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640334)),
				New XElement ("table", New XAttribute (BuildDocumentation(-421642127), BuildDocumentation(-421650889)),
					New XElement ("tr", New XElement ("th", BuildDocumentation(-421640419)), New XElement ("th", BuildDocumentation(-421638418))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421653111), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421634344), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421630789), tempresults))), New XElement ("td", DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630837), tempresults)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630789), tempresults)), FunctionsDocumenter.QueriesProxy, 2))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421641867), tempresults))), New XElement ("td", DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641891), tempresults)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641906), tempresults)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641867), tempresults)), FunctionsDocumenter.QueriesProxy, 2))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421639622), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421639622), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421633483), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421633483), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421633288), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421633288), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421633306), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421633306), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644291), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644291), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421627876), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421627876), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421639643), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421639643), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644400), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644400), tempresults)) = BuildDocumentation(-421644416), BuildDocumentation(-421628679), BuildDocumentation(-421657351)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421633239), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421633239), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421632402), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421632402), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644134), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644134), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644309), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644309), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644100), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644100), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644113), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644113), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644202), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644202), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421644167), tempresults))), New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644167), tempresults)), 3))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421640407), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421640407), tempresults)))),
					New XElement ("tr", New XElement ("td", ResultSetColumn.GetHeader(ProcessColumn(BuildDocumentation(-421641975), tempresults))), New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641975), tempresults))))),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640485)),
				DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638739), tempresults)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638832), tempresults))),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640565)),
				DocumenterHelper.ReturnObjectLevelPermissions(level5uniquereturnslist, tempresults, defaultnodesservererrors2, addlatercolumn2, FunctionsDocumenter.QueriesProxy, DocumenterHtml.HasErrors, BuildDocumentation(-421643425), FunctionsDocumenter.DbName, FunctionsDocumenter.ServerVersion, BuildDocumentation(-421634344)),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421644285)),
				GetRoleDetailModule2005 (tempqueries, fintemp, tempresults),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421644238)),
				GetRoleTypeModule (tempqueries, fintemp, tempresults),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640624), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults)), BuildDocumentation(-421640591)),
				DocumenterHelper.BuildATree(invokingdependency1, rolekeyvalue, tempqueries, FunctionsDocumenter, BuildDocumentation(-421640599)),
				New XElement (BuildDocumentation(-421641540), BuildDocumentation(-421640677), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421653111), tempresults)), BuildDocumentation(-421640702)),
				DocumenterHelper.BuildATree(invokingdependency2, rolekeyvalue, tempqueries, FunctionsDocumenter, BuildDocumentation(-421640654)),
				GetRoleModule (tempqueries, defaultnodesservererrors1),
				DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421639716), tempresults))),
				New XElement (BuildDocumentation(-421641545), New XAttribute (BuildDocumentation(-421641554), BuildDocumentation(-421639736)), BuildDocumentation(-421639682)),
				New XElement (BuildDocumentation(-421642189), New XAttribute (BuildDocumentation(-421642057), BuildDocumentation(-421639697)), BuildDocumentation(-421644692))))

		' The file name is prefix, key value and suffix. A Nothing key value throws on ToString
		' and is handled by the Catch.
		DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, element5pathrole, FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421643307) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)).ToString() & BuildDocumentation(-421639756), False)

		' The link shares the key and suffix with the file name and differs only in its prefix.
		keeerstr = BuildDocumentation(-421639768) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)).ToString() & BuildDocumentation(-421639756)
		
	Catch ex As Exception
	
	DocumenterHtml.HasErrors = True
	
	' Logged with the same message pair as the 2000 detail page.
	ErrorLibrary.ErrorLogger.Log (new ErrorLibrary.SqlDocException (ErrorLibrary.ErrorStrings.Retrieve(-421643798), ErrorLibrary.ErrorStrings.Retrieve(-421643275), ex))
	
		' The fallback reads the key again to name the file, so it is guarded separately.
		Try
			DocumenterHelper.PathConcat(FunctionsDocumenter.DbName, DocumenterHelper.ReturnErrorPage (BuildDocumentation(-421657694)), FunctionsDocumenter.StoreDirectory.FullName, BuildDocumentation(-421643307) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)).ToString() & BuildDocumentation(-421639756), False)
			
			keeerstr = BuildDocumentation(-421639768) & ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421634344), tempresults)).ToString() & BuildDocumentation(-421639756)
			
		Catch innerex As Exception
			' The last resort: the index gets the string from ReturnMainErrorPage(2) as this row's
			' link.
			keeerstr = DocumenterHelper.ReturnMainErrorPage(2)
		End Try
	End Try  

	Return keeerstr
	End Function

	''' <summary>
	''' Like GetRoleDetailModule, it lists rows with the current key whose flag column is False, but
	''' it adds a column between the name column and the next true/false column.
	''' </summary>
	Private Function GetRoleDetailModule2005 (ByVal queries As QueryList, ByRef resultsets As Dictionary (Of Integer, ResultSet), ByRef tempkeys As KeyValuePair (Of Integer, ResultSet)) As XElement

		Dim keyrow As KeyValuePair (Of Integer, ResultSet) = tempkeys

		' This query is deferred and used only for Count. The loop repeats the same condition.
		Dim detailrows = From detailrow In resultsets
					Where ResultSetColumn.Equals(ProcessColumn(BuildDocumentation(-421634344), keyrow), ProcessColumn(BuildDocumentation(-421634344), detailrow)) And Not CBool(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421645230), detailrow)))

		If (detailrows.Count > 0)

		Dim detailtable As New XElement ("table")

		Dim detailheaderrow As New XElement ("tr")

		Dim detailheader1 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421641816), queries))
		Dim detailheader2 As New XElement ("th", "Type")
		Dim detailheader3 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421644591), queries))
		Dim detailheader4 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421644551), queries))
		' This is the extra heading; its cell in the loop is shown through ReturnTrueFalseImage
		' with 3.
		Dim detailheader5 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421643397), queries))
		Dim detailheader6 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421628423), queries))
		Dim detailheader7 As New XElement ("th", ProcessSpecificColumn (BuildDocumentation(-421644495), BuildDocumentation(-421638832), queries))

		detailheaderrow.Add (detailheader1)
		detailheaderrow.Add (detailheader2)
		detailheaderrow.Add (detailheader3)
		detailheaderrow.Add (detailheader4)
		detailheaderrow.Add (detailheader5)
		detailheaderrow.Add (detailheader6)
		detailheaderrow.Add (detailheader7)

		detailtable.Add (detailheaderrow)

		For Each detailrow As KeyValuePair(Of Integer, ResultSet) In resultsets

			' This must stay identical to the detailrows predicate so that the Count test and the
			' written rows agree.
			If ResultSetColumn.Equals(ProcessColumn(BuildDocumentation(-421634344), keyrow), ProcessColumn(BuildDocumentation(-421634344), detailrow)) And Not CBool(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421645230), detailrow))) Then

				Dim detailnode As New XElement ("tr")

				Dim detailcell1 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421641816), detailrow)))
				Dim detailcell2 As New XElement ("td", CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644571), detailrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630894), detailrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421630910), detailrow)), ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644651), detailrow))))
				Dim detailcell3 As New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644591), detailrow)), 3))
				Dim detailcell4 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421644551), detailrow)))
				Dim detailcell5 As New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421643397), detailrow)), 3))
				Dim detailcell6 As New XElement ("td", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421628423), detailrow)), 3))
				Dim detailcell7 As New XElement ("td", ResultSetColumn.GetValue(ProcessColumn(BuildDocumentation(-421638832), detailrow)))

				detailnode.Add (detailcell1)
				detailnode.Add (detailcell2)
				detailnode.Add (detailcell3)
				detailnode.Add (detailcell4)
				detailnode.Add (detailcell5)
				detailnode.Add (detailcell6)
				detailnode.Add (detailcell7)

				detailtable.Add (detailnode)

			End If

		Next

		Return detailtable

		End If

		' This matches the empty case of GetRoleDetailModule, so both versions show the same text
		' when no rows match.
		Dim emptyelement As New XElement (BuildDocumentation(-421639572))
		emptyelement.Add (BuildDocumentation(-421643391))
		Return emptyelement

	End Function

#End Region

End Class
