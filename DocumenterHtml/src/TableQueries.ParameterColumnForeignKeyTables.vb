' Builds three XElement grids from result-set entries: one for parameters, one for columns and one
' for foreign keys, each a private function of the partial TableQueries class. Each function
' materializes its entries once. When there are none it returns a single placeholder element
' holding a looked-up text. Otherwise it builds a root element with one header row of header
' cells, followed by one row per entry. Header cells come from ReturnSimpleHeader with the queries
' list, and data cells come from ResultSetColumn.GetValue over ProcessColumn, some passed through
' DocumenterHelper for links or true/false images. All element names and texts come from n.nk
' lookups, and one row key serves both the header row and the data rows.
Imports DocumenterTypes
Imports SqlDocQueries

Partial Public Class TableQueries
    ''' <summary>
    ''' Produces the parameter grid: eight header cells and, per entry, eight data cells in the same
    ''' order, so inserting or moving a column means changing the header block and the row block
    ''' together. With three entries the root holds four children: the header row plus three data
    ''' rows.
    ''' </summary>
    Private Function ReturnParametersTable(resultSets As IEnumerable(Of KeyValuePair(Of Int32, ResultSet)), queries As QueryList) As XElement
        ' An empty-string XNamespace is no namespace, so qName is a plain local name like the
        ' names given to the other elements.
        Dim QueryNs As XNamespace = ""
        Dim qName = QueryNs.GetName(n.nk(-421639572))
        ' Materialized once so that Count and the loop below walk the same snapshot instead of
        ' enumerating the source twice.
        Dim rList = resultSets.ToList

        ' With no entries no grid is built: the caller gets one element holding only a text node,
        ' and queries is never consulted.
        If rList.Count = 0 Then
            Dim rVal As New XElement(qName)
            rVal.Add(n.nk(-421610721))
            Return rVal
        End If

        Dim rVal2 As New XElement(n.nk(-421642115))
        Dim rHead As New XElement(n.nk(-421642136))
        ' Each header cell wraps whatever ReturnSimpleHeader builds from the section key, a column
        ' key and the queries list; these column keys are the same keys the row loop below reads,
        ' position for position.
        Dim IndexHeader As New XElement(n.nk(-421642141), _
                                        ReturnSimpleHeader(n.nk(-421614692), n.nk(-421627126), queries))
        Dim NameHeader As New XElement(n.nk(-421642141), _
                                       ReturnSimpleHeader(n.nk(-421614692), n.nk(-421610696), queries))
        Dim DefaultValueHeader As New XElement(n.nk(-421642141), _
                                               ReturnSimpleHeader(n.nk(-421614692), n.nk(-421610709), queries))
        Dim ParameterOnly As New XElement(n.nk(-421642141), _
                                          ReturnSimpleHeader(n.nk(-421614692), n.nk(-421610799), queries))
        Dim NullableHeader As New XElement(n.nk(-421642141), _
                                           ReturnSimpleHeader(n.nk(-421614692), n.nk(-421633323), queries))
        Dim DataTypeHeader As New XElement(n.nk(-421642141), _
                                           ReturnSimpleHeader(n.nk(-421614692), n.nk(-421629376), queries))
        Dim LengthHeader As New XElement(n.nk(-421642141), _
                                         ReturnSimpleHeader(n.nk(-421614692), n.nk(-421628088), queries))
        Dim PrecisionHeader As New XElement(n.nk(-421642141), _
                                            ReturnSimpleHeader(n.nk(-421614692), n.nk(-421628040), queries))
        rHead.Add(IndexHeader)
        rHead.Add(NameHeader)
        rHead.Add(DefaultValueHeader)
        rHead.Add(ParameterOnly)
        rHead.Add(NullableHeader)
        rHead.Add(DataTypeHeader)
        rHead.Add(LengthHeader)
        rHead.Add(PrecisionHeader)
        rVal2.Add(rHead) 'Header Row done

        For Each qr In rList
            Dim bValue As New XElement(n.nk(-421642136))
            ' The first cell is not a raw value: three values read from the entry are handed to
            ' LinkToColumn together with the shared QueriesProxy, so the cell holds whatever that
            ' helper returns rather than plain text.
            Dim IndexCol = DocumenterHelper.LinkToColumn(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), qr, n.nk(-421614692))), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), qr, n.nk(-421614692))), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), qr, n.nk(-421614692))), _
                                        n.nk(-421627139), TableQueriesDocumenter.QueriesProxy, False, 2)
            Dim IndexColumn As New XElement(n.nk(-421642214), IndexCol)
            ' Name, default value and the third cell hold the value from GetValue as returned,
            ' with no conversion.
            Dim NameCol As New XElement(n.nk(-421642214), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421610696), qr, n.nk(-421614692))))
            Dim DefaultValueCol As New XElement(n.nk(-421642214), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421610709), qr, n.nk(-421614692))))
            Dim PrameterOnlyCol As New XElement(n.nk(-421642214), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421610799), qr, n.nk(-421614692))))
            ' The remaining four values go through ReturnTrueFalseImage, so these cells hold its
            ' output instead of the raw value.
            Dim NullableCol As New XElement(n.nk(-421642214), _
                                            DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633323), qr, n.nk(-421614692))), 3))
            Dim DataTypeCol As New XElement(n.nk(-421642214), _
                                            DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421629376), qr, n.nk(-421614692))), 3))
            Dim LengthCol As New XElement(n.nk(-421642214), _
                                          DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628088), qr, n.nk(-421614692))), 3))
            Dim PrecisionColumn As New XElement(n.nk(-421642214), _
                                          DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628040), qr, n.nk(-421614692))), 3))
            ' The append order must mirror the rHead order above; XElement keeps children in
            ' insertion order, so a mismatch would put values under the wrong headers.
            bValue.Add(IndexColumn)
            bValue.Add(NameCol)
            bValue.Add(DefaultValueCol)
            bValue.Add(PrameterOnlyCol)
            bValue.Add(NullableCol)
            bValue.Add(DataTypeCol)
            bValue.Add(LengthCol)
            bValue.Add(PrecisionColumn)
            rVal2.Add(bValue)
        Next

        Return rVal2
    End Function
    ''' <summary>
    ''' Produces the column grid with nine columns, using a different section key from the parameter
    ''' grid for both headers and cells, with the same empty-input early return and the same
    ''' header-then-rows layout.
    ''' </summary>
    Private Function ReturnColumnsTable(resultSets As IEnumerable(Of KeyValuePair(Of Int32, ResultSet)), queries As QueryList) As XElement
        Dim QueryNs As XNamespace = ""
        Dim qName = QueryNs.GetName(n.nk(-421639572))
        Dim rList = resultSets.ToList

        ' Same early return as the parameter grid, but with its own lookup text.
        If rList.Count = 0 Then
            Dim rVal As New XElement(qName)
            rVal.Add(n.nk(-421609496))
            Return rVal
        End If

        Dim rVal2 As New XElement(n.nk(-421642115))
        Dim rHead As New XElement(n.nk(-421642136))
        Dim PosHeader As New XElement(n.nk(-421642141), _
                                      ReturnSimpleHeader(n.nk(-421614718), n.nk(-421641816), queries))
        Dim NameHeader As New XElement(n.nk(-421642141), _
                                       ReturnSimpleHeader(n.nk(-421614718), n.nk(-421627206), queries))
        Dim TypeHeader As New XElement(n.nk(-421642141), _
                                       ReturnSimpleHeader(n.nk(-421614718), n.nk(-421627126), queries))
        Dim LengthHeader As New XElement(n.nk(-421642141), _
                                         ReturnSimpleHeader(n.nk(-421614718), n.nk(-421628273), queries))
        Dim NullableHeader As New XElement(n.nk(-421642141), _
                                           ReturnSimpleHeader(n.nk(-421614718), n.nk(-421634241), queries))
        Dim MaxHeader As New XElement(n.nk(-421642141), _
                                      ReturnSimpleHeader(n.nk(-421614718), n.nk(-421633323), queries))
        Dim PrecHeader As New XElement(n.nk(-421642141), _
                                       ReturnSimpleHeader(n.nk(-421614718), n.nk(-421609593), queries))
        Dim ScaleHeader As New XElement(n.nk(-421642141), _
                                        ReturnSimpleHeader(n.nk(-421614718), n.nk(-421627876), queries))
        Dim versionHeader As New XElement(n.nk(-421642141), _
                                          ReturnSimpleHeader(n.nk(-421614718), n.nk(-421609550), queries))
        rHead.Add(PosHeader)
        rHead.Add(NameHeader)
        rHead.Add(TypeHeader)
        rHead.Add(LengthHeader)
        rHead.Add(NullableHeader)
        rHead.Add(MaxHeader)
        rHead.Add(PrecHeader)
        rHead.Add(ScaleHeader)
        rHead.Add(versionHeader)
        rVal2.Add(rHead) 'Header Row done

        For Each qr In rList
            Dim bValue As New XElement(n.nk(-421642136))
            ' Built before the cells so it can be placed third as tCol; it combines three entry
            ' values through LinkToColumn with the same extra arguments the parameter grid passes.
            Dim TypeCol = DocumenterHelper.LinkToColumn(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), qr, n.nk(-421614718))), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), qr, n.nk(-421614718))), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), qr, n.nk(-421614718))), _
                                        n.nk(-421627139), TableQueriesDocumenter.QueriesProxy, False, 2) 'Link to Column
            ' Position and name are plain values; the name value is read twice per row, once for
            ' the link and once for this cell.
            Dim PosColumn As New XElement(n.nk(-421642214), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), qr, n.nk(-421614718))))
            Dim NameColumn As New XElement(n.nk(-421642214), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), qr, n.nk(-421614718))))
            Dim tCol As New XElement(n.nk(-421642214), TypeCol)

            Dim LengthColumn As New XElement(n.nk(-421642214), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628273), qr, n.nk(-421614718))))
            ' From here on, the five remaining values pass through ReturnTrueFalseImage, matching
            ' the last five headers.
            Dim NullableColumn As New XElement(n.nk(-421642214), _
                                        DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634241), qr, n.nk(-421614718))), 3))
            Dim MaxColumn As New XElement(n.nk(-421642214), _
                                          DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633323), qr, n.nk(-421614718))), 3))
            Dim PrecColumn As New XElement(n.nk(-421642214), _
                                         DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421609593), qr, n.nk(-421614718))), 3))
            Dim scaleColumn As New XElement(n.nk(-421642214), _
                                         DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627876), qr, n.nk(-421614718))), 3))
            Dim VersionColumn As New XElement(n.nk(-421642214), _
                                           DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421609550), qr, n.nk(-421614718))), 3))
            ' Cell order must mirror rHead: position, name, link, then the six remaining values.
            bValue.Add(PosColumn)
            bValue.Add(NameColumn)
            bValue.Add(tCol)
            bValue.Add(LengthColumn)
            bValue.Add(NullableColumn)
            bValue.Add(MaxColumn)
            bValue.Add(PrecColumn)
            bValue.Add(scaleColumn)
            bValue.Add(VersionColumn)
            rVal2.Add(bValue)
        Next

        Return rVal2
    End Function
    ''' <summary>
    ''' Produces the foreign-key grid with seven columns and no link cell; every cell is either a
    ''' plain value or an image from ReturnTrueFalseImage, and empty input returns the placeholder
    ''' element as in the other grids.
    ''' </summary>
    Private Function ReturnForeignKeysTable(resultSets As IEnumerable(Of KeyValuePair(Of Int32, ResultSet)), queries As QueryList) As XElement
        Dim QueryNs As XNamespace = ""
        Dim qName = QueryNs.GetName(n.nk(-421639572))
        Dim rList = resultSets.ToList

        If rList.Count = 0 Then
            Dim rVal As New XElement(qName)
            rVal.Add(n.nk(-421609640))
            Return rVal
        End If

        Dim rVal2 As New XElement(n.nk(-421642115))
        Dim rHead As New XElement(n.nk(-421642136))
        ' The headers use their own section key, while their column keys repeat keys used in the
        ' column grid.
        Dim SourceHeader As New XElement(n.nk(-421642141), _
                                         ReturnSimpleHeader(n.nk(-421614759), n.nk(-421641816), queries))
        Dim DestHeader As New XElement(n.nk(-421642141), _
                                       ReturnSimpleHeader(n.nk(-421614759), n.nk(-421628273), queries))
        Dim StatusHeader As New XElement(n.nk(-421642141), _
                                         ReturnSimpleHeader(n.nk(-421614759), n.nk(-421634241), queries))
        Dim CascadeHeader As New XElement(n.nk(-421642141), _
                                          ReturnSimpleHeader(n.nk(-421614759), n.nk(-421633323), queries))
        Dim CheckExist As New XElement(n.nk(-421642141), _
                                         ReturnSimpleHeader(n.nk(-421614759), n.nk(-421609593), queries))
        Dim CheckNoReCheck As New XElement(n.nk(-421642141), _
                                       ReturnSimpleHeader(n.nk(-421614759), n.nk(-421627876), queries))
        Dim CheckNotTrusted As New XElement(n.nk(-421642141), _
                                         ReturnSimpleHeader(n.nk(-421614759), n.nk(-421609550), queries))
        rHead.Add(SourceHeader)
        rHead.Add(DestHeader)
        rHead.Add(StatusHeader)
        rHead.Add(CascadeHeader)
        rHead.Add(CheckExist)
        rHead.Add(CheckNoReCheck)
        rHead.Add(CheckNotTrusted)
        rVal2.Add(rHead) 'Header Row done
        For Each qr In rList
            Dim bValue As New XElement(n.nk(-421642136))
            ' The first two cells are plain values; the five after them pass through
            ' ReturnTrueFalseImage.
            Dim SourceColumn As New XElement(n.nk(-421642214), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), qr, n.nk(-421614718))))
            Dim DestColumn As New XElement(n.nk(-421642214), _
                                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421628273), qr, n.nk(-421614718))))
            Dim StatusColumn As New XElement(n.nk(-421642214), _
                                        DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634241), qr, n.nk(-421614718))), 3))
            Dim CascadeColumn As New XElement(n.nk(-421642214), _
                                        DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633323), qr, n.nk(-421614718))), 3))
            Dim CheckExistColumn As New XElement(n.nk(-421642214), _
                                          DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421609593), qr, n.nk(-421614718))), 3))
            Dim CheckNoReCheckColumn As New XElement(n.nk(-421642214), _
                                         DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627876), qr, n.nk(-421614718))), 3))
            Dim CheckNotTrustedColumn As New XElement(n.nk(-421642214), _
                                           DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421609550), qr, n.nk(-421614718))), 3))
            ' Appended in header order; with two entries the root ends up with three row elements
            ' of seven cells each.
            bValue.Add(SourceColumn)
            bValue.Add(DestColumn)
            bValue.Add(StatusColumn)
            bValue.Add(CascadeColumn)
            bValue.Add(CheckExistColumn)
            bValue.Add(CheckNoReCheckColumn)
            bValue.Add(CheckNotTrustedColumn)
            rVal2.Add(bValue)
        Next
        Return rVal2
    End Function
End Class
