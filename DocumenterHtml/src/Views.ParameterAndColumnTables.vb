' Builds XElement tables for documentation pages: one of parameters and one of result-set columns,
' both drawn from a dictionary of ResultSet entries keyed by integer. Each function takes a
' starting entry and keeps the entries whose key is at or after that key and for which the
' starting entry's HasEndCondition returns false. It then writes one row per kept entry. Header
' captions come from GetColumnCaption using the QueryList, and cell values come from
' ResultSetColumn.GetValue applied to ProcessColumn for a named column. When no entry is kept,
' each function returns an Em element holding a default message instead of a table.
Imports DocumenterTypes
Imports SqlDocQueries

Partial Public Class Views

#Region "Results"

    Private Function GetResultSetContent(ByVal pQueryList As QueryList, ByVal pResults As Dictionary(Of Integer, ResultSet), ByVal pResult As KeyValuePair(Of Integer, ResultSet)) As Object

        ' The filter tests each entry on its own, not as a run that stops at the first end
        ' condition. With keys 3, 4 and 5 and a starting key of 4, key 3 is dropped, while 4 (the
        ' starting entry, tested against itself) and 5 are each kept unless HasEndCondition is
        ' true for them.
        Dim result = (From r In pResults Where r.Key >= pResult.Key AndAlso Not pResult.Value.HasEndCondition(r.Value) Select r).ToList

        If result.Count > 0 Then

            Dim _tbl As New XElement(Resources.Table)
            Dim _thead As New XElement(Resources.Tr)

            ' The seven headers use ParameterSection captions and must stay in the same order as
            ' the seven cells added per row below.
            _thead.Add(New XElement(Resources.Th, GetColumnCaption(Resources.ParameterSection, Resources.ColumnName, pQueryList)))
            _thead.Add(New XElement(Resources.Th, GetColumnCaption(Resources.ParameterSection, Resources.Description, pQueryList)))
            _thead.Add(New XElement(Resources.Th, GetColumnCaption(Resources.ParameterSection, Resources.NotNull, pQueryList)))
            _thead.Add(New XElement(Resources.Th, GetColumnCaption(Resources.ParameterSection, Resources.IsOutput, pQueryList)))
            _thead.Add(New XElement(Resources.Th, GetColumnCaption(Resources.ParameterSection, Resources.HasDefault, pQueryList)))
            _thead.Add(New XElement(Resources.Th, GetColumnCaption(Resources.ParameterSection, Resources.IsReadOnly, pQueryList)))
            _thead.Add(New XElement(Resources.Th, GetColumnCaption(Resources.ParameterSection, Resources.IsCursorRef, pQueryList)))

            _tbl.Add(_thead)

            For Each c In result

                Dim _tr As New XElement(Resources.Tr)

                ' The name is wrapped in a span whose class attribute comes from GetColumnClass,
                ' which gets the QueryList and the starting entry.
                Dim _name As New XElement(Resources.Span, New XAttribute(ResX._class, GetColumnClass(c, pQueryList, pResult)), ResultSetColumn.GetValue(ProcessColumn(Resources.ColumnName, c), {}))

                _tr.Add(New XElement(Resources.Td, _name))
                _tr.Add(New XElement(Resources.Td, ResultSetColumn.GetValue(ProcessColumn(Resources.Description, c), {})))
                ' The five flag columns are turned into true/false images by ReturnTrueFalseImage
                ' rather than shown as raw values.
                _tr.Add(New XElement(Resources.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Resources.NotNull, c), {}), 3)))
                _tr.Add(New XElement(Resources.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Resources.IsOutput, c), {}), 3)))
                _tr.Add(New XElement(Resources.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Resources.HasDefault, c), {}), 3)))
                _tr.Add(New XElement(Resources.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Resources.IsReadOnly, c), {}), 3)))
                _tr.Add(New XElement(Resources.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Resources.IsCursorRef, c), {}), 3)))

                _tbl.Add(_tr)

            Next

            Return _tbl

        End If

        ' Reached only when the filter kept nothing, so the page shows the default parameter
        ' message in an Em element instead of an empty table.
        Dim _emptyTable As XElement = New XElement(Resources.Em)

        _emptyTable.Add(My.Resources.DefaultParameterResult)

        Return _emptyTable

    End Function

    Private Function GetResultSetColumnsContent(ByVal pResults As Dictionary(Of Integer, ResultSet), ByVal pQueryList As QueryList, ByVal pResult As KeyValuePair(Of Integer, ResultSet)) As XElement

        ' Uses the same selection as GetResultSetContent, so for a given starting entry both
        ' tables cover the same entries.
        Dim result = (From r In pResults Where r.Key >= pResult.Key AndAlso Not pResult.Value.HasEndCondition(r.Value) Select r).ToList

        If result.Count > 0 Then

            Dim _tbl As New XElement(Resources.Table)
            Dim _thead As New XElement(Resources.Tr)

            Dim _thName As New XElement(Resources.Th, GetColumnCaption(Resources.ResultSetSection, Resources.ColumnName, pQueryList))
            ' The data-type header is a fixed resource caption, not one looked up through
            ' GetColumnCaption, so the QueryList does not affect it.
            Dim _thType As New XElement(Resources.Th, Resources.DataTypeCaption)
            Dim _thNullable As New XElement(Resources.Th, GetColumnCaption(Resources.ResultSetSection, Resources.IsNullable, pQueryList))
            Dim _thIdentity As New XElement(Resources.Th, GetColumnCaption(Resources.ResultSetSection, Resources.IsIdentity, pQueryList))

            _thead.Add(_thName)
            _thead.Add(_thType)
            _thead.Add(_thNullable)
            _thead.Add(_thIdentity)

            _tbl.Add(_thead)

            For Each c In result

                Dim _tr As New XElement(Resources.Tr)
                Dim _name As New XElement(Resources.Span)
                ' Unlike the parameter table, the class comes from GetResultColumnClass, which is
                ' not given the QueryList.
                Dim _class As New XAttribute(ResX._class, GetResultColumnClass(c, pResult))

                _name.Add(_class, ResultSetColumn.GetValue(ProcessColumn(Resources.ColumnName, c), {}))

                Dim _tdName As New XElement(Resources.Td, _name)
                ' The type cell merges four columns (ParameterType, Length, Precision and Scale)
                ' into a single native type text through ConvertToNativeDataType.
                Dim _tdType As New XElement(Resources.Td, CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn(Resources.ParameterType, c), {}),
                                                                                                            ResultSetColumn.GetValue(ProcessColumn(Resources.Length, c), {}),
                                                                                                            ResultSetColumn.GetValue(ProcessColumn(Resources.Precision, c), {}),
                                                                                                            ResultSetColumn.GetValue(ProcessColumn(Resources.Scale, c), {})))
                Dim _tdNullable As New XElement(Resources.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Resources.IsNullable, c), {}), 3))
                Dim _tdIdentity As New XElement(Resources.Td, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Resources.IsIdentity, c), {}), 3))

                _tr.Add(_tdName)
                _tr.Add(_tdType)
                _tr.Add(_tdNullable)
                _tr.Add(_tdIdentity)

                _tbl.Add(_tr)

            Next

            Return _tbl

        End If

        ' When no entry passes the filter, the result-set default message is returned in an Em
        ' element.
        Dim _emptyTable As XElement = New XElement(Resources.Em)

        _emptyTable.Add(My.Resources.DefaultResultSetResult)

        Return _emptyTable

    End Function

#End Region

End Class
