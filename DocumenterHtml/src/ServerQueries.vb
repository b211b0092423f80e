' Reads result sets and column metadata for server-level queries from a QueryList that has already
' been run, using the DocumenterHtml instance passed to the constructor for its DbName and
' ServerVersion. ProcessQuery picks the result set by query type, ContainsKey checks for results
' first, and ProcessColumn and GetHeaderStringFromXML then read single columns or headers. On
' failure each helper sets the shared DocumenterHtml.HasErrors flag, logs a DocumenterException
' and returns Nothing or False, so callers must check for those values rather than expect
' exceptions.
Imports SqlTools
Imports SqlTools.Data
Imports SqlTools.Data.Query
Imports SqlTools.Data.Query.Conditional
Imports SqlTools.Data.Schema
Imports SqlTools.Utility

Imports DocumenterHtmlExtensions
Imports DocumenterTypes
Imports TypeConversion
Imports TestSwitches
Imports ErrorLibrary
Imports SqlDocQueries
Imports SqlDocQueries.Query.Queries

Partial Public Class ServerQueries

#Region "Fields"

    Public Const Db As String = "master"
    ''' <summary>
    ''' Set only by the constructor; every helper reads DbName or ServerVersion from it, so it must
    ''' be non-null before any helper is called.
    ''' </summary>
    Public _Documenter As DocumenterHtml = Nothing

#End Region

    Public Sub New(ByRef doc As DocumenterHtml)
        _Documenter = doc
    End Sub

#Region "Query Processing Helpers"

    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, _
    qt As QueryType, ByRef DbName As String, ByRef key As String) As Dictionary(Of Integer, SqlDocQueries.ResultSet)
        Try
            Dim results As Dictionary(Of Integer, SqlDocQueries.ResultSet) = Nothing
            ' A query type other than these two leaves results as Nothing, which is then
            ' logged as a null result. The results are read under the documenter's DbName, the
            ' server-objects name the server queries store them under, whatever DbName is passed.
            If qt = QueryType.SimpleQuery Then
                results = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery)().Results(_Documenter.DbName)
            End If
            If qt = QueryType.ComplexQuery Then
                ' Complex results hold a nested dictionary keyed by string, and key picks one
                ' entry; a key that is absent makes the indexer throw, and the catch below logs
                ' that with the query name and server version.
                results = CType(queries.QueryDictionary(query).QueryAs(Of ComplexResultQuery)().Results(_Documenter.DbName), Dictionary(Of String, Dictionary(Of Integer, SqlDocQueries.ResultSet)))(key)
            End If
            ' This path is for a lookup that succeeds but yields Nothing, including an unhandled
            ' query type; it logs without the query name, unlike the catch.
            If results Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(_Messages.NullQueryResult, _Messages.NullQueryResult2 _
                ))
            End If
            Return results

        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(_Messages.NullQueryResult, String.Format(_Messages.NullQueryResult4, query, _Documenter.ServerVersion), ex _
            ))
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Unlike ProcessQuery, this checks the DbName passed in, not the documenter's. It returns
    ''' False for a null list, an unknown query name or any query type other than the two handled.
    ''' </summary>
    Private Function ContainsKey(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String, ByRef key As String) As Boolean
        Try
            If queries Is Nothing Then Return False
            If qt = QueryType.SimpleQuery Then
                If queries.QueryDictionary.ContainsKey(query) Then
                    Return queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery)().Results.ContainsKey(DbName)
                End If
                Return False

            End If
            If qt = QueryType.ComplexQuery Then
                If queries.QueryDictionary.ContainsKey(query) Then
                    Return queries.QueryDictionary(query).QueryAs(Of ComplexResultQuery)().Results.ContainsKey(DbName)
                End If
                Return False

            End If
        Catch expt As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(_Messages.QueryResultKeyMissing, String.Format(_Messages.KeyMissing3, query), expt _
            ))
        End Try
        Return False
    End Function

    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As ResultSetColumn
        ' Declared outside the Try so the catch message can still name the query.
        Dim queryName As String = String.Empty
        Try
            queryName = rs.Value.QueryName
            Dim c As Object = Nothing
            If Not rs.Value Is Nothing Then
                c = rs.Value.GetColumnByName(column)
            End If
            ' A missing column is logged but not thrown; the CType below turns Nothing into a
            ' Nothing result.
            If c Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(_Messages.FieldsColumnNotInResultSet, String.Format(_Messages.AttemptingToAccessColumnNotInRS, column, queryName, _Documenter.ServerVersion) _
                ))
            End If
            ' An object that is not a ResultSetColumn throws InvalidCastException here, which is
            ' logged by the catch.
            Return CType(c, ResultSetColumn)
        Catch expt As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(_Messages.FieldsColumnNotInResultSet, String.Format(_Messages.AttemptingToAccessColumnNotInRS, column, queryName, _Documenter.ServerVersion), expt _
            ))
        End Try
        Return Nothing
    End Function

#End Region
#Region "XML Processing"

    ''' <param name="query">Name of the query</param>
    ''' <param name="column">column name</param>
    ''' <param name="queries">QueryList object with all the queries in it already exec-ed</param>
    Private Function GetHeaderStringFromXML(ByRef query As String, ByRef column As String, ByRef queries As QueryList) As String
        Try
            ' Reads the header from the query's defined result set, not from executed results. An
            ' unknown query or column throws here and is logged by the catch.
            Dim str = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(column).Header
            Return str
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(_Messages.XMLColumnAccessErr, String.Format(_Messages.XMLColumnAccessErr4, query, column, _Documenter.ServerVersion), ex))
        End Try
        ' Reached only after a logged failure.
        Return Nothing
    End Function

#End Region

End Class
