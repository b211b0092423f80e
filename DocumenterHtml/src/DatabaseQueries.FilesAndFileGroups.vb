' Builds an XML tree describing one database's files and filegroups and hands it to
' DocumenterHelper.PathConcat under the store directory, returning what that call returns. Control
' runs from the query list for DbFiles, through several ProcessQuery calls that return
' integer-keyed result sets, and into ProcessColumn and ReturnsColumns, which pull single cells or
' column headers out of those results. All XML names are built once at the top and reused
' throughout the tree. A missing query list returns Nothing, while any exception replaces the page
' with an error page written under the same name.
Imports ErrorLibrary
Imports DocumenterTypes
Imports ObjectSelectorComponent
Imports SqlDocQueries

Partial Public Class DatabaseQueries
	''' <summary>
	''' Returns Nothing when no DbFiles queries exist; otherwise returns the PathConcat result for
	''' either the files page or the error page.
	''' </summary>
	Private Function GetDatabasesByFileSize() As String
		
		' The empty namespace makes every element and attribute name below unqualified. Each name
		' comes from EncodedStrings.Decode with a numeric key and is reused wherever it appears in
		' the tree, so changing a key here changes that name everywhere.
		Dim ns As XNamespace = XNamespace.Get("")
		Dim _databases As XName = ns.GetName(EncodedStrings.Decode(-421642040))
		Dim _database As XName = ns.GetName(EncodedStrings.Decode(-421641987))
		Dim _fileGroup As XName = ns.GetName(EncodedStrings.Decode(-421641994))
		Dim _name1 As XName = ns.GetName(EncodedStrings.Decode(-421642005))
		Dim _fileSize As XName = ns.GetName(EncodedStrings.Decode(-421642086))
		Dim _rows As XName = ns.GetName(EncodedStrings.Decode(-421642104))
		Dim _type As XName = ns.GetName(EncodedStrings.Decode(-421642051))
		Dim _path As XName = ns.GetName(EncodedStrings.Decode(-421642057))
		Dim _maxSize As XName = ns.GetName(EncodedStrings.Decode(-421642072))
		Dim _units As XName = ns.GetName(EncodedStrings.Decode(-421642147))
		Dim _fileSpace As XName = ns.GetName(EncodedStrings.Decode(-421642159))
		Dim _space As XName = ns.GetName(EncodedStrings.Decode(-421642166))
		Dim _empty As XName = ns.GetName(EncodedStrings.Decode(-421641540))
		Dim _table As XName = ns.GetName(EncodedStrings.Decode(-421642115))
		Dim _rowType As XName = ns.GetName(EncodedStrings.Decode(-421642127))
		Dim _tableRows As XName = ns.GetName(EncodedStrings.Decode(-421642136))
		Dim _trow As XName = ns.GetName(EncodedStrings.Decode(-421642141))
		Dim _theader As XName = ns.GetName(EncodedStrings.Decode(-421631861))
		Dim _entry As XName = ns.GetName(EncodedStrings.Decode(-421642214))
		
		' The tree is built inside this Try, so a failure in a query or a missing column becomes
		' an error page rather than escaping to the caller.
		Try
			' This QueryList is passed to every ProcessQuery and ReturnsColumns call below, so all
			' tables draw on the same DbFiles query set.
			Dim _firstNode As QueryList = Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.DbFiles)
			
			' With no query list, nothing is written and the caller receives Nothing instead of a
			' result from PathConcat.
			If _firstNode Is Nothing Then Return Nothing
			
			Dim nShorNo As String = EncodedStrings.Decode(-421631809)
			' The first query runs against Documenter.DbName. Enumerable.First throws
			' InvalidOperationException on an empty dictionary, and that exception lands in the
			' outer Catch and produces the error page.
			Dim _resultSet As Dictionary(Of Integer, ResultSet) = ProcessQuery(nShorNo, _firstNode, QueryType.SimpleQuery, Documenter.DbName)
			Dim pair As KeyValuePair(Of Integer, ResultSet) = _resultSet.First
			Dim fileColumn = ProcessColumn(EncodedStrings.Decode(-421632615), pair, True)
			
			' The same result entries drive six tables below. Each Select over them is enumerated
			' when its XElement is constructed, so each table gets its own pass over the entries.
			Dim _file As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(EncodedStrings.Decode(-421631835), _firstNode, QueryType.SimpleQuery, Documenter.DbName)
			Dim _filegroupQuery As Dictionary(Of Integer, ResultSet) = ProcessQuery(EncodedStrings.Decode(-421631927), _firstNode, QueryType.SimpleQuery, Documenter.DbName)
			Dim fileGroupType As String = String.Empty
			' This test keeps an empty result from reaching First, which would throw. With no
			' rows, fileGroupType stays empty; otherwise it holds one column value from the first
			' entry.
			If _filegroupQuery.Count = 0 Then
				fileGroupType = String.Empty
			Else
				fileGroupType = ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Decode(-421631893), _filegroupQuery.First, True))
			End If
			
			'Files Information
			Dim filesInfo As KeyValuePair(Of Integer, ResultSet) = Nothing
			' From here on, queries run against the name read from the first result set, not
			' against Documenter.DbName. The surrounding tree and PathConcat still use
			' Documenter.DbName.
			Dim dbName As String = ProcessColumn(EncodedStrings.Decode(-421641816), pair, True).Value.ToString
			' A failing files-info query, including an empty result hitting First, is only logged
			' here. filesInfo then keeps its default pair (Key 0, Value Nothing), and the later
			' ProcessColumn calls on it receive that default.
			Try
				' filesInfo feeds the six-row table near the end of the tree. Each row pairs a
				' column header with its value, and the last four values pass through
				' ConvertFileSizesKBToMB.
				filesInfo = ProcessQuery(EncodedStrings.Decode(-421631969), _firstNode, QueryType.SimpleQuery, dbName).First
			Catch fileEx As Exception
				ErrorLogger.Log(fileEx)
			End Try
			' Each entry of fileGroups adds one row holding a single empty entry element to the
			' first filegroup table. For example, three entries give three such rows after its
			' header row.
			Dim fileGroups As Dictionary(Of Integer, ResultSet) = ProcessQuery(EncodedStrings.Decode(-421631992), _firstNode, QueryType.SimpleQuery, dbName)
			' ToList materializes these entries once, so both filegroup tables that use them
			' enumerate a fixed list and do not rerun a query.
			Dim filegroupsList As List(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(EncodedStrings.Decode(-421631956), _firstNode, QueryType.SimpleQuery, dbName).ToList
			Dim fileGroupInfo As Dictionary(Of Integer, ResultSet) = ProcessQuery(EncodedStrings.Decode(-421631019), _firstNode, QueryType.SimpleQuery, dbName)

			' The root has two children. The first is built only from fixed decoded strings. The
			' second holds pairs of a caption element followed by a table, and each table opens
			' with a header made from fixed cells or ReturnsColumns names. In the six tables fed
			' by _file, each entry that passes its filter adds one nested table. The 1 > 0 filters
			' keep every entry, and s.Key > -1 keeps entries with non-negative keys. So entries
			' keyed 0, 1 and 2 yield three nested tables in each of the six.
			Dim _databaseElement As XElement = New XElement(_databases,
									New XElement(_database,
										New XElement(_fileGroup,
											New XAttribute(_name1, EncodedStrings.Decode(-421641261)),
											New XAttribute(_fileSize, EncodedStrings.Decode(-421641223))
										),
										New XElement(_rows,
											New XAttribute(_type, EncodedStrings.Decode(-421641230)),
											New XAttribute(_path, EncodedStrings.Decode(-421641315)),
											New XAttribute(_maxSize, EncodedStrings.Decode(-421641340))
										),
										New XElement(_units, EncodedStrings.Decode(-421630980))
									),
									New XElement(_fileSpace,
										New XElement(_space, EncodedStrings.Decode(-421631002), ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Decode(-421641816), pair, True))),
										New XElement(_empty, EncodedStrings.Decode(-421640334)),
										New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631835)),
											New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421640419)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											),
											_file.Where(Function(s) 1 > 0).Select(Function(s) _
												New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631042)),
												New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											)))),
										New XElement(_empty, EncodedStrings.Decode(-421631087)),
										New XElement(_table,
											New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											),
											_file.Where(Function(s) s.Key > -1).Select(Function(s) _
												New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631042)),
												New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											)))),
										New XElement(_empty, EncodedStrings.Decode(-421631059)),
										New XElement(_table,
											New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											),
											_file.Where(Function(s) s.Key > -1).Select(Function(s) _
												New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631042)),
												New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											)))),
										New XElement(_empty, EncodedStrings.Decode(-421631145)),
										New XElement(_table,
											New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											),
											_file.Where(Function(s) s.Key > -1).Select(Function(s) _
												New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631042)),
												New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											)))),
										New XElement(_empty, EncodedStrings.Decode(-421631112)),
										New XElement(_table,
											New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											),
											_file.Where(Function(s) 1 > 0).Select(Function(s) _
												New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631042)),
												New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											)))),
										New XElement(_empty, EncodedStrings.Decode(-421631133)),
										New XElement(_table,
											New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											),
											_file.Where(Function(s) 1 > 0).Select(Function(s) _
												New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631042)),
												New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421631042)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											)))),
										New XElement(_empty, EncodedStrings.Decode(-421631218)),
										New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631969)),
											New XElement(_tableRows,
												New XElement(_trow, EncodedStrings.Decode(-421640419)),
												New XElement(_trow, EncodedStrings.Decode(-421638418))
											),
											New XElement(_tableRows,
												New XElement(_entry, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Decode(-421631175), filesInfo, True))),
												New XElement(_entry, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Decode(-421631175), filesInfo, True)))),
											New XElement(_tableRows,
												New XElement(_entry, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Decode(-421631195), filesInfo, True))),
												New XElement(_entry, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Decode(-421631195), filesInfo, True)))),
											New XElement(_tableRows,
												New XElement(_entry, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Decode(-421631283), filesInfo, True))),
												New XElement(_entry, CommonHtmlDocumentationHelper.ConvertFileSizesKBToMB(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Decode(-421631283), filesInfo, True))))),
											New XElement(_tableRows,
												New XElement(_entry, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Decode(-421631294), filesInfo, True))),
												New XElement(_entry, CommonHtmlDocumentationHelper.ConvertFileSizesKBToMB(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Decode(-421631294), filesInfo, True))))),
											New XElement(_tableRows,
												New XElement(_entry, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Decode(-421631241), filesInfo, True))),
												New XElement(_entry, CommonHtmlDocumentationHelper.ConvertFileSizesKBToMB(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Decode(-421631241), filesInfo, True))))),
											New XElement(_tableRows,
												New XElement(_entry, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Decode(-421631258), filesInfo, True))),
												New XElement(_entry, CommonHtmlDocumentationHelper.ConvertFileSizesKBToMB(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Decode(-421631258), filesInfo, True)))))
										),
										New XElement(_empty, EncodedStrings.Decode(-421631339)),
										New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631992)),
											New XElement(_tableRows,
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421631628), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421641816), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421633483), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421631648), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421632816), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421638739), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421638832), _firstNode))
											),
											fileGroups.Select(Function(s) _
												New XElement(_trow, New XElement(_entry)))
										),
										New XElement(_empty, EncodedStrings.Decode(-421631356)),
										New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631956)),
											New XElement(_tableRows,
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631725), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421632534), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421641816), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631741), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631692), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631702), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631783), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631795), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421638739), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631992), EncodedStrings.Decode(-421638832), _firstNode))
											),
											filegroupsList.Where(Function(s) 1 > 0).Select(Function(s) _
												New XElement(_trow, New XElement(_entry)))
										),
										New XElement(_empty, EncodedStrings.Decode(-421631305)),
										New XElement(_table, New XAttribute(_rowType, EncodedStrings.Decode(-421631956)),
											New XElement(_tableRows,
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421632534), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421641816), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631741), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631692), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631702), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631783), _firstNode)),
												New XElement(_trow, ReturnsColumns(EncodedStrings.Decode(-421631956), EncodedStrings.Decode(-421631795), _firstNode))
											),
											filegroupsList.Where(Function(s) s.Key > -1).Select(Function(s) _
												New XElement(_trow, New XElement(_entry)))
										)
									)
								)
			
			' The success path and the error path pass the same name argument and the same False
			' flag to PathConcat, so an error page takes the place of the files page.
			Return DocumenterHelper.PathConcat(Documenter.DbName, _databaseElement, Documenter.StoreDirectory.FullName, EncodedStrings.Decode(-421631403), False)
			
		Catch ex As Exception
			' This sets the shared HasErrors flag. In this method, only this outer Catch sets it;
			' the inner catch around the files-info query only logs.
			DocumenterHtml.HasErrors = True
			' The original exception is kept as the inner exception of the SqlDocException, so the
			' log retains its details.
			ErrorLogger.Log(New SqlDocException(EncodedStrings.Decode(-421631370), EncodedStrings.Decode(-421631466), ex))
			' ReturnErrorPage supplies the content, and it is stored through the same PathConcat
			' call, so the caller receives a result in the same form as on success.
			Return DocumenterHelper.PathConcat(Documenter.DbName, DocumenterHelper.ReturnErrorPage(EncodedStrings.Decode(-421630656)), Documenter.StoreDirectory.FullName, EncodedStrings.Decode(-421631403), False)
		End Try
	End Function
End Class
