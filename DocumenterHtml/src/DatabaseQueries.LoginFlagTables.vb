' Turns result sets into XML tables of caption-and-value rows, and supplies boolean tests that
' compare one column of a result set with a stored login column. Every function reads its element
' names and its owner from FlagTableParent. The builders ach, acj, acl, acn and acp each create
' one new table element per call. They differ in which keys they look up, how many rows they emit,
' and whether a row's value is shown raw or through DocumenterHelper.ReturnTrueFalseImage. The
' tests aci, ack, acm and aco contain identical code. All nine functions take the same
' KeyValuePair of an Integer and a ResultSet, so they fit Func delegates over that pair type;
' FlagTableParent, and for the tests FlagLoginColumn, must be assigned before any of them runs.
Imports DocumenterTypes

Partial Public Class DatabaseQueries

    Partial Friend NotInheritable Class LoginFlagTableContext

        Partial Friend NotInheritable Class LoginFlagRowContext
            ''' <summary>
            ''' Column that the four tests compare against. It is read on every test call, so it
            ''' must be set before the first one, and assigning a different column between calls
            ''' changes which pairs the tests accept. None of the builders read it, so the tables
            ''' they produce do not depend on it.
            ''' </summary>
            Public FlagLoginColumn As SqlDocQueries.ResultSetColumn
            ''' <summary>
            ''' Enclosing LoginFlagTableContext instance. Every method reads element names and FlagTableOwner from it, so it
            ''' must be set before any method is called, or a NullReferenceException is thrown.
            ''' </summary>
            Public FlagTableParent As DatabaseQueries.LoginFlagTableContext

            ''' <summary>
            ''' Builds a new FlagTableParent.FlagTableName element for each result set, holding fourteen FlagTableParent.FlagRowName rows.
            ''' Each row has two FlagTableParent.FlagCellName cells: the column caption and its value as a true/false
            ''' image. XElement.Add appends, so the rows appear in statement order, and
            ''' reordering the statements reorders the rows.
            ''' </summary>
            Public Function ach(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                ' Each call starts from an empty table element, so rows never carry over from one
                ' result set to the next, even when the same row context builds tables for many
                ' pairs in turn.
                Dim r As XElement = New XElement(FlagTableParent.FlagTableName)

                ' Each row calls ProcessColumn twice with the same key and True: once to get
                ' GetHeader's caption and once to get GetValue's value. Changing the key of a row
                ' therefore means changing it in both calls, or the caption and the value will
                ' describe different columns. GetValue always receives an empty DocumentationType
                ' array here, and its result goes to ReturnTrueFalseImage together with the
                ' argument 2.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632970), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632970), a, True), New DocumentationType() {}), 2))))

                ' Rows from here on follow the same pattern as the first one; only the key passed
                ' to n.nk changes from row to row.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632044), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632044), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632006), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632006), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632106), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632106), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632076), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632076), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632163), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632163), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632188), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632188), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632150), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632150), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632250), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632250), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632216), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632216), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632303), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632303), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632266), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632266), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632361), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632361), a, True), New DocumentationType() {}), 2))))

                ' Final row. A row added after this Add call appears at the bottom of the table. A
                ' row inserted between two existing Add calls appears between those two rows.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632336), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632336), a, True), New DocumentationType() {}), 2))))

                ' The returned element has no parent yet, so the caller chooses where it goes in
                ' the document and can attach it only once without copying it.
                Return r
            End Function

            ''' <summary>
            ''' Filter predicate that keeps a result set only when the column looked up under
            ''' this key equals FlagLoginColumn, compared with ResultSetColumn.Equals. ack, acm and aco run
            ''' the same comparison, so a change to the match rule has to be made in all four.
            ''' </summary>
            Public Function aci(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                ' The key n.nk(-421632615) is the same in all four tests. For the same
                ' FlagLoginColumn they therefore accept exactly the same pairs. A pair passes when
                ' the column that ProcessColumn returns for it equals the stored column.
                Return SqlDocQueries.ResultSetColumn.Equals(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632615), a, True), FlagLoginColumn)
            End Function

            ''' <summary>
            ''' Builds a table with exactly one row in the same caption-and-image layout as ach,
            ''' using the column found under a single key.
            ''' </summary>
            Public Function acj(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                Dim r As XElement = New XElement(FlagTableParent.FlagTableName)

                ' The header and the value again come from two separate ProcessColumn calls that
                ' share one key, so both calls must change together.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632426), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632426), a, True), New DocumentationType() {}), 2))))

                Return r
            End Function

            ''' <summary>
            ''' For any pair this returns the same result as aci, acm and aco, because the key, the
            ''' lookup and the comparison are identical in all four.
            ''' </summary>
            Public Function ack(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                Return SqlDocQueries.ResultSetColumn.Equals(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632615), a, True), FlagLoginColumn)
            End Function

            ''' <summary>
            ''' Builds a four-row table in the caption-and-image layout. The rows appear in the
            ''' order of the four Add calls below, so the order of the table's rows is fixed here.
            ''' </summary>
            Public Function acl(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                Dim r As XElement = New XElement(FlagTableParent.FlagTableName)

                ' First of the four rows; each of them renders its value through
                ' ReturnTrueFalseImage with the argument 2, like the rows in ach.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632402), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632402), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632485), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632485), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632505), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632505), a, True), New DocumentationType() {}), 2))))

                ' Last row of this table; a new row added after this Add call appears at the
                ' bottom.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632462), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632462), a, True), New DocumentationType() {}), 2))))

                Return r
            End Function

            ''' <summary>
            ''' Identical to aci, so a change to how matching works has to be repeated here.
            ''' </summary>
            Public Function acm(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                Return SqlDocQueries.ResultSetColumn.Equals(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632615), a, True), FlagLoginColumn)
            End Function

            ''' <summary>
            ''' Builds a three-row table. Unlike the other builders shown so far, its first row is
            ''' not rendered as a true/false image.
            ''' </summary>
            Public Function acn(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                Dim r As XElement = New XElement(FlagTableParent.FlagTableName)

                ' The value cell holds GetValue's result directly, without ReturnTrueFalseImage,
                ' so this column appears as GetValue returns it rather than as a flag image.
                ' Wrapping it would change this row to match the others.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631532), a, True))),
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631532), a, True), New DocumentationType() {}))))

                ' The second and third rows go back to the ReturnTrueFalseImage form with the
                ' argument 2.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631504), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631504), a, True), New DocumentationType() {}), 2))))

                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631602), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631602), a, True), New DocumentationType() {}), 2))))

                Return r
            End Function

            ''' <summary>
            ''' Identical to aci, ack and acm; it uses the same key and the same FlagLoginColumn.
            ''' </summary>
            Public Function aco(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                Return SqlDocQueries.ResultSetColumn.Equals(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421632615), a, True), FlagLoginColumn)
            End Function

            ''' <summary>
            ''' Builds a two-row table with the same split as acn: a first row with a raw value,
            ''' then one row rendered as an image.
            ''' </summary>
            Public Function acp(ByVal a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                Dim r As XElement = New XElement(FlagTableParent.FlagTableName)

                ' As in acn's first row, GetValue's result becomes the cell content directly. Only
                ' the header and value keys differ from acn.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631574), a, True))),
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631574), a, True), New DocumentationType() {}))))

                ' The second row uses the caption-and-image form, so its value is passed through
                ' ReturnTrueFalseImage with the argument 2.
                r.Add(New XElement(FlagTableParent.FlagRowName,
                    New XElement(FlagTableParent.FlagCellName, SqlDocQueries.ResultSetColumn.GetHeader(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631668), a, True))),
                    New XElement(FlagTableParent.FlagCellName, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(FlagTableParent.FlagTableOwner.ProcessColumn(n.nk(-421631668), a, True), New DocumentationType() {}), 2))))

                ' Returned without a parent, like the tables from the other builders, so the
                ' caller decides where this one is placed.
                Return r
            End Function
        End Class

    End Class

End Class
