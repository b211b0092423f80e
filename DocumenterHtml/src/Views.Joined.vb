Imports SqlDocQueries

' The member of Views that the views section of DocumenterHtml.CreateSections calls.
Partial Public Class Views

    ' The column the extended property notes of Views.ExtendedPropertyPage are recognised by.
    Private Const OBJECT_NAME As String = "object_name"

    ' The column header look-up of the view parts, under its several names: GetColumnAlias.
    Private Function ViewsColumnHeader(query As String, column As String, queries As QueryList) As String
        Return GetColumnAlias(query, column, queries)
    End Function

    Private Function MakeNameDescriptionLink(query As String, column As String, queries As QueryList) As String
        Return GetColumnAlias(query, column, queries)
    End Function

    ''' <summary>
    ''' The column rows of one documented view: the Views_Columns results keyed by the view's
    ''' ReferenceObject.
    ''' </summary>
    Public Function ProcessItem(view As ResultSet, queries As QueryList) As Dictionary(Of Integer, ResultSet)
        Return ProcessQuery("Views_Columns", queries, QueryType.ComplexQuery, ViewsDocumenter.DbName, view.ReferenceObject)
    End Function

End Class
