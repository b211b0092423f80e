' Renders one database column as a standalone HTML page with LINQ to XML and writes it to the
' documenter's store directory. WriteColumnPage reads each property from the column's row through
' ProcessColumn and ResultSetColumn. It builds a head and a body under one root element and
' appends sections in a fixed order: general, properties, description, default, check constraints,
' keys, foreign keys, indexes, then the footer and navigation links. The link entry only supplies
' the back link to the table page. The saved file name and the returned link are both derived from
' the column's table name and file name values, and on failure the exception is logged and an
' error page is written at the same path.
Imports System.Xml.Linq
Imports DocumenterTypes
Imports ErrorLibrary
Imports SqlDocQueries
Imports TestSwiches
Imports DocumenterHtml.CommonHtmlDocumentationHelper
Imports DocumenterHtml.DocumenterHelper


Partial Public Class TableQueries
#Region "Column Methods"
    ''' <summary>
    ''' Builds and saves the documentation page for a column
    ''' </summary>
    ''' <param name="data">Column data</param>
    ''' <param name="link">link for table</param>
    ''' <returns>Link to the column page</returns>
    Private Function WriteColumnPage( _
    ByRef data As KeyValuePair(Of Integer, ResultSet), _
    ByRef link As KeyValuePair(Of Integer, ResultSet)) As String
        ' Everything up to the Return runs inside one Try, so any exception from reading values,
        ' building elements or writing the file goes to the Catch, which still tries to produce a
        ' page at the same path.
        Try
            ' The four type values are read up front because they are combined in one call further
            ' down, where ConvertToNativeDataType takes type, precision, scale and length together
            ' to produce the displayed type.
            Dim datatype As String = ResultSetColumn.GetValue(ProcessColumn(ColumnDataTypeName, data, PrimarySet))
            Dim datalength As String = ResultSetColumn.GetValue(ProcessColumn(ColumnDataLength, data, PrimarySet))
            Dim dataprecision As String = ResultSetColumn.GetValue(ProcessColumn(ColumnPrecision, data, PrimarySet))
            Dim datascale As String = ResultSetColumn.GetValue(ProcessColumn(ColumnScale, data, PrimarySet))


            ' These variables are reused for every section. Reassigning tr, table or TempXelement
            ' to a new element does not remove the element it held before from the parent it was
            ' already added to.
            Dim head As XElement
            Dim body As XElement
            Dim table As XElement
            Dim tr As XElement
            Dim TempXelement As XElement
            Dim thelem As XElement

            ' Root of the page. Nothing is written until both head and body have been attached to
            ' it, so the whole tree is built in memory first.
            Dim source As New XElement(HtmlTag)

            ' The head holds a meta tag, the stylesheet link and the title, in that order.
            head = New XElement(HeadTag)
            TempXelement = New XElement(MetaTag)
            TempXelement.Add(New XAttribute(MetaHttpEquivAttribute, MetaHttpEquivValue))
            TempXelement.Add(New XAttribute(MetaContentAttribute, MetaContentValue))
            head.Add(TempXelement)

            TempXelement = New XElement(LinkTag)
            TempXelement.Add(New XAttribute(LinkRelAttribute, StyleSheetRel))
            TempXelement.Add(New XAttribute(HrefAttribute, StyleSheetPath))
            TempXelement.Add(New XAttribute(LinkTypeAttribute, StyleSheetType))
            head.Add(TempXelement)

            TempXelement = New XElement(TitleTag)
            TempXelement.Add(ColumnPageTitle)
            head.Add(TempXelement)
            source.Add(head)

            ' The heading is an image followed by the heading text and then the column name.
            ' XElement keeps children in the order they are added, so this order is what appears
            ' on the page.
            body = New XElement(BodyTag)
            TempXelement = New XElement(HeadingTag)
            thelem = New XElement(ImageTag)
            thelem.Add(New XAttribute(ImageSourceAttribute, ColumnImagePath))
            thelem.Add(New XAttribute(ImageAltAttribute, ColumnImageAlt))
            TempXelement.Add(thelem)
            TempXelement.Add(ColumnHeadingText)
            TempXelement.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnName, data, PrimarySet)))
            body.Add(TempXelement)

            TempXelement = New XElement(SubHeadingTag)
            TempXelement.Add(GeneralSectionText)
            body.Add(TempXelement)

            ' Each two-column table starts with a header row of PropertyHeaderText and
            ' ValueHeaderText, and the same pattern repeats for the properties, default and key
            ' tables.
            table = New XElement(tbl)
            table.Add(New XAttribute(TableBorderAttribute, PrimarySet))

            tr = New XElement(trr)
            TempXelement = New XElement(thh)
            TempXelement.Add(PropertyHeaderText)
            tr.Add(TempXelement)
            TempXelement = New XElement(thh)
            TempXelement.Add(ValueHeaderText)
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(DataTypeText)
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            ' The displayed type comes from the four values read at the top rather than from a
            ' single field.
            TempXelement.Add(ConvertToNativeDataType(datatype, dataprecision, datascale, datalength))
            tr.Add(TempXelement)
            table.Add(tr)

            ' In flag rows the left cell is the header text GetHeader gives for the field and the
            ' right cell is built by ReturnTrueFalseImage from the value, with the same second
            ' argument 4 used by every flag row in this method.
            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsNullable, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsNullable, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsComputed, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsComputed, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)

            ' The computed-definition row is added only when the lower-cased computed flag equals
            ' Documenter.TrueString; otherwise the general table ends with the computed flag row.
            ' If GetValue returned Nothing, ToLower would throw here and control would pass to the
            ' Catch.
            If ResultSetColumn.GetValue(ProcessColumn(ColumnIsComputed, data, PrimarySet)).ToLower.Equals(Documenter.TrueString) Then
                tr = New XElement(trr)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnComputedDefinition, data, PrimarySet)))
                tr.Add(TempXelement)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnComputedDefinition, data, PrimarySet)))
                tr.Add(TempXelement)
                table.Add(tr)
            End If
            body.Add(table)

            TempXelement = New XElement(SubHeadingTag)
            TempXelement.Add(PropertiesSectionText)
            body.Add(TempXelement)

            ' The properties table shows collation as text, then identity, row GUID, file stream,
            ' sparse, replicated, XML document and ANSI padded as flag rows.
            table = New XElement(tbl)
            table.Add(New XAttribute(TableBorderAttribute, PrimarySet))

            tr = New XElement(trr)
            TempXelement = New XElement(thh)
            TempXelement.Add(PropertyHeaderText)
            tr.Add(TempXelement)
            TempXelement = New XElement(thh)
            TempXelement.Add(ValueHeaderText)
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnCollation, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetValue(ProcessColumn(ColumnCollation, data, PrimarySet)))
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsIdentity, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsIdentity, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsRowGuid, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsRowGuid, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsFileStream, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsFileStream, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsSparse, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsSparse, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsReplicated, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsReplicated, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsXmlDocument, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsXmlDocument, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsAnsiPadded, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ColumnIsAnsiPadded, data, PrimarySet)), 4))
            tr.Add(TempXelement)
            table.Add(tr)
            body.Add(table)

            TempXelement = New XElement(SubHeadingTag)
            TempXelement.Add(DescriptionSectionText)
            body.Add(TempXelement)

            ' The description block is built by ReturnExtendedProperty from the description value
            ' and the column ID, and is added straight to the body rather than inside a table.
            body.Add(ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(ColumnDescription, data, PrimarySet)), ResultSetColumn.GetValue(ProcessColumn(ColumnID, data, PrimarySet))))

            TempXelement = New XElement(SubHeadingTag)
            TempXelement.Add(DefaultSectionText)
            body.Add(TempXelement)

            ' The default table has one of two shapes. When the lower-cased has-default flag does
            ' not equal TrueString, the table holds only that flag row; when it does, rows for
            ' constraint name, definition and system-named follow. Both branches build identical
            ' header and flag rows, so a change to those must be made in both.
            If Not ResultSetColumn.GetValue(ProcessColumn(ConstraintHasDefaultValue, data, PrimarySet)).ToLower.Equals(Documenter.TrueString) Then
                table = New XElement(tbl)
                table.Add(New XAttribute(TableBorderAttribute, PrimarySet))

                tr = New XElement(trr)
                TempXelement = New XElement(thh)
                TempXelement.Add(PropertyHeaderText)
                tr.Add(TempXelement)
                TempXelement = New XElement(thh)
                TempXelement.Add(ValueHeaderText)
                tr.Add(TempXelement)
                table.Add(tr)

                tr = New XElement(trr)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ConstraintHasDefaultValue, data, PrimarySet)))
                tr.Add(TempXelement)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ConstraintHasDefaultValue, data, PrimarySet)), 4))
                tr.Add(TempXelement)
                table.Add(tr)
            Else
                table = New XElement(tbl)
                table.Add(New XAttribute(TableBorderAttribute, PrimarySet))

                tr = New XElement(trr)
                TempXelement = New XElement(thh)
                TempXelement.Add(PropertyHeaderText)
                tr.Add(TempXelement)
                TempXelement = New XElement(thh)
                TempXelement.Add(ValueHeaderText)
                tr.Add(TempXelement)
                table.Add(tr)

                tr = New XElement(trr)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ConstraintHasDefaultValue, data, PrimarySet)))
                tr.Add(TempXelement)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(ConstraintHasDefaultValue, data, PrimarySet)), 4))
                tr.Add(TempXelement)
                table.Add(tr)

                tr = New XElement(trr)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ConstraintName, data, PrimarySet)))
                tr.Add(TempXelement)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetValue(ProcessColumn(ConstraintName, data, PrimarySet)))
                tr.Add(TempXelement)
                table.Add(tr)

                tr = New XElement(trr)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ConstraintDefinition, data, PrimarySet)))
                tr.Add(TempXelement)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetValue(ProcessColumn(ConstraintDefinition, data, PrimarySet)))
                tr.Add(TempXelement)
                table.Add(tr)

                tr = New XElement(trr)
                TempXelement = New XElement(tdd)
                TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ConstraintIsSystemNamed, data, PrimarySet)))
                tr.Add(TempXelement)
                TempXelement = New XElement(tdd)
                ' Unlike most flag rows, this value is first compared with
                ' Documenter.BitTrueString and mapped to TrueString or FalseString before
                ' ReturnTrueFalseImage sees it; any other value, empty included, becomes
                ' FalseString.
                TempXelement.Add(ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn(ConstraintIsSystemNamed, data, PrimarySet)) = Documenter.BitTrueString, Documenter.TrueString, Documenter.FalseString), 4))
                tr.Add(TempXelement)
                table.Add(tr)
            End If
            ' Whichever branch ran, table now holds the default table, so a single Add covers both
            ' cases.
            body.Add(table)

            ' Check constraints are built from the whole data entry by
            ' ReturnColumnCheckConstraints and sit between the default section and the key
            ' section.
            body.Add(ReturnColumnCheckConstraints(data))

            TempXelement = New XElement(SubHeadingTag)
            TempXelement.Add(KeySectionText)
            body.Add(TempXelement)

            table = New XElement(tbl)
            table.Add(New XAttribute(TableBorderAttribute, PrimarySet))

            tr = New XElement(trr)
            TempXelement = New XElement(thh)
            TempXelement.Add(PropertyHeaderText)
            tr.Add(TempXelement)
            TempXelement = New XElement(thh)
            TempXelement.Add(ValueHeaderText)
            tr.Add(TempXelement)
            table.Add(tr)

            tr = New XElement(trr)
            TempXelement = New XElement(tdd)
            TempXelement.Add(ResultSetColumn.GetHeader(ProcessColumn(ColumnIsIndexed, data, PrimarySet)))
            tr.Add(TempXelement)
            TempXelement = New XElement(tdd)
            ' IsIndexed uses the same BitTrueString to TrueString or FalseString mapping as the
            ' system-named flag.
            TempXelement.Add(ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn(ColumnIsIndexed, data, PrimarySet)) = Documenter.BitTrueString, Documenter.TrueString, Documenter.FalseString), 4))
            tr.Add(TempXelement)
            table.Add(tr)
            body.Add(table)

            ' Foreign keys and then indexes follow the key table, each built from the whole data
            ' entry.
            body.Add(ReturnColumnForeignKeys(data))
            body.Add(ReturnColumnIndexes(data))

            TempXelement = New XElement(ParagraphTag)
            TempXelement.Add(New XAttribute(ParagraphClassAttribute, FooterClass))
            TempXelement.Add(FooterText)
            body.Add(TempXelement)

            TempXelement = New XElement(AnchorTag)
            ' The back link reads the link entry with TableSet instead of PrimarySet. Its href is
            ' TableLinkPrefix plus the table file value plus HtmlExtension, and its text is
            ' TableLinkText followed by the table name.
            TempXelement.Add(New XAttribute(HrefAttribute, TableLinkPrefix & ResultSetColumn.GetValue(ProcessColumn(LinkTableFile, link, TableSet)) & HtmlExtension))
            TempXelement.Add(TableLinkText)
            TempXelement.Add(ResultSetColumn.GetValue(ProcessColumn(LinkTableName, link, TableSet)))
            body.Add(TempXelement)

            TempXelement = New XElement(BreakTag)
            body.Add(TempXelement)

            ' The final element is the link to the index page, placed after a break.
            TempXelement = New XElement(AnchorTag)
            TempXelement.Add(New XAttribute(HrefAttribute, IndexPageLink))
            TempXelement.Add(IndexPageText)
            body.Add(TempXelement)
            source.Add(body)

            ' The page is saved only once the body is attached. For a table name value T and a
            ' file name value F, the file is ColumnFilePrefix & T & FileNameSeparator & F &
            ' HtmlExtension inside the store directory.
            PathConcat(documenter.DbName, source, documenter.StoreDirectory.FullName, ColumnFilePrefix & ResultSetColumn.GetValue(ProcessColumn(ColumnTableName, data, PrimarySet)) & FileNameSeparator & ResultSetColumn.GetValue(ProcessColumn(ColumnFileName, data, PrimarySet)) & HtmlExtension, False)

            ' The returned link repeats the same pieces with ColumnLinkPrefix in place of
            ' ColumnFilePrefix. It must stay in step with the file name above, or callers will
            ' link to a file that was never written.
            Return ColumnLinkPrefix & ResultSetColumn.GetValue(ProcessColumn(ColumnTableName, data, PrimarySet)) & FileNameSeparator & ResultSetColumn.GetValue(ProcessColumn(ColumnFileName, data, PrimarySet)) & HtmlExtension
        Catch ex As Exception
            ' Sets the shared DocumenterHtml.HasErrors flag and logs the exception wrapped with
            ' GenericTableError before any recovery is tried.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(methodName, GenericTableError, ex))
            ' The error page is written under the same file name as the normal page, so links
            ' built from the column's names still resolve, and the returned link uses
            ' ColumnErrorLinkPrefix. The name values are read again here, so if reading them is
            ' what failed, this inner Try fails as well.
            Try
                PathConcat(documenter.DbName, ReturnErrorPage(ColumnErrorPage), documenter.StoreDirectory.FullName, ColumnFilePrefix & ResultSetColumn.GetValue(ProcessColumn(ColumnTableName, data, PrimarySet)) & FileNameSeparator & ResultSetColumn.GetValue(ProcessColumn(ColumnFileName, data, PrimarySet)) & HtmlExtension, False)
                Return ColumnErrorLinkPrefix & ResultSetColumn.GetValue(ProcessColumn(ColumnTableName, data, PrimarySet)) & FileNameSeparator & ResultSetColumn.GetValue(ProcessColumn(ColumnFileName, data, PrimarySet)) & HtmlExtension
            Catch ext As Exception
                ' This is the last resort when even the error page cannot be written; the returned
                ' link comes from ReturnMainErrorPage with argument 3.
                Return ReturnMainErrorPage(3)
            End Try
        End Try
    End Function
#End Region

End Class
