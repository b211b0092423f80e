' Builds the XML table that documents one security login entry. Each row is a header cell followed
' by a value cell, and most of both cells are read from a keyed result-set entry.
' BuildSecurityLoginTable turns one entry into a fixed run of rows. IsSameSecurityLogin checks
' whether an entry's processed column matches SecurityLoginColumn. Both methods reach the element
' names and ProcessColumn through SecurityTableParent and its SecurityTableOwner, so that link
' must be set before either method runs. Rows are emitted in statement order, so moving a block
' moves its row in the output.
Imports System.Xml.Linq
Imports ConDep = DocumenterDependencies.ConstantDependencies
Imports ConDocDep = DocumenterDependencies.ConstantDocumentationDependencies
Imports Docweb = DocumenterDependencies.DocumentationWebsite
Imports E = ErrorLibrary.ErrorMessages
Imports InlineType = InlineDocumenterTypes.InlineDocumentationType
Imports SqlDoc = SqlDocQueries.Queries
Imports SqlItemDoc = SqlDocQueries.SqlItemDocumentation
Imports SqlProgDoc = SqlDocQueries.SqlProgramabilityDocumentation
Imports HDI = DocumenterHtml.HtmlDocumentInformation
Imports HDH = DocumenterHtml.DocumenterHelper

Partial Public Class DatabaseQueries

