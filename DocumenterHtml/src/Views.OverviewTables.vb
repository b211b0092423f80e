' Builds two overview tables as XElement trees for the result-set entries that belong to one data
' source. Each function keeps only the entries of m whose DataSource equals the key of s. It adds
' a first row of labels, taken from GetConstraints with the query list r, then one row per
' matching entry, whose cells are read through ProcessColumn and ResultSetColumn.GetValue. When
' nothing matches, each function returns a single fallback element holding a resource text instead
' of a table. Cells are positional, so the label row and the data rows must list their columns in
' the same order.
Imports SqlDocQueries
Imports DocumenterTypes
Imports System.Xml.Linq

Partial Public Class Views
    ''' <summary>
    ''' Declared as Object, but every path returns an XElement. The table has seven columns: an
    ''' id-bearing name cell, one plain value, then five values shown as true/false images.
    ''' </summary>
    Private Function GetResultSetOverviewTables(ByVal r As QueryList, ByVal m As Dictionary(Of Integer, ResultSet), ByVal s As KeyValuePair(Of Integer, ResultSet)) As Object
        ' The empty namespace makes every element and attribute name below unqualified.
        Dim ns As XNamespace = XNamespace.Get("")
        ' Example: if m holds five entries and two have DataSource equal to s.Key, results has two
        ' items and the table gets three rows, one label row plus two data rows. ToList
        ' materializes the query, so Count and the loop do not re-run the filter.
        Dim results = (From a In m Where a.Value.DataSource = s.Key Select a).ToList
        If results.Count > 0 Then
            Dim xResultColumns As New XElement(ns + My.Resources._2748)
            Dim xResultColumnsElement As New XElement(ns + My.Resources._2749)
            ' The seven label cells use one section key and, in order, the same column keys as the
            ' data cells below, so adding or reordering a column means changing both places.
            xResultColumnsElement.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2751, My.Resources._2728, r)))
            xResultColumnsElement.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2751, My.Resources._2752, r)))
            xResultColumnsElement.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2751, My.Resources._2753, r)))
            xResultColumnsElement.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2751, My.Resources._2754, r)))
            xResultColumnsElement.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2751, My.Resources._2755, r)))
            xResultColumnsElement.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2751, My.Resources._2756, r)))
            xResultColumnsElement.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2751, My.Resources._2757, r)))
            xResultColumns.Add(xResultColumnsElement)
            For Each resultColumn In results

                Dim xResultColumn As New XElement(ns + My.Resources._2749)
                ' The id attribute comes from GetResultSetOverviewId, which takes the entry, r and
                ' s. The cell text is the value read under the same key as the first label.
                Dim xResultColumnName As New XElement(ns + My.Resources._3600, New XAttribute(ns + My.Resources.id, GetResultSetOverviewId(resultColumn, r, s)), ResultSetColumn.GetValue(ProcessColumn(My.Resources._2728, resultColumn)))
                xResultColumn.Add(New XElement(ns + My.Resources._3601, xResultColumnName))
                xResultColumn.Add(New XElement(ns + My.Resources._3601, ResultSetColumn.GetValue(ProcessColumn(My.Resources._2752, resultColumn))))
                ' These five cells pass the raw value to DocumenterHelper.ReturnTrueFalseImage
                ' with the same second argument, 3, instead of showing it as text.
                xResultColumn.Add(New XElement(ns + My.Resources._3601, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources._2753, resultColumn)), 3)))
                xResultColumn.Add(New XElement(ns + My.Resources._3601, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources._2754, resultColumn)), 3)))
                xResultColumn.Add(New XElement(ns + My.Resources._3601, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources._2755, resultColumn)), 3)))
                xResultColumn.Add(New XElement(ns + My.Resources._3601, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources._2756, resultColumn)), 3)))
                xResultColumn.Add(New XElement(ns + My.Resources._3601, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources._2757, resultColumn)), 3)))
                xResultColumns.Add(xResultColumn)
            Next
            Return xResultColumns
        Else
            ' With no matching entries, the result is one element holding a resource text, with no
            ' label row.
            Return New XElement(ns + My.Resources._2747, My.Resources._2758)
        End If
    End Function

    ''' <summary>
    ''' Uses the same filter and shape as the function above but has four columns, and its return
    ''' type is XElement: an id-bearing name, a derived data type and two image cells.
    ''' </summary>
    Private Function LoadResultSetOverViewView(ByVal m As Dictionary(Of Integer, ResultSet), ByVal r As QueryList, ByVal s As KeyValuePair(Of Integer, ResultSet)) As XElement
        Dim ns As XNamespace = XNamespace.Get("")
        Dim ResultSetItems = (From a In m Where a.Value.DataSource = s.Key Select a).ToList
        If ResultSetItems.Count > 0 Then
            Dim xResultSetItem As New XElement(ns + My.Resources._2748)
            Dim xResultsColumns As New XElement(ns + My.Resources._2749)
            xResultsColumns.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2760, My.Resources._2728, r)))
            ' This label is a fixed resource text rather than a GetConstraints lookup, unlike the
            ' other three.
            xResultsColumns.Add(New XElement(ns + My.Resources._2750, My.Resources._2761))
            xResultsColumns.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2760, My.Resources._2762, r)))
            xResultsColumns.Add(New XElement(ns + My.Resources._2750, GetConstraints(My.Resources._2760, My.Resources._2763, r)))
            xResultSetItem.Add(xResultsColumns)

            For Each xItem In ResultSetItems
                Dim xResultColumn As New XElement(ns + My.Resources._2749)
                Dim xName As New XElement(ns + My.Resources._3600)
                ' These ids come from GetDocIdResultSet, which takes only the entry and s, not
                ' from the overview-id function used by the seven-column table.
                Dim pId As New XAttribute(ns + My.Resources.id, GetDocIdResultSet(xItem, s))
                xName.Add(pId, ResultSetColumn.GetValue(ProcessColumn(My.Resources._2728, xItem)))
                Dim xColumn As New XElement(ns + My.Resources._3601, xName)
                ' The data type cell combines four separate column values of the entry in one
                ' ConvertToNativeDataType call.
                Dim xDataType As New XElement(ns + My.Resources._3601, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(My.Resources._2764, xItem)), ResultSetColumn.GetValue(ProcessColumn(My.Resources._2765, xItem)), ResultSetColumn.GetValue(ProcessColumn(My.Resources._2766, xItem)), ResultSetColumn.GetValue(ProcessColumn(My.Resources._2767, xItem))))
                ' The xDefault and xNullable cells use the same keys as the third and fourth
                ' labels, which keeps the columns aligned.
                Dim xDefault As New XElement(ns + My.Resources._3601, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources._2762, xItem)), 3))
                Dim xNullable As New XElement(ns + My.Resources._3601, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources._2763, xItem)), 3))
                xResultColumn.Add(xColumn)
                xResultColumn.Add(xDataType)
                xResultColumn.Add(xDefault)
                xResultColumn.Add(xNullable)
                xResultSetItem.Add(xResultColumn)
            Next
            Return xResultSetItem
        Else
            ' This fallback differs from the other function's only in the resource text it holds.
            Return New XElement(ns + My.Resources._2747, My.Resources._2759)
        End If
    End Function
End Class
