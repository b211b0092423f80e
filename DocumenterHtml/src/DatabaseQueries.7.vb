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

    Partial Friend NotInheritable Class cg

        Partial Friend NotInheritable Class ch

            ''' <summary>
            ''' adh and adi read these fields but never assign them, so the caller has to fill them
            ''' first. adf supplies the element names and the column processing for every row, adc
            ''' the value of the one row not taken from the result set, and adb the column that adi
            ''' compares against.
            ''' </summary>
            Public adb As SqlDocQueries.ResultSetColumn
            Public adc As String
            Public adf As DatabaseQueries.cg

            ''' <summary>
            ''' Builds one two-column table for a single result-set entry. It has 23 rows, each with
            ''' a header cell and a value cell, appended in the order written here, so the order of
            ''' the blocks below is the order shown on the page. The first thirteen rows carry text
            ''' or a link, and the last ten carry a yes/no image.
            ''' </summary>
            Public Function adh(a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                Dim table As New XElement(adf.acy)
                Dim row As XElement
                Dim cell As XElement

                ' Each row and cell is a new XElement. An element that has no parent becomes the
                ' child itself when added, so reusing the same element for the next row would
                ' write into a row already in the table.
                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                ' ProcessColumn runs twice per row, once for the header and once for the value.
                ' Both calls must pass the same key, or the header and value in a row would
                ' describe different columns.
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421641816), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421641816), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632615), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632615), a, True)))
                row.Add(cell)
                table.Add(row)

                ' This row is the only one whose value does not come from the result set. The
                ' header is fixed text and the value is adc as set on this object, so every entry
                ' built by the same instance shows the same text here.
                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(n.nk(-421639449))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(adc)
                row.Add(cell)
                table.Add(row)

                ' The header comes from one column, but the value is a link built from three
                ' columns of the same entry plus the queries proxy. The third column passed is the
                ' one whose header is shown.
                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421641867), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.LinkByLogin(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421641891), a, True)),
                                                      SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421641906), a, True)),
                                                      SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421641867), a, True)),
                                                      adf.ada.abo.QueriesProxy))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632629), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632629), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632581), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632581), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632675), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632675), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421641975), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421641975), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632699), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632699), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632656), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632656), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632669), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632669), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632760), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632760), a, True)))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632718), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632718), a, True)))
                row.Add(cell)
                table.Add(row)

                ' From here on the value goes through ReturnTrueFalseImage instead of being added
                ' as text. All ten calls pass the same second argument, so a new flag row should
                ' pass it unchanged as well.
                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632816), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632816), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632771), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632771), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632790), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632790), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632878), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632878), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632834), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632834), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632864), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632864), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632952), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632952), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421632912), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421632912), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421631806), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421631806), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                row = New XElement(adf.acx)
                cell = New XElement(adf.acz)
                cell.Add(SqlDocQueries.ResultSetColumn.GetHeader(adf.ada.ProcessColumn(n.nk(-421633005), a, True)))
                row.Add(cell)
                cell = New XElement(adf.acz)
                cell.Add(DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(adf.ada.ProcessColumn(n.nk(-421633005), a, True)), 2))
                row.Add(cell)
                table.Add(row)

                Return table
            End Function

            ''' <summary>
            ''' True when this entry's column under the same key as the second table row equals adb,
            ''' compared through ResultSetColumn.Equals. adb must be assigned before this is called.
            ''' </summary>
            Public Function adi(a As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                Return SqlDocQueries.ResultSetColumn.Equals(adf.ada.ProcessColumn(n.nk(-421632615), a, True), adb)
            End Function

        End Class

    End Class

#End Region


End Class