#Region "Security"

    Partial Friend NotInheritable Class SecurityLoginTableContext

        Partial Friend NotInheritable Class SecurityLoginRowContext

            ''' <summary>
            ''' BuildSecurityLoginTable and IsSameSecurityLogin read these fields but never assign them, so the caller has to fill them
            ''' first. SecurityTableParent supplies the element names and the column processing for every row, SecurityCurrentDatabase
            ''' the value of the one row not taken from the result set, and SecurityLoginColumn the column that IsSameSecurityLogin
            ''' compares against.
            ''' </summary>
            Public SecurityLoginColumn As SqlDocQueries.ResultSetColumn
            ''' <summary>
            ''' BuildSecurityLoginTable writes this field unchanged into the third row's value cell.
            ''' XContainer.Add ignores Nothing, so if the field is unset that cell comes out empty
            ''' and no exception is thrown.
            ''' </summary>
            Public SecurityCurrentDatabase As String
            ''' <summary>
            ''' Every element name and every column lookup goes through this reference. If it is
            ''' Nothing, BuildSecurityLoginTable throws a NullReferenceException on its first
            ''' statement and IsSameSecurityLogin throws on its only one.
            ''' </summary>
            Public SecurityTableParent As DatabaseQueries.SecurityLoginTableContext

            ''' <summary>
            ''' Produces twenty-three rows per entry. The third row takes its value from
            ''' SecurityCurrentDatabase. The fourth row's value is a login link built from three
            ''' columns, and the last ten rows pass their value through ReturnTrueFalseImage. All
            ''' other rows show a column's value as is. The whole entry, key and result set
            ''' together, goes to every ProcessColumn call, which always gets True as its third
            ''' argument. No row is skipped when a column is missing; the cell gets whatever
            ''' GetHeader or GetValue returns.
            ''' </summary>
            Public Function BuildSecurityLoginTable(a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                ' The element names come from the parent table context on each call, so a change
                ' there renames the table, row and cell elements of every entry built afterwards.
                Dim table As New XElement(SecurityTableParent.SecurityTableName)
                ' Row and cell are reused for every row. Each element is attached by row.Add or
                ' table.Add before the variable is pointed at a new one, so the Add calls must
                ' stay ahead of the next New.
                Dim row As XElement
                Dim cell As XElement

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                ' The header and the value of a row come from two separate ProcessColumn calls
                ' with the same key. The column is therefore processed twice per row, and both
                ' calls must use the same key or the label and the value would describe different
                ' columns.
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421641816), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                ' GetValue returns the column's value, and it is added unchanged as the cell's
                ' content.
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421641816), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                ' This row's column is the one IsSameSecurityLogin compares against
                ' SecurityLoginColumn. The value shown here is therefore the one that decides
                ' whether two entries count as the same login, and changing this key without
                ' changing that method would break the link.
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632615), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632615), a, True)))
                row.Add(cell)
                table.Add(row)

                ' This row is the only one whose value does not come from the result set. The
                ' header is fixed text and the value is SecurityCurrentDatabase as set on this object, so every entry
                ' built by the same instance shows the same text here.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                ' This header is added directly from this call rather than through GetHeader, so
                ' it does not pass through ProcessColumn the way the other headers do.
                cell.Add(n.nk(-421639449))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SecurityCurrentDatabase)
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                ' The header uses the column whose key is also the third argument to LinkByLogin
                ' below. If the header key is changed, that argument must change with it or the
                ' label and the link will refer to different columns.
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421641867), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                ' LinkByLogin receives three processed column values plus the QueriesProxy of the
                ' owner's documenter, and whatever it returns becomes this cell's content. The
                ' arguments are positional, so their order matters. Changing the second or third
                ' key alters how the link is built without any visible change to the header.
                cell.Add(DocumenterHelper.LinkByLogin(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421641891), a, True)),
                                                      SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421641906), a, True)),
                                                      SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421641867), a, True)),
                                                      SecurityTableParent.SecurityTableOwner.DatabaseQueriesDocumenter.QueriesProxy))
                row.Add(cell)
                table.Add(row)

                ' This block and the ones through the row starting at the SecurityRowName for the
                ' key ending 718 use the plain header-and-value pattern. A new plain row can be
                ' added by copying one block and changing only the key in both ProcessColumn
                ' calls.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632629), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632629), a, True)))
                row.Add(cell)
                table.Add(row)

                ' Same two-call pattern as above: GetHeader gives the label and GetValue gives the
                ' raw content of one column.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632581), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632581), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632675), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632675), a, True)))
                row.Add(cell)
                table.Add(row)

                ' Each block appends exactly one row, so the position of a block within the method
                ' is its row position in the generated table.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421641975), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421641975), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632699), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632699), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632656), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632656), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632669), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632669), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632760), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632760), a, True)))
                row.Add(cell)
                table.Add(row)

                ' This is the last plain row. Every row after it changes how the value cell is
                ' filled.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632718), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632718), a, True)))
                row.Add(cell)
                table.Add(row)

                ' From here to the end, each of the ten rows wraps its value in
                ' ReturnTrueFalseImage, always with the same second argument of 2. The cell holds
                ' what that helper returns rather than the raw column value, while the header is
                ' still plain text from GetHeader.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632816), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632816), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632771), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632771), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                ' Same pattern as the rows above it: the header comes straight from GetHeader and
                ' only the value goes through ReturnTrueFalseImage.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632790), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632790), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632878), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632878), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632834), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632834), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632864), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632864), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                ' When another flag row is added, it should copy one of these wrapped blocks so
                ' that it renders the same way as its neighbours and keeps the argument of 2.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632952), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632952), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632912), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632912), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421631806), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421631806), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                ' This is the last row. Anything appended after this block appears below it in the
                ' table.
                row = New XElement(SecurityTableParent.SecurityRowName)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421633005), a, True)))
                row.Add(cell)
                cell = New XElement(SecurityTableParent.SecurityCellName)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421633005), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                ' A new table is built on every call and nothing is cached. Calling this twice for
                ' the same entry repeats every ProcessColumn call and yields two separate,
                ' unparented element trees.
                Return table
            End Function

            ''' <summary>
            ''' True when this entry's column under the same key as the second table row equals SecurityLoginColumn,
            ''' compared through ResultSetColumn.Equals. SecurityLoginColumn must be assigned before this is called.
            ''' </summary>
            Public Function IsSameSecurityLogin(a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                ' Compares the processed column, not the raw result set, so any change
                ' ProcessColumn makes to a column affects matching as well. The same key and True
                ' flag as the second table row keep what is compared identical to what is
                ' displayed.
                Return SqlDocQueries.ResultSetColumn.Equals(SecurityTableParent.SecurityTableOwner.ProcessColumn(n.nk(-421632615), a, True), SecurityLoginColumn)
            End Function

        End Class

    End Class

#End Region


End Class
