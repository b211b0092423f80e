' Builds two XML fragments for a table's documentation page: a grid of foreign-key columns and a
' grid of members that reference the table. Each method keeps only the dictionary entries whose
' result set has a marker column, then adds one header row whose captions come from
' GetColumnHeader and the query list. It then adds one row per kept entry, reading each cell's
' text through ProcessColumn and ResultSetColumn.GetValue, with flag columns turned into images by
' DocumenterHelper.ReturnTrueFalseImage. When no entry matches, each method returns a
' namespace-less element holding a fallback message, so the caller gets an element either way.
Imports DocumenterTypes
Imports SqlDocQueries

Partial Public Class TableQueries
    ''' <summary>
    ''' Only entries of listN become rows; list is used only for header captions and current only
    ''' for each row's link.
    ''' </summary>
    Private Function BuildKeyList(ByVal listN As Dictionary(Of Integer, ResultSet), _
                                  ByVal list As SqlDocQueries.QueryList, ByVal current As KeyValuePair(Of Integer, ResultSet)) As XElement
        ' An entry counts as a foreign key only if its result set contains the
        ' rsch.ForeignKeyPrefix column, and rows follow the dictionary's enumeration order.
        Dim tablesFound = (From l In listN Where l.Value.ContainsColumn(rsch.ForeignKeyPrefix) = True Select l).ToList
        ' XNamespace.Get(String.Empty) is the empty namespace, so the fallback element's name
        ' carries no namespace.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim nothingName As XName = ns.GetName(Name.ele)

        If tablesFound.Count > 0 Then
            Dim resultTable As XElement = New XElement(Name.tbl)
            Dim resultTable2 As XElement = New XElement(Name.tr)
            ' Header cells must stay in the same order as the cells added to f2 below: column,
            ' table, data type, nullable, cascade update, cascade delete.
            Dim tableHeader1 As XElement = New XElement(Name.th, GetColumnHeader(Name.constraint, Name.ColumnName, list))
            Dim tableHeader2 As XElement = New XElement(Name.th, GetColumnHeader(Name.constraint, Name.TableName, list))
            ' The data-type caption is the literal Name.NativeDataType rather than a
            ' GetColumnHeader lookup, since that cell is computed from several columns instead of
            ' read from one.
            Dim tableHeader3 As XElement = New XElement(Name.th, Name.NativeDataType)
            Dim tableHeader4 As XElement = New XElement(Name.th, GetColumnHeader(Name.constraint, Name.IsNullable, list))
            Dim tableHeader5 As XElement = New XElement(Name.th, GetColumnHeader(Name.constraint, Name.IsCascadeUpdate, list))
            Dim tableHeader6 As XElement = New XElement(Name.th, GetColumnHeader(Name.constraint, Name.IsCascadeDelete, list))
            resultTable2.Add(tableHeader1)
            resultTable2.Add(tableHeader2)
            resultTable2.Add(tableHeader3)
            resultTable2.Add(tableHeader4)
            resultTable2.Add(tableHeader5)
            resultTable2.Add(tableHeader6)

            resultTable.Add(resultTable2)

            For Each i In tablesFound
                Dim value1, value2, value3, value4, value9 As String
                value1 = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.TypeName, i, Name.constraint))
                value2 = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.MaxLength, i, Name.constraint))
                value3 = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.Precision, i, Name.constraint))
                value4 = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.Scale, i, Name.constraint))
                ' value9 is the only cell built from more than one source column: type name, max
                ' length, precision and scale are merged into one display string.
                value9 = CommonHtmlDocumentationHelper.ConvertToNativeDataType(value1, value2, value3, value4)
                Dim f2 As XElement = New XElement(Name.tr)
                Dim link As XElement = New XElement(Name.a)
                ' The href comes from LinkToKey for this entry and the current table, while the
                ' link text is the referenced table name.
                Dim xa As New XAttribute(Name.Href, LinkToKey(i, current))
                link.Add(xa, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.TableName, i, Name.constraint)))
                Dim h As XElement = New XElement(Name.td, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.ColumnName, i, Name.constraint)))
                Dim h3 As XElement = New XElement(Name.td, link)
                Dim h2 As XElement = New XElement(Name.td, value9)

                Dim h5, h6, h7 As XElement
                ' All three flag cells pass the same second argument, 3, to ReturnTrueFalseImage.
                h5 = New XElement(Name.td, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.IsNullable, i, Name.constraint)), 3))
                h6 = New XElement(Name.td, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.IsCascadeUpdate, i, Name.constraint)), 3))
                h7 = New XElement(Name.td, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.IsCascadeDelete, i, Name.constraint)), 3))
                ' Cells are appended as h, h3, h2 so the column name, table link and data type
                ' line up with the header order, and reordering these Add calls would misalign the
                ' grid.
                f2.Add(h)
                f2.Add(h3)
                f2.Add(h2)
                f2.Add(h5)
                f2.Add(h6)
                f2.Add(h7)
                resultTable.Add(f2)
            Next

            Return resultTable
        End If
        ' Reached only when no entry had the marker column, so a fallback element holding
        ' NothingToReport is returned in place of a table.
        Dim f3 As XElement = New XElement(nothingName)
        f3.Add(NothingToReport)
        Return f3
    End Function

    ''' <summary>
    ''' Follows the same pattern as BuildKeyList: r is filtered, a supplies the captions and is also
    ''' passed to LinkTo, and current is used only for links.
    ''' </summary>
    Private Function BuildReferencedBy(ByVal a As QueryList, ByVal r As Dictionary(Of Integer, ResultSet), ByVal current As KeyValuePair(Of Integer, ResultSet))
        ' Entries qualify by containing the rsch.Member column.
        Dim tablesFound = (From l In r Where l.Value.ContainsColumn(rsch.Member) = True Select l).ToList
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim nothingName As XName = ns.GetName(Name.ele)

        If tablesFound.Count > 0 Then
            Dim resultTable As XElement = New XElement(Name.tbl)
            Dim resultTable2 As XElement = New XElement(Name.tr)
            ' Seven captions here are matched one for one, in order, by the seven cells added to
            ' each row below.
            resultTable2.Add(New XElement(Name.th, GetColumnHeader(Name.member, Name.MemberName, a)))
            resultTable2.Add(New XElement(Name.th, GetColumnHeader(Name.member, Name.MemberType, a)))
            resultTable2.Add(New XElement(Name.th, GetColumnHeader(Name.member, Name.IsSelect, a)))
            resultTable2.Add(New XElement(Name.th, GetColumnHeader(Name.member, Name.IsUpdate, a)))
            resultTable2.Add(New XElement(Name.th, GetColumnHeader(Name.member, Name.IsDelete, a)))
            resultTable2.Add(New XElement(Name.th, GetColumnHeader(Name.member, Name.IsInsert, a)))
            resultTable2.Add(New XElement(Name.th, GetColumnHeader(Name.member, Name.IsSelectAll, a)))
            resultTable.Add(resultTable2)


            For Each item In tablesFound
                Dim item1 As XElement = New XElement(Name.tr)
                ' Unlike the key table, links here come from LinkTo, which also receives the query
                ' list.
                Dim xa As New XAttribute(Name.Href, LinkTo(item, a, current))
                Dim anchor As XElement = New XElement(Name.a, xa, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.MemberName, item, Name.member)))
                item1.Add(New XElement(Name.td, anchor))
                item1.Add(New XElement(Name.td, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.MemberType, item, Name.member))))
                ' The five flag cells render as true/false images in the same order as their
                ' headers.
                item1.Add(New XElement(Name.td, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.IsSelect, item, Name.member)), 3)))
                item1.Add(New XElement(Name.td, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.IsUpdate, item, Name.member)), 3)))
                item1.Add(New XElement(Name.td, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.IsDelete, item, Name.member)), 3)))
                item1.Add(New XElement(Name.td, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.IsInsert, item, Name.member)), 3)))
                item1.Add(New XElement(Name.td, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn(Name.IsSelectAll, item, Name.member)), 3)))
                resultTable.Add(item1)
            Next
            Return resultTable

        End If
        ' With no referencing members, the fallback element holds NoReferencesToReport.
        Dim f3 As XElement = New XElement(nothingName)
        f3.Add(NoReferencesToReport)
        Return f3


    End Function

End Class
