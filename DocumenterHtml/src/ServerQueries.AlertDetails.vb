' Builds one detail page from a single query result, saves it under the documenter's store
' directory and returns a relative link to it. Each cell is filled by looking up a named column in
' the result and taking its header or value. The cells are grouped into headed two-column tables,
' followed by the output of a second query and an SQL block. If building or saving fails, the
' error is logged and an error page is written under the same name instead. If even that fails, a
' shared main error page is returned.
Imports SqlDocQueries
Imports DocumenterTypes
Imports ErrorLibrary


Partial Public Class ServerQueries

  ''' <summary>
  ''' queryResult supplies every header and value on the page. queries is passed on to ProcessQuery
  ''' and BuildResultSetElements. The return value is the link that callers use to reach the written
  ''' file.
  ''' </summary>
  Private Function BuildServerQueryPage(queryResult As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
    ' Using the empty namespace keeps every element and attribute name below unqualified, so the
    ' page carries no namespace prefixes.
    Dim xmlNamespace = XNamespace.Get(String.Empty)
    Dim query As XName = xmlNamespace.GetName("query")
    Dim resultSets As XName = xmlNamespace.GetName("resultSets")
    Dim resultSet As XName = xmlNamespace.GetName("resultSet")
    Dim result As XName = xmlNamespace.GetName("result")
    Dim columnInformation As XName = xmlNamespace.GetName("columnInformation")
    Dim column As XName = xmlNamespace.GetName("column")
    Dim tableset As XName = xmlNamespace.GetName("tableset")
    Dim Name As XName = xmlNamespace.GetName("name")
    Dim row As XName = xmlNamespace.GetName("row")
    Dim rc As XName = xmlNamespace.GetName("_row_count")
    Dim columnInformationArray As XName = xmlNamespace.GetName("columnInformationArray")
    Dim resultSetarray As XName = xmlNamespace.GetName("resultSetarray")
    Dim errrror As XName = xmlNamespace.GetName("errrror")
    Dim detail As XName = xmlNamespace.GetName("detail")
    Dim detailValue As XName = xmlNamespace.GetName("detailValue")
    Dim heading As XName = xmlNamespace.GetName("heading")
    Dim table As XName = xmlNamespace.GetName("table")
    Dim tableRow As XName = xmlNamespace.GetName("tableRow")
    Dim headerCell As XName = xmlNamespace.GetName("headerCell")
    Dim cell As XName = xmlNamespace.GetName("cell")
    Dim footer As XName = xmlNamespace.GetName("footer")
    Dim footerKey As XName = xmlNamespace.GetName("footerKey")
    Dim script As XName = xmlNamespace.GetName("script")
    ' The whole build, the file write and the link are inside one Try. Any failure in a column
    ' lookup, conversion or helper call skips the write and goes to the error path below.
    Try

      ' This second query runs before the page is built. Its results are used only at the end of
      ' the page, where BuildResultSetElements renders them alongside the current result.
      Dim queryResults As Dictionary(Of Integer, ResultSet) = Me.ProcessQuery("Query01", queries, QueryType.LeftPane, "Query02", Nothing)
      ' These labels are used only for the "row" column. A lookup is done only after ContainsKey
      ' succeeds, so an unknown value gives an empty cell and never throws. Keys use the default
      ' case-sensitive comparison: "False" shows "Critical", but "false" shows nothing.
      Dim errorSorter As Dictionary(Of String, String) = New Dictionary(Of String, String)
      errorSorter.Add("True", "Success")
      errorSorter.Add("False", "Critical")
      errorSorter.Add("PROJECT", "Information")
      errorSorter.Add("FAILOVERDBM", "Information")


      ' These image names are used for Column16 and Column17, with the same ContainsKey guard. For
      ' example, "Live" gives "RaisedHandImage", and a value outside the eight keys gives an empty
      ' cell. Column04 does not use this table and builds its own argument instead.
      Dim errorImgSel As Dictionary(Of String, String) = New Dictionary(Of String, String)
      errorImgSel.Add("IgnoreWarnings", "CrowImage")
      errorImgSel.Add("True", "SuccessImage")
      errorImgSel.Add("False", "CriticalImage")
      errorImgSel.Add("PROJECT", "Lightbulb")
      errorImgSel.Add("FAILOVERDBM", "AoDbMirroringImage")
      errorImgSel.Add("Live", "RaisedHandImage")
      errorImgSel.Add("Hidden", "NoLongerLiveImage")
      errorImgSel.Add("Other", "OtherImage")


      ' The order of children here is the order on the page. Each cell looks up its column again
      ' for the header and for the value. Column04 passes "IgnoreWarnings" only when its value is
      ' exactly "True", and "NO" otherwise. An empty Column07 is shown as "Default". CInt on
      ' Column19 throws for an empty or non-numeric value, which sends the whole page to the error
      ' path. Every table opens with the same two header cells.
      Dim page As XElement = New XElement(query,
        New XElement(resultSets,
          New XElement(resultSet,
            New XAttribute(result, "Value01"),
            New XAttribute(columnInformation, "Value02")),
          New XElement(column,
            New XAttribute(tableset, "Value03"),
            New XAttribute(Name, "Value04"),
            New XAttribute(row, "Value05")),
          New XElement(rc, "Title")),
        New XElement(columnInformationArray,
          New XElement(resultSetarray,
            New XElement(errrror,
              New XAttribute(detail, "Value06"),
              New XAttribute(detailValue, "Value07")),
            "Caption",
            ResultSetColumn.GetValue(ProcessColumn("Column01", queryResult))),
          New XElement(heading, "Heading01"),
          New XElement(table,
            New XElement(tableRow,
              New XElement(headerCell, "Header01"),
              New XElement(headerCell, "Header02")),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column01", queryResult))),
              New XElement(cell, ResultSetColumn.GetValue(ProcessColumn("Column01", queryResult)))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column02", queryResult))),
              New XElement(cell, ResultSetColumn.GetValue(ProcessColumn("Column02", queryResult)))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("row", queryResult))),
              New XElement(cell, If(errorSorter.ContainsKey(ResultSetColumn.GetValue(ProcessColumn("row", queryResult))),
                                    errorSorter(ResultSetColumn.GetValue(ProcessColumn("row", queryResult))),
                                    String.Empty))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column04", queryResult))),
              New XElement(cell, DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn("Column04", queryResult)) = "True", "IgnoreWarnings", "NO"), 2))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column05", queryResult))),
              New XElement(cell, ResultSetColumn.GetValue(ProcessColumn("Column05", queryResult))))),
          New XElement(heading, "Heading02"),
          New XElement(table,
            New XElement(tableRow,
              New XElement(headerCell, "Header01"),
              New XElement(headerCell, "Header02")),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column06", queryResult))),
              New XElement(cell, ResultSetColumn.GetValue(ProcessColumn("Column06", queryResult)))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column07", queryResult))),
              New XElement(cell, If(ResultSetColumn.GetValue(ProcessColumn("Column07", queryResult)) <> String.Empty,
                                    ResultSetColumn.GetValue(ProcessColumn("Column07", queryResult)),
                                    "Default"))),
            CreateDetailRow(ResultSetColumn.GetHeader(ProcessColumn("Column08", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column08", queryResult))),
            CreateDetailRow(ResultSetColumn.GetHeader(ProcessColumn("Column09", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column09", queryResult))),
            CreateOptionRow(ResultSetColumn.GetHeader(ProcessColumn("Column10", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column10", queryResult))),
            CreateOptionRow(ResultSetColumn.GetHeader(ProcessColumn("Column11", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column11", queryResult))),
            CreateOptionRow(ResultSetColumn.GetHeader(ProcessColumn("Column12", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column12", queryResult))),
            CreateOptionRow(ResultSetColumn.GetHeader(ProcessColumn("Column13", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column13", queryResult)))),
          New XElement(heading, "Heading03"),
          New XElement(table,
            New XElement(tableRow,
              New XElement(headerCell, "Header01"),
              New XElement(headerCell, "Header02")),
            Me.CreateLinkedRow(ResultSetColumn.GetHeader(ProcessColumn("Column14", queryResult)),
                               ResultSetColumn.GetValue(ProcessColumn("Column14", queryResult)),
                               ResultSetColumn.GetValue(ProcessColumn("Column15", queryResult))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column16", queryResult))),
              New XElement(cell, If(errorImgSel.ContainsKey(ResultSetColumn.GetValue(ProcessColumn("Column16", queryResult))),
                                    errorImgSel(ResultSetColumn.GetValue(ProcessColumn("Column16", queryResult))),
                                    String.Empty))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column17", queryResult))),
              New XElement(cell, If(errorImgSel.ContainsKey(ResultSetColumn.GetValue(ProcessColumn("Column17", queryResult))),
                                    errorImgSel(ResultSetColumn.GetValue(ProcessColumn("Column17", queryResult))),
                                    String.Empty))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column18", queryResult))),
              New XElement(cell, ResultSetColumn.GetValue(ProcessColumn("Column18", queryResult)))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column19", queryResult))),
              New XElement(cell, CommonHtmlDocumentationHelper.ConvertIntToMinutesAndSeconds(CInt(ResultSetColumn.GetValue(ProcessColumn("Column19", queryResult))))))),
          New XElement(heading, "Heading04"),
          New XElement(table,
            New XElement(tableRow,
              New XElement(headerCell, "Header01"),
              New XElement(headerCell, "Header02")),
            New XElement(tableRow,
              New XElement(cell, "Label01"),
              New XElement(cell, FormatStartValue(ResultSetColumn.GetValue(ProcessColumn("Column20", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column21", queryResult))))),
            New XElement(tableRow,
              New XElement(cell, "Label02"),
              New XElement(cell, FormatEndValue(ResultSetColumn.GetValue(ProcessColumn("Column22", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column23", queryResult))))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column24", queryResult))),
              New XElement(cell, ResultSetColumn.GetValue(ProcessColumn("Column24", queryResult)))),
            New XElement(tableRow,
              New XElement(cell, ResultSetColumn.GetHeader(ProcessColumn("Column25", queryResult))),
              New XElement(cell, FormatCombinedValue(ResultSetColumn.GetValue(ProcessColumn("Column25", queryResult)), ResultSetColumn.GetValue(ProcessColumn("Column26", queryResult)))))),
          New XElement(heading, "Heading05"),
          BuildResultSetElements(queryResults, queryResult, queries),
          DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("Column27", queryResult))),
          New XElement(footer,
            New XAttribute(footerKey, "Value08"),
            "FooterText"),
          New XElement(script,
            New XAttribute(Name, "Value09"),
            "ScriptText")))

      ' The page is written before the link is returned, so a returned link always follows a
      ' completed write. The file name is built from the Column02 value.
      DocumenterHelper.PathConcat(String.Empty, page, _Documenter.StoreDirectory.FullName, "PathPrefix" & ResultSetColumn.GetValue(ProcessColumn("Column02", queryResult)) & "Extension", True)

      ' The link is built from the same Column02 value as the saved file, so both always match.
      ' For example, the value "X" writes "PathPrefixXExtension" and returns
      ' "LinkPrefixXExtension".
      Return "LinkPrefix" & ResultSetColumn.GetValue(ProcessColumn("Column02", queryResult)) & "Extension"
    Catch eg As Exception
      ' The shared error flag is set and the exception is logged first, so the failure is recorded
      ' even if the recovery below also fails.
      DocumenterHtml.HasErrors = True
      ErrorLogger.Log(New SqlDocException("ServerQueries", "ConcatToLayer1", eg))

      ' This nested Try protects the recovery itself. If the Column02 lookup is what failed,
      ' calling it again here throws once more.
      Try
        Dim errorPage As XElement = DocumenterHelper.ReturnErrorPage("ErrorPage")
        ' Reuses the success-path file name, so a link built from Column02 points at the error
        ' page instead. Unlike the success path, it passes False.
        DocumenterHelper.PathConcat(String.Empty, errorPage, _Documenter.StoreDirectory.FullName, "PathPrefix" & ResultSetColumn.GetValue(ProcessColumn("Column02", queryResult)).ToString & "Extension", False)
        ' The returned link matches the error file written just above, so callers handle it the
        ' same way as a successful page.
        Return "LinkPrefix" & ResultSetColumn.GetValue(ProcessColumn("Column02", queryResult)).ToString & "Extension"
      Catch eb As Exception
        ' This is the last fallback when neither page could be written for this result. It returns
        ' whatever ReturnMainErrorPage gives for the argument 2, in place of a page-specific link.
        Return DocumenterHelper.ReturnMainErrorPage(2)
      End Try

    End Try


  End Function
End Class
