' Renders a detail page for one server row: it runs a query list through ProcessQuery, builds an
' XElement tree whose cells are read from the server row and from the matching query rows, and
' writes the tree under the documenter's store directory through DocumenterHelper.PathConcat. The
' returned string is built from a server-row value. Any failure sets the shared
' DocumenterHtml.HasErrors flag, logs the exception and tries to store an error page instead. If
' even that fails, the string from ReturnMainErrorPage is returned.
Imports DocumenterTypes
Imports SqlDocQueries
Imports SqlTools

Partial Public Class ServerQueries

  ''' <summary>
  ''' serverRow has the same key/ResultSet shape as each entry of the dictionary that ProcessQuery
  ''' returns, which is why ProcessColumn can read both serverRow and the rows of results.
  ''' </summary>
  Private Function BuildServerPage(serverRow As KeyValuePair(Of Integer, ResultSet), queries As QueryList) As String

    ' Every path that reaches the Return assigns this: once on success, or in one of the two catch
    ' branches.
    Dim result As String
    Dim page As System.Xml.Linq.XElement
    Dim results As Dictionary(Of Integer, ResultSet)

    ' Every element and attribute name below is taken from this one namespace. XNamespace.GetName
    ' hands back the same atomized XName for equal local names, so one name object can be reused
    ' across many cells.
    Dim PageType As System.Xml.Linq.XNamespace = _
      System.Xml.Linq.XNamespace.Get("")

    Dim htmlName As System.Xml.Linq.XName = PageType.GetName("")
    Dim headName As System.Xml.Linq.XName = PageType.GetName("")
    Dim metaName As System.Xml.Linq.XName = PageType.GetName("")
    Dim metaFirstAttributeName As System.Xml.Linq.XName = PageType.GetName("")
    Dim metaSecondAttributeName As System.Xml.Linq.XName = PageType.GetName("")
    Dim linkName As System.Xml.Linq.XName = PageType.GetName("")
    Dim linkFirstAttributeName As System.Xml.Linq.XName = PageType.GetName("")
    Dim linkSecondAttributeName As System.Xml.Linq.XName = PageType.GetName("")
    Dim linkThirdAttributeName As System.Xml.Linq.XName = PageType.GetName("")
    Dim titleName As System.Xml.Linq.XName = PageType.GetName("")
    Dim bodyName As System.Xml.Linq.XName = PageType.GetName("")
    Dim captionName As System.Xml.Linq.XName = PageType.GetName("")
    Dim imageName As System.Xml.Linq.XName = PageType.GetName("")
    Dim imageFirstAttributeName As System.Xml.Linq.XName = PageType.GetName("")
    Dim imageSecondAttributeName As System.Xml.Linq.XName = PageType.GetName("")
    Dim headingName As System.Xml.Linq.XName = PageType.GetName("")
    Dim tableName As System.Xml.Linq.XName = PageType.GetName("")
    Dim rowName As System.Xml.Linq.XName = PageType.GetName("")
    Dim headerCellName As System.Xml.Linq.XName = PageType.GetName("")
    Dim cellName As System.Xml.Linq.XName = PageType.GetName("")
    Dim footerName As System.Xml.Linq.XName = PageType.GetName("")
    Dim footerAttributeName As System.Xml.Linq.XName = PageType.GetName("")
    ' The script element later reuses linkSecondAttributeName rather than a name of its own, so
    ' renaming that attribute changes both the link and the script.
    Dim scriptName As System.Xml.Linq.XName = PageType.GetName("")

    Try
      ' This runs before any tree building. If the query throws, no page is written and control
      ' jumps straight to the error handling.
      results = ProcessQuery("", queries, QueryType.Normal, "", Nothing)

      ' The whole tree is one expression. The first child holds three elements. The second holds
      ' the caption, three heading/table pairs, the footer and the script, in that order. The
      ' second table's data rows come from a LINQ query over results that keeps items whose chosen
      ' column equals the matching column of serverRow, giving one four-cell row per match. With
      ' no match, that table holds only its header row. XElement enumerates the query while it is
      ' constructed. Every ProcessColumn call re-reads serverRow, and no value is cached.
      page = New System.Xml.Linq.XElement(htmlName,
        New System.Xml.Linq.XElement(headName,
          New System.Xml.Linq.XElement(metaName,
            New System.Xml.Linq.XAttribute(metaFirstAttributeName, ""),
            New System.Xml.Linq.XAttribute(metaSecondAttributeName, "")),
          New System.Xml.Linq.XElement(linkName,
            New System.Xml.Linq.XAttribute(linkFirstAttributeName, ""),
            New System.Xml.Linq.XAttribute(linkSecondAttributeName, ""),
            New System.Xml.Linq.XAttribute(linkThirdAttributeName, "")),
          New System.Xml.Linq.XElement(titleName, "")),
        New System.Xml.Linq.XElement(bodyName,
          New System.Xml.Linq.XElement(captionName,
            New System.Xml.Linq.XElement(imageName,
              New System.Xml.Linq.XAttribute(imageFirstAttributeName, ""),
              New System.Xml.Linq.XAttribute(imageSecondAttributeName, "")),
            "",
            ResultSetColumn.GetValue(ProcessColumn("", serverRow))),
          New System.Xml.Linq.XElement(headingName, ""),
          New System.Xml.Linq.XElement(tableName,
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(headerCellName, ""),
              New System.Xml.Linq.XElement(headerCellName, "")),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetHeader(ProcessColumn("", serverRow))),
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", serverRow)))),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ""),
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", serverRow)))),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetHeader(ProcessColumn("", serverRow))),
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", serverRow)))),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetHeader(ProcessColumn("", serverRow))),
              New System.Xml.Linq.XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn("", serverRow)) = "", "", ""), 2))),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetHeader(ProcessColumn("", serverRow))),
              New System.Xml.Linq.XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn("", serverRow)) = "", "", ""), 2))),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetHeader(ProcessColumn("", serverRow))),
              New System.Xml.Linq.XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", serverRow)), 2))),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetHeader(ProcessColumn("", serverRow))),
              New System.Xml.Linq.XElement(cellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", serverRow)), 2))),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetHeader(ProcessColumn("", serverRow))),
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", serverRow)))),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetHeader(ProcessColumn("", serverRow))),
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", serverRow))))),
          New System.Xml.Linq.XElement(headingName, ""),
          New System.Xml.Linq.XElement(tableName,
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(headerCellName, GetColumnHeader("", "", queries)),
              New System.Xml.Linq.XElement(headerCellName, GetColumnHeader("", "", queries)),
              New System.Xml.Linq.XElement(headerCellName, GetColumnHeader("", "", queries)),
              New System.Xml.Linq.XElement(headerCellName, GetColumnHeader("", "", queries))),
            From item In results
            Where ResultSetColumn.GetValue(ProcessColumn("", item)) = ResultSetColumn.GetValue(ProcessColumn("", serverRow))
            Select New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", item))),
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", item))),
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", item))),
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", item))))),
          New System.Xml.Linq.XElement(headingName, ""),
          New System.Xml.Linq.XElement(tableName,
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(headerCellName, "")),
            New System.Xml.Linq.XElement(rowName,
              New System.Xml.Linq.XElement(cellName, ResultSetColumn.GetValue(ProcessColumn("", serverRow))))),
          New System.Xml.Linq.XElement(footerName,
            New System.Xml.Linq.XAttribute(footerAttributeName, ""),
            ""),
          New System.Xml.Linq.XElement(scriptName,
            New System.Xml.Linq.XAttribute(linkSecondAttributeName, ""),
            "")))

      ' Writes the finished tree to StoreDirectory with a name built around a serverRow value. The
      ' last argument is True here and False when the error page is written.
      DocumenterHelper.PathConcat(String.Empty, page, _Documenter.StoreDirectory.FullName, "" & ResultSetColumn.GetValue(ProcessColumn("", serverRow)) & "", True)

      ' The returned string is assembled only after the write succeeds. A failure in PathConcat
      ' therefore sends control to the catch, and the caller receives the error-path string
      ' instead.
      result = "" & ResultSetColumn.GetValue(ProcessColumn("", serverRow)) & ""

    Catch ex As Exception
      ' This shared flag is only set here, never cleared. One failed server page leaves it True
      ' for the rest of the run.
      DocumenterHtml.HasErrors = True

      ' Wrapping the original exception as the inner exception keeps its details in the log.
      ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException("", "", ex))

      ' This is a nested Try because the error path reads serverRow again. If that same read
      ' caused the first failure, it will throw again here.
      Try
        DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(""), _Documenter.StoreDirectory.FullName, "" & ResultSetColumn.GetValue(ProcessColumn("", serverRow)).ToString() & "", False)

        result = "" & ResultSetColumn.GetValue(ProcessColumn("", serverRow)).ToString() & ""

      Catch ex2 As Exception
        ' Last resort when even the error page cannot be stored or named. In this case the result
        ' no longer depends on serverRow.
        result = DocumenterHelper.ReturnMainErrorPage(2)
      End Try

    End Try

    Return result

  End Function
End Class
