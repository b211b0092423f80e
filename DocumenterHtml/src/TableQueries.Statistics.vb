' Builds the statistics part of a table's documentation as a list of XML elements, and only when
' DocumenterSwitches.DocumentStatistics is on. It scans the result sets in r for entries whose
' processed column matches TheTable. For each match it runs three ProcessQuery calls against
' Documenter.DbName. Each call adds an index, foreign-key or constraint section, made of a heading
' followed by either a table or a placeholder. The tables use the class's shared _Table, _Row,
' _Header and _Cell element names, with header text from GetHeaderText. A title element is put at
' the front once anything has been added.
Imports SqlDocQueries
Imports System.Xml.Linq
Imports DocumenterTypes
Imports TestSwiches
Imports SqlTools
Imports System.Collections.Generic

Partial Public Class TableQueries

    Private Function AddTableStatistics(ByVal a As QueryList, ByVal r As Dictionary(Of Integer, ResultSet), ByVal TheTable As KeyValuePair(Of Integer, ResultSet)) As List(Of XElement)
        ' When the switch is off the function returns Nothing rather than an empty list, so
        ' callers must check for Nothing before using the result.
        If DocumenterSwitches.DocumentStatistics = False Then
            Return Nothing
        End If

        ' Elements are collected in document order: for each matching entry, the three sections in
        ' turn, and the title is inserted at index 0 only after the loop.
        Dim Ouput As New List(Of XElement)

        ' Every matching entry of r appends its own full set of sections, so several matches
        ' produce repeated sections in the output.
        For Each kv In r

            ' Matching compares the ResultSetColumn values that ProcessColumn extracts from the
            ' two key/value pairs, not the dictionary keys themselves.
            If ResultSetColumn.Equals(ProcessColumn("", TheTable, ""), ProcessColumn("", kv, "")) Then

                ' The filter passed to the queries is two ProcessColumn values joined with a dot;
                ' String.Concat receives the single string already built with +.
                Dim search As String = String.Concat(ProcessColumn("", kv, "").GetValue + "." + ProcessColumn("", kv, "").GetValue)

                'Here goes the stats output
                Dim IndexOfTable As Dictionary(Of Integer, ResultSet) = ProcessQuery("", a, QueryType.Index, Documenter.DbName, search)
                ' Each query result is a dictionary keyed by integer, and a Count of zero selects
                ' the placeholder branch of its section below.
                Dim ForeignKey As Dictionary(Of Integer, ResultSet) = ProcessQuery("", a, QueryType.Index, Documenter.DbName, search)
                Dim Constraints As Dictionary(Of Integer, ResultSet) = ProcessQuery("", a, QueryType.Index, Documenter.DbName, search)

                ' The heading is added before the Count check, so it appears whether or not any
                ' index rows follow.
                Dim indexes As New XElement("Indexes", "")
                Ouput.Add(indexes)

                If IndexOfTable.Count > 0 Then

                    ' The table element holds one header row followed by one data row per entry of
                    ' IndexOfTable.
                    Dim TheIndexTable As New XElement(_Table)

                    Dim Ty As New XElement(_Header, GetHeaderText("", "", a))
                    Dim SchName As New XElement(_Header, GetHeaderText("", "", a))
                    Dim IndName As New XElement(_Header, GetHeaderText("", "", a))
                    Dim Desc As New XElement(_Header, GetHeaderText("", "", a))
                    Dim FileGroup As New XElement(_Header, GetHeaderText("", "", a))
                    Dim Depth As New XElement(_Header, GetHeaderText("", "", a))
                    Dim Fragmentation As New XElement(_Header, GetHeaderText("", "", a))
                    Dim Flag As New XElement(_Header, GetHeaderText("", "", a))
                    Dim PageSpaceUsedPercent As New XElement(_Header, GetHeaderText("", "", a))
                    Dim RowsPerPage As New XElement(_Header, GetHeaderText("", "", a))

                    ' The order in which header cells are added here fixes the column order, and
                    ' the data cells added below must follow the same order.
                    Dim tr As New XElement(_Row)

                    tr.Add(Ty)
                    tr.Add(SchName)
                    tr.Add(IndName)
                    tr.Add(Desc)
                    tr.Add(FileGroup)
                    tr.Add(Depth)
                    tr.Add(Fragmentation)
                    tr.Add(Flag)
                    tr.Add(PageSpaceUsedPercent)
                    tr.Add(RowsPerPage)

                    TheIndexTable.Add(tr)

                    ' Rows appear in the order in which the dictionary enumerates IndexOfTable.
                    For Each keyval In IndexOfTable

                        Dim sttr As New XElement(_Row)

                        Dim sTy As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sSchName As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sIndName As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sDesc As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sFileGroup As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sDepth As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sFragmentation As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        ' Unlike the other cells, the Flag cell holds the output of
                        ' DocumenterHelper.ReturnTrueFalseImage, called with argument 3, rather
                        ' than raw column text.
                        Dim sFlag As New XElement(_Cell, DocumenterHelper.ReturnTrueFalseImage(If(ProcessColumn("", keyval, "").GetValue.ToUpper() = "", "", ""), 3))
                        Dim sPageSpaceUsed As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sRowsPerPage As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)

                        ' Add with several arguments appends the ten cells in the order listed,
                        ' matching the ten header cells above.
                        sttr.Add(sTy, sSchName, sIndName, sDesc, sFileGroup, sDepth, sFragmentation, sFlag, sPageSpaceUsed, sRowsPerPage)

                        TheIndexTable.Add(sttr)

                    Next

                    Ouput.Add(TheIndexTable)
                Else
                    ' The placeholder makes each section add exactly two elements, a heading and
                    ' then a table or placeholder, whether or not rows exist.
                    Dim NoIndexes As New XElement("", "")
                    Ouput.Add(NoIndexes)
                End If

                Dim foreignKeys As New XElement("Indexes", "")
                Ouput.Add(foreignKeys)

                If ForeignKey.Count > 0 Then

                    Dim TheForeignKeyTable As New XElement(_Table)

                    Dim FkName As New XElement(_Header, GetHeaderText("", "", a))
                    Dim FkColumn As New XElement(_Header, GetHeaderText("", "", a))
                    Dim FkReference As New XElement(_Header, GetHeaderText("", "", a))

                    Dim fktr As New XElement(_Row)
                    ' The foreign-key table has three columns, and each data row below must supply
                    ' its cells in these same three positions.
                    fktr.Add(FkName, FkColumn, FkReference)

                    TheForeignKeyTable.Add(fktr)

                    For Each keyval In ForeignKey

                        Dim fkrow As New XElement(_Row)

                        Dim sFkName As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sFkColumn As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sFkReference As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)

                        fkrow.Add(sFkName, sFkColumn, sFkReference)

                        TheForeignKeyTable.Add(fkrow)

                    Next

                    Ouput.Add(TheForeignKeyTable)
                Else
                    Dim NoForeignKeys As New XElement("", "")
                    Ouput.Add(NoForeignKeys)
                End If

                Dim constraintsHeading As New XElement("Indexes", "")
                Ouput.Add(constraintsHeading)

                If Constraints.Count > 0 Then

                    Dim TheConstraintTable As New XElement(_Table)

                    Dim CnFirst As New XElement(_Header, GetHeaderText("", "", a))
                    Dim CnSecond As New XElement(_Header, GetHeaderText("", "", a))
                    Dim CnThird As New XElement(_Header, GetHeaderText("", "", a))
                    Dim CnFourth As New XElement(_Header, GetHeaderText("", "", a))
                    Dim CnFifth As New XElement(_Header, GetHeaderText("", "", a))

                    Dim cntr As New XElement(_Row)
                    ' The constraint table has five columns, and each data row below fills them in
                    ' the same order.
                    cntr.Add(CnFirst, CnSecond, CnThird, CnFourth, CnFifth)

                    TheConstraintTable.Add(cntr)

                    For Each keyval In Constraints

                        Dim cnrow As New XElement(_Row)

                        Dim sCnFirst As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sCnSecond As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sCnThird As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sCnFourth As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)
                        Dim sCnFifth As New XElement(_Cell, ProcessColumn("", keyval, "").GetValue)

                        cnrow.Add(sCnFirst, sCnSecond, sCnThird, sCnFourth, sCnFifth)

                        TheConstraintTable.Add(cnrow)

                    Next

                    Ouput.Add(TheConstraintTable)
                Else
                    Dim NoConstraints As New XElement("", "")
                    Ouput.Add(NoConstraints)
                End If

            End If
        Next

        ' Each match adds six elements, so Ouput is non-empty only if some entry matched. For
        ' example, two matches give 12 elements plus the title, 13 in all. With no match, an empty
        ' list is returned without a title.
        If Ouput.Count > 0 Then
            Dim Title As New XElement("", "")
            Ouput.Insert(0, Title)
        End If

        Return Ouput

    End Function


End Class
