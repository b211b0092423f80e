Partial Public Class DatabaseQueries

    Private newdoc As DocumenterHtml = Nothing

    Public Sub New(ByRef doc As DocumenterHtml)
        newdoc = doc
        documenter = doc
        DatabaseQueriesDocumenter = doc
    End Sub

    Public Function General() As String
        If newdoc.FormattedServerVersion() = SqlTools.SqlServerVersion.v2000 Then
            Return buildDatabaseXml()
        ElseIf newdoc.FormattedServerVersion() >= SqlTools.SqlServerVersion.v2005 Then
            Return GetDatabasesByFileSize()
        End If
        ' Any version other than 2000, or 2005 and later, yields Nothing, so callers must check
        ' before using it.
        Return Nothing
    End Function

End Class
