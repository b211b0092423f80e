' Renders one view column as an HTML page, writes it beneath the store directory and returns the
' page's path relative to that directory. The page is built as a VB XML literal: header and value
' cells come from ResultSetColumn.GetHeader and GetValue applied to ProcessColumn results for
' named fields of columnItem. The view's Name is taken from viewItem, while the output path comes
' from columnItem's View_Name and Id fields. If building or writing fails, the run is flagged and
' logged, and an error page is written to the same path instead; if that also fails, a main error
' page result is returned.
Option Strict On
Option Explicit On

Imports DocumenterTypes.DocumentationTypes
Imports DocumenterTypes.StringOpts

Imports SqlDocQueries.SqlDocEnums
Imports SqlTools.SqlExtractionEnums
Imports DocumenterTypes
Imports ErrorLibrary

Partial Public Class Views

    ''' <summary>
    ''' Both parameters are only read here. Neither is reassigned, despite being passed ByRef.
    ''' columnItem supplies every table cell and the output path, and viewItem supplies only the
    ''' link back to the parent view page.
    ''' </summary>
    Private Function WriteViewColumnPage(ByRef columnItem As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), _
                 ByRef viewItem As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String

        ' Declared outside the Try but assigned only inside it, so the Catch branch never reads it
        ' and builds its own error page instead.
        Dim page As XElement

        ' Any exception from a field lookup, the type conversion, the helpers or the write drops
        ' into the Catch below, so a single bad column never stops the caller's loop.
        Try
            ' Embedded string values are inserted as escaped text by LINQ to XML, so markup
            ' characters in names or descriptions cannot break the page. Helper results such as
            ' ReturnTrueFalseImage and ReturnExtendedProperty are embedded directly as page
            ' content. The relative links assume the file sits two folders below the store root.
            ' For example, a file written to /dataStructures/Orders/7.html resolves
            ' ../../style.css to the root stylesheet. For a view named Orders, the view link
            ' ../Orders.html resolves to /dataStructures/Orders.html.
            page =
                    <html>
                        <head>
                            <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                            <link rel="stylesheet" href="../../style.css" type="text/css"/>
                            <title>View column</title>
                        </head>
                        <body>
                            <h1><img src="../../images/view.png" alt="View"/>View column: <%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", columnItem)) %></h1>
                            <h2>Column details</h2>
                            <table class="apple_tablestyle">
                                <tr>
                                    <th>Property</th>
                                    <th>Column</th>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Id", columnItem)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Id", columnItem)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Name", columnItem)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", columnItem)) %></td>
                                </tr>
                                <tr>
                                    <td>Data Type</td>
                                    <td><%= CommonHtmlDocumentationHelper.ConvertToNativeDataType( _
                                                SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("DataTypeId", columnItem)), _
                                                SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("MaxLength", columnItem)), _
                                                SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Precision", columnItem)), _
                                                SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Scale", columnItem))) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Description", columnItem)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Description", columnItem)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("ResultOrder", columnItem)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("ResultOrder", columnItem)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("ColumnName", columnItem)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("ColumnName", columnItem)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Join", columnItem)) %></td>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Join", columnItem)) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("IsNullable", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("IsNullable", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Return", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Return", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("Filter", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Filter", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("OrderAsc", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("OrderAsc", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("OrderDesc", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("OrderDesc", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("ExcludeView", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("ExcludeView", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("ExcludeProcedure", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("ExcludeProcedure", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("ExcludeFunction", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("ExcludeFunction", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("IsPrimaryKey", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("IsPrimaryKey", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("CanInsert", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("CanInsert", columnItem)), 4) %></td>
                                </tr>
                                <tr>
                                    <td><%= SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("CanUpdate", columnItem)) %></td>
                                    <td><%= DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("CanUpdate", columnItem)), 4) %></td>
                                </tr>
                            </table>
                            <h2>Extended properties</h2>
                            <%= DocumenterHelper.ReturnExtendedProperty( _
                                    SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("AdditionalInformation", columnItem)), _
                                    SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("AllScripts", columnItem))) %>
                            <div id="apple_codebox">Definition</div>
                            <a href=<%= "../" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", viewItem)) & ".html" %>>View: <%= SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", viewItem)) %></a>
                            <br/>
                            <a href="../../index.html">Back to index</a>
                        </body>
                    </html>
            ' Writes the finished page under StoreDirectory at
            ' /dataStructures/<View_Name>/<Id>.html. If View_Name is Orders and Id is 7, the file
            ' is /dataStructures/Orders/7.html. Because the folder comes from View_Name while the
            ' back link uses viewItem's Name, the two must name the same view for the link to
            ' resolve.
            DocumenterHelper.PathConcat(ViewsDocumenter.DbName, page, ViewsDocumenter.StoreDirectory.FullName, String.Concat("/dataStructures/", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("View_Name", columnItem)), "/", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Id", columnItem)), ".html"), False)

            ' Rebuilds exactly the expression used for the write, so the returned path names the
            ' file just written. Any change to the folder layout must be made here, at the write
            ' above and in both fallback lines below.
            Return String.Concat("/dataStructures/", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("View_Name", columnItem)), "/", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Id", columnItem)), ".html")

        Catch ex As Exception
            ' Sets the shared flag before logging, so the overall run is reported as having errors
            ' even though this method still returns a usable path.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("Failed to process view.", "Failed to process view named: ", ex))

            ' A nested Try is needed because the fallback re-reads View_Name and Id from
            ' columnItem, and that lookup may be the very thing that failed.
            Try

                ' Writes a generic error page to the same path the normal page would have used.
                ' Links built elsewhere from the returned path therefore still lead to a page
                ' rather than a missing file.
                DocumenterHelper.PathConcat(ViewsDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Failed to process a view item"), ViewsDocumenter.StoreDirectory.FullName, String.Concat("/dataStructures/", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("View_Name", columnItem)), "/", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Id", columnItem)), ".html"), False)
                ' Returns the same relative path as the success branch, so the caller cannot tell
                ' from the return value alone that an error page was written; only HasErrors and
                ' the log record it.
                Return String.Concat("/dataStructures/", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("View_Name", columnItem)), "/", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Id", columnItem)), ".html")

            Catch ex2 As Exception
                ' Last resort when even the path cannot be rebuilt. Whatever ReturnMainErrorPage
                ' produces for 3 is returned in place of a page path.
                Return DocumenterHelper.ReturnMainErrorPage(3)
            End Try

        End Try

    End Function

End Class
