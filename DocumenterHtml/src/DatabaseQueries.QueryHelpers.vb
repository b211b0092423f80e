' These helpers fetch a named query's results for one database, pick a column out of a result set,
' and read a column header from a query's definition. Every failure is turned into a logged
' DocumenterException and a Nothing result, and sets the shared DocumenterHtml.HasErrors flag. The
' result sets that ProcessQuery returns come in the same KeyValuePair shape that ProcessColumn
' takes. The error messages take the database name and server version from the documenter field.
Imports DocumenterHtml.QueryEnums
Imports ErrorLibrary
Imports SqlDocQueries.Query
Imports SqlDocQueries.Query.Interfaces
Imports DocumenterTypes
Partial Public Class DatabaseQueries
    Private documenter As DocumenterHtml
    ''' <summary>
    ''' Returns the named column, or Nothing when there is no result set, the column is missing, or
    ''' the lookup fails.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), Optional ByVal exceptionThrow As Boolean = True) As SqlDocQueries.ResultSetColumn
        Dim rsName As String = String.Empty
        Try
            If rs.Value IsNot Nothing Then
                rsName = rs.Value.QueryName
            End If
            Dim oResult As Object = Nothing
            If rs.Value IsNot Nothing Then
                oResult = rs.Value.GetColumnByName(column)
            End If
            ' A missing column is logged only when exceptionThrow is True; with False, a missing
            ' column quietly returns Nothing and leaves HasErrors unchanged.
            If oResult Is Nothing And exceptionThrow Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(ErrorStrings.Text(-421630504), String.Format(ErrorStrings.Text(-421639974), column, rsName, documenter.DbName, documenter.ServerVersion), Nothing))
            End If
            ' If the found object is not a ResultSetColumn, the cast throws and the Catch logs it
            ' and returns Nothing.
            Return DirectCast(oResult, SqlDocQueries.ResultSetColumn)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(ErrorStrings.Text(-421630504), String.Format(ErrorStrings.Text(-421640058), column, rsName, documenter.DbName, documenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    Public Function ProcessQuery(ByRef query As String, ByRef queries As SqlDocQueries.QueryList, ByVal qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, SqlDocQueries.ResultSet)
        Try
            Dim DR As Dictionary(Of Integer, SqlDocQueries.ResultSet) = Nothing
            ' Only SimpleQuery is handled; any other QueryType leaves DR as Nothing, which is then
            ' logged as an error.
            If qt = QueryType.SimpleQuery Then

                ' The query's results are keyed by database name, so each database has its own
                ' numbered result sets.
                DR = DirectCast(queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName), Dictionary(Of Integer, SqlDocQueries.ResultSet))
            End If
            If DR Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(ErrorStrings.Text(-421630491), ErrorStrings.Text(-421640139), Nothing))
            End If

            Return DR
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(ErrorStrings.Text(-421630491), String.Format(ErrorStrings.Text(-421637930), query, documenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    Private Function GetHeader(ByRef query As String, ByRef resultSet As String, ByRef queries As SqlDocQueries.QueryList) As String
        Try
            ' The header comes from the query's defined result-set columns, not from executed
            ' results.
            Dim header As String = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(resultSet).Header
            Return header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(ErrorStrings.Text(-421630537), String.Format(ErrorStrings.Text(-421637984), query, resultSet, documenter.DbName, documenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function
End Class
