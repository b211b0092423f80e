' Builds the partition function documentation for one database: an index page that lists the
' selected partition functions, and one detail page per function with its properties, parameters,
' range values, dependency trees and script. General picks the SQL Server 2000 path or the
' 2005-and-later path from the shared DocumenterHtml's server version. Either path runs the
' general query through ProcessQuery and keeps only rows whose object id was selected. Evaluating
' each index row's link builds that function's detail page and returns its relative path. Failures
' caught here set the shared DocumenterHtml.HasErrors flag and are logged rather than rethrown.
Imports SqlDocQueries.Query.Queries
Imports TestSwiches
Imports System.Xml
Imports System.Xml.Linq
Imports SqlDocQueries
Imports DocumenterTypes
Imports ObjectSelectorComponent
Imports ErrorLibrary

''' <summary>
''' Has no state beyond the DocumenterHtml it was built with, so every database name, server
''' version, query proxy and output directory it uses is read from that object at the moment of each
''' call.
''' </summary>
Public Class PartitionFunctions
    ''' <summary>
    ''' Shared by every method and dereferenced without a check, so the class only works once the
    ''' constructor has been given a non-Nothing DocumenterHtml.
    ''' </summary>
    Dim dh As DocumenterHtml = Nothing
    Public Sub New(ByRef doc As DocumenterHtml)
        dh = doc
    End Sub

    ''' <summary>
    ''' Looks up one named column in the result set held by a row pair and returns it, or Nothing if
    ''' it is missing or the lookup throws. Every value and header on the pages passes through here,
    ''' so one absent column is logged once for each place that asks for it.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Starts as an empty string so the error text in either branch can still be built when
        ' reading QueryName is what fails.
        Dim resultSetName As String = String.Empty
        Try
            ' QueryName is read before the Nothing test below, so a pair whose Value is Nothing
            ' goes straight to the catch block and is logged with an empty result set name.
            resultSetName = rs.Value.QueryName

            Dim reportColumn As Object = Nothing
            If (rs.Value IsNot Nothing) Then
                reportColumn = rs.Value.GetColumnByName(column)
            End If
            ' A missing column is logged with code 142 but not thrown, so page building carries on
            ' and the caller receives Nothing in place of the column.
            If (reportColumn Is Nothing) Then
                DocumenterHtml.HasErrors = True
                Dim ex As New DocumenterException("142", _
                                            "ProcessColumn: Unable to find the column " + column + " in " + resultSetName + " for database " + dh.DbName + _
                                            " when calling for it on server " + dh.ServerVersion, Nothing)
                ErrorLogger.Log(ex)
            End If
            Return reportColumn
        Catch ex As Exception
            ' The same code 142 is used as in the not-found branch, with the original exception
            ' attached so the log keeps its cause.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("142", _
                                                    "ProcessColumn: Unable to find the column " + column + " in " + resultSetName + " for database " + dh.DbName + _
                                                    " when calling for it on server " + dh.ServerVersion, ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the result rows of a named query for the current database, keyed by row number.
    ''' Simple queries are indexed by database name only. Complex queries are indexed by database
    ''' name and then by key, which callers here set to the partition function's name. On failure it
    ''' returns Nothing after logging, so callers must cope with a Nothing dictionary.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, qt As QueryType, ByRef DbName As String, Optional ByRef key As String = Nothing) As Dictionary(Of Integer, ResultSet)
        Try
            Dim rss As Dictionary(Of Integer, ResultSet) = Nothing
            ' For a simple query the results for DbName are already the whole row dictionary; key
            ' is ignored.
            If qt = QueryType.SimpleQuery Then
                rss = queries.QueryDictionary(query).QueryAs(Of SimpleResultQuery).Results.Item(DbName)
            End If
            If qt = QueryType.ComplexQuery Then
                ' Complex results take a second lookup by key. For example, a function named
                ' pfYear reads Results(DbName)("pfYear"), giving only that function's rows.
                rss = queries.QueryDictionary(query).QueryAs(Of ComplexResultQuery).Results.Item(DbName).Item(key)
            End If
            ' Reached when neither query type matched or the lookup produced Nothing; this is
            ' logged as code 143 and Nothing is still returned.
            If rss Is Nothing Then
                DocumenterHtml.HasErrors = True
                Dim ex As New DocumenterException("143", "ProcessQuery: the query did not return any results, consider updating the query database?", Nothing)
                ErrorLogger.Log(ex)
            End If
            Return rss
        Catch ex As Exception
            ' Any exception from the dictionary lookups or the QueryAs conversion ends up here and
            ' is logged with the query name and server version.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("143", "ProcessQuery: " + query + " did not return any results, query list consider updating the query database in ServerVersion " + dh.ServerVersion, ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column's display header from the query's definition (QueryDetails.ResultSet) rather
    ''' than from a result row. Any failure in that chain is logged as code 146 and Nothing is
    ''' returned.
    ''' </summary>
    Private Function GetHeaderByColumnName(ByRef queryName As String, ByRef column As String, ByRef queries As QueryList) As String
        Try
            Dim headerStr = queries.QueryDictionary(queryName).QueryDetails.ResultSet.GetColumnByName(column).Header
            Return headerStr
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("146", "GetHeaderByColumnName: " + queryName + " did not return any results, unable to find value for " + column + " in " + dh.DbName + " when calling for Header on server " + dh.ServerVersion, ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses the page builder by server version. Only Two000 and Two005 are handled, 2008 and
    ''' later by the Two005 builder; any other value returns Nothing and no page is written.
    ''' </summary>
    Public Function General() As String
        If (dh.FormattedServerVersion = SqlTools.SqlServerVersion.Two000) Then
            Return ProcessGeneral2000()
        End If
        If (dh.FormattedServerVersion >= SqlTools.SqlServerVersion.Two005) Then
            Return ProcessGeneralPost2005()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns the range value rows of one function into a two-column Name/Type table. The markup is
    ''' built as a string of server-control-style tags and parsed into an XElement at the end, so
    ''' the string must stay well-formed XML.
    ''' </summary>
    Private Function ProcessGeneralResultSets(ByRef rss As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        ' With no rows, a fixed one-line paragraph is returned instead of an empty table.
        If (rss Is Nothing OrElse rss.Count = 0) Then
            Return XElement.Parse("<Paragraph EnableViewState='false' runat='server'>There were no configuration settings.</Paragraph>")
        End If
        Dim html As String = String.Empty
        html += "<Paragraph EnableViewState=""false"" runat=""server"">"
        html += "<Table EnableViewState=""false"" runat=""server"" cellpadding=""3"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        html += "<Table.Rows>"
        html += "<TableRow EnableViewState=""false"" runat=""server"">"
        html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">Name</TableCell>"
        html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">Type</TableCell>"
        html += "</TableRow>"
        ' One table row per result pair, in the order the caller's list holds them.
        For Each res In rss
            html += "<TableRow EnableViewState=""false"" runat=""server"">"
            ' SecurityElement.Escape turns characters such as & and < in the values into entities,
            ' so a boundary value containing them cannot break the XElement.Parse call below.
            html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">" + System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(FUNCTION_NAME, res))) + "</TableCell>"
            html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">" + System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn(TYPE, res))) + "</TableCell>"
            html += "</TableRow>"
        Next
        html += "</Table.Rows>"
        html += "</Table>"
        html += "</Paragraph>"
        ' Parsing throws if the assembled string is not well-formed. There is no catch here, so
        ' the exception reaches the caller's catch block.
        Return XElement.Parse(html)
    End Function

    ''' <summary>
    ''' Produces the link element for a parameter's data type. The type name, system type, schema
    ''' and database are first reduced to a native type description, then linked through the query
    ''' proxy by the object id in value to the Types pages.
    ''' </summary>
    Private Function ComputeExternalLink(ByRef name As String, ByRef type As String, ByRef Nschema As String, ByRef dbname As String, ByRef value As String) As XElement
        Dim issueWithType = CommonHtmlDocumentationHelper.ConvertToNativeDataType(name, type, Nschema, dbname)
        Return DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(value, "Types", issueWithType, dh.QueriesProxy, DocumenterHtml.HasErrors, PC_EXT, _
                       PROGRAMMABILITY_COLUMNS, 2)
    End Function

    ''' <summary>
    ''' Builds the index page for 2005 and later servers and returns the string that
    ''' DocumenterHelper.PathConcat gives back for it. Building each row also calls
    ''' ProcessReportValues for that function, so every selected function's detail page is produced
    ''' while this index is being built.
    ''' </summary>
    Private Function ProcessGeneralPost2005() As String
        Try
            Dim queries As QueryList = dh.QueriesProxy.GetQueries(DocumentedTypes.PartitionFunction)
            ' With no partition function queries for this server, nothing is built and Nothing is
            ' returned to General.
            If queries Is Nothing Then
                Return Nothing
            End If
            ' Object ids the user picked in the object selector. Only these functions are
            ' documented.
            Dim selectedObjectIds As List(Of String) = dh.QueriesProxy.GetSelectedObjectIds(PARTITION_FUNCTION_ID)
            Dim res As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(PARTITION_FUNCTION_GENERAL_QUERY, queries, QueryType.SimpleQuery, dh.DbName)
            ' An inner join keeps only rows whose object id is in the selected list. Rows 5, 7 and
            ' 9 with selected ids "7" and "9" leave rows 7 and 9. A repeated selected id yields
            ' the row once per repeat. If ProcessQuery returned Nothing the join throws, and the
            ' catch block below writes the error page.
            res = From p In res Join s In selectedObjectIds On ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, p)) Equals s _
                    Select p
            Dim resx As XElement
            ' Count runs the deferred join once. The embedded query in the literal below
            ' enumerates it again, so ProcessColumn runs a second time for each row.
            If res.Count = 0 Then
                resx = <html>
                               <head>
                                   <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                   <link rel="stylesheet" href="Styles/Main.css" type="text/css"/>
                                   <title>Partition Functions</title>
                               </head>
                               <body><h1>Database Documentation</h1>There are no partition functions to document.</body>
                           </html>
            Else
                ' Each row's href is the return value of ProcessReportValues, so building this
                ' literal is what produces the detail pages. A function whose detail page fails
                ' still gets a row, linking to whatever path the error handling there returns.
                resx = <html>
                               <head>
                                   <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                   <link rel="stylesheet" href="Styles/Main.css" type="text/css"/>
                                   <title>Partition Functions</title>
                               </head>
                               <body>
                                   <h1>Database Documentation</h1>
                                   <table>
                                       <tr>
                                           <th></th>
                                           <th><%= GetHeaderByColumnName(PARTITION_FUNCTION_GENERAL_QUERY, "name", queries) %></th>
                                           <th><%= GetHeaderByColumnName(PARTITION_FUNCTION_GENERAL_QUERY, "description", queries) %></th>
                                           <th><%= GetHeaderByColumnName(PARTITION_FUNCTION_GENERAL_QUERY, "fanout", queries) %></th>
                                           <th><%= GetHeaderByColumnName(PARTITION_FUNCTION_GENERAL_QUERY, "modify_date", queries) %></th>
                                       </tr>
                                       <%= From p In res Select _
                                           <tr>
                                               <td><img src="Images/PartitionFunctionSmall.png" alt="icon"/></td>
                                               <td><a href=<%= ProcessReportValues(p, queries) %>><%= ResultSetColumn.GetValue(ProcessColumn("name", p)) %></a></td>
                                               <td><%= ResultSetColumn.GetValue(ProcessColumn("description", p)) %></td>
                                               <td><%= ResultSetColumn.GetValue(ProcessColumn("fanout", p)) %></td>
                                               <td><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", p)) %></td>
                                           </tr> %>
                                   </table>
                               </body>
                           </html>
            End If
            ' The finished index goes to PathConcat under SysComments.xml in the store directory.
            ' Its return string is what General hands back.
            Dim content As String = DocumenterHelper.PathConcat(dh.DbName, resx, dh.StoreDirectory.FullName, "SysComments.xml", False)
            Return content
        Catch ex As Exception
            ' Any failure while building the index is logged as code 112. An error page is then
            ' passed through PathConcat in the same place, so the caller still receives a result
            ' string.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("112", "ProcessGeneral", ex))
            Return DocumenterHelper.PathConcat(dh.DbName, DocumenterHelper.ReturnErrorPage("Partition Functions"), dh.StoreDirectory.FullName, "SysComments.xml", False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the detail page of one partition function, passes it to PathConcat under
    ''' PartitionFunctions\PartitionFunction_&lt;object id&gt;.xml and returns the forward-slash
    ''' relative path for the index link. For example, object id 65601 gives the link
    ''' PartitionFunctions/PartitionFunction_65601.xml.
    ''' </summary>
    Private Function ProcessReportValues(ByRef keyValuePair As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Try
            Dim current As KeyValuePair(Of Integer, ResultSet) = keyValuePair
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair))
            ' Both the column and range queries return rows for every partition function in the
            ' database. They are rerun for each detail page and filtered down to this function
            ' further below.
            Dim parameters As Dictionary(Of Integer, ResultSet) = ProcessQuery("PartitionFunctions_PartitionColumns", queries, QueryType.SimpleQuery, dh.DbName)
            Dim rangeValues As Dictionary(Of Integer, ResultSet) = ProcessQuery("PartitionFunctions_Range", queries, QueryType.SimpleQuery, dh.DbName)
            Dim functionName As String = ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair))
            Dim dependsOn As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependents As Dictionary(Of Integer, ResultSet) = Nothing
            ' Dependency queries are run only when the DocumentDependencies switch is on.
            ' Otherwise both dictionaries stay Nothing and are passed that way to BuildATree.
            If ExecutorSwitches.DocumentDependencies Then
                dependsOn = ProcessQuery("PartitionFunctionDependsOn", queries, QueryType.ComplexQuery, dh.DbName, functionName)
                dependents = ProcessQuery("PartitionFunctions_DependentObjects", queries, QueryType.ComplexQuery, dh.DbName, functionName)
            End If
            ' Keeps the parameter rows whose object id column equals this function's. If the range
            ' query returned rows for functions 5 and 7, the page for 7 shows only 7's rows. A
            ' Nothing dictionary from ProcessQuery makes this query throw into the catch block.
            Dim parameterList As List(Of KeyValuePair(Of Integer, ResultSet)) = (From p In parameters _
                                                                                 Where ResultSetColumn.Equals(ProcessColumn(OBJECT_ID, current), ProcessColumn(OBJECT_ID, p)) _
                                                                                 Select p).ToList
            Dim rangeValueList As List(Of KeyValuePair(Of Integer, ResultSet)) = (From p In rangeValues _
                                                                                  Where ResultSetColumn.Equals(ProcessColumn(OBJECT_ID, current), ProcessColumn(OBJECT_ID, p)) _
                                                                                  Select p).ToList
            ' The page is an XML literal, so each embedded expression is evaluated here, in
            ' document order. A failure in any section, including the parameter and range tables,
            ' aborts the whole page and goes to the catch block.
            Dim page As XElement = <html>
                                           <head>
                                               <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                               <link rel="stylesheet" href="Styles/Detail.css" type="text/css"/>
                                               <link rel="stylesheet" href="Styles/TreeView.css"/>
                                               <script src="Scripts/jquery.js" type="text/javascript"></script>
                                               <script src="Scripts/jquery.treeview.js" type="text/javascript"></script>
                                               <script src="Scripts/Documenter.js" type="text/javascript"></script>
                                               <script type="text/javascript">$(document).ready(function () { $('.tree').treeview(); });</script>
                                               <title>Partition Function</title>
                                           </head>
                                           <body>
                                               <h1><img src="Images/PartitionFunction.png" alt="icon"/>Partition Function: <%= ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair)) %></h1>
                                               <h2>General</h2>
                                               <table class=<%= PARTITION_FUNCTION_GENERAL_QUERY %>>
                                                   <tr>
                                                       <th>Property</th>
                                                       <th>Value</th>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("name", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn(OBJECT_ID, keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("type_desc", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("type_desc", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("fanout", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("fanout", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("boundary_value_on_right", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("boundary_value_on_right", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("create_date", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("create_date", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("modify_date", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", keyValuePair)) %></td>
                                                   </tr>
                                               </table>
                                               <h2>Extended Properties</h2>
                                               <%= DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("extended_property_name", keyValuePair)), ResultSetColumn.GetValue(ProcessColumn("description", keyValuePair))) %>
                                               <h2>Parameters</h2>
                                               <%= ProcessParameterResultSets(parameterList) %>
                                               <h2>Range Values</h2>
                                               <%= ProcessGeneralResultSets(rangeValueList) %>
                                               <h2>Objects that <%= ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair)) %> depends on</h2>
                                               <%= DocumenterHelper.BuildATree(dependsOn, objectId, queries, dh, "dependsOnTree") %>
                                               <h2>Objects that depend on <%= ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair)) %></h2>
                                               <%= DocumenterHelper.BuildATree(dependents, objectId, queries, dh, "dependentsTree") %>
                                               <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("Script", keyValuePair))) %>
                                               <div id="footer">Documentation generated automatically.</div>
                                               <a href="../Index.xml">Database Documentation</a>
                                           </body>
                                       </html>
            ' The disk path uses a backslash and the returned link uses a forward slash. Both must
            ' derive from the same object id so that the link matches the page passed to
            ' PathConcat.
            DocumenterHelper.PathConcat(dh.DbName, page, dh.StoreDirectory.FullName, "PartitionFunctions\PartitionFunction_" + ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)).ToString + ".xml", False)
            Return "PartitionFunctions/PartitionFunction_" + ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)).ToString + ".xml"
        Catch ex As Exception
            ' Failures are logged as code 144. The fallback below reuses this function's file name
            ' and link, so the index row still points somewhere.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("144", "ProcessReportValues", ex))
            ' This inner try is needed because the fallback itself calls ProcessColumn. If the
            ' object id cannot be read, building the file name throws again.
            Try
                Dim db As String = dh.DbName
                Dim path As XElement = DocumenterHelper.ReturnErrorPage("Partition Functions")
                DocumenterHelper.PathConcat(db, path, dh.StoreDirectory.FullName, "PartitionFunctions\PartitionFunction_" + ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)).ToString + ".xml", False)
                Dim content As String = "PartitionFunctions/PartitionFunction_" + ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)).ToString + ".xml"
                Return content
            Catch ex2 As Exception
                ' When even the fallback fails, the string from ReturnMainErrorPage, called with
                ' the value 2, is used as the link instead.
                Dim place As Integer = 2
                Dim content As String = DocumenterHelper.ReturnMainErrorPage(place)
                Return content
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the Parameter, Data Type and Length table for the 2005-and-later detail page. The
    ''' data type cell holds the serialized link element from ComputeExternalLink, which
    ''' XElement.Parse reads back as child markup, so the link must serialize to well-formed XML.
    ''' </summary>
    Private Function ProcessParameterResultSets(ByRef rss As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        ' Same empty-input handling and wording as ProcessGeneralResultSets, so an absent
        ' parameter list shows the same sentence.
        If (rss Is Nothing OrElse rss.Count = 0) Then
            Return XElement.Parse("<Paragraph EnableViewState='false' runat='server'>There were no configuration settings.</Paragraph>")
        End If
        Dim html As String = String.Empty
        html += "<Paragraph EnableViewState=""false"" runat=""server"">"
        html += "<Table EnableViewState=""false"" runat=""server"" cellpadding=""3"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        html += "<Table.Rows>"
        html += "<TableRow EnableViewState=""false"" runat=""server"">"
        html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">Parameter</TableCell>"
        html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">Data Type</TableCell>"
        html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">Length</TableCell>"
        html += "</TableRow>"
        For Each res In rss
            html += "<TableRow EnableViewState=""false"" runat=""server"">"
            html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">" + ResultSetColumn.GetValue(ProcessColumn("parameter_id", res)) + "</TableCell>"
            ' The data type link is keyed by user_type_id here. The 2000 variant uses xusertype
            ' for the same purpose.
            html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">" + ComputeExternalLink(ResultSetColumn.GetValue(ProcessColumn("type_name", res)), _
                                                                                                                    ResultSetColumn.GetValue(ProcessColumn("system_type", res)), _
                                                                                                                    ResultSetColumn.GetValue(ProcessColumn("schema_name", res)), _
                                                                                                                    ResultSetColumn.GetValue(ProcessColumn("database_name", res)), _
                                                                                                                    ResultSetColumn.GetValue(ProcessColumn("user_type_id", res))).ToString + "</TableCell>"
            html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">" + ResultSetColumn.GetValue(ProcessColumn("max_length", res)) + "</TableCell>"
            html += "</TableRow>"
        Next
        html += "</Table.Rows>"
        html += "</Table>"
        html += "</Paragraph>"
        Return XElement.Parse(html)
    End Function

    ''' <summary>
    ''' The SQL Server 2000 counterpart of ProcessGeneralPost2005. It runs the same queries, join
    ''' and index layout, and differs only in building each row's detail page with
    ''' ProcessReportValues2000.
    ''' </summary>
    Private Function ProcessGeneral2000() As String
        Try
            Dim queries As QueryList = dh.QueriesProxy.GetQueries(DocumentedTypes.PartitionFunction)
            If queries Is Nothing Then
                Return Nothing
            End If
            Dim selectedObjectIds As List(Of String) = dh.QueriesProxy.GetSelectedObjectIds(PARTITION_FUNCTION_ID)
            Dim res As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(PARTITION_FUNCTION_GENERAL_QUERY, queries, QueryType.SimpleQuery, dh.DbName)
            ' The join is the same as in the post-2005 path: only selected object ids are kept,
            ' once per matching selected id.
            res = From p In res Join s In selectedObjectIds On ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, p)) Equals s _
                    Select p
            Dim resx As XElement
            If res.Count = 0 Then
                resx = <html>
                               <head>
                                   <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                   <link rel="stylesheet" href="Styles/Main.css" type="text/css"/>
                                   <title>Partition Functions</title>
                               </head>
                               <body><h1>Database Documentation</h1>There are no partition functions to document.</body>
                           </html>
            Else
                ' As in the post-2005 index, each row's href evaluation produces that function's
                ' detail page through ProcessReportValues2000.
                resx = <html>
                               <head>
                                   <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                   <link rel="stylesheet" href="Styles/Main.css" type="text/css"/>
                                   <title>Partition Functions</title>
                               </head>
                               <body>
                                   <h1>Database Documentation</h1>
                                   <table>
                                       <tr>
                                           <th></th>
                                           <th><%= GetHeaderByColumnName(PARTITION_FUNCTION_GENERAL_QUERY, "name", queries) %></th>
                                           <th><%= GetHeaderByColumnName(PARTITION_FUNCTION_GENERAL_QUERY, "description", queries) %></th>
                                           <th><%= GetHeaderByColumnName(PARTITION_FUNCTION_GENERAL_QUERY, "fanout", queries) %></th>
                                           <th><%= GetHeaderByColumnName(PARTITION_FUNCTION_GENERAL_QUERY, "modify_date", queries) %></th>
                                       </tr>
                                       <%= From p In res Select _
                                           <tr>
                                               <td><img src="Images/PartitionFunctionSmall.png" alt="icon"/></td>
                                               <td><a href=<%= ProcessReportValues2000(p, queries) %>><%= ResultSetColumn.GetValue(ProcessColumn("name", p)) %></a></td>
                                               <td><%= ResultSetColumn.GetValue(ProcessColumn("description", p)) %></td>
                                               <td><%= ResultSetColumn.GetValue(ProcessColumn("fanout", p)) %></td>
                                               <td><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", p)) %></td>
                                           </tr> %>
                                   </table>
                               </body>
                           </html>
            End If
            ' The index is handed to PathConcat under the same SysComments.xml name as in the
            ' post-2005 path.
            Dim content As String = DocumenterHelper.PathConcat(dh.DbName, resx, dh.StoreDirectory.FullName, "SysComments.xml", False)
            Return content
        Catch ex As Exception
            ' The error handling, log code 112 and error page mirror the post-2005 path.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("112", "ProcessGeneral", ex))
            Return DocumenterHelper.PathConcat(dh.DbName, DocumenterHelper.ReturnErrorPage("Partition Functions"), dh.StoreDirectory.FullName, "SysComments.xml", False)
        End Try
    End Function

    ''' <summary>
    ''' The 2000-server detail page builder. It matches ProcessReportValues section for section,
    ''' except that the parameter table comes from ProcessParameterResultSets2000.
    ''' </summary>
    Private Function ProcessReportValues2000(ByRef keyValuePair As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Try
            Dim current As KeyValuePair(Of Integer, ResultSet) = keyValuePair
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair))
            Dim parameters As Dictionary(Of Integer, ResultSet) = ProcessQuery("PartitionFunctions_PartitionColumns", queries, QueryType.SimpleQuery, dh.DbName)
            Dim rangeValues As Dictionary(Of Integer, ResultSet) = ProcessQuery("PartitionFunctions_Range", queries, QueryType.SimpleQuery, dh.DbName)
            Dim functionName As String = ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair))
            Dim dependsOn As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependents As Dictionary(Of Integer, ResultSet) = Nothing
            ' The dependency trees depend on the same DocumentDependencies switch as the post-2005
            ' page.
            If ExecutorSwitches.DocumentDependencies Then
                dependsOn = ProcessQuery("PartitionFunctionDependsOn", queries, QueryType.ComplexQuery, dh.DbName, functionName)
                dependents = ProcessQuery("PartitionFunctions_DependentObjects", queries, QueryType.ComplexQuery, dh.DbName, functionName)
            End If
            Dim parameterList As List(Of KeyValuePair(Of Integer, ResultSet)) = (From p In parameters _
                                                                                 Where ResultSetColumn.Equals(ProcessColumn(OBJECT_ID, current), ProcessColumn(OBJECT_ID, p)) _
                                                                                 Select p).ToList
            Dim rangeValueList As List(Of KeyValuePair(Of Integer, ResultSet)) = (From p In rangeValues _
                                                                                  Where ResultSetColumn.Equals(ProcessColumn(OBJECT_ID, current), ProcessColumn(OBJECT_ID, p)) _
                                                                                  Select p).ToList
            ' The layout and evaluation order are the same as in ProcessReportValues, so a change
            ' to one page normally needs the same change here.
            Dim page As XElement = <html>
                                           <head>
                                               <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                               <link rel="stylesheet" href="Styles/Detail.css" type="text/css"/>
                                               <link rel="stylesheet" href="Styles/TreeView.css"/>
                                               <script src="Scripts/jquery.js" type="text/javascript"></script>
                                               <script src="Scripts/jquery.treeview.js" type="text/javascript"></script>
                                               <script src="Scripts/Documenter.js" type="text/javascript"></script>
                                               <script type="text/javascript">$(document).ready(function () { $('.tree').treeview(); });</script>
                                               <title>Partition Function</title>
                                           </head>
                                           <body>
                                               <h1><img src="Images/PartitionFunction.png" alt="icon"/>Partition Function: <%= ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair)) %></h1>
                                               <h2>General</h2>
                                               <table class=<%= PARTITION_FUNCTION_GENERAL_QUERY %>>
                                                   <tr>
                                                       <th>Property</th>
                                                       <th>Value</th>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("name", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn(OBJECT_ID, keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("type_desc", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("type_desc", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("fanout", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("fanout", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("boundary_value_on_right", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("boundary_value_on_right", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("create_date", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("create_date", keyValuePair)) %></td>
                                                   </tr>
                                                   <tr>
                                                       <td><%= ResultSetColumn.GetHeader(ProcessColumn("modify_date", keyValuePair)) %></td>
                                                       <td><%= ResultSetColumn.GetValue(ProcessColumn("modify_date", keyValuePair)) %></td>
                                                   </tr>
                                               </table>
                                               <h2>Extended Properties</h2>
                                               <%= DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("extended_property_name", keyValuePair)), ResultSetColumn.GetValue(ProcessColumn("description", keyValuePair))) %>
                                               <h2>Parameters</h2>
                                               <%= ProcessParameterResultSets2000(parameterList) %>
                                               <h2>Range Values</h2>
                                               <%= ProcessGeneralResultSets(rangeValueList) %>
                                               <h2>Objects that <%= ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair)) %> depends on</h2>
                                               <%= DocumenterHelper.BuildATree(dependsOn, objectId, queries, dh, "dependsOnTree") %>
                                               <h2>Objects that depend on <%= ResultSetColumn.GetValue(ProcessColumn("name", keyValuePair)) %></h2>
                                               <%= DocumenterHelper.BuildATree(dependents, objectId, queries, dh, "dependentsTree") %>
                                               <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("Script", keyValuePair))) %>
                                               <div id="footer">Documentation generated automatically.</div>
                                               <a href="../Index.xml">Database Documentation</a>
                                           </body>
                                       </html>
            ' The file name and link follow the same object id rule as the post-2005 page, so the
            ' index links stay consistent between both paths.
            DocumenterHelper.PathConcat(dh.DbName, page, dh.StoreDirectory.FullName, "PartitionFunctions\PartitionFunction_" + ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)).ToString + ".xml", False)
            Return "PartitionFunctions/PartitionFunction_" + ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)).ToString + ".xml"
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("144", "ProcessReportValues", ex))
            ' The nested fallback works the same way as in ProcessReportValues: an error page
            ' under the same name, and if that fails, the main error page string.
            Try
                Dim db As String = dh.DbName
                Dim path As XElement = DocumenterHelper.ReturnErrorPage("Partition Functions")
                DocumenterHelper.PathConcat(db, path, dh.StoreDirectory.FullName, "PartitionFunctions\PartitionFunction_" + ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)).ToString + ".xml", False)
                Dim content As String = "PartitionFunctions/PartitionFunction_" + ResultSetColumn.GetValue(ProcessColumn(OBJECT_ID, keyValuePair)).ToString + ".xml"
                Return content
            Catch ex2 As Exception
                Dim place As Integer = 2
                Dim content As String = DocumenterHelper.ReturnMainErrorPage(place)
                Return content
            End Try
        End Try
    End Function

    ''' <summary>
    ''' The 2000-server parameter table. Its layout and empty-input text match
    ''' ProcessParameterResultSets.
    ''' </summary>
    Private Function ProcessParameterResultSets2000(ByRef rss As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        If (rss Is Nothing OrElse rss.Count = 0) Then
            Return XElement.Parse("<Paragraph EnableViewState='false' runat='server'>There were no configuration settings.</Paragraph>")
        End If
        Dim html As String = String.Empty
        html += "<Paragraph EnableViewState=""false"" runat=""server"">"
        html += "<Table EnableViewState=""false"" runat=""server"" cellpadding=""3"" cellspacing=""0"" style=""border-collapse:collapse;"">"
        html += "<Table.Rows>"
        html += "<TableRow EnableViewState=""false"" runat=""server"">"
        html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">Parameter</TableCell>"
        html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">Data Type</TableCell>"
        html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">Length</TableCell>"
        html += "</TableRow>"
        For Each res In rss
            html += "<TableRow EnableViewState=""false"" runat=""server"">"
            html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">" + ResultSetColumn.GetValue(ProcessColumn("parameter_id", res)) + "</TableCell>"
            ' The only difference from the post-2005 table is that the data type link's object id
            ' comes from the xusertype column instead of user_type_id.
            html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">" + ComputeExternalLink(ResultSetColumn.GetValue(ProcessColumn("type_name", res)), _
                                                                                                                    ResultSetColumn.GetValue(ProcessColumn("system_type", res)), _
                                                                                                                    ResultSetColumn.GetValue(ProcessColumn("schema_name", res)), _
                                                                                                                    ResultSetColumn.GetValue(ProcessColumn("database_name", res)), _
                                                                                                                    ResultSetColumn.GetValue(ProcessColumn("xusertype", res))).ToString + "</TableCell>"
            html += "<TableCell EnableViewState=""false"" runat=""server"" CssClass=""ex"">" + ResultSetColumn.GetValue(ProcessColumn("max_length", res)) + "</TableCell>"
            html += "</TableRow>"
        Next
        html += "</Table.Rows>"
        html += "</Table>"
        html += "</Paragraph>"
        Return XElement.Parse(html)
    End Function
End Class
