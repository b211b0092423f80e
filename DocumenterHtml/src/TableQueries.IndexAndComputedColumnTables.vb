' Builds XML tables from lists of keyed result-set rows, with a header row first and then one row
' per input entry. clf makes a five-column table whose first cell is a link built from three
' columns and whose last cell is a true/false image. clg makes a four-column table that opens with
' a per-row anchor and has a true/false image in its third cell. Each function returns a single
' message element instead of a table when given no rows. Each reads every column through
' ProcessColumn under one fixed column-set key, and each body cell uses the same column key as the
' header above it.
Imports DocumenterTypes
Imports System.Xml.Linq

Partial Public Class TableQueries


    ''' <summary>
    ''' Headers and body cells are built in the same order, so adding or moving a column means
    ''' changing both the header list and the per-row cells in step.
    ''' </summary>
    Private Function clf(ByVal rows As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), _
                         ByVal queries As SqlDocQueries.QueryList) As XElement
        ' The message element's name is taken from the empty namespace, so it carries no namespace
        ' when serialized.
        Dim emptyNamespace As XNamespace = XNamespace.Get(String.Empty)
        Dim messageName As XName = emptyNamespace.GetName(n.nk(-421639572))
        ' Materializing the sequence once lets the count check and the loop below use the same
        ' items without enumerating the source twice.
        Dim rowList As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = rows.ToList
        ' An empty input yields a lone message element with fixed text instead of a table holding
        ' only headers, so callers get a different element shape in that case.
        If rowList.Count = 0 Then
            Dim message As New XElement(messageName)
            message.Add(n.nk(-421610721))
            Return message
        End If
        ' The header row is added as the table's first child; body rows follow in input order.
        Dim table As New XElement(n.nk(-421642115))
        Dim headerRow As New XElement(n.nk(-421642136))
        ' header1 uses the same column key as linkValue3 below, so the link column is labeled by
        ' its third link part.
        Dim header1 As New XElement(n.nk(-421642141), TablesColumnHeader(n.nk(-421614692), n.nk(-421627126), queries))
        Dim header2 As New XElement(n.nk(-421642141), TablesColumnHeader(n.nk(-421614692), n.nk(-421610696), queries))
        Dim header3 As New XElement(n.nk(-421642141), TablesColumnHeader(n.nk(-421614692), n.nk(-421610709), queries))
        Dim header4 As New XElement(n.nk(-421642141), TablesColumnHeader(n.nk(-421614692), n.nk(-421610799), queries))
        Dim header5 As New XElement(n.nk(-421642141), TablesColumnHeader(n.nk(-421614692), n.nk(-421633323), queries))
        headerRow.Add(header1)
        headerRow.Add(header2)
        headerRow.Add(header3)
        headerRow.Add(header4)
        headerRow.Add(header5)
        table.Add(headerRow)


        ' Every column in a row is read under the same column-set key that labels the headers
        ' through TablesColumnHeader.
        For Each m In rowList
            ' Body rows use the same element name as the header row, while their cells use a
            ' different name from the header cells.
            Dim tableRow As New XElement(n.nk(-421642136))
            ' The first two link parts come from columns that get no header of their own.
            Dim linkValue1 As String = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn _
                                                                      (n.nk(-421634344), _
                                                                       m, _
                                                                       n.nk(-421614692)))
            Dim linkValue2 As String = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn _
                                                                      (n.nk(-421627206), _
                                                                       m, _
                                                                       n.nk(-421614692)))
            Dim linkValue3 As String = SqlDocQueries.ResultSetColumn.GetValue _
                                    (ProcessColumn(n.nk(-421627126), m, n.nk(-421614692)))
            ' The link type is the same value on every row; only the three column values vary.
            Dim linkType As String = n.nk(-421627139)
            ' The three values merge into one link cell, and the header for that cell uses the
            ' same key as linkValue3. TableQueriesDocumenter must be assigned before this runs, since a Nothing TableQueriesDocumenter
            ' throws here on the first row.
            Dim link As XElement = _
                DocumenterHelper.LinkToColumn(linkValue1, linkValue2, linkValue3, linkType, TableQueriesDocumenter.QueriesProxy, False, 2)
            Dim linkCell As New XElement(n.nk(-421642214), link)
            Dim cell2 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue _
                                    (ProcessColumn(n.nk(-421610696), m, n.nk(-421614692))))
            Dim cell3 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue _
                                    (ProcessColumn(n.nk(-421610709), m, n.nk(-421614692))))
            Dim cell4 As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue _
                                    (ProcessColumn(n.nk(-421610799), m, n.nk(-421614692))))
            Dim flagValue As String = SqlDocQueries.ResultSetColumn.GetValue _
                        (ProcessColumn(n.nk(-421633323), m, n.nk(-421614692)))
            ' The raw flag text is not placed in the cell; it is passed to ReturnTrueFalseImage
            ' with the argument 3, and that result becomes the cell content.
            Dim flagCell As New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(flagValue, 3))
            ' Cells are appended in header order, so flagCell lines up under header5 and cell2
            ' under header2, which share a column key.
            tableRow.Add(linkCell)
            tableRow.Add(cell2)
            tableRow.Add(cell3)
            tableRow.Add(cell4)
            tableRow.Add(flagCell)
            table.Add(tableRow)
        Next
        ' For n input rows the returned table has n + 1 children, for example 3 rows give 4.
        Return table
    End Function

    ''' <summary>
    ''' Four-column version of clf, with its own column-set key and empty message. source is used
    ''' only by RowLinkTarget to build each row's anchor.
    ''' </summary>
    Private Function clg(ByVal rows As System.Collections.Generic.IEnumerable(Of System.Collections.Generic.KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), _
                         ByVal queries As SqlDocQueries.QueryList, _
                         ByVal source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
        ' The message name is built the same way as in clf; only the message text differs.
        Dim emptyNamespace As XNamespace = XNamespace.Get(String.Empty)
        Dim messageName As XName = emptyNamespace.GetName(n.nk(-421639572))
        Dim rowList As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = rows.ToList
        If rowList.Count = 0 Then
            Dim message As New XElement(messageName)
            message.Add(n.nk(-421610816))
            Return message
        End If
        Dim table As New XElement(n.nk(-421642115))
        Dim headerRow As New XElement(n.nk(-421642136))
        ' Only this header is fixed text; the other three are looked up through TablesColumnHeader.
        Dim header1 As New XElement(n.nk(-421642141), n.nk(-421640430))
        ' header2 to header4 use the column keys read later by valueCell, flagCell and lastCell,
        ' while the first column's anchor has no matching column lookup.
        Dim header2 As New XElement(n.nk(-421642141), TablesColumnHeader(n.nk(-421652574), n.nk(-421652879), queries))
        Dim header3 As New XElement(n.nk(-421642141), TablesColumnHeader(n.nk(-421652574), n.nk(-421644873), queries))
        Dim header4 As New XElement(n.nk(-421642141), TablesColumnHeader(n.nk(-421652574), n.nk(-421610851), queries))
        headerRow.Add(header1)
        headerRow.Add(header2)
        headerRow.Add(header3)
        headerRow.Add(header4)
        table.Add(headerRow)
        For Each m In rowList
            Dim tableRow As New XElement(n.nk(-421642136))
            ' The attribute value is computed per row by RowLinkTarget from that row, queries and source.
            ' The anchor text is the same on every row.
            Dim anchor As New XElement(n.nk(-421642189), _
{New XAttribute(n.nk(-421642057), _
                                            RowLinkTarget(m, queries, source)), n.nk(-421610827)})
            ' The anchor element holds both the attribute and the fixed text as its content, and
            ' the cell wraps it unchanged.
            Dim anchorCell As New XElement(n.nk(-421642214), anchor)
            Dim valueCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue _
                                    (ProcessColumn(n.nk(-421652879), m, n.nk(-421652574))))
            ' As in clf, this column's raw value goes through ReturnTrueFalseImage with argument 3
            ' instead of being shown as text.
            Dim flagCell As New XElement(n.nk(-421642214), _
                                    DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue _
                                    (ProcessColumn(n.nk(-421644873), m, n.nk(-421652574))), 3))
            Dim lastCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue _
                                    (ProcessColumn(n.nk(-421610851), m, n.nk(-421652574))))
            ' The append order anchor, value, flag, last must stay aligned with header1 through
            ' header4.
            tableRow.Add(anchorCell)
            tableRow.Add(valueCell)
            tableRow.Add(flagCell)
            tableRow.Add(lastCell)
            table.Add(tableRow)
        Next
        ' The result has one header row plus one row per input entry.
        Return table
    End Function
End Class
