' Builds the XML pages that document a database's symmetric keys: one list page, plus one detail
' page for each key that was both returned by the documentation query and picked in the object
' selection. General picks the processSQL2005 or processSQL2000 path from the server version. Each
' path reads its query set, joins the results to the selected names and writes the list. While the
' list is being built, it calls its LayerTwo partner once per key to write that key's detail page
' and return the link text. All methods read context from the one DocumenterHtml passed to the
' constructor, and they report failures by logging to ErrorLogger and setting the shared
' DocumenterHtml.HasErrors flag rather than throwing.
Imports DocumenterTypes
Imports ErrorLibrary
Imports System.Xml.Linq
Imports SqlDocQueries
Imports SqlTools
Imports System.Globalization

''' <summary>
''' Each instance serves one DocumenterHtml, and every public method reads its database name, server
''' version, query proxy and output directory from it.
''' </summary>
Public Class SymmetricKeys

''' <summary>
''' Set once by the constructor and only read afterwards, so every method here works against the
''' same database and output directory.
''' </summary>
Private SymmetricKeysDocumenter As DocumenterHtml = Nothing
''' <summary>
''' Although the parameter is ByRef, only the reference is stored and nothing is assigned back to
''' the caller's variable.
''' </summary>
Public Sub New(ByRef doc As DocumenterHtml)

    SymmetricKeysDocumenter = doc
End Sub


''' <summary>
''' Returns the named column of one result row, or Nothing if the column is missing or the lookup
''' throws. Both failures log the same message and set the error flag, so callers never see an
''' exception from here and must let Nothing flow on to ResultSetColumn.GetValue or GetHeader.
''' </summary>
Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
    Dim qName As String = String.Empty
    Try
        ' The query name is read before the column lookup so that both the not-found branch and
        ' the catch can put it in the log message.
        qName = rs.Value.QueryName
        Dim ReturnColumn As ResultSetColumn = rs.Value?.GetColumnByName(column)
        ' A missing column is not treated as an exception here: it is logged, and the Nothing is
        ' still returned through the normal path below.
        If ReturnColumn Is Nothing Then
            ' HasErrors is reached through the type name, so it is shared across all documenters
            ' in the run, and nothing in this class ever clears it.
            DocumenterHtml.HasErrors = True
            Dim errorMessage As String = "The column name you specified, {0}, was not found in the set, {1}. Database: {2}. Version: {3}"
            Dim [error] As String = String.Format(errorMessage, column, qName, SymmetricKeysDocumenter.DbName, SymmetricKeysDocumenter.ServerVersion)
            ErrorLogger.log(New DocumenterException("", [error], Nothing))
        End If
        Return ReturnColumn
    Catch ex As Exception
        ' Any exception from the lookup ends up here, and the method then falls through to return
        ' Nothing just like a missing column would.
        DocumenterHtml.HasErrors = True
        Dim errorMessage As String = "The column name you specified, {0}, was not found in the set, {1}. Database: {2}. Version: {3}"
        ErrorLogger.Log(New DocumenterException("", String.Format(errorMessage, column, qName, SymmetricKeysDocumenter.DbName, SymmetricKeysDocumenter.ServerVersion), ex))
    End Try

    Return Nothing
End Function

''' <summary>
''' Fetches the rows of one named query for the given database, keyed by an integer, or Nothing
''' after logging. Every path in this class calls it with QueryType.SimpleQuery and the documenter's
''' own DbName.
''' </summary>
Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, ByVal qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, ResultSet)
    Try
        Dim r As Dictionary(Of Integer, ResultSet) = Nothing
        ' Only the simple query type is handled, so any other type leaves r as Nothing and is
        ' reported below as a query that does not exist.
        If qt = QueryType.SimpleQuery Then
            r = (queries.QueryDictionary(query).QueryAs(Of Query.Queries.SimpleResultQuery)().Results(DbName))
        End If
        ' This also covers a query that exists but returned Nothing from its Results lookup for
        ' this database.
        If r Is Nothing Then
            DocumenterHtml.HasErrors = True
            Dim errorMessage As String = "The query you specified did not exist."
            ErrorLogger.Log(New DocumenterException("", errorMessage, Nothing))
        End If
        ' The dictionary is returned as is, and callers use it directly as a LINQ source of
        ' key/value pairs.
        Return r
    Catch ex As Exception
        ' A failure anywhere in the dictionary lookup, the QueryAs cast or the Results access
        ' lands here, and the method falls through to return Nothing.
        DocumenterHtml.HasErrors = True
        ErrorLogger.Log(New DocumenterException("", String.Format("There was an error processing query ""{0}"". Version: {1}", query, SymmetricKeysDocumenter.ServerVersion), ex))
    End Try

    Return Nothing
End Function

