' Picks out result-set entries by column value and renders one login's details as an XML table of
' label/value rows. The four Matches predicates and the row context's IsSameLogin tests all take a
' KeyValuePair(Of Integer, SqlDocQueries.ResultSet), so they can test the entries of a dictionary
' such as ResultSets one at a time. LoginTableContext holds the three element names and the owning
' DatabaseQueries. Each LoginRowContext reaches all of these through Parent, so Parent and
' Parent.Owner must be assigned before any of its methods run. BuildLoginTable reads every column
' through Owner.ProcessColumn and emits rows in a fixed order, sending some values through
' DocumenterHelper.
Partial Public Class DatabaseQueries

    ''' <summary>
    ''' Reads one column of the entry through ProcessColumn, lower-cases its value and compares it
    ''' with a fixed comparand. All four Matches predicates read this same column and differ only in
    ''' the comparand. Only the column side is lowered and the comparand is used as returned, so the
    ''' test ignores case only on the column side.
    ''' </summary>
    Private Function MatchesFirstQuery(ByVal source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
        Return SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421631783), source, True)).ToLower() = n.nk(-421630607)
    End Function

    ''' <summary>
    ''' Differs from MatchesFirstQuery only in the comparand. When the two comparands differ, at
    ''' most one of the two predicates can be true for the same entry.
    ''' </summary>
    Private Function MatchesSecondQuery(ByVal source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
        Return SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421631783), source, True)).ToLower() = n.nk(-421630623)
    End Function

    ''' <summary>
    ''' Repeats MatchesFirstQuery exactly: same column, same lowering and same comparand, so the two
    ''' return the same result for any entry. Changing only one of them would make them disagree.
    ''' </summary>
    Private Function MatchesFirstQueryDetail(ByVal source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
        Return SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421631783), source, True)).ToLower() = n.nk(-421630607)
    End Function

    ''' <summary>
    ''' Repeats MatchesSecondQuery exactly, including its comparand, so the two always agree.
    ''' </summary>
    Private Function MatchesSecondQueryDetail(ByVal source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
        Return SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421631783), source, True)).ToLower() = n.nk(-421630623)
    End Function

    Partial Friend NotInheritable Class LoginTableContext
        ''' <summary>
        ''' Element name for each two-cell row that BuildLoginTable appends directly under the table
        ''' element.
        ''' </summary>
        Public RowName As XName
        ''' <summary>
        ''' Name of the root element that BuildLoginTable creates new on each call; every row is a
        ''' direct child of it.
        ''' </summary>
        Public TableName As XName
        ''' <summary>
        ''' Used for both cells of every row: the first cell holds the label, the second the value.
        ''' </summary>
        Public CellName As XName
        ''' <summary>
        ''' Supplies ProcessColumn and DatabaseQueriesDocumenter.QueriesProxy to the nested row context. If it is
        ''' Nothing, the first call through Parent.Owner raises NullReferenceException.
        ''' </summary>
        Public Owner As DatabaseQueries

        Partial Friend NotInheritable Class LoginRowContext
            ''' <summary>
            ''' The value that IsSameLogin and IsSameLoginDetail compare the entry's login column
            ''' against. Set it to the login being rendered before using those methods to select
            ''' entries.
            ''' </summary>
            Public LoginColumn As SqlDocQueries.ResultSetColumn
            ''' <summary>
            ''' Written as it stands into the value cell of the third row, beside a fixed label,
            ''' instead of being read from the entry.
            ''' </summary>
            Public CurrentDatabase As String
            ''' <summary>
            ''' Its entries have the KeyValuePair(Of Integer, ResultSet) shape that the predicates
            ''' and BuildLoginTable accept.
            ''' </summary>
            Public ResultSets As Dictionary(Of Integer, SqlDocQueries.ResultSet)
            ''' <summary>
            ''' Every member of this class reads element names or the owning DatabaseQueries through
            ''' this field, so it has to be set first.
            ''' </summary>
            Public Parent As LoginTableContext

            ''' <summary>
            ''' Reads the login column through the owner's ProcessColumn and compares it with
            ''' LoginColumn using SqlDocQueries.ResultSetColumn.Equals. The same column key feeds
            ''' the second row of BuildLoginTable.
            ''' </summary>
            Public Function IsSameLogin(ByVal source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                Return SqlDocQueries.ResultSetColumn.Equals(Parent.Owner.ProcessColumn(n.nk(-421632615), source, True), LoginColumn)
            End Function

            ''' <summary>
            ''' Builds 22 rows for one entry, each with a label cell then a value cell. In most rows
            ''' the label is GetHeader and the value is GetValue of one column, both read through
            ''' ProcessColumn with the same key. The exceptions are row 3 (a fixed label with
            ''' CurrentDatabase), row 4 (a login link) and the last nine rows, whose values pass
            ''' through ReturnTrueFalseImage. The output order is the order of the Add calls, so
            ''' moving a block moves its row.
            ''' </summary>
            Public Function BuildLoginTable(ByVal source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                ' Created on each call, so repeated calls return independent tables rather than
                ' appending to one. If Parent is Nothing, this line is the first to raise
                ' NullReferenceException.
                Dim table As New XElement(Parent.TableName)
                Dim row As New XElement(Parent.RowName)
                Dim cell As New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421641816), source, True)))
                row.Add(cell)
                ' A fresh element is needed for the value cell. The label cell is already attached
                ' to the row, so adding to it again would put the value inside the label cell
                ' instead of making a second cell.
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421641816), source, True)))
                row.Add(cell)
                table.Add(row)

                ' Shows the column that IsSameLogin compares with LoginColumn, so the login
                ' rendered is the one the entry was selected on.
                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632615), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632615), source, True)))
                row.Add(cell)
                table.Add(row)

                ' The only row whose label is a fixed value rather than a column header. Its value
                ' is CurrentDatabase, so neither cell depends on the entry's columns.
                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(n.nk(-421639449))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(CurrentDatabase)
                row.Add(cell)
                table.Add(row)

                ' The label is the header of the same column whose value is LinkByLogin's third
                ' argument, so the label matches the linked value. The first two arguments come
                ' from two further columns that get no row of their own.
                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421641867), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                ' LinkByLogin also receives DatabaseQueriesDocumenter.QueriesProxy from the owner, so this row
                ' cannot be built without an owner that has DatabaseQueriesDocumenter set.
                cell.Add(DocumenterHelper.LinkByLogin(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421641891), source, True)),
                                                      SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421641906), source, True)),
                                                      SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421641867), source, True)),
                                                      Parent.Owner.DatabaseQueriesDocumenter.QueriesProxy))
                row.Add(cell)
                table.Add(row)

                ' Rows 5 to 13 follow the plain pattern: the header and raw value of one column,
                ' fetched by two separate ProcessColumn calls with the same key.
                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632629), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632629), source, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632581), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632581), source, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632675), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632675), source, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421641975), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421641975), source, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632699), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632699), source, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632656), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632656), source, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632669), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632669), source, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632760), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632760), source, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632718), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632718), source, True)))
                row.Add(cell)
                table.Add(row)

                ' From this row to the end, each value cell holds ReturnTrueFalseImage of the
                ' column value with second argument 2, not the raw value. The labels stay plain
                ' headers.
                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632816), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632816), source, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632771), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632771), source, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632790), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632790), source, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632878), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632878), source, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632834), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632834), source, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632864), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632864), source, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632952), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632952), source, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421632912), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421632912), source, True)), 2))
                row.Add(cell)
                table.Add(row)

                ' Last of the 22 rows. A new row added after this block would appear at the bottom
                ' of the table.
                row = New XElement(Parent.RowName)
                cell = New XElement(Parent.CellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(Parent.Owner.ProcessColumn(n.nk(-421633005), source, True)))
                row.Add(cell)
                cell = New XElement(Parent.CellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(Parent.Owner.ProcessColumn(n.nk(-421633005), source, True)), 2))
                row.Add(cell)
                table.Add(row)
                ' The table is returned without a parent element, so the caller decides where to
                ' insert it. Nothing is kept on this context between calls.
                Return table
            End Function

            ''' <summary>
            ''' Same column and same LoginColumn as IsSameLogin, so the two give the same answer for
            ''' any entry. Changing only one of them would make them disagree.
            ''' </summary>
            Public Function IsSameLoginDetail(ByVal source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                Return SqlDocQueries.ResultSetColumn.Equals(Parent.Owner.ProcessColumn(n.nk(-421632615), source, True), LoginColumn)
            End Function
        End Class
    End Class

End Class
