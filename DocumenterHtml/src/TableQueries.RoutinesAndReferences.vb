' Builds XML table fragments for four report sections from grouped query result sets, and every
' method follows the same path. Each one materializes the group, returns a single fallback element
' when it is empty, and otherwise emits a header row labelled through ColumnHeading plus one data
' row per entry, whose cells are read with ProcessColumn and ResultSetColumn.GetValue. The query
' key given to ColumnHeading is reused for every ProcessColumn call in the same method, so headers
' and cells resolve against the same query. Some cells are turned by DocumenterHelper into
' true/false images or column links, and BuildRefersTo also derives a link attribute through
' ReferenceLink from an extra keyed result set.
Imports DocumenterTypes

Partial Public Class TableQueries

    ''' <summary>
    ''' Returns a four-column table. For a group of 3 entries the result holds 4 children, the
    ''' header row followed by 3 data rows, and each row has 4 cells in header order.
    ''' </summary>
    Private Function BuildExportRoutines(ByVal groupList As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), ByVal r As SqlDocQueries.QueryList) As XElement
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim emptyName As XName = ns.GetName(n.nk(-421639572))
        ' ToList enumerates the group once, so the Count check and the loop below see the same
        ' entries without re-running a deferred sequence.
        Dim rows As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = groupList.ToList()
        ' An empty group yields a lone element carrying a fallback value instead of a header-only
        ' table. Callers receive an XElement either way.
        If rows.Count = 0 Then
            Dim noRows As New XElement(emptyName)
            noRows.Add(n.nk(-421576310))
            Return noRows
        End If
        Dim table As New XElement(n.nk(-421642115))
        Dim headerRow As New XElement(n.nk(-421642136))
        Dim firstHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614098), n.nk(-421576363), r))
        Dim secondHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614098), n.nk(-421576383), r))
        Dim thirdHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614098), n.nk(-421576343), r))
        Dim fourthHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614098), n.nk(-421576438), r))
        ' Headers are appended in the same order as the cells below, so reordering one without the
        ' other misaligns every column.
        headerRow.Add(firstHeader)
        headerRow.Add(secondHeader)
        headerRow.Add(thirdHeader)
        headerRow.Add(fourthHeader)
        table.Add(headerRow)
        For Each row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In rows
            Dim dataRow As New XElement(n.nk(-421642136))
            ' Each cell reads the same column key as its header from the current entry through
            ' ProcessColumn, under this method's query key, and GetValue unwraps the result.
            Dim firstCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421576363), row, n.nk(-421614098))))
            Dim secondCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421576383), row, n.nk(-421614098))))
            Dim thirdCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421576343), row, n.nk(-421614098))))
            Dim fourthCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421576438), row, n.nk(-421614098))))
            dataRow.Add(firstCell)
            dataRow.Add(secondCell)
            dataRow.Add(thirdCell)
            dataRow.Add(fourthCell)
            table.Add(dataRow)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Has the same shape as BuildExportRoutines but uses a different query key, and its second
    ''' column is rendered through an image helper rather than as raw text.
    ''' </summary>
    Private Function BuildProcCall(ByVal groupList As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), ByVal r As SqlDocQueries.QueryList) As XElement
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim emptyName As XName = ns.GetName(n.nk(-421639572))
        Dim rows As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = groupList.ToList()
        If rows.Count = 0 Then
            Dim noRows As New XElement(emptyName)
            noRows.Add(n.nk(-421576402))
            Return noRows
        End If
        Dim table As New XElement(n.nk(-421642115))
        Dim headerRow As New XElement(n.nk(-421642136))
        Dim firstHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614828), n.nk(-421641816), r))
        Dim secondHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614828), n.nk(-421609550), r))
        Dim thirdHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614828), n.nk(-421638739), r))
        Dim fourthHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614828), n.nk(-421638832), r))
        headerRow.Add(firstHeader)
        headerRow.Add(secondHeader)
        headerRow.Add(thirdHeader)
        headerRow.Add(fourthHeader)
        table.Add(headerRow)
        For Each row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In rows
            Dim dataRow As New XElement(n.nk(-421642136))
            Dim firstCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), row, n.nk(-421614828))))
            ' The raw value of this column is passed to ReturnTrueFalseImage with 3 as its second
            ' argument, and the returned content becomes the cell. The matching header still comes
            ' from ColumnHeading for the same column key.
            Dim secondCell As New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421609550), row, n.nk(-421614828))), 3))
            Dim thirdCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638739), row, n.nk(-421614828))))
            Dim fourthCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), row, n.nk(-421614828))))
            dataRow.Add(firstCell)
            dataRow.Add(secondCell)
            dataRow.Add(thirdCell)
            dataRow.Add(fourthCell)
            table.Add(dataRow)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Builds a single-column table in which each data row holds a link element instead of plain
    ''' text.
    ''' </summary>
    Private Function BuildForeignReferences(ByVal groupList As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), ByVal r As SqlDocQueries.QueryList) As XElement
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim emptyName As XName = ns.GetName(n.nk(-421639572))
        Dim rows As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = groupList.ToList()
        If rows.Count = 0 Then
            Dim noRows As New XElement(emptyName)
            noRows.Add(n.nk(-421576512))
            Return noRows
        End If
        Dim table As New XElement(n.nk(-421642115))
        Dim headerRow As New XElement(n.nk(-421642136))
        ' The header is keyed by the same column whose value is passed as the third argument of
        ' LinkToColumn, so the label and the linked column match.
        Dim columnHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421614800), n.nk(-421627126), r))
        headerRow.Add(columnHeader)
        table.Add(headerRow)
        For Each row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In rows
            Dim dataRow As New XElement(n.nk(-421642136))
            ' LinkToColumn receives three values from the current entry, all read under one query
            ' key, along with the documenter's QueriesProxy, False and 2. Its returned element is
            ' placed inside the cell unchanged.
            Dim link As XElement = DocumenterHelper.LinkToColumn(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), row, n.nk(-421614800))), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627206), row, n.nk(-421614800))), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421627126), row, n.nk(-421614800))), n.nk(-421627139), documenter.QueriesProxy, False, 2)
            Dim linkCell As New XElement(n.nk(-421642214), link)
            dataRow.Add(linkCell)
            table.Add(dataRow)
        Next
        Return table
    End Function

    ''' <summary>
    ''' Unlike the other builders, this one takes rt, a keyed result set that is passed unchanged to
    ''' ReferenceLink for every row.
    ''' </summary>
    Private Function BuildRefersTo(ByVal groupList As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), ByVal r As SqlDocQueries.QueryList, ByVal rt As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim emptyName As XName = ns.GetName(n.nk(-421639572))
        Dim rows As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = groupList.ToList()
        If rows.Count = 0 Then
            Dim noRows As New XElement(emptyName)
            noRows.Add(n.nk(-421610816))
            Return noRows
        End If
        Dim table As New XElement(n.nk(-421642115))
        Dim headerRow As New XElement(n.nk(-421642136))
        ' The first header is a fixed value rather than a ColumnHeading lookup, matching the
        ' generated link column that each row places first.
        Dim linkHeader As New XElement(n.nk(-421642141), n.nk(-421640430))
        Dim secondHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421652574), n.nk(-421652879), r))
        Dim thirdHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421652574), n.nk(-421644873), r))
        Dim fourthHeader As New XElement(n.nk(-421642141), ColumnHeading(n.nk(-421652574), n.nk(-421610851), r))
        headerRow.Add(linkHeader)
        headerRow.Add(secondHeader)
        headerRow.Add(thirdHeader)
        headerRow.Add(fourthHeader)
        table.Add(headerRow)
        For Each row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In rows
            Dim dataRow As New XElement(n.nk(-421642136))
            ' The link's attribute value comes from ReferenceLink(row, r, rt), and its content is
            ' a fixed value, so within a row only the attribute depends on the entry.
            Dim link As New XElement(n.nk(-421642189), New XAttribute(n.nk(-421642057), ReferenceLink(row, r, rt)), n.nk(-421610827))
            Dim linkCell As New XElement(n.nk(-421642214), link)
            Dim secondCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421652879), row, n.nk(-421652574))))
            ' As in BuildProcCall, this column's value is rendered through ReturnTrueFalseImage
            ' with 3.
            Dim thirdCell As New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421644873), row, n.nk(-421652574))), 3))
            Dim fourthCell As New XElement(n.nk(-421642214), SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(n.nk(-421610851), row, n.nk(-421652574))))
            dataRow.Add(linkCell)
            dataRow.Add(secondCell)
            dataRow.Add(thirdCell)
            dataRow.Add(fourthCell)
            table.Add(dataRow)
        Next
        ' The table holds the header row plus one four-cell row per entry, with the link cell
        ' always first.
        Return table
    End Function
End Class
