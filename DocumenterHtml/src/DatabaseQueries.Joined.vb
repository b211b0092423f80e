' The documenter field of the DatabaseQueries parts that read it as DatabaseQueriesDocumenter (set in the constructor).
Partial Public Class DatabaseQueries

    Private DatabaseQueriesDocumenter As DocumenterHtml

    ' The column headers of the files page, read by GetHeader.
    Private Function ReturnsColumns(query As String, column As String, queries As SqlDocQueries.QueryList) As String
        Return GetHeader(query, column, queries)
    End Function

End Class
