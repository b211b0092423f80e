' Builds an XML fragment that lists, for one child result set, the rows of the
' ListFKReferencesToTable query that match it at up to four levels. The caller must chain
' AddFirstQuery, AddSecondQuery, AddThirdQuery and AddFourthQuery in that order, because each step
' wraps the previous result, and then pass the fourth result to BuildReferenceRows. Each step runs
' ProcessQuery against Parent.ListTables.DbName and keeps only the rows its filter object accepts.
' The filter objects hold the value to compare against and a back-reference to this builder for
' its TableQueries. BuildReferenceRows walks back through the nested results to emit a header
' cell, an always-present first-level row, and a row for each later level that has matches.
Imports System.Xml.Linq

Imports DocumenterTypes
Imports SqlDocQueries
Imports SqlTools

Partial Public Class DocumenterHtml

    Partial Friend NotInheritable Class TableSectionBuilder
        Partial Friend NotInheritable Class ReferenceSectionBuilder

            ''' <summary>
            ''' Query run by every Add*Query step, so all four levels filter output of this same
            ''' query rather than of distinct queries.
            ''' </summary>
            Public ListFKReferencesToTable As QueryList
            ''' <summary>
            ''' Runs the query and reads columns from result rows. The filter objects reach it
            ''' through their Parent field, so it must be set before any IsMatch runs.
            ''' </summary>
            Public TableQueries As TableQueries
            ''' <summary>
            ''' Enclosing table builder, which supplies the database name passed to each query and
            ''' the element and attribute names used in the output.
            ''' </summary>
            Public Parent As TableSectionBuilder

            ''' <summary>
            ''' Starts the chain by pairing the child row with the query rows that
            ''' FirstQueryFilter.IsMatch accepts for it.
            ''' </summary>
            Public Function AddFirstQuery(ByVal child As KeyValuePair(Of Integer, ResultSet)) _
            As FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))

                ' A filter object, rather than a lambda, carries the child and this builder into
                ' the predicate passed to Where.
                Dim filter As New FirstQueryFilter()
                filter.Child = child
                filter.Parent = Me

                ' The query call happens now, but Where is deferred, so IsMatch runs only when
                ' FirstMatches is enumerated after this method returns.
                Return New FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))(
                    filter.Child,
                    TableQueries.ProcessQuery("", ListFKReferencesToTable, QueryType.Standard, Parent.ListTables.DbName, Nothing).Where(AddressOf filter.IsMatch))

            End Function

            ''' <summary>
            ''' Keeps the whole first result as the filter's Row, so later levels can still reach
            ''' the original child, and filters a fresh query result with SecondQueryFilter.
            ''' </summary>
            Public Function AddSecondQuery(ByVal previous As FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))) _
            As SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))

                Dim filter As New SecondQueryFilter()
                filter.Row = previous
                filter.Parent = Me

                ' These matches are again deferred. In BuildReferenceRows both Count() and Select
                ' enumerate them, so the filter runs on each pass.
                Return New SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))(
                    filter.Row,
                    TableQueries.ProcessQuery("", ListFKReferencesToTable, QueryType.Standard, Parent.ListTables.DbName, Nothing).Where(AddressOf filter.IsMatch))

            End Function

            ''' <summary>
            ''' Nests the second result the same way, so the child stays reachable as
            ''' Row.Second.First.Child from the next step on.
            ''' </summary>
            Public Function AddThirdQuery(ByVal previous As SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))) _
            As ThirdQueryResult(Of SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))

                Dim filter As New ThirdQueryFilter()
                filter.Row = previous
                filter.Parent = Me

                Return New ThirdQueryResult(Of SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))(
                    filter.Row,
                    TableQueries.ProcessQuery("", ListFKReferencesToTable, QueryType.Standard, Parent.ListTables.DbName, Nothing).Where(AddressOf filter.IsMatch))

            End Function

            ''' <summary>
            ''' Last step before rendering. FourthQueryFilter compares each query row with the
            ''' original child, not with rows matched at the second or third level.
            ''' </summary>
            Public Function AddFourthQuery(ByVal previous As ThirdQueryResult(Of SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))) _
            As FourthQueryResult(Of ThirdQueryResult(Of SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))

                Dim filter As New FourthQueryFilter()
                filter.Row = previous
                filter.Parent = Me

                Return New FourthQueryResult(Of ThirdQueryResult(Of SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))(
                    filter.Row,
                    TableQueries.ProcessQuery("", ListFKReferencesToTable, QueryType.Standard, Parent.ListTables.DbName, Nothing).Where(AddressOf filter.IsMatch))

            End Function

            ''' <summary>
            ''' Renders the nested results into one strRow element: a data cell describing the
            ''' child, followed by a strTable element whose rows are built level by level. Because
            ''' the parameter type nests all four results, only a chain completed in order can be
            ''' passed here.
            ''' </summary>
            Public Function BuildReferenceRows(ByVal references As FourthQueryResult(Of ThirdQueryResult(Of SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))) _
            As XElement

                ' Outer row returned to the caller; everything below is added into it.
                Dim result As New XElement(Parent.strRow)

                ' Header cell: an element whose first attribute joins DbName with a column value
                ' of the child. Its text is two of the child's column values separated by a
                ' period, so values A and B give the text A.B.
                result.Add(New XElement(Parent.strData,
                                        New XElement("",
                                                     New XAttribute("", Parent.ListTables.DbName & "" &
                                                                        ResultSetColumn.GetValue(TableQueries.ProcessColumn("", references.Third.Second.First.Child, "")) &
                                                                        ""),
                                                     New XAttribute("", ""),
                                                     New XText(ResultSetColumn.GetValue(TableQueries.ProcessColumn("", references.Third.Second.First.Child, "")) &
                                                               "."c &
                                                               ResultSetColumn.GetValue(TableQueries.ProcessColumn("", references.Third.Second.First.Child, ""))))))

                ' Holds one row per reference level and is appended to result only after its rows
                ' are added.
                Dim referenceTable As New XElement(Parent.strTable)

                ' The first-level row is added unconditionally, so it appears even when
                ' FirstMatches is empty. FormatRows receives both the rendered rows and the raw
                ' matches.
                referenceTable.Add(New XElement(Parent.strRow,
                                                New XElement(Parent.strData, New XAttribute(Parent.strClassAttribute, ""), ""),
                                                FormatRows(references.Third.Second.First.FirstMatches.Select(AddressOf FirstQueryRow), references.Third.Second.First.FirstMatches)))

                ' IIf evaluates both of its arguments, so the row is built even when the count is
                ' zero. In that case Nothing is passed, XContainer.Add ignores it, and no row is
                ' emitted for this level.
                referenceTable.Add(IIf(references.Third.Second.SecondMatches.Count() > 0,
                                       New XElement(Parent.strRow,
                                                    New XElement(Parent.strData, New XAttribute(Parent.strClassAttribute, ""), ""),
                                                    FormatRows(references.Third.Second.SecondMatches.Select(AddressOf SecondQueryRow), references.Third.Second.SecondMatches)),
                                       Nothing))

                ' Same pattern for the third-level matches: a row is emitted only when at least
                ' one match exists.
                referenceTable.Add(IIf(references.Third.ThirdMatches.Count() > 0,
                                       New XElement(Parent.strRow,
                                                    New XElement(Parent.strData, New XAttribute(Parent.strClassAttribute, ""), ""),
                                                    FormatRows(references.Third.ThirdMatches.Select(AddressOf ThirdQueryRow), references.Third.ThirdMatches)),
                                       Nothing))

                ' Same pattern for the fourth-level matches, which FourthQueryFilter selected by
                ' comparing each row with the original child.
                referenceTable.Add(IIf(references.FourthMatches.Count() > 0,
                                       New XElement(Parent.strRow,
                                                    New XElement(Parent.strData, New XAttribute(Parent.strClassAttribute, ""), ""),
                                                    FormatRows(references.FourthMatches.Select(AddressOf FourthQueryRow), references.FourthMatches)),
                                       Nothing))

                ' Added after the header cell, so the cell precedes the table in document order.
                result.Add(referenceTable)

                Return result

            End Function

            ''' <summary>
            ''' Maps one first-level match to a strRow holding a single data cell. The attribute
            ''' joins DbName with two column values of the match, and the text shows another column
            ''' value of it.
            ''' </summary>
            Public Function FirstQueryRow(ByVal reference As KeyValuePair(Of Integer, ResultSet)) As XElement

                Return New XElement(Parent.strRow,
                                    New XElement(Parent.strData,
                                                 New XElement("",
                                                              New XAttribute("", Parent.ListTables.DbName & "" &
                                                                                 (ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, "")) & "" &
                                                                                  ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, ""))) &
                                                                                 ""),
                                                              New XAttribute("", ""),
                                                              New XText("" & ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, ""))))))

            End Function

            ''' <summary>
            ''' Same shape as FirstQueryRow, but the attribute uses only one column value of the
            ''' match after DbName.
            ''' </summary>
            Public Function SecondQueryRow(ByVal reference As KeyValuePair(Of Integer, ResultSet)) As XElement

                Return New XElement(Parent.strRow,
                                    New XElement(Parent.strData,
                                                 New XElement("",
                                                              New XAttribute("", Parent.ListTables.DbName & "" &
                                                                                 ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, "")) &
                                                                                 ""),
                                                              New XAttribute("", ""),
                                                              New XText("" & ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, ""))))))

            End Function

            ''' <summary>
            ''' Renders a third-level match. The attribute joins DbName with two column values, and
            ''' the text shows another, the same shape as FourthQueryRow.
            ''' </summary>
            Public Function ThirdQueryRow(ByVal reference As KeyValuePair(Of Integer, ResultSet)) As XElement

                Return New XElement(Parent.strRow,
                                    New XElement(Parent.strData,
                                                 New XElement("",
                                                              New XAttribute("", Parent.ListTables.DbName & "" &
                                                                                 ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, "")) & "" &
                                                                                 ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, "")) &
                                                                                 ""),
                                                              New XAttribute("", ""),
                                                              New XText("" & ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, ""))))))

            End Function

            ''' <summary>
            ''' Renders a fourth-level match; BuildReferenceRows calls it through Select.
            ''' </summary>
            Public Function FourthQueryRow(ByVal reference As KeyValuePair(Of Integer, ResultSet)) As XElement

                Return New XElement(Parent.strRow,
                                    New XElement(Parent.strData,
                                                 New XElement("",
                                                              New XAttribute("", Parent.ListTables.DbName & "" &
                                                                                 ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, "")) & "" &
                                                                                 ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, "")) &
                                                                                 ""),
                                                              New XAttribute("", ""),
                                                              New XText("" & ResultSetColumn.GetValue(TableQueries.ProcessColumn("", reference, ""))))))

            End Function

            ''' <summary>
            ''' Predicate holder for the first level. Child and Parent must both be assigned before
            ''' Where enumerates, since IsMatch reads both.
            ''' </summary>
            Friend NotInheritable Class FirstQueryFilter

                Public Child As KeyValuePair(Of Integer, ResultSet)
                Public Parent As ReferenceSectionBuilder

                Public Function IsMatch(ByVal reference As KeyValuePair(Of Integer, ResultSet)) As Boolean

                    ' Compares a column read from the child with a column read from the candidate
                    ' using ResultSetColumn.Equals. For example, if the child holds 5, only
                    ' candidates whose column also holds 5 are kept.
                    Return ResultSetColumn.Equals(Parent.TableQueries.ProcessColumn("", Child, ""), Parent.TableQueries.ProcessColumn("", reference, ""))

                End Function

            End Class

            ''' <summary>
            ''' Predicate holder for the fourth level. It stores the whole third result but uses
            ''' only the original child inside it.
            ''' </summary>
            Friend NotInheritable Class FourthQueryFilter

                Public Row As ThirdQueryResult(Of SecondQueryResult(Of FirstQueryResult(Of KeyValuePair(Of Integer, ResultSet), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, ResultSet)))
                Public Parent As ReferenceSectionBuilder

                Public Function IsMatch(ByVal reference As KeyValuePair(Of Integer, ResultSet)) As Boolean

                    ' Reaches the child through Row.Second.First.Child, so a match depends on the
                    ' child alone and not on rows matched at intermediate levels.
                    Return ResultSetColumn.Equals(Parent.TableQueries.ProcessColumn("", Row.Second.First.Child, ""), Parent.TableQueries.ProcessColumn("", reference, ""))

                End Function

            End Class

        End Class
    End Class

End Class
