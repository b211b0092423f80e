' Holds the shared state and helpers that the queue list and detail methods use. Both read result
' rows only through ProcessColumn and run queries only through ProcessQuery. These two, and the
' header lookup, log problems, set DocumenterHtml.HasErrors and return Nothing rather than throw,
' so the page builders carry on with gaps.
Imports SqlDocQueries

Partial Public Class Queues
    ''' <summary>
    ''' The documenter whose queries, database name, server version and output directory the methods
    ''' read; the constructor sets it.
    ''' </summary>
    Private doc As DocumenterHtml = Nothing
    Public Sub New(ByRef doc As DocumenterHtml)
        Me.doc = doc
    End Sub

    ''' <summary>
    ''' Used to process and get a column.
    ''' </summary>
    ''' <param name="column">The column name</param>
    ''' <param name="rs">The current result set row.</param>
    ''' <remarks>This function provides logging and error handling so that individual parts do not have to.</remarks>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Starts empty so the message can still be built if reading the query name throws.
        Dim queryIdentifier As String = String.Empty
        Try
            queryIdentifier = rs.Value.QueryName
            ' A missing column is logged and Nothing is returned, the same as when an exception
            ' occurs; both paths log the same message text.
            Dim value = If(rs.Value Is Nothing, Nothing, rs.Value.GetColumnByName(column))
            If value Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim msg As String = String.Format("Column {0} in Query {1} for {2} {3} returned a null object.", column, queryIdentifier, doc.DbName, doc.ServerVersion)
                Dim dex As New DocumenterException(Reflection.MethodInfo.GetCurrentMethod().Name, msg, Nothing)
                ErrorLibrary.ErrorLogger.Log(dex)
            End If
            Return value
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            Dim msg As String = String.Format("Column {0} in Query {1} for {2} {3} returned a null object.", column, queryIdentifier, doc.DbName, doc.ServerVersion)
            Dim dex As New DocumenterException(Reflection.MethodInfo.GetCurrentMethod().Name, msg, ex)
            ErrorLibrary.ErrorLogger.Log(dex)
        End Try
        Return Nothing
    End Function

    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim rsds As Dictionary(Of Integer, ResultSet) = Nothing
            ' Only SimpleQuery is handled, and its results are picked by database name. Any other
            ' query type leaves rsds as Nothing, which is logged as a missing query.
            If qt = QueryType.SimpleQuery Then
                rsds = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName)
            End If
            If rsds Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim msg As String = "Query does not exist."
                Dim dex As New DocumenterException(Reflection.MethodInfo.GetCurrentMethod().Name, msg, Nothing)
                ErrorLibrary.ErrorLogger.Log(dex)
            End If
            Return rsds
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException(Reflection.MethodInfo.GetCurrentMethod().Name, String.Format("Could not find value for Query: {0} in Db Version: {1}.", query, doc.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    Private Function ReturnQueryDetailingCriteriaReturnTypePair(ByRef query As String, ByRef col As String, ByRef Queries As QueryList) As String
        Try
            ' The header comes from the query's declared result set in QueryDetails, not from the
            ' run results for this database. On failure Nothing is returned, and the header cell
            ' is left empty.
            Dim returnString As String = Queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(col).Header
            Return returnString
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException(Reflection.MethodInfo.GetCurrentMethod().Name, String.Format("Error Finding Query {0} Criteria{1} in DB {2} for Server: {3}.", query, col, doc.DbName, doc.ServerVersion), ex))
        End Try
        Return Nothing
    End Function
End Class
