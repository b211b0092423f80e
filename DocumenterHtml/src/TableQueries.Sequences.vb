' Builds one HTML documentation page for a database sequence and returns the link to that page.
' The sequence's own row supplies the page title and the Properties table. A separate
' SequenceDefinition content query, run against the current database, supplies the rows of the
' Details table. A schema row passed in alongside supplies the back link. Failures are logged and
' fall back in two steps: first to a per-sequence error page, then to the main error page, so the
' first exception does not propagate to the caller.
Imports System.Linq
Imports ErrorLibrary
Imports SqlDocQueries
Imports DocumenterTypes
Imports DocumenterHtml.DocumenterHelper
Imports DocumenterHtml.QueryProcessor
Imports SqlTools
Imports System.Xml.Linq

Partial Public Class TableQueries

#Region " Declarations "
#End Region

    '#************************************************************************************************
    '#* Sequence Definition Section
    '#************************************************************************************************

#Region " Sequence Functions "

    ''' <summary>
    ''' c is the sequence row and d the schema row, both read by column name through ProcessColumn,
    ''' while r is passed unchanged to ProcessQuery. On success the result is a link string built
    ''' from c's Id and Owner; for example, Id 7 and Owner dbo give Sequences/Sequence_7_dbo.html.
    ''' </summary>
    Private Function SequenceContent(ByVal c As KeyValuePair(Of Integer, ResultSet), _
                                     ByVal r As QueryList, _
                                     ByVal d As KeyValuePair(Of Integer, ResultSet)) As Object

        Dim doc As XElement

        ' Querying, building and saving share one Try, so a failure at any of these stages goes to
        ' the error page path. The success link is returned only after PathConcat has returned.
        Try
            ' Runs the SequenceDefinition content query for the database named in
            ' TableQueriesDocumenter.DbName. The result is keyed by row index and may include an
            ' entry under QueryIndex.HeaderRow alongside the data rows.
            Dim rl As Dictionary(Of Integer, ResultSet) = _
                ProcessQuery(QueryName.SequenceDefinition, _
                                         r, _
                                         QueryType.Content, _
                                         TableQueriesDocumenter.DbName, _
                                         Nothing)

            ' Drops the header entry so the Details table gets one tr per data row only. The query
            ' is deferred and is enumerated when the XML literal below embeds it. An empty result
            ' yields a Details table with just its heading row.
            Dim ql = From rl1 In rl _
                     Where rl1.Key <> QueryIndex.HeaderRow _
                     Select rl1

            ' Each Properties row takes its label from GetHeader and its value from GetValue on
            ' the same column of c. Flag-style columns are passed through ReturnTrueFalseImage
            ' rather than shown raw, while names, dates and numbers are shown as GetValue returns
            ' them. StartValue and CurrentValue appear twice: here from c, and in Details from the
            ' query rows. The stylesheet, images and links use a ../ prefix, so they resolve only
            ' if the page sits one folder below the one holding Style.css, index.html and the
            ' Schema_{Id}.html pages.
            doc = <html>
                      <head>
                          <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                          <link rel="stylesheet" href="../Style.css" type="text/css"/>
                          <title>Sequence</title>
                      </head>
                      <body>
                          <h1>
                              <img src="../Images/Sequence.png" alt="Sequence"/>Sequence: <%= ProcessColumn("Name", c, "Sequence").GetValue() %>
                          </h1>
                          <h2>Properties</h2>
                          <table class="Properties">
                              <tr>
                                  <th>Property</th>
                                  <th>Value</th>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("Name", c, "Sequence").GetHeader() %></td>
                                  <td><%= ProcessColumn("Name", c, "Sequence").GetValue() %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("Owner", c, "Sequence").GetHeader() %></td>
                                  <td><%= ProcessColumn("Owner", c, "Sequence").GetValue() %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("TypeName", c, "Sequence").GetHeader() %></td>
                                  <td><%= ProcessColumn("TypeName", c, "Sequence").GetValue() %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("IsMsShipped", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("IsMsShipped", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("CreateDate", c, "Sequence").GetHeader() %></td>
                                  <td><%= ProcessColumn("CreateDate", c, "Sequence").GetValue() %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("IsPublished", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("IsPublished", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("IsSchemaPublished", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("IsSchemaPublished", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("IsCycling", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("IsCycling", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("StartValue", c, "Sequence").GetHeader() %></td>
                                  <td><%= ProcessColumn("StartValue", c, "Sequence").GetValue() %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("IsCached", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("IsCached", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("IsExhausted", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("IsExhausted", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("HasMinimum", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("HasMinimum", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("HasMaximum", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("HasMaximum", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("HasCacheSize", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("HasCacheSize", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("IsUserType", c, "Sequence").GetHeader() %></td>
                                  <td><%= DocumenterHelper.ReturnTrueFalseImage(ProcessColumn("IsUserType", c, "Sequence").GetValue(), 4) %></td>
                              </tr>
                              <tr>
                                  <td><%= ProcessColumn("CurrentValue", c, "Sequence").GetHeader() %></td>
                                  <td><%= ProcessColumn("CurrentValue", c, "Sequence").GetValue() %></td>
                              </tr>
                          </table>
                          <h2>Extended Properties</h2>
                          <%= DocumenterHelper.ReturnExtendedProperty(ProcessColumn("ExtendedName", c, "Sequence").GetValue(), _
                                                                      ProcessColumn("ExtendedValue", c, "Sequence").GetValue()) %>
                          <h2>Details</h2>
                          <table>
                              <tr>
                                  <th>Start Value</th>
                                  <th>Increment</th>
                                  <th>Minimum</th>
                                  <th>Maximum</th>
                                  <th>Cache Size</th>
                                  <th>Current Value</th>
                              </tr>
                              <%= From rw In ql _
                                  Select <tr>
                                             <td><%= ProcessColumn("StartValue", rw, "Sequence").GetValue() %></td>
                                             <td><%= ProcessColumn("Increment", rw, "Sequence").GetValue() %></td>
                                             <td><%= ProcessColumn("MinimumValue", rw, "Sequence").GetValue() %></td>
                                             <td><%= ProcessColumn("MaximumValue", rw, "Sequence").GetValue() %></td>
                                             <td><%= ProcessColumn("CacheSize", rw, "Sequence").GetValue() %></td>
                                             <td><%= ProcessColumn("CurrentValue", rw, "Sequence").GetValue() %></td>
                                         </tr> %>
                          </table>
                          <p class="Footer">Sequence documentation</p>
                          <a href=<%= "../Schema_" & ProcessColumn("Id", d, "Schema").GetValue() & ".html" %>>Back to schema <%= ProcessColumn("Name", d, "Schema").GetValue() %></a>
                          <br/>
                          <a href="../index.html">Home</a>
                      </body>
                  </html>

            ' Saves the page under the store directory as Sequence_{Id}_{Owner}.html. Id and Owner
            ' are concatenated as returned, so the file name is only as unique as that pair.
            DocumenterHelper.PathConcat(TableQueriesDocumenter.DbName, doc, TableQueriesDocumenter.StoreDirectory.FullName, _
                                        "Sequence_" & _
                                        ProcessColumn("Id", c, "Sequence").GetValue() & _
                                        "_" & _
                                        ProcessColumn("Owner", c, "Sequence").GetValue() & _
                                        ".html", False)

            ' The returned link repeats the saved file name with a Sequences/ prefix. The two
            ' names must be kept in step, or links to this page will not find the file.
            SequenceContent = "Sequences/Sequence_" & _
                              ProcessColumn("Id", c, "Sequence").GetValue() & _
                              "_" & _
                              ProcessColumn("Owner", c, "Sequence").GetValue() & _
                              ".html"

        Catch ex As Exception
            ' Marks the whole run as having errors and logs the cause under this method's name
            ' before attempting the fallback page.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("TableQueries.SequenceContent", "Error creating the sequence page.", ex))

            ' Second level: writes a generic sequence error page named
            ' SequenceError_{Id}_{Owner}.html, so a failed sequence still gets a page to link to
            ' under a name distinct from a successful one. This reads c's Id and Owner again; if
            ' reading those is what failed, the inner Catch takes over.
            Try
                DocumenterHelper.PathConcat(TableQueriesDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Sequence"), TableQueriesDocumenter.StoreDirectory.FullName, _
                                            "SequenceError_" & _
                                            ProcessColumn("Id", c, "Sequence").GetValue() & _
                                            "_" & _
                                            ProcessColumn("Owner", c, "Sequence").GetValue() & _
                                            ".html", False)

                SequenceContent = "Sequences/SequenceError_" & _
                                  ProcessColumn("Id", c, "Sequence").GetValue() & _
                                  "_" & _
                                  ProcessColumn("Owner", c, "Sequence").GetValue() & _
                                  ".html"

            Catch ex1 As Exception
                ' Last resort when the error page cannot be named or written. The link comes from
                ' ReturnMainErrorPage, and this second failure is not logged.
                SequenceContent = DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try

    End Function


#End Region

End Class
