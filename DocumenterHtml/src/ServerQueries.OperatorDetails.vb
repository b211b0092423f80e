' Turns one result-set entry into a standalone HTML page, writes it to the documenter's store
' directory and returns a string built from the same column value as the file name. The page is an
' XElement tree with a Head and a Body. The Body holds a header, a two-column property table, a
' four-column option table, a footer and a note. Every displayed value comes from ProcessColumn on
' the entry, read back through ResultSetColumn.GetHeader or GetValue. On any exception an error
' page is written under the same file name, and if that also fails a main error page string is
' returned instead.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports "

Imports SqlDocQueries
Imports SqlDocQueries.ResultSetColumn
Imports DocumenterTypes
Imports ErrorLibrary
Imports SqlTools
Imports System.Xml.Linq

#End Region

#Region " Server Queries "

Partial Public Class ServerQueries

#Region " Build The Html "

#Region " Result Sets "

    ''' <summary>
    ''' The entry's key is never read here; only the whole pair is handed to ProcessColumn for each
    ''' lookup. Each column is looked up again at every use rather than cached, so the column at
    ''' -421641816 is processed three times and the one at -421642127 up to five times.
    ''' </summary>
    Private Function BuildResultSetPage(ByVal resultSetEntry As System.Collections.Generic.KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
        ' All element and attribute names are created in the empty namespace, so the serialized
        ' page carries no xmlns declarations. These XName locals are built before the Try, so a
        ' failure here is not caught by this method's handler.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim PageName As XName = ns.GetName(n.nk(-421642040))
        Dim HeadName As XName = ns.GetName(n.nk(-421641987))
        Dim StyleLinkName As XName = ns.GetName(n.nk(-421641994))
        Dim StyleRelName As XName = ns.GetName(n.nk(-421642005))
        Dim StyleHrefName As XName = ns.GetName(n.nk(-421642086))
        Dim MetaName As XName = ns.GetName(n.nk(-421642104))
        Dim FirstMetaAttributeName As XName = ns.GetName(n.nk(-421642051))
        Dim ContentName As XName = ns.GetName(n.nk(-421642057))
        Dim LastMetaAttributeName As XName = ns.GetName(n.nk(-421642072))
        Dim TitleName As XName = ns.GetName(n.nk(-421642147))
        Dim BodyName As XName = ns.GetName(n.nk(-421642159))
        Dim HeaderName As XName = ns.GetName(n.nk(-421642166))
        Dim LogoName As XName = ns.GetName(n.nk(-421642227))
        Dim LogoFirstAttributeName As XName = ns.GetName(n.nk(-421642233))
        Dim LogoSecondAttributeName As XName = ns.GetName(n.nk(-421642183))
        Dim SectionTitleName As XName = ns.GetName(n.nk(-421641540))
        Dim TableName As XName = ns.GetName(n.nk(-421642115))
        Dim RowName As XName = ns.GetName(n.nk(-421642136))
        Dim HeaderCellName As XName = ns.GetName(n.nk(-421642141))
        Dim CellName As XName = ns.GetName(n.nk(-421642214))
        Dim FooterName As XName = ns.GetName(n.nk(-421641545))
        Dim FooterAttributeName As XName = ns.GetName(n.nk(-421641554))
        Dim NoteName As XName = ns.GetName(n.nk(-421642189))
        ' Everything from building the tree to writing the file sits in one Try. A failure in any
        ' row therefore discards the whole page and takes the error-page path below.
        Try
            Dim Page As New XElement(PageName)
            Dim Head As New XElement(HeadName)
            Dim Section As XElement
            Dim Row As XElement
            Dim Cell As XElement

            ' The Section, Row and Cell variables are reused handles. Each new element is attached
            ' with Add before the variable is reassigned, so the earlier element stays in the
            ' tree; reassigning before adding would silently drop it.
            Section = New XElement(StyleLinkName)
            Section.Add(New XAttribute(StyleRelName, n.nk(-421641261)))
            Section.Add(New XAttribute(StyleHrefName, n.nk(-421641223)))
            Head.Add(Section)
            ' The meta element gets three attributes. The ContentName XName used here is reused
            ' later as the attribute name on the note element.
            Section = New XElement(MetaName)
            Section.Add(New XAttribute(FirstMetaAttributeName, n.nk(-421641230)))
            Section.Add(New XAttribute(ContentName, n.nk(-421641315)))
            Section.Add(New XAttribute(LastMetaAttributeName, n.nk(-421641340)))
            Head.Add(Section)
            ' Adding a string to an XElement adds a text node, and LINQ to XML escapes markup
            ' characters when the page is serialized.
            Section = New XElement(TitleName)
            Section.Add(n.nk(-421625340))
            Head.Add(Section)
            Page.Add(Head)

            Dim Body As New XElement(BodyName)
            ' The header is built in this order: the logo element with two attributes, a fixed
            ' text node, then the value of the column at -421641816. The text and the value become
            ' adjacent text nodes after the logo.
            Section = New XElement(HeaderName)
            Dim Logo As New XElement(LogoName)
            Logo.Add(New XAttribute(LogoFirstAttributeName, n.nk(-421625291)))
            Logo.Add(New XAttribute(LogoSecondAttributeName, n.nk(-421598909)))
            Section.Add(Logo)
            Section.Add(n.nk(-421624365))
            ' The column read here at -421641816 is also the first data row of the property table
            ' below, so the same value appears twice on the page.
            Section.Add(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), resultSetEntry)))
            Body.Add(Section)

            Section = New XElement(SectionTitleName)
            Section.Add(n.nk(-421640334))
            Body.Add(Section)

            ' The first row uses header cells for the two column captions. Each later row pairs a
            ' column's header text from GetHeader with its value from GetValue, looked up by the
            ' same key.
            Section = New XElement(TableName)
            Row = New XElement(RowName)
            Cell = New XElement(HeaderCellName)
            Cell.Add(n.nk(-421640419))
            Row.Add(Cell)
            Cell = New XElement(HeaderCellName)
            Cell.Add(n.nk(-421638418))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), resultSetEntry)))
            Row.Add(Cell)
            Section.Add(Row)

            ' The column at -421642127 shown here is also what names the written file and the
            ' returned string. Changing this key changes the row, the file path and the return
            ' value together.
            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421642127), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642127), resultSetEntry)))
            Row.Add(Cell)
            Section.Add(Row)

            ' This row shows an image instead of the raw value, produced by the conversion chain
            ' below.
            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421599438), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            ' The column value is parsed to an Int32 and converted to Boolean, where zero gives
            ' False and any other number gives True. CStr then turns that into "True" or "False"
            ' for ReturnTrueFalseImage, called with 2. For example, "1" gives 1, then True, then
            ' "True", and "0" gives "False". Text that is not an integer makes Convert.ToInt32
            ' throw, which sends control to the catch block.
            Cell.Add(DocumenterHelper.ReturnTrueFalseImage(CStr(Convert.ToBoolean(Convert.ToInt32(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421599438), resultSetEntry))))), 2))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421624323), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624323), resultSetEntry)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421624343), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            ' FormatValueWithDescription receives the row's own column value, a second column's
            ' value and a third string. The same three-argument pattern repeats for the rows built
            ' at 158 and 176, each with its own column pair.
            Cell.Add(FormatValueWithDescription(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624343), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624425), resultSetEntry)), n.nk(-421624387)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421624407), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624407), resultSetEntry)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421624491), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(FormatValueWithDescription(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624491), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624509), resultSetEntry)), n.nk(-421624471)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421624549), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624549), resultSetEntry)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421624575), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(FormatValueWithDescription(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624575), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624535), resultSetEntry)), n.nk(-421624623)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421598865), resultSetEntry)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421598865), resultSetEntry)))
            Row.Add(Cell)
            Section.Add(Row)
            Body.Add(Section)

            ' The second table has four header cells. Each data row below has one label cell
            ' followed by three cells derived from the column at -421624743.
            Section = New XElement(SectionTitleName)
            Section.Add(n.nk(-421624640))
            Body.Add(Section)

            Section = New XElement(TableName)
            Row = New XElement(RowName)
            Cell = New XElement(HeaderCellName)
            Cell.Add(n.nk(-421624601))
            Row.Add(Cell)
            Cell = New XElement(HeaderCellName)
            Cell.Add(n.nk(-421624680))
            Row.Add(Cell)
            Cell = New XElement(HeaderCellName)
            Cell.Add(n.nk(-421624694))
            Row.Add(Cell)
            Cell = New XElement(HeaderCellName)
            Cell.Add(n.nk(-421624651))
            Row.Add(Cell)
            Section.Add(Row)

            ' In every option row the label text and the option passed to IsOptionSet and
            ' GetOptionSetting come from the same key, so the label always names the option being
            ' tested.
            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(n.nk(-421624662))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            ' IsOptionSet checks the option named by the label against the column at -421624743.
            ' CStr of its result is rendered as an image through ReturnTrueFalseImage with 2, the
            ' same helper and argument the property table uses.
            Cell.Add(DocumenterHelper.ReturnTrueFalseImage(CStr(IsOptionSet(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624662))), 2))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            ' The two remaining cells call GetOptionSetting with a setting column and the same
            ' -421624743 column. The first five option rows share the setting columns at
            ' -421624760 and -421624727.
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624760), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624662)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624727), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624662)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(n.nk(-421624820))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(DocumenterHelper.ReturnTrueFalseImage(CStr(IsOptionSet(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624820))), 2))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624760), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624820)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624727), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624820)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(n.nk(-421624830))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(DocumenterHelper.ReturnTrueFalseImage(CStr(IsOptionSet(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624830))), 2))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624760), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624830)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624727), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624830)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(n.nk(-421624782))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(DocumenterHelper.ReturnTrueFalseImage(CStr(IsOptionSet(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624782))), 2))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624760), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624782)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624727), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624782)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(n.nk(-421624797))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(DocumenterHelper.ReturnTrueFalseImage(CStr(IsOptionSet(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624797))), 2))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624760), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624797)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624727), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421624797)))
            Row.Add(Cell)
            Section.Add(Row)

            ' This row and the next pass their own pair of setting columns to GetOptionSetting,
            ' not the -421624760/-421624727 pair shared by the rows above. Both still test against
            ' the -421624743 column.
            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(n.nk(-421623850))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(DocumenterHelper.ReturnTrueFalseImage(CStr(IsOptionSet(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421623850))), 2))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421623865), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421623850)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421623833), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421623850)))
            Row.Add(Cell)
            Section.Add(Row)

            Row = New XElement(RowName)
            Cell = New XElement(CellName)
            Cell.Add(n.nk(-421623931))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(DocumenterHelper.ReturnTrueFalseImage(CStr(IsOptionSet(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421623931))), 2))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421623880), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421623931)))
            Row.Add(Cell)
            Cell = New XElement(CellName)
            Cell.Add(GetOptionSetting(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421623970), resultSetEntry)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421624743), resultSetEntry)), n.nk(-421623931)))
            Row.Add(Cell)
            Section.Add(Row)
            Body.Add(Section)

            ' The footer carries one attribute and a fixed text node. The note after it reuses
            ' ContentName for its attribute; both are appended to the Body before the Body is
            ' attached to Page.
            Section = New XElement(FooterName)
            Section.Add(New XAttribute(FooterAttributeName, n.nk(-421639736)))
            Section.Add(n.nk(-421639682))
            Body.Add(Section)

            Section = New XElement(NoteName)
            Section.Add(New XAttribute(ContentName, n.nk(-421623998)))
            Section.Add(n.nk(-421625159))
            Body.Add(Section)
            Page.Add(Body)

            ' The file name is a fixed prefix, then the value of the column at -421642127, then a
            ' fixed suffix, placed in _Documenter.StoreDirectory.FullName. The whole tree is
            ' handed over only after every table is complete, and True is passed as the last
            ' argument.
            DocumenterHelper.PathConcat(String.Empty, Page, _Documenter.StoreDirectory.FullName, n.nk(-421651865) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642127), resultSetEntry)) & n.nk(-421639756), True)
            ' The returned string uses the same column value and suffix as the file name but a
            ' different prefix (-421623958 instead of -421651865), so callers get a value distinct
            ' from the written path.
            Return n.nk(-421623958) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642127), resultSetEntry)) & n.nk(-421639756)
        Catch ex As Exception
            ' HasErrors is set through the DocumenterHtml type rather than an instance, so the
            ' flag is not tied to this page. It is set before logging, so it holds even if the
            ' logger throws.
            DocumenterHtml.HasErrors = True
            ' The caught exception is wrapped as the inner exception of a SqlDocException, keeping
            ' the original stack trace in the log.
            ErrorLogger.Log(New SqlDocException(n.nk(-421598153), n.nk(-421624052), ex))
            Try
                ' This call passes False, where the normal path passes True. The file name is built the same way, so the error
                ' page takes the place of the normal page.
                DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(n.nk(-421624116)), _Documenter.StoreDirectory.FullName, n.nk(-421651865) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642127), resultSetEntry)).ToString & n.nk(-421639756), False)
                ' The same prefix, column value and suffix as the normal return are used, so
                ' callers get the same string on success and on error-page fallback. If the lookup
                ' of the column at -421642127 is what failed, it can fail again here and end in
                ' the inner catch.
                Return n.nk(-421623958) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421642127), resultSetEntry)).ToString & n.nk(-421639756)
            Catch ex2 As Exception
                ' Reached when even the error page cannot be written or named. Nothing is written
                ' to disk on this path; the string from ReturnMainErrorPage(2) is returned in
                ' place of the page-specific value.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

#End Region

#End Region

End Class

#End Region
