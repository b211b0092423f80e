' Builds the XML report of objects that reference one table, writes it to a file under the store
' directory, and returns a path for it. The "sqlGetReferencedBy_User" query is run for the current
' database, and its non-null result sets are handed to ReferencedBySecondRow to produce the
' report's rows. The fixed header and column layout are built from the result and p pairs. On any
' failure the error is logged, the shared error flag is set, and an error page is written in the
' report's place. If even that fails, the value from ReturnMainErrorPage is returned instead.
Imports ErrorLibrary
Imports DocumenterTypes
Imports SqlDocQueries
Imports System.Xml.Linq

Partial Public Class TableQueries

#Region "Functions"
    '*******************************************************************************
    'Name: ReferencedByElements
    '*******************************************************************************
    Private Function ReferencedByElements(ByVal result As KeyValuePair(Of Integer, ResultSet), _
                                          ByVal config As QueryList, ByVal p As KeyValuePair(Of Integer, ResultSet)) As Object
        ' Every element and attribute name below is created from this one namespace, so the names
        ' used when building and those written out stay consistent.
        Dim ns As XNamespace ' namespace
        ' Holds the return value: a path string ending in \ReferencedBy\ReferencedBy.xml on the
        ' success and error-page branches, or whatever ReturnMainErrorPage gives when writing the
        ' error page also fails, hence the Object type.
        Dim db As Object
        ' Integer-keyed result sets from ProcessQuery; some entries may carry a Value of Nothing.
        Dim rs As Dictionary(Of Integer, ResultSet)

        ns = XNamespace.Get(String.Empty)

        ' The XName values below are the element and attribute names of the report; go by the
        ' string, not the variable name, for example xelColumnInfos produces a "Column" element.
        Dim xelDatabase As XName = ns.GetName("Database")
        Dim xelDatabaseInfos As XName = ns.GetName("DatabaseInfos")
        Dim xelDatabaseInfo As XName = ns.GetName("DatabaseInfo")
        ' attName1 and attName3 become the name and description attributes of the DatabaseInfo
        ' element.
        Dim attName1 As XName = ns.GetName("name")
        Dim attName3 As XName = ns.GetName("description")
        Dim xelDetailLink As XName = ns.GetName("DetailLink")
        ' The align, href and type attributes appear on DetailLink; href is reused on the Detail
        ' elements.
        Dim attColumnAlign As XName = ns.GetName("align")
        Dim attHref As XName = ns.GetName("href")
        Dim attLinkType As XName = ns.GetName("type")
        Dim xelObjectName As XName = ns.GetName("ObjectName")
        Dim xelTableColumns As XName = ns.GetName("Columns")
        Dim xelColumnInfos As XName = ns.GetName("Column")
        Dim xelColumnInfo As XName = ns.GetName("ColumnInfo")
        Dim attColumnValue As XName = ns.GetName("value")
        Dim attColumnText As XName = ns.GetName("text")
        Dim xelColumnName As XName = ns.GetName("ColumnName")
        Dim xelColumnDef As XName = ns.GetName("ColumnDef")
        Dim attColumnWidth As XName = ns.GetName("width")
        ' ColumnsUsedIn acts as one row of the column grid: the first holds two ColumnTitle
        ' entries, and each later one holds a header cell followed by a value cell.
        Dim xelColumnsUsedIn As XName = ns.GetName("ColumnsUsedIn")
        Dim xelColumnTitle As XName = ns.GetName("ColumnTitle")
        Dim xelColumnCell As XName = ns.GetName("ColumnCell")
        Dim xelObjectOwner As XName = ns.GetName("ObjectOwner")
        Dim attOwnerKind As XName = ns.GetName("kind")
        Dim xelDetail As XName = ns.GetName("Detail")
        Dim xelSeparator As XName = ns.GetName("Separator")

        ' The query, the building of the tree and the file write all sit in this Try, so a failure
        ' at any step leads to the error-page branch.
        Try
            ' Runs the named query in Filtered mode for the database currently being documented.
            rs = ProcessQuery("sqlGetReferencedBy_User", config, QueryType.Filtered, TableQueriesDocumenter.DbName, Nothing)
            ' Keeps only entries whose ResultSet is not Nothing; the Select is an identity
            ' projection, and the query is lazy, so it is evaluated when ReferencedBySecondRow
            ' enumerates it.
            Dim ListOfReferencedByDatabases = rs.Where(Function(x) x.Value IsNot Nothing).Select(Function(w) w)
            ' The root Database element; both top-level children are added inside the With block.
            Dim reportinfo As New XElement(xelDatabase)

            With reportinfo
                ' First child: a DatabaseInfos block holding the report name and description, a
                ' DetailLink with empty attributes, and the ObjectName "ReferencedBy".
                .Add(New XElement(xelDatabaseInfos, _
                                  New XElement(xelDatabaseInfo, _
                                               New XAttribute(attName1, "ReportName"), _
                                               New XAttribute(attName3, "Report displaying all objects that reference to table ")), _
                                  New XElement(xelDetailLink, _
                                               New XAttribute(attColumnAlign, ""), _
                                               New XAttribute(attHref, ""), _
                                               New XAttribute(attLinkType, "")), _
                                  New XElement(xelObjectName, "ReferencedBy")))

                ' Second child, Columns: after an empty title row, ColumnDef (width 100%) holds
                ' nine header/value rows read from result, where the third and fifth values pass
                ' through ReturnTrueFalseImage with 4. It is followed by the rows from
                ' ReferencedBySecondRow, an ObjectOwner, a Detail whose href is the pObjectName
                ' value from p plus \ReferencedBy\ReferencedBy.xml, a Separator, and an empty
                ' Detail.
                .Add(New XElement(xelTableColumns, _
                                  New XElement(xelColumnInfos, _
                                               New XElement(xelColumnInfo, _
                                                            New XAttribute(attColumnValue, ":Columns"), _
                                                            New XAttribute(attColumnText, "list of Columns")), _
                                               ""), _
                                  New XElement(xelColumnName, ""), _
                                  New XElement(xelColumnDef, _
                                               New XAttribute(attColumnWidth, "100%"), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnTitle, ""), _
                                                            New XElement(xelColumnTitle, "")), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}))), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}))), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}), 4))), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}))), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, DocumenterHelper.ReturnTrueFalseImage(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}), 4))), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}))), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}))), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}))), _
                                               New XElement(xelColumnsUsedIn, _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetHeader(ProcessColumn("", result, ""))), _
                                                            New XElement(xelColumnCell, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {})))), _
                                  New XElement(xelColumnName, ""), _
                                  ReferencedBySecondRow(ListOfReferencedByDatabases, config), _
                                  New XElement(xelObjectOwner, _
                                               New XAttribute(attOwnerKind, ""), _
                                               ""), _
                                  New XElement(xelDetail, _
                                               New XAttribute(attHref, "" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", p, ":pObjectName"), New DocumenterTypes.DocumentationType() {}) & "\ReferencedBy\ReferencedBy.xml"), _
                                               "", _
                                               SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", p, ":pObjectName"), New DocumenterTypes.DocumentationType() {})), _
                                  New XElement(xelSeparator), _
                                  New XElement(xelDetail, _
                                               New XAttribute(attHref, ""), _
                                               "")))
            End With

            ' Writes the report to StoreDirectory plus "\Tables\" plus two values read from result
            ' plus the fixed tail; if those values were "A" and "B", the file is
            ' StoreDirectory\Tables\AB\ReferencedBy\ReferencedBy.xml.
            DocumenterHelper.PathConcat(TableQueriesDocumenter.DbName, reportinfo, TableQueriesDocumenter.StoreDirectory.FullName, "\Tables\" & _
                              SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}) & "" & _
                              SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}) & "\ReferencedBy\ReferencedBy.xml", False)

            ' The success return value joins the same two values and tail but has no store
            ' directory and no \Tables\ prefix; for "A" and "B" it is
            ' "AB\ReferencedBy\ReferencedBy.xml".
            db = "" & _
                 SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}) & "" & _
                 SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}) & "\ReferencedBy\ReferencedBy.xml"

        Catch ex As Exception
            ' Set through the class name, not through TableQueriesDocumenter, so the flag is shared rather than tied
            ' to this instance.
            DocumenterHtml.HasErrors = True
            ' Wraps the exception with a message and this method's name as its source, keeping the
            ' original as the inner exception.
            ErrorLogger.Log(New SqlDocException("An error occured when returning data", "ReferencedByElements", ex))
            ' A nested Try so that a failure while writing the error page does not escape the
            ' method and a fallback value can still be returned.
            Try
                ' Writes the page from ReturnErrorPage to the file path the report itself would
                ' have used.
                DocumenterHelper.PathConcat(TableQueriesDocumenter.DbName, DocumenterHelper.ReturnErrorPage("ReferencedByElements"), TableQueriesDocumenter.StoreDirectory.FullName, "\Tables\" & _
                           SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}) & "" & _
                           SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}) & "\ReferencedBy\ReferencedBy.xml", False)

                ' On this branch the returned path keeps the \Tables\ prefix, for "A" and "B"
                ' giving "\Tables\AB\ReferencedBy\ReferencedBy.xml", unlike the success branch.
                db = "\Tables\" & _
                           SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}) & "" & _
                           SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("", result, ""), New DocumenterTypes.DocumentationType() {}) & "\ReferencedBy\ReferencedBy.xml"
            Catch ex2 As Exception
                ' Reached only when writing the error page also throws; ex2 is not logged, and the
                ' value comes from ReturnMainErrorPage with 3.
                db = DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try
        ' db is assigned on each path that reaches this line: after the write on success, after
        ' the error page is written, or from the main error page fallback.
        Return db
    End Function
#End Region
End Class