''' <summary>
''' Reads the display header for a column from the query's definition rather than from its results,
''' so headers can be shown even when the query returned no rows. If the column lookup gives
''' Nothing, reading Header throws, which is caught and logged, and Nothing comes back.
''' </summary>
Private Function GetHeaderForColumn(ByRef query As String, ByRef column As String, ByRef queries As QueryList) As String
    Try

        Dim header As String = queries.QueryDictionary(query).QueryDetails.ResultSet.getcolumnbyname(column).Header
        Return header
    Catch ex As Exception
        DocumenterHtml.HasErrors = True
        ErrorLogger.Log(New DocumenterException("", String.Format("There was an error processing query ""{0}"", column {1}. Database: {2}. Version: {3}", query, column, SymmetricKeysDocumenter.DbName, SymmetricKeysDocumenter.ServerVersion), ex))
    End Try

    ' Nothing added as XElement content is ignored, so a failed lookup leaves that header cell
    ' empty instead of breaking the page.
    Return Nothing
End Function

#Region "Public functions"

''' <summary>
''' Entry point that returns the path produced by DocumenterHelper.PathConcat for the list page, or
''' Nothing.
''' </summary>
Public Function General() As String
    Select Case SymmetricKeysDocumenter.FormattedServerVersion
        ' Because this case tests with >=, SqlServer2005 and any version ordered above it go to
        ' the 2005 path, and the case below only catches an exact SqlServer2000 match.
        Case Is >= SqlServerVersion.SqlServer2005
            Return processSQL2005()
        Case SqlServerVersion.SqlServer2000
            Return processSQL2000()

    End Select

    ' Any other version, or a version that matches no case, produces no pages and returns Nothing
    ' without setting the error flag.
    Return Nothing
End Function

#End Region

#Region "Sql 2005"
''' <summary>
''' Writes the symmetric key list page for SQL Server 2005 and later, and through
''' processSQL2005LayerTwo writes each key's detail page as a side effect. It returns the list page
''' path, a placeholder page path when no selected key matched, an error page path on failure, or
''' Nothing when there is no query set.
''' </summary>
Private Function processSQL2005() As String
    Dim ouComment As XName
    Dim ouRow As XName
    Dim ouCell As XName
    Dim ouColumn As XName
    Dim ouProperty As XName
    Dim ouName As XName
    Dim TableColumnHeader As XName
    Dim TableColumnContent As XName
    Dim ouLink As XName

    Dim daName As XName
    Dim databaseColumnHeader As XName
    Dim databaseColumnContent As XName
    Dim schemaColumnHeader As XName
    Dim schemaColumnContent As XName
    Dim viewColumnHeader As XName
    Dim viewColumnContent As XName
    Dim ExtendedProperties As XName
    Dim ExtendedUnits As XName
    Dim ExtendedUnit As XName
    Dim ExtendedValue As XName
    Dim ExtendedUnitValue As XName

    ' XNamespace.None makes each name below a plain, unqualified element or attribute name.
    Dim ns As XNamespace = XNamespace.None
    ouComment = ns.GetName("Comment")
    ouRow = ns.GetName("Row")
    ouCell = ns.GetName("Cell")
    ouColumn = ns.GetName("Column")
    ouProperty = ns.GetName("Property")
    ouName = ns.GetName("Name")
    TableColumnHeader = ns.GetName("ColumnHeader")
    TableColumnContent = ns.GetName("ColumnContent")
    ouLink = ns.GetName("Link")

    daName = ns.GetName("name")
    databaseColumnHeader = ns.GetName("DatabaseColumnHeader")
    databaseColumnContent = ns.GetName("DatabaseColumnContent")
    schemaColumnHeader = ns.GetName("SchemaColumnHeader")
    schemaColumnContent = ns.GetName("SchemaColumnContent")
    viewColumnHeader = ns.GetName("ViewColumnHeader")
    viewColumnContent = ns.GetName("ViewColumnContent")
    ExtendedProperties = ns.GetName("ExtendedProperties")
    ExtendedUnits = ns.GetName("ExtendedUnits")
    ExtendedUnit = ns.GetName("ExtendedUnit")
    ExtendedValue = ns.GetName("ExtendedValue")
    ExtendedUnitValue = ns.GetName("ExtendedUnitValue")

    Try

        Dim qu As QueryList
        ' This call supplies both the list query used here and the query that each detail page
        ' reads its permissions from.
        qu = SymmetricKeysDocumenter.QueriesProxy.GetQueries(ObjectSelectorcomponent.DocumentedTypes.SymmetricKey)
        ' With no query set, nothing is written and the error flag is left unchanged.
        If qu Is Nothing Then
            Return Nothing
        End If

        ' The selected names are the join key below, so a key only appears if its name is in this
        ' list.
        Dim SymmetricKeyTable As List(Of String) = SymmetricKeysDocumenter.QueriesProxy.GetSelectedObjectIds("[Symmetric Keys]")

        Dim sql2005 As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery("SymmetricKey_Documentation", qu, QueryType.SimpleQuery, SymmetricKeysDocumenter.DbName)

        ' Inner join on the key name, which is deferred until it is enumerated. For example, with
        ' result rows named K1 and K2 and a selection of K1, K1, the output is the K1 row twice,
        ' so it gets two list rows and two LayerTwo calls. If ProcessQuery returned Nothing, Join
        ' throws and the catch below writes the error page.
        sql2005 = sql2005.Join(SymmetricKeyTable, Function(d) ResultSetColumn.GetValue(ProcessColumn("name", d)),
                               Function(str) str, Function(d, str) d).AsEnumerable()

        ' Count runs the whole deferred join, and building the list enumerates it again, so every
        ' name lookup in the join runs twice.
        If sql2005.Count() = 0 Then
            ' Placeholder page that keeps the same element layout as the full list, with a message
            ' in place of the key table.
            Dim SymmetricKeyPath As XElement = New XElement(ouComment,
                New XElement(ouRow,
                    New XElement(ouCell, New XAttribute(ouColumn, ""), New XAttribute(ouProperty, "")),
                    New XElement(ouName, New XAttribute(TableColumnHeader, ""), New XAttribute(TableColumnContent, ""), New XAttribute(ouLink, "")),
                    New XElement(daName, "")),
                New XElement(databaseColumnHeader,
                    New XElement(databaseColumnContent, ""),
                    "No SymmetricKey Keys Exist."))

            ' The same file name as the full list is used, so the placeholder replaces the list
            ' page rather than sitting beside it.
            Return DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, SymmetricKeyPath, SymmetricKeysDocumenter.StoreDirectory.FullName, "SymmetricKeyKeys", False)
        Else

            ' One row of five cells per matched key: a marker cell, the name carrying the detail
            ' link, an owner link built from the key_length value, the provider, and the algorithm
            ' text. Because the query is deferred, processSQL2005LayerTwo runs, and writes its
            ' page, only when the XElement below enumerates k. When the link is Nothing, the If
            ' adds no attribute. The algorithm is lowercased before ToTitleCase because
            ' ToTitleCase leaves all-uppercase words alone. For example, "ABC DEF" becomes "abc
            ' def" and then "Abc Def". A Nothing value there throws, which sends the whole list to
            ' the catch.
            Dim k As IEnumerable(Of XElement) = From sdk As KeyValuePair(Of Integer, ResultSet) In sql2005
                    Let link As String = processSQL2005LayerTwo(sdk, qu)
                    Select New XElement(viewColumnHeader,
                      New XElement(ExtendedProperties,
                          New XElement(ExtendedUnits, New XAttribute(ExtendedUnit, ""), New XAttribute(ExtendedValue, ""))),
                      New XElement(ExtendedProperties,
                          New XComment(""),
                          New XElement(ExtendedUnitValue,
                              If(link Is Nothing, Nothing, New XAttribute(TableColumnContent, link)),
                              ResultSetColumn.GetValue(ProcessColumn("name", sdk)))),
                      New XElement(ExtendedProperties,
                          DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("", sdk)),
                                                       ResultSetColumn.GetValue(ProcessColumn("", sdk)),
                                                       ResultSetColumn.GetValue(ProcessColumn("key_length", sdk)),
                                                       SymmetricKeysDocumenter.QueriesProxy, 1)),
                      New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("provider_name", sdk))),
                      New XElement(ExtendedProperties,
                          CultureInfo.InvariantCulture.TextInfo.ToTitleCase(ResultSetColumn.GetValue(ProcessColumn("algorithm_desc", sdk)).ToLower(CultureInfo.InvariantCulture)))
                      )

            ' The header row holds five captions that line up with the five cells of each row in
            ' k: blank over the marker, then name, key_length over the owner link, provider_name
            ' and algorithm_desc. Keep the two lists in step when adding a column. Passing k as
            ' content enumerates it here, so every detail page is written before the list page.
            Dim Doc As New XElement(ouComment,
                New XElement(ouRow,
                    New XElement(ouCell, New XAttribute(ouColumn, ""), New XAttribute(ouProperty, "")),
                    New XElement(ouName, New XAttribute(TableColumnHeader, ""), New XAttribute(TableColumnContent, ""), New XAttribute(ouLink, "")),
                    New XElement(daName, "")),
                New XElement(databaseColumnHeader,
                    New XElement(databaseColumnContent, ""),
                    New XElement(schemaColumnHeader, New XAttribute(schemaColumnContent, "getSymmetricKeyInfoSQL2005"),
                        New XElement(viewColumnHeader,
                            New XElement(viewColumnContent, String.Empty),
                            New XElement(viewColumnContent, GetHeaderForColumn("SymmetricKey_Documentation", "name", qu)),
                            New XElement(viewColumnContent, GetHeaderForColumn("SymmetricKey_Documentation", "key_length", qu)),
                            New XComment("Detailed Information"),
                            New XElement(viewColumnContent, GetHeaderForColumn("SymmetricKey_Documentation", "provider_name", qu)),
                            New XElement(viewColumnContent, GetHeaderForColumn("SymmetricKey_Documentation", "algorithm_desc", qu))),
                        k)))

            ' PathConcat writes the list document under the database's folder in the store
            ' directory and returns a value that is passed back as this method's result.
            Dim objectName As String = DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, Doc, SymmetricKeysDocumenter.StoreDirectory.FullName,
                                                "SymmetricKeyKeys", False)

            Return objectName
        End If

    Catch ex As Exception
        ' The log entry carries no key name, so it cannot tell which row failed. A failure in any
        ' single row's cells abandons the whole list.
        DocumenterHtml.HasErrors = True
        ErrorLogger.Log(New SqlDocException("", "Version: ", ex))

        ' An error page is written under the list's own file name, so the list location still
        ' resolves to a page.
        Dim objectName As String = DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, DocumenterHelper.ReturnErrorPage("SymmetricKeyFullList.xsl"), SymmetricKeysDocumenter.StoreDirectory.FullName, "SymmetricKeyKeys", False)

        Return objectName
    End Try
End Function

    ''' <summary>
    ''' Writes the detail page for one key row and returns the text the list page uses as that key's
    ''' link. The text is built from the key name, or comes from ReturnMainErrorPage when even the
    ''' error page cannot be written. The permissions and header lookups run their own queries, and
    ''' each failure is logged separately.
    ''' </summary>
    Private Function processSQL2005LayerTwo(ByVal ssb As KeyValuePair(Of Integer, ResultSet), ByRef qu As QueryList) As String
        Dim ouComment As XName
        Dim ouRow As XName
        Dim ouCell As XName
        Dim ouColumn As XName
        Dim ouProperty As XName
        Dim ouName As XName
        Dim TableColumnHeader As XName
        Dim TableColumnContent As XName
        Dim ouLink As XName

        Dim daName As XName
        Dim databaseColumnHeader As XName
        Dim databaseColumnContent As XName
        Dim schemaColumnHeader As XName
        Dim schemaColumnContent As XName
        Dim viewColumnHeader As XName
        Dim viewColumnContent As XName

        Dim ExtendedProperties As XName
        Dim ExtendedUnits As XName
        Dim ExtendedUnit As XName
        Dim ExtendedValue As XName
        Dim ExtendedUnitValue As XName
        Dim ouSection As XName
        Dim ouFooter As XName
        Dim ouFooterLink As XName

        Dim ns As XNamespace = XNamespace.None
        ouComment = ns.GetName("Comment")
        ouRow = ns.GetName("Row")
        ouCell = ns.GetName("Cell")
        ouColumn = ns.GetName("Column")
        ouProperty = ns.GetName("Property")
        ouName = ns.GetName("Name")
        TableColumnHeader = ns.GetName("ColumnHeader")
        TableColumnContent = ns.GetName("ColumnContent")
        ouLink = ns.GetName("Link")
        daName = ns.GetName("name")
        databaseColumnHeader = ns.GetName("DatabaseColumnHeader")
        databaseColumnContent = ns.GetName("DatabaseColumnContent")
        schemaColumnHeader = ns.GetName("SchemaColumnHeader")
        schemaColumnContent = ns.GetName("SchemaColumnContent")
        viewColumnHeader = ns.GetName("ViewColumnHeader")
        viewColumnContent = ns.GetName("ViewColumnContent")

        ExtendedProperties = ns.GetName("ExtendedProperties")
        ExtendedUnits = ns.GetName("ExtendedUnits")
        ExtendedUnit = ns.GetName("ExtendedUnit")
        ExtendedValue = ns.GetName("ExtendedValue")
        ExtendedUnitValue = ns.GetName("ExtendedUnitValue")
        ouSection = ns.GetName("")
        ouFooter = ns.GetName("")
        ouFooterLink = ns.GetName("")

        Try
            ' The permissions query is run once per key, so a list of n keys runs it n times.
            Dim permissionsResult As Dictionary(Of Integer, ResultSet) = ProcessQuery("", qu, QueryType.SimpleQuery, SymmetricKeysDocumenter.DbName)

            ' Keeps only the permission rows whose key name matches this key, sorts them, and
            ' projects three values from each. Distinct on String() arrays compares references,
            ' and each projected array is new, so no rows are removed at this step.
            Dim permissionRows As IEnumerable(Of String()) = permissionsResult _
                .Where(Function(p) ResultSetColumn.GetValue(ProcessColumn("", p)) = ResultSetColumn.GetValue(ProcessColumn("name", ssb))) _
                .OrderBy(Function(p) ResultSetColumn.GetValue(ProcessColumn("", p))) _
                .Select(Function(p) New String() {ResultSetColumn.GetValue(ProcessColumn("", p)),
                                                  ResultSetColumn.GetValue(ProcessColumn("", p)),
                                                  ResultSetColumn.GetValue(ProcessColumn("", p))}) _
                .Distinct()

            ' Removes duplicates by content, keeping the first occurrence in sorted order. For
            ' example, rows {a,b,c}, {a,b,c}, {a,b,d} give two entries. The check scans every
            ' entry already kept, so it grows quadratically with the number of rows.
            Dim permissions As New List(Of List(Of String))
            For Each permissionRow As String() In permissionRows
                Dim permission As New List(Of String)
                For Each item As String In permissionRow
                    permission.Add(item)
                Next
                Dim exists As Boolean = False
                For Each existing As List(Of String) In permissions
                    ' SequenceEqual compares element by element in order, which the array-based
                    ' Distinct above cannot do.
                    If existing.SequenceEqual(permission) Then
                        exists = True
                        Exit For
                    End If
                Next
                If Not exists Then
                    permissions.Add(permission)
                End If
            Next

            ' Five column entries are handed to ReturnObjectLevelPermissions along with the
            ' deduplicated rows.
            Dim permissionColumns As New List(Of String) From {"", "", "", "", ""}

            ' The detail page puts the key name in the title, then a property table with one row
            ' per column: header text from GetHeader and value from GetValue, both on the same
            ' row. It also adds conditional rows from ReturnRowIfHasValue, the extended property
            ' block and the object-level permissions table. Each ProcessColumn call looks the
            ' column up again and can log its own error independently.
            Dim Doc As New XElement(ouComment,
                New XElement(ouRow,
                    New XElement(ouCell, New XAttribute(ouColumn, ""), New XAttribute(ouProperty, "")),
                    New XElement(ouName, New XAttribute(TableColumnHeader, ""), New XAttribute(TableColumnContent, ""), New XAttribute(ouLink, "")),
                    New XElement(daName, "")),
                New XElement(databaseColumnHeader,
                    New XElement(databaseColumnContent,
                        New XElement(ExtendedUnits, New XAttribute(ExtendedUnit, ""), New XAttribute(ExtendedValue, "")),
                        "",
                        ResultSetColumn.GetValue(ProcessColumn("name", ssb))),
                    New XElement(ouSection, ""),
                    New XElement(schemaColumnHeader, New XAttribute(schemaColumnContent, "getSymmetricKeyInfoSQL2005"),
                        New XElement(viewColumnHeader,
                            New XElement(viewColumnContent, ""),
                            New XElement(viewColumnContent, "")),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("name", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("name", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("name", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("name", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("key_length", ssb))),
                            New XElement(ExtendedProperties,
                                DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("", ssb)),
                                                             ResultSetColumn.GetValue(ProcessColumn("", ssb)),
                                                             ResultSetColumn.GetValue(ProcessColumn("key_length", ssb)),
                                                             SymmetricKeysDocumenter.QueriesProxy, 2))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("provider_name", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("provider_name", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("algorithm_desc", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("algorithm_desc", ssb)))),
                        DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("", ssb)), ResultSetColumn.GetValue(ProcessColumn("", ssb))),
                        DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("", ssb)), ResultSetColumn.GetValue(ProcessColumn("", ssb))),
                        DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("", ssb)), ResultSetColumn.GetValue(ProcessColumn("", ssb))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("", ssb))))),
                    New XElement(ouSection, ""),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("", ssb)), ResultSetColumn.GetValue(ProcessColumn("", ssb))),
                    New XElement(ouSection, ""),
                    DocumenterHelper.ReturnObjectLevelPermissions(permissions, ssb, permissionsResult, permissionColumns, SymmetricKeysDocumenter.QueriesProxy,
                                                                  DocumenterHtml.HasErrors, "", SymmetricKeysDocumenter.DbName, SymmetricKeysDocumenter.ServerVersion, "name"),
                    New XElement(ouFooter, New XAttribute(ouFooterLink, ""), ""),
                    New XElement(ExtendedUnitValue, New XAttribute(TableColumnContent, ""), "")))

            ' The path returned by PathConcat is discarded, because the caller needs link text
            ' built from the key name, not the written path.
            DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, Doc, SymmetricKeysDocumenter.StoreDirectory.FullName,
                                        "" & ResultSetColumn.GetValue(ProcessColumn("name", ssb)).ToString() & "", False)

            ' This return value becomes the ColumnContent attribute on the key's name cell in the
            ' list page.
            Return "" & ResultSetColumn.GetValue(ProcessColumn("name", ssb)).ToString() & ""

        Catch ex As Exception
            ' Any failure while building this page, including a throw from
            ' ReturnObjectLevelPermissions, is handled here, so the list page keeps its row for
            ' this key.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("", "Version: ", ex))

            ' The fallback again reads the key name. If that read is what failed, it throws again
            ' and the inner catch takes over.
            Try
                DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, DocumenterHelper.ReturnErrorPage("SymmetricKeyFullList.xsl"), SymmetricKeysDocumenter.StoreDirectory.FullName,
                                            "" & ResultSetColumn.GetValue(ProcessColumn("name", ssb)).ToString() & "", False)

                Return "" & ResultSetColumn.GetValue(ProcessColumn("name", ssb)).ToString() & ""

            Catch exc As Exception
                ' If even the fallback page could not be written, the list link points to the main
                ' error page instead.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function
#End Region

#Region "Sql 2000"
    ''' <summary>
    ''' Builds the same list page as processSQL2005, with the same query, join, empty-placeholder
    ''' and error handling, but its rows link to pages written by processSQL2000LayerTwo. Layout
    ''' changes made to one path have to be repeated in the other.
    ''' </summary>
    Private Function processSQL2000() As String
        Dim ouComment As XName
        Dim ouRow As XName
        Dim ouCell As XName
        Dim ouColumn As XName
        Dim ouProperty As XName
        Dim ouName As XName
        Dim TableColumnHeader As XName
        Dim TableColumnContent As XName
        Dim ouLink As XName

        Dim daName As XName
        Dim databaseColumnHeader As XName
        Dim databaseColumnContent As XName
        Dim schemaColumnHeader As XName
        Dim schemaColumnContent As XName
        Dim viewColumnHeader As XName
        Dim viewColumnContent As XName
        Dim ExtendedProperties As XName
        Dim ExtendedUnits As XName
        Dim ExtendedUnit As XName
        Dim ExtendedValue As XName
        Dim ExtendedUnitValue As XName

        Dim ns As XNamespace = XNamespace.None
        ouComment = ns.GetName("Comment")
        ouRow = ns.GetName("Row")
        ouCell = ns.GetName("Cell")
        ouColumn = ns.GetName("Column")
        ouProperty = ns.GetName("Property")
        ouName = ns.GetName("Name")
        TableColumnHeader = ns.GetName("ColumnHeader")
        TableColumnContent = ns.GetName("ColumnContent")
        ouLink = ns.GetName("Link")

        daName = ns.GetName("name")
        databaseColumnHeader = ns.GetName("DatabaseColumnHeader")
        databaseColumnContent = ns.GetName("DatabaseColumnContent")
        schemaColumnHeader = ns.GetName("SchemaColumnHeader")
        schemaColumnContent = ns.GetName("SchemaColumnContent")
        viewColumnHeader = ns.GetName("ViewColumnHeader")
        viewColumnContent = ns.GetName("ViewColumnContent")
        ExtendedProperties = ns.GetName("ExtendedProperties")
        ExtendedUnits = ns.GetName("ExtendedUnits")
        ExtendedUnit = ns.GetName("ExtendedUnit")
        ExtendedValue = ns.GetName("ExtendedValue")
        ExtendedUnitValue = ns.GetName("ExtendedUnitValue")

        Try

            Dim qu As QueryList
            ' With no query set, this returns Nothing without writing a page or setting the error
            ' flag.
            qu = SymmetricKeysDocumenter.QueriesProxy.GetQueries(ObjectSelectorcomponent.DocumentedTypes.SymmetricKey)
            If qu Is Nothing Then
                Return Nothing
            End If

            ' The selection is looked up by the same category name as on the 2005 path.
            Dim SymmetricKeyTable As List(Of String) = SymmetricKeysDocumenter.QueriesProxy.GetSelectedObjectIds("[Symmetric Keys]")

            Dim sql2000 As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery("SymmetricKey_Documentation", qu, QueryType.SimpleQuery, SymmetricKeysDocumenter.DbName)

            ' Deferred inner join on the key name: a name selected twice produces the row twice,
            ' and a name with no matching row drops out.
            sql2000 = sql2000.Join(SymmetricKeyTable, Function(d) ResultSetColumn.GetValue(ProcessColumn("name", d)),
                                   Function(str) str, Function(d, str) d).AsEnumerable()

            ' Count enumerates the join here, and the list query below enumerates it again.
            If sql2000.Count() = 0 Then
                ' This placeholder reuses the list's file name, so it overwrites any earlier list
                ' page for this database.
                Dim SymmetricKeyTablePath As XElement = New XElement(ouComment,
                    New XElement(ouRow,
                        New XElement(ouCell, New XAttribute(ouColumn, ""), New XAttribute(ouProperty, "")),
                        New XElement(ouName, New XAttribute(TableColumnHeader, ""), New XAttribute(TableColumnContent, ""), New XAttribute(ouLink, "")),
                        New XElement(daName, "")),
                    New XElement(databaseColumnHeader,
                        New XElement(databaseColumnContent, ""),
                        "No SymmetricKey Keys Exist."))

                Return DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, SymmetricKeyTablePath, SymmetricKeysDocumenter.StoreDirectory.FullName, "SymmetricKeyKeys", False)
            Else

                ' Each row has the same five cells as on the 2005 path, and the Let writes the
                ' detail page during enumeration.
                Dim SymmetricKey As IEnumerable(Of XElement) = From sdk As KeyValuePair(Of Integer, ResultSet) In sql2000
                        Let link As String = processSQL2000LayerTwo(sdk, qu)
                        Select New XElement(viewColumnHeader,
                          New XElement(ExtendedProperties,
                              New XElement(ExtendedUnits, New XAttribute(ExtendedUnit, ""), New XAttribute(ExtendedValue, ""))),
                          New XElement(ExtendedProperties,
                              New XComment(""),
                              New XElement(ExtendedUnitValue,
                                  If(link Is Nothing, Nothing, New XAttribute(TableColumnContent, link)),
                                  ResultSetColumn.GetValue(ProcessColumn("name", sdk)))),
                          New XElement(ExtendedProperties,
                              DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("", sdk)),
                                                           ResultSetColumn.GetValue(ProcessColumn("", sdk)),
                                                           ResultSetColumn.GetValue(ProcessColumn("key_length", sdk)),
                                                           SymmetricKeysDocumenter.QueriesProxy, 1)),
                          New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("provider_name", sdk))),
                          New XElement(ExtendedProperties,
                              CultureInfo.InvariantCulture.TextInfo.ToTitleCase(ResultSetColumn.GetValue(ProcessColumn("algorithm_desc", sdk)).ToLower(CultureInfo.InvariantCulture)))
                          )

                ' Passing SymmetricKey as content triggers the per-key detail pages, so they are
                ' all written before the list page.
                Dim Doc As New XElement(ouComment,
                    New XElement(ouRow,
                        New XElement(ouCell, New XAttribute(ouColumn, ""), New XAttribute(ouProperty, "")),
                        New XElement(ouName, New XAttribute(TableColumnHeader, ""), New XAttribute(TableColumnContent, ""), New XAttribute(ouLink, "")),
                        New XElement(daName, "")),
                    New XElement(databaseColumnHeader,
                        New XElement(databaseColumnContent, ""),
                        New XElement(schemaColumnHeader, New XAttribute(schemaColumnContent, "getSymmetricKeyInfoSQL2005"),
                            New XElement(viewColumnHeader,
                                New XElement(viewColumnContent, String.Empty),
                                New XElement(viewColumnContent, GetHeaderForColumn("SymmetricKey_Documentation", "name", qu)),
                                New XElement(viewColumnContent, GetHeaderForColumn("SymmetricKey_Documentation", "key_length", qu)),
                                New XComment("Detailed Information"),
                                New XElement(viewColumnContent, GetHeaderForColumn("SymmetricKey_Documentation", "provider_name", qu)),
                                New XElement(viewColumnContent, GetHeaderForColumn("SymmetricKey_Documentation", "algorithm_desc", qu))),
                            SymmetricKey)))

                ' Passes the list document on to PathConcat and returns the value it gives back.
                Dim objectName As String = DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, Doc, SymmetricKeysDocumenter.StoreDirectory.FullName,
                                                "SymmetricKeyKeys", False)

                Return objectName
            End If
        Catch ex As Exception
            ' A throw in any row's cell lookups, for example a Nothing algorithm value, abandons
            ' the whole list here.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("", "Version: ", ex))

            ' Writes the error page in the list's place under the same file name.
            Dim objectName As String = DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, DocumenterHelper.ReturnErrorPage("SymmetricKeyFullList.xsl"), SymmetricKeysDocumenter.StoreDirectory.FullName, "SymmetricKeyKeys", False)

            Return objectName
        End Try
    End Function
    ''' <summary>
    ''' Detail page writer for the 2000 path, laid out the same as processSQL2005LayerTwo, and its
    ''' return value is the list row's link text.
    ''' </summary>
    Private Function processSQL2000LayerTwo(ByVal ssb As KeyValuePair(Of Integer, ResultSet), ByRef qu As QueryList) As String

        Dim ouComment As XName
        Dim ouRow As XName
        Dim ouCell As XName
        Dim ouColumn As XName
        Dim ouProperty As XName
        Dim ouName As XName
        Dim TableColumnHeader As XName
        Dim TableColumnContent As XName
        Dim ouLink As XName

        Dim daName As XName
        Dim databaseColumnHeader As XName
        Dim databaseColumnContent As XName
        Dim schemaColumnHeader As XName
        Dim schemaColumnContent As XName
        Dim viewColumnHeader As XName
        Dim viewColumnContent As XName
        Dim ExtendedProperties As XName
        Dim ExtendedUnits As XName
        Dim ExtendedUnit As XName
        Dim ExtendedValue As XName
        Dim ExtendedUnitValue As XName
        Dim ouSection As XName
        Dim ouFooter As XName
        Dim ouFooterLink As XName

        Dim ns As XNamespace = XNamespace.None
        ouComment = ns.GetName("Comment")
        ouRow = ns.GetName("Row")
        ouCell = ns.GetName("Cell")
        ouColumn = ns.GetName("Column")
        ouProperty = ns.GetName("Property")
        ouName = ns.GetName("Name")
        TableColumnHeader = ns.GetName("ColumnHeader")
        TableColumnContent = ns.GetName("ColumnContent")
        ouLink = ns.GetName("Link")

        daName = ns.GetName("name")
        databaseColumnHeader = ns.GetName("DatabaseColumnHeader")
        databaseColumnContent = ns.GetName("DatabaseColumnContent")
        schemaColumnHeader = ns.GetName("SchemaColumnHeader")
        schemaColumnContent = ns.GetName("SchemaColumnContent")
        viewColumnHeader = ns.GetName("ViewColumnHeader")
        viewColumnContent = ns.GetName("ViewColumnContent")
        ExtendedProperties = ns.GetName("ExtendedProperties")
        ExtendedUnits = ns.GetName("ExtendedUnits")
        ExtendedUnit = ns.GetName("ExtendedUnit")
        ExtendedValue = ns.GetName("ExtendedValue")
        ExtendedUnitValue = ns.GetName("ExtendedUnitValue")
        ouSection = ns.GetName("")
        ouFooter = ns.GetName("")
        ouFooterLink = ns.GetName("")

        Try
            ' The permissions query runs once for each key passed in.
            Dim permissionsResult As Dictionary(Of Integer, ResultSet) = ProcessQuery("", qu, QueryType.SimpleQuery, SymmetricKeysDocumenter.DbName)

            ' Filters the permission rows by key name and sorts them. Distinct leaves the new
            ' arrays as they are, so real deduplication happens in the loop below.
            Dim permissionRows As IEnumerable(Of String()) = permissionsResult _
                .Where(Function(p) ResultSetColumn.GetValue(ProcessColumn("", p)) = ResultSetColumn.GetValue(ProcessColumn("name", ssb))) _
                .OrderBy(Function(p) ResultSetColumn.GetValue(ProcessColumn("", p))) _
                .Select(Function(p) New String() {ResultSetColumn.GetValue(ProcessColumn("", p)),
                                                  ResultSetColumn.GetValue(ProcessColumn("", p)),
                                                  ResultSetColumn.GetValue(ProcessColumn("", p))}) _
                .Distinct()

            ' Keeps the first of any rows with equal contents, comparing each new row against
            ' every row already kept.
            Dim permissions As New List(Of List(Of String))
            For Each permissionRow As String() In permissionRows
                Dim permission As New List(Of String)
                For Each item As String In permissionRow
                    permission.Add(item)
                Next
                Dim exists As Boolean = False
                For Each existing As List(Of String) In permissions
                    If existing.SequenceEqual(permission) Then
                        exists = True
                        Exit For
                    End If
                Next
                If Not exists Then
                    permissions.Add(permission)
                End If
            Next

            ' Column list handed to the permissions table builder together with the rows.
            Dim permissionColumns As New List(Of String) From {"", "", "", "", ""}

            ' Same detail layout as the 2005 path: a title, a property table of header/value rows,
            ' conditional rows, extended properties, permissions, then the footer.
            Dim Doc As New XElement(ouComment,
                New XElement(ouRow,
                    New XElement(ouCell, New XAttribute(ouColumn, ""), New XAttribute(ouProperty, "")),
                    New XElement(ouName, New XAttribute(TableColumnHeader, ""), New XAttribute(TableColumnContent, ""), New XAttribute(ouLink, "")),
                    New XElement(daName, "")),
                New XElement(databaseColumnHeader,
                    New XElement(databaseColumnContent,
                        New XElement(ExtendedUnits, New XAttribute(ExtendedUnit, ""), New XAttribute(ExtendedValue, "")),
                        "",
                        ResultSetColumn.GetValue(ProcessColumn("name", ssb))),
                    New XElement(ouSection, ""),
                    New XElement(schemaColumnHeader, New XAttribute(schemaColumnContent, "getSymmetricKeyInfoSQL2005"),
                        New XElement(viewColumnHeader,
                            New XElement(viewColumnContent, ""),
                            New XElement(viewColumnContent, "")),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("name", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("name", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("name", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("name", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("key_length", ssb))),
                            New XElement(ExtendedProperties,
                                DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("", ssb)),
                                                             ResultSetColumn.GetValue(ProcessColumn("", ssb)),
                                                             ResultSetColumn.GetValue(ProcessColumn("key_length", ssb)),
                                                             SymmetricKeysDocumenter.QueriesProxy, 2))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("provider_name", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("provider_name", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("algorithm_desc", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("algorithm_desc", ssb)))),
                        DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("", ssb)), ResultSetColumn.GetValue(ProcessColumn("", ssb))),
                        DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("", ssb)), ResultSetColumn.GetValue(ProcessColumn("", ssb))),
                        DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("", ssb)), ResultSetColumn.GetValue(ProcessColumn("", ssb))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("", ssb)))),
                        New XElement(viewColumnHeader,
                            New XElement(ExtendedProperties, ResultSetColumn.GetHeader(ProcessColumn("", ssb))),
                            New XElement(ExtendedProperties, ResultSetColumn.GetValue(ProcessColumn("", ssb))))),
                    New XElement(ouSection, ""),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("", ssb)), ResultSetColumn.GetValue(ProcessColumn("", ssb))),
                    New XElement(ouSection, ""),
                    DocumenterHelper.ReturnObjectLevelPermissions(permissions, ssb, permissionsResult, permissionColumns, SymmetricKeysDocumenter.QueriesProxy,
                                                                  DocumenterHtml.HasErrors, "", SymmetricKeysDocumenter.DbName, SymmetricKeysDocumenter.ServerVersion, "name"),
                    New XElement(ouFooter, New XAttribute(ouFooterLink, ""), ""),
                    New XElement(ExtendedUnitValue, New XAttribute(TableColumnContent, ""), "")))

            ' The written path is discarded, and the key name-based text below is what the list
            ' page links to.
            DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, Doc, SymmetricKeysDocumenter.StoreDirectory.FullName,
                                        "" & ResultSetColumn.GetValue(ProcessColumn("name", ssb)).ToString() & "", False)

            ' Returned to processSQL2000, which attaches it to the key's name cell.
            Return "" & ResultSetColumn.GetValue(ProcessColumn("name", ssb)).ToString() & ""

        Catch ex As Exception
            ' A failure here only affects this key's detail page, and the list still gets its row.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("", "Version: ", ex))

            Try
                ' The fallback writes an error page under this key's file name, but this needs the
                ' name lookup to succeed again.
                DocumenterHelper.PathConcat(SymmetricKeysDocumenter.DbName, DocumenterHelper.ReturnErrorPage("SymmetricKeyFullList.xsl"), SymmetricKeysDocumenter.StoreDirectory.FullName,
                                            "" & ResultSetColumn.GetValue(ProcessColumn("name", ssb)).ToString() & "", False)

                Return "" & ResultSetColumn.GetValue(ProcessColumn("name", ssb)).ToString() & ""

            Catch exc As Exception
                ' If the fallback also fails, the main error page reference becomes the key's link
                ' instead.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function
#End Region
End Class
