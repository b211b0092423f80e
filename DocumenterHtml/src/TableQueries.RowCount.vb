' Produces the table row-count documentation page for the current database. QueryTable_RowCount
' gets the row-count query from the shared QueriesProxy, runs it, and keeps only the results for
' the selected tables. It wraps each result in an XML item and passes the document to
' DocumenterHelper.PathConcat with the "_RowCount" suffix. If anything fails, an error page is
' written under the same name instead.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Xml.Linq

Imports ObjectSelectorComponent
Imports ErrorLibrary
Imports DocumenterTypes
Imports SqlDocQueries


Imports System.Linq
Imports SD = SqlTools.SqlObjects.ScriptDom
Imports SqlDocQueries.QueriesProxy
Imports DhDic = System.Collections.Generic.Dictionary(Of String, MetaDataValue())

Imports H = DocumenterHtml.DocumenterHelper
Partial Public Class TableQueries

    Private Function QueryTable_RowCount() As String

        Dim result As XElement
        Try
            Dim tableRowCountQuery = TableQueriesDocumenter.QueriesProxy.GetQueries(DocumentedTypes.TableRowCount)
            ' With no row-count query configured, no page is produced and the caller gets Nothing
            ' instead of a path.
            If tableRowCountQuery Is Nothing Then Return Nothing


            Dim objectIds = TableQueriesDocumenter.QueriesProxy.GetSelectedObjectIds("Table")


            Dim rowCntResults = ProcessQuery("Table", tableRowCountQuery, QueryType.ResultSet, TableQueriesDocumenter.DbName, Nothing)
            ' The inner join drops any result whose key, converted to a string, matches no
            ' selected table id. If an id appears twice in objectIds, its result is emitted twice.
            Dim sortedResults = From resultPair In rowCntResults
                                Join objectId In objectIds
                                    On CStr(resultPair.Key) Equals objectId
                                Select resultPair


            If sortedResults.Count > 0 Then

                result = <DocumentationItems>

                         </DocumentationItems>

                For Each id_resSet In sortedResults
                    result.Add(
                    <ItemRoot><Row><Value><%= id_resSet.Value.FlattenRowData(Nothing) %></Value></Row></ItemRoot>)
                Next

                Return DocumenterHelper.PathConcat(TableQueriesDocumenter.DbName, result, TableQueriesDocumenter.StoreDirectory.FullName, "_RowCount", False)


            End If

            ' With no matching results, a document holding one empty ItemRoot is still written, so
            ' the "_RowCount" page exists even when it is empty.
            result = <DocumentationItems>
            </DocumentationItems>

            result.Add(<ItemRoot></ItemRoot>)

            Return DocumenterHelper.PathConcat(TableQueriesDocumenter.DbName, result, TableQueriesDocumenter.StoreDirectory.FullName, "_RowCount", False)
        Catch ex As Exception
            ' Sets the shared error flag before logging, so the failure is recorded even though an
            ' error page is still returned below.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("There was an error while processing row count.", "", ex))

            Return DocumenterHelper.PathConcat(TableQueriesDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Row Count"), TableQueriesDocumenter.StoreDirectory.FullName, "_RowCount", False)
        End Try
    End Function




End Class
