' Builds one documentation page as an XElement tree from a single result set and writes it to
' disk. The root gets a fixed header block, then a body with a title, a two-column table of column
' headers and values from rs, a documentation block, a table of note rows, and links built from
' note. Every shown text comes from ProcessColumn followed by ResultSetColumn.GetHeader or
' GetValue, and some values are turned into images by DocumenterHelper.ReturnTrueFalseImage.
' DocumenterHelper.PathConcat writes the finished tree using ViewsDocumenter.DbName and
' ViewsDocumenter.StoreDirectory, so both must be set before this runs.
Imports System.Xml.Linq
Imports SqlDocQueries
Imports DocumenterTypes
Imports ErrorLibrary

Partial Public Class Views

	''' <summary>
	''' Builds the documentation page for the single object in rs and writes it to
	''' ViewsDocumenter.StoreDirectory. It returns the file name it wrote. If building fails, it writes an error
	''' page under that same name and still returns the name. If the name cannot be built or written
	''' either, it returns ReturnMainErrorPage(3) instead.
	''' </summary>
	Private Function mergeResultSetExtendedProperty(ByVal rs As KeyValuePair(Of Integer, ResultSet), ByVal cols As QueryList, ByVal note As KeyValuePair(Of Integer, ResultSet)) As Object
		' retval is set on every path: the page name on success, the same name after an error page
		' is written, or the main error page if that write also fails.
		Dim retval As Object
		' Every XName below comes from this one namespace object, so all elements and attributes
		' on the page share it, and changing it here changes every name at once.
		Dim ns As XNamespace = XNamespace.Get(String.Empty)
		Dim eElementName As XName = ns.GetName("Element")
		Dim eExtendedPropertyName As XName = ns.GetName("ExtendedProperty")
		Dim ePropertyName As XName = ns.GetName("Property")
		Dim eNameName As XName = ns.GetName("Name")
		Dim eCountName As XName = ns.GetName("Count")
		Dim eTruncatedName As XName = ns.GetName("Truncated")
		Dim ePropertiesName As XName = ns.GetName("Properties")
		Dim ePropertyValueSign As XName = ns.GetName("PropertyValueSign")
		Dim eValueSign As XName = ns.GetName("ValueSign")
		Dim eValueName As XName = ns.GetName("Value")
		Dim eTypeName As XName = ns.GetName("Type")
		Dim ePropertyValueWithHtml As XName = ns.GetName("PropertyValueWithHtml")
		Dim eHtml As XName = ns.GetName("Html")
		Dim eErrorName As XName = ns.GetName("Error")
		' These names are reused for every heading, table, row, cell, block, link and separator in
		' the body, so changing one changes every element of that kind.
		Dim eImageAttributeName As XName = ns.GetName("")
		Dim eHeadingName As XName = ns.GetName("")
		Dim eTableName As XName = ns.GetName("")
		Dim eTableAttributeName As XName = ns.GetName("")
		Dim eRowName As XName = ns.GetName("")
		Dim eHeaderCellName As XName = ns.GetName("")
		Dim eCellName As XName = ns.GetName("")
		Dim eBlockName As XName = ns.GetName("")
		Dim eBlockAttributeName As XName = ns.GetName("")
		Dim eLinkName As XName = ns.GetName("")
		Dim eSeparatorName As XName = ns.GetName("")
		Try
			' Notes are queried once per page against ViewsDocumenter.DbName and filtered in memory below.
			Dim notes As Dictionary(Of Integer, ResultSet) = ProcessQuery("", cols, QueryType.SummaryOnly, ViewsDocumenter.DbName, Nothing)
			' The query runs lazily, only when the notes table below is filled. It keeps only
			' result sets that have an OBJECT_NAME column, so if none do, that table ends up with
			' just its header row.
			Dim extendedPropertyNotes = From nts In notes _
																  Where nts.Value.ContainsColumn(OBJECT_NAME) _
																  Select nts
			' element is the root. The header block is added to it first and eBody last, and that
			' order is the order in the output.
			Dim element As New XElement(eElementName)

			Dim eExtendedProperty As New XElement(eExtendedPropertyName)
			Dim eProperty As New XElement(ePropertyName)
			eProperty.Add(New XAttribute(eNameName, ""))
			eProperty.Add(New XAttribute(eCountName, ""))
			eExtendedProperty.Add(eProperty)
			' eProperty is a reused variable. Each element is added to eExtendedProperty before
			' the variable is reassigned, so no content is lost.
			eProperty = New XElement(eTruncatedName)
			eProperty.Add(New XAttribute(ePropertiesName, ""))
			eProperty.Add(New XAttribute(ePropertyValueSign, ""))
			eProperty.Add(New XAttribute(eValueSign, ""))
			eExtendedProperty.Add(eProperty)
			eProperty = New XElement(eValueName)
			eProperty.Add("")
			eExtendedProperty.Add(eProperty)
			element.Add(eExtendedProperty)

			' eBody collects the page content in page order, because each Add appends to the end.
			Dim eBody As New XElement(eTypeName)
			Dim eTitle As New XElement(ePropertyValueWithHtml)
			Dim eImage As New XElement(eHtml)
			eImage.Add(New XAttribute(eErrorName, ""))
			eImage.Add(New XAttribute(eImageAttributeName, ""))
			eTitle.Add(eImage)
			eTitle.Add("")
			' After the image and the literal text, the title ends with a column value from rs.
			eTitle.Add(ResultSetColumn.GetValue(ProcessColumn("", rs)))
			eBody.Add(eTitle)

			Dim eHeading As New XElement(eHeadingName)
			eHeading.Add("")
			eBody.Add(eHeading)

			' This table has a header row of two header cells and then fourteen data rows. Each
			' data row puts the header of one rs column in the first cell and that column's value
			' in the second.
			Dim eTable As New XElement(eTableName)
			eTable.Add(New XAttribute(eTableAttributeName, ""))
			Dim eRow As New XElement(eRowName)
			Dim eHeaderCell As New XElement(eHeaderCellName)
			eHeaderCell.Add("")
			eRow.Add(eHeaderCell)
			eHeaderCell = New XElement(eHeaderCellName)
			eHeaderCell.Add("")
			eRow.Add(eHeaderCell)
			eTable.Add(eRow)

			' eCell and eRow are declared once and reassigned for each cell and row. Each one is
			' added to its parent before it is replaced.
			Dim eCell As XElement

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetValue(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetValue(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetValue(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eTable.Add(eRow)

			' Nine of the fourteen rows, starting here, pass the raw value and 4 to
			' ReturnTrueFalseImage and add what it returns. The other five rows add the value text
			' directly.
			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetValue(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetValue(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eRow = New XElement(eRowName)
			eCell = New XElement(eCellName)
			eCell.Add(ResultSetColumn.GetHeader(ProcessColumn("", rs)))
			eRow.Add(eCell)
			eCell = New XElement(eCellName)
			eCell.Add(DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", rs)), 4))
			eRow.Add(eCell)
			eTable.Add(eRow)

			eBody.Add(eTable)

			eHeading = New XElement(eHeadingName)
			eHeading.Add("")
			eBody.Add(eHeading)

			' documentationSource is read first. It is then passed to ReturnExtendedProperty
			' together with a second rs value, and the result is added to the body as one block.
			Dim documentationSource As String = ResultSetColumn.GetValue(ProcessColumn("", rs))
			eBody.Add(DocumenterHelper.ReturnExtendedProperty(documentationSource, ResultSetColumn.GetValue(ProcessColumn("", rs))))

			eHeading = New XElement(eHeadingName)
			eHeading.Add("")
			eBody.Add(eHeading)

			' This table's header row has six header cells, and each note row below also has six
			' cells. Adding a column means adding a header cell and a data cell together, or the
			' columns will not line up.
			eTable = New XElement(eTableName)
			eRow = New XElement(eRowName)
			eHeaderCell = New XElement(eHeaderCellName)
			eHeaderCell.Add("")
			eRow.Add(eHeaderCell)
			eHeaderCell = New XElement(eHeaderCellName)
			eHeaderCell.Add("")
			eRow.Add(eHeaderCell)
			eHeaderCell = New XElement(eHeaderCellName)
			eHeaderCell.Add("")
			eRow.Add(eHeaderCell)
			eHeaderCell = New XElement(eHeaderCellName)
			eHeaderCell.Add("")
			eRow.Add(eHeaderCell)
			eHeaderCell = New XElement(eHeaderCellName)
			eHeaderCell.Add("")
			eRow.Add(eHeaderCell)
			eHeaderCell = New XElement(eHeaderCellName)
			eHeaderCell.Add("")
			eRow.Add(eHeaderCell)
			eTable.Add(eRow)
			' Add enumerates the lazy query here and appends one row for each note result set that
			' passed the OBJECT_NAME filter.
			eTable.Add(From nts In extendedPropertyNotes _
					   Select New XElement(eRowName, _
							New XElement(eCellName, ResultSetColumn.GetValue(ProcessColumn("", nts))), _
							New XElement(eCellName, ResultSetColumn.GetValue(ProcessColumn("", nts))), _
							New XElement(eCellName, ResultSetColumn.GetValue(ProcessColumn("", nts))), _
							New XElement(eCellName, ResultSetColumn.GetValue(ProcessColumn("", nts))), _
							New XElement(eCellName, ResultSetColumn.GetValue(ProcessColumn("", nts))), _
							New XElement(eCellName, ResultSetColumn.GetValue(ProcessColumn("", nts)))))
			eBody.Add(eTable)

			Dim eBlock As New XElement(eBlockName)
			eBlock.Add(New XAttribute(eBlockAttributeName, ""))
			eBlock.Add("")
			eBody.Add(eBlock)

			Dim eLink As New XElement(eLinkName)
			' The link attribute is literal text joined around a value from note, and the same
			' kind of note value becomes the link text. The note parameter is read only in this
			' link.
			eLink.Add(New XAttribute(ePropertyValueSign, "" & ResultSetColumn.GetValue(ProcessColumn("", note)) & ""))
			eLink.Add("")
			eLink.Add(ResultSetColumn.GetValue(ProcessColumn("", note)))
			eBody.Add(eLink)

			' An empty separator element sits between the note link and the second link.
			eBody.Add(New XElement(eSeparatorName))

			eLink = New XElement(eLinkName)
			eLink.Add(New XAttribute(ePropertyValueSign, ""))
			eLink.Add("")
			eBody.Add(eLink)

			element.Add(eBody)

			' PathConcat receives the database name, the tree, the full store directory path, and
			' a file name joined from two rs values. The final False is passed as given.
			DocumenterHelper.PathConcat(ViewsDocumenter.DbName, element, ViewsDocumenter.StoreDirectory.FullName, "" & ResultSetColumn.GetValue(ProcessColumn("", rs)) & "" & ResultSetColumn.GetValue(ProcessColumn("", rs)) & "", False)
			' This name repeats the expression passed to PathConcat. If one changes without the
			' other, the returned name will not match the file that was written.
			retval = "" & ResultSetColumn.GetValue(ProcessColumn("", rs)) & "" & ResultSetColumn.GetValue(ProcessColumn("", rs)) & ""
		Catch ex As Exception
			' The shared HasErrors flag marks the whole run as having errors. The exception is
			' wrapped in a SqlDocException and logged before the fallback write.
			DocumenterHtml.HasErrors = True
			ErrorLogger.Log(New SqlDocException("", "", ex))
			' The fallback reads the same rs columns again to rebuild the file name. If reading
			' those columns caused the first failure, this inner Try fails too and drops through
			' to the main error page.
			Try
				DocumenterHelper.PathConcat(ViewsDocumenter.DbName, DocumenterHelper.ReturnErrorPage(""), ViewsDocumenter.StoreDirectory.FullName, "" & ResultSetColumn.GetValue(ProcessColumn("", rs)) & "" & ResultSetColumn.GetValue(ProcessColumn("", rs)) & "", False)
				' This is the same name as in the success path, so callers get the error page
				' under the name they expect.
				retval = "" & ResultSetColumn.GetValue(ProcessColumn("", rs)) & "" & ResultSetColumn.GetValue(ProcessColumn("", rs)) & ""
			Catch ex1 As Exception
				retval = DocumenterHelper.ReturnMainErrorPage(3)
			End Try
		End Try
		Return retval
	End Function

End Class
