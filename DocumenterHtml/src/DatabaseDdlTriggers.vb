' Builds the HTML documentation for a database's DDL triggers from query result sets, using a 2008
' or a 2005 layout depending on the server version. General is the entry point and hands off to a
' list-page builder. That builder loads the DatabaseTriggers query list and keeps only the
' main-query rows whose trigger name is among the selected object ids. For each kept row it calls
' the matching Details method, which writes a per-trigger page and returns its link for the list's
' href. ProcessQuery, ProcessColumn and returnHeader wrap result-set, column and header lookups;
' they log problems and set the shared DocumenterHtml.HasErrors flag instead of throwing. Every
' page goes through PathConcat into the documenter's StoreDirectory, so the documenter given to
' the constructor must already hold DbName, ServerVersion, the column-name map, the query proxy
' and the store directory.
Imports DocumenterTypes
Imports SqlTools
Imports System.Xml.Linq
Imports System.IO
Imports SqlDocQueries
Imports ErrorLibrary
Imports System.Reflection
Imports TestSwiches

''' <summary>
''' An instance keeps no state besides the documenter reference, so its builders can be called again
''' for another run. The page builders catch their own exceptions and report them through
''' ErrorLogger and the shared DocumenterHtml.HasErrors flag, so callers receive a link string
''' rather than an exception.
''' </summary>
Public Class DatabaseDdlTriggers
    ''' <summary>
    ''' This is the shared documenter context. Every page here takes from it the database name,
    ''' server version, DdlTriggerColumnNames column names and output directory.
    ''' </summary>
    Private DatabaseDdlTriggersDocumenter As DocumenterHtml = Nothing

    ''' <summary>
    ''' The documenter is stored but not checked here; if it is Nothing, the first member access in
    ''' any method throws. ByRef would let this constructor reassign the caller's variable, which it
    ''' does not do, so the class shares the caller's object.
    ''' </summary>
    Sub New(ByRef doc As DocumenterHtml)
        DatabaseDdlTriggersDocumenter = doc
    End Sub

    ''' <summary>
    ''' Processes a column name returning the result set column
    ''' </summary>
    ''' <param name="column">The column name to process</param>
    ''' <param name="rs">The result set to locate the column on</param>
    ''' <returns>A result set column if found</returns>
    ''' <remarks>Logs an error if the column is not found since every call to this method has the column name hard coded
    ''' that we expect to find in the result set. If a change is made to a query, and the associated column name is changed, we
    ''' should be alerted during testing.</remarks>
    Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' QueryName starts empty so the Catch message can still be formatted when reading rs.Value
        ' fails before QueryName is assigned.
        Dim QueryName As String = String.Empty
        Try
            ' If rs.Value is Nothing, this member access throws, and the Catch block below logs
            ' the problem and returns Nothing.
            QueryName = rs.Value.QueryName
            ' rsc is typed Object and is converted to ResultSetColumn by the Return; a Nothing
            ' value converts to Nothing.
            Dim rsc As Object = Nothing
            If rs.Value IsNot Nothing Then
                rsc = rs.Value.GetColumnByName(column)
            End If
            ' A column that is not found is logged as a user error but not thrown. Every caller
            ' chains .GetValue() or .GetHeader onto the result, so the Nothing returned here
            ' becomes a NullReferenceException in the caller, which that caller's own Try block
            ' handles.
            If rsc Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(
                                 ErrorsAndWarnings.CoreUserError,
                                 String.Format(
                                     "The column '{0}' was not found in the results of '{1}' for {2} version {3}",
                                     column,
                                     QueryName,
                                     DatabaseDdlTriggersDocumenter.DbName,
                                     DatabaseDdlTriggersDocumenter.ServerVersion)))
            End If
            Return rsc
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(
                                 ErrorsAndWarnings.CoreUserError,
                                 String.Format(
                                     "The column '{0}' was not found in the results of '{1}' for {2} version {3}",
                                     column,
                                     QueryName,
                                     DatabaseDdlTriggersDocumenter.DbName,
                                     DatabaseDdlTriggersDocumenter.ServerVersion),
                                     ex
                                 ))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Processes a query returning a result set
    ''' </summary>
    ''' <param name="query">The key for the query in the ReformedDictionary to return</param>
    ''' <param name="queries">A query list object containing the queries</param>
    ''' <param name="qt">A value indicating the query type to the executed</param>
    ''' <returns>A ReformedDictionary containing the result set</returns>
    Function ProcessQuery(ByRef query As String,
                           ByRef queries As QueryList,
                           ByVal qt As QueryType,
                           ByRef DbName As String,
                           ByRef key As String) As Dictionary(Of Integer, ResultSet)
        ' Simple query results are indexed by database name only, which yields a dictionary of
        ' numbered result sets. Complex query results add one more index, by key, and the detail
        ' pages pass the trigger's key name for it.
        Try
            'call for our table results and build the table
            Dim rs As Dictionary(Of Integer, ResultSet) = Nothing
            ' The two If blocks are independent. A QueryType other than SimpleQuery or
            ' ComplexQuery leaves rs as Nothing and lands in the error branch below.
            If qt = QueryType.SimpleQuery Then
                rs = queries.QueryDictionary(query).QueryAs(Of Query.Queries.SimpleResultQuery).Results(DbName)
            End If
            If qt = QueryType.ComplexQuery Then
                rs =
                    queries.QueryDictionary(query).QueryAs(Of Query.Queries.ComplexResultQuery).Results(DbName)(key)
            End If
            ' A Nothing result is logged as a developer error and still returned. For the main
            ' query, the callers' Join or Where then throws ArgumentNullException, and their Try
            ' blocks turn that into an error page.
            If rs Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(
                ErrorsAndWarnings.CoreDevError,
                "The required result set is missing from the queries object passed to the method."))
            End If
            Return rs
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(
                                                ErrorsAndWarnings.CoreDevError,
                                                String.Format(
                                                    "The required result set is missing from the queries object for the query '{0}', version {1}.",
                                                    query,
                                                    DatabaseDdlTriggersDocumenter.ServerVersion),
                                                    ex
                                                ))
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Given a query name and a column name, this method returns the Header property from the ResultSetColumn object.
    ''' </summary>
    ''' <param name="queryName">The query name to process</param>
    ''' <param name="columnName">The column name to process</param>
    ''' <param name="queries">The ResultSet collection</param>
    Private Function returnHeader(ByRef queryName As String,
                           ByRef columnName As String,
                           ByRef queries As QueryList) As String
        ' Headers are read from QueryDetails.ResultSet rather than from Results(DbName), so
        ' labelling a column does not need an executed row for this database.
        Try
            Dim s As String =
                    queries.QueryDictionary(queryName).QueryDetails.ResultSet.GetColumnByName(columnName).Header
            Return s
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(
               ErrorsAndWarnings.CoreDevError,
               String.Format(
                   "Unable to find the column '{0}', in the query '{1}'; database: '{2}'; version: {3}",
                   queryName, columnName, DatabaseDdlTriggersDocumenter.DbName, DatabaseDdlTriggersDocumenter.ServerVersion),
                   ex
                ))
        End Try
        ' Callers put this value straight into a th element. XElement ignores Nothing content, so
        ' a failed lookup gives an empty header cell and the table keeps its column count.
        Return Nothing
    End Function

    ''' <summary>
    ''' Picks the list-page builder by the formatted server version. The chosen builder also writes
    ''' every selected trigger's detail page and returns the list page's link.
    ''' </summary>
    Function General() As String
        Select Case DatabaseDdlTriggersDocumenter.FormattedServerVersion
            Case SqlServerVersion.SqlServer2008 : Return PageBuilder_DbDdlTriggers()
            Case SqlServerVersion.SqlServer2005 : Return PageBuilder_DbDdlTriggers_2005()
        End Select
        ' Any other server version falls through to here: no page is produced, Nothing is
        ' returned, and no error is logged.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a List holding the optional flag row of a trigger
    ''' </summary>
    ''' <param name="row">The row to process</param>
    ''' <returns>A List holding the table row</returns>
    ''' <remarks>If the flag is not set, a list of 2 empty items is returned</remarks>
    Private Function CreateTriggerDefinition(ByRef row As KeyValuePair(Of Integer, ResultSet)) As List(Of XElement)
        ' The flag is upper-cased before the comparison, so "True" and "true" both select the row,
        ' while any other text such as "1" or "False" takes the empty branch. If the column is
        ' missing, ProcessColumn returns Nothing and GetValue throws into the calling detail
        ' page's Catch.
        If ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsInsteadOfTrigger, row).GetValue().ToUpper <> "TRUE" Then
            ' Both entries are Nothing. When a list is passed as XElement content, Nothing items
            ' are skipped, so the detail table gets no row at all for this flag.
            Dim empty As New List(Of XElement)
            empty.Add(Nothing) : empty.Add(Nothing)
            Return empty
        End If
        'build the list with the row to return
        Dim data As New List(Of XElement)
        'add tr > td, td
        data.Add(
            New XElement(PageXml.PageElements.tr,
                         New XElement(PageXml.PageElements.td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.InsteadOfTrigger, row).GetHeader),
                         New XElement(PageXml.PageElements.td,
                                      New XElement(ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.InsteadOfTrigger, row).GetValue(),
                                                                        3)))))
        ' A list is returned in both branches so the result can be dropped straight into the
        ' detail table's content, contributing either one row or none.
        Return data
    End Function

    ''' <summary>
    ''' Builds the 2005-layout list page. The steps run in order: load the query list, read the
    ''' selected ids, filter the main query's rows by them, then build a table in which each row
    ''' produces its own detail page through Details2005.
    ''' </summary>
    Private Function PageBuilder_DbDdlTriggers_2005() As String
        Dim link As String
        ' XNamespace.Get with an empty name gives the no-namespace XNamespace, so elements and
        ' attributes serialize without a prefix. The XNames are resolved once here and reused
        ' throughout the page.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        'elements and attributes
        Dim html As XName = ns.GetName(PageXml.PageElements.html)
        Dim head As XName = ns.GetName(PageXml.PageElements.head)
        Dim meta As XName = ns.GetName(PageXml.PageElements.meta)
        Dim httpEquiv As XName = ns.GetName(PageXml.PageElements.httpEquiv)
        Dim content As XName = ns.GetName(PageXml.PageElements.content)
        Dim linkTag As XName = ns.GetName(PageXml.PageElements.link)
        Dim rel As XName = ns.GetName(PageXml.PageElements.rel)
        Dim href As XName = ns.GetName(PageXml.PageElements.href)
        Dim [type] As XName = ns.GetName(PageXml.PageElements.type)
        Dim title As XName = ns.GetName(PageXml.PageElements.title)
        Dim body As XName = ns.GetName(PageXml.PageElements.body)
        Dim h1 As XName = ns.GetName(PageXml.PageElements.h1)
        Dim table As XName = ns.GetName(PageXml.PageElements.table)
        Dim id As XName = ns.GetName(PageXml.PageElements.id)
        Dim tr As XName = ns.GetName(PageXml.PageElements.tr)
        Dim th As XName = ns.GetName(PageXml.PageElements.th)
        Dim td As XName = ns.GetName(PageXml.PageElements.td)
        Dim img As XName = ns.GetName(PageXml.PageElements.img)
        Dim src As XName = ns.GetName(PageXml.PageElements.src)
        Dim alt As XName = ns.GetName(PageXml.PageElements.alt)
        Dim a As XName = ns.GetName(PageXml.PageElements.a)
        Try
            ' When there is no query list for DatabaseTriggers, the method returns Nothing at
            ' once. No page is written and, unlike the failures handled below, nothing is logged.
            Dim queries As QueryList = DatabaseDdlTriggersDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.DatabaseTriggers)
            If queries Is Nothing Then Return Nothing

            ' The selected ids are strings that are matched directly against each row's
            ' TriggerName value below, so both sides must use the same text form.
            Dim l As List(Of String) = DatabaseDdlTriggersDocumenter.QueriesProxy.GetSelectedObjectIds("[DDL Triggers]")

            ' ProcessQuery returns a Dictionary, which is held here as a sequence of its key/value
            ' pairs so that Join can be applied to it.
            Dim rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                ProcessQuery("DDLTriggers_Main", queries, QueryType.SimpleQuery, DatabaseDdlTriggersDocumenter.DbName, Nothing)
            ' Join works as a filter here. The outer key is each row's TriggerName, the inner key
            ' is the id itself, and the result selector keeps only the row. Join yields one output
            ' per matching pair, so an id listed twice shows its trigger twice. A Nothing from
            ' ProcessQuery makes Join throw ArgumentNullException, which the Catch below handles.
            rs =
                rs.Join(l, Function(x)
                               Return ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, x).GetValue()
                           End Function, Function(y) y, Function(x, y) x).AsEnumerable()
            ' The join is deferred. Count runs it here, and the Select below runs it again, so
            ' ProcessColumn is called on each row both times.
            If rs.Count > 0 Then
                ' The XElement constructor enumerates the row Select immediately. Details2005
                ' therefore runs and produces each trigger's page while this list page is still
                ' being assembled, before the list itself is passed to PathConcat.
                Dim page As New XElement(html,
                    New XElement(head,
                        New XElement(meta, New XAttribute(httpEquiv, ""), New XAttribute(content, "")),
                        New XElement(linkTag, New XAttribute(rel, ""), New XAttribute(href, ""), New XAttribute([type], "")),
                        New XElement(title, "")),
                    New XElement(body,
                        New XElement(h1, ""),
                        New XElement(table, New XAttribute(id, "DatabaseDdlTriggers"),
                            New XElement(tr,
                                New XElement(th, String.Empty),
                                New XElement(th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, queries)),
                                New XElement(th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.Description, queries)),
                                New XElement(th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsEnabled, queries)),
                                New XElement(th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TypeDesc, queries))),
                            rs.Select(Function(x) New XElement(tr,
                                New XElement(td, New XElement(img, New XAttribute(src, ""), New XAttribute(alt, ""))),
                                New XElement(td, New XElement(a, New XAttribute(href, Details2005(x, queries)),
                                                              ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, x).GetValue())),
                                New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.Description, x).GetValue()),
                                New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsEnabled, x).GetValue(), 2)),
                                New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TypeDesc, x).GetValue()))))))
                'NOTE: the file link values are really the title property!
                link = PathConcat(DatabaseDdlTriggersDocumenter.DbName, page, DatabaseDdlTriggersDocumenter.StoreDirectory.FullName, PageBuilder_Footer, False)
                ' The matched case returns here. The no-trigger branch below and the Catch block
                ' both fall through to the Return at the end.
                Return link
            Else
                'no triggers
                Dim page As New XElement(html,
                    New XElement(head,
                        New XElement(meta, New XAttribute(httpEquiv, ""), New XAttribute(content, "")),
                        New XElement(linkTag, New XAttribute(rel, ""), New XAttribute(href, ""), New XAttribute([type], "")),
                        New XElement(title, "")),
                    New XElement(body,
                        New XElement(h1, ""),
                        ""))
                'NOTE: the file link values are really the title property!
                link =
                    PathConcat(DatabaseDdlTriggersDocumenter.DbName,
                               page,
                               DatabaseDdlTriggersDocumenter.StoreDirectory.FullName,
                               PageBuilder_Footer, False)
            End If
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorsAndWarnings.CoreFileError, "Failed to document the DEL triggers.", ex))
            link = PathConcat(DatabaseDdlTriggersDocumenter.DbName, ReturnErrorPage("DES triggers"), DatabaseDdlTriggersDocumenter.StoreDirectory.FullName, PageBuilder_Footer, False)
        End Try
        Return link
    End Function

    ''' <summary>
    ''' Builds and stores one trigger's 2005-layout detail page and returns the link text that the
    ''' list page uses as this row's href.
    ''' </summary>
    Function Details2005(ByVal row As KeyValuePair(Of Integer, ResultSet), ByRef Queries As QueryList) As String
        Dim link As String
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        'elements and attributes
        Dim html As XName = ns.GetName(PageXml.PageElements.html)
        Dim head As XName = ns.GetName(PageXml.PageElements.head)
        Dim meta As XName = ns.GetName(PageXml.PageElements.meta)
        Dim httpEquiv As XName = ns.GetName(PageXml.PageElements.httpEquiv)
        Dim content As XName = ns.GetName(PageXml.PageElements.content)
        Dim linkTag As XName = ns.GetName(PageXml.PageElements.link)
        Dim rel As XName = ns.GetName(PageXml.PageElements.rel)
        Dim href As XName = ns.GetName(PageXml.PageElements.href)
        Dim [type] As XName = ns.GetName(PageXml.PageElements.type)
        Dim script As XName = ns.GetName(PageXml.PageElements.script)
        Dim src As XName = ns.GetName(PageXml.PageElements.src)
        Dim title As XName = ns.GetName(PageXml.PageElements.title)
        Dim body As XName = ns.GetName(PageXml.PageElements.body)
        Dim h1 As XName = ns.GetName(PageXml.PageElements.h1)
        Dim img As XName = ns.GetName(PageXml.PageElements.img)
        Dim alt As XName = ns.GetName(PageXml.PageElements.alt)
        Dim h3 As XName = ns.GetName(PageXml.PageElements.h3)
        Dim table As XName = ns.GetName(PageXml.PageElements.table)
        Dim id As XName = ns.GetName(PageXml.PageElements.id)
        Dim tr As XName = ns.GetName(PageXml.PageElements.tr)
        Dim th As XName = ns.GetName(PageXml.PageElements.th)
        Dim td As XName = ns.GetName(PageXml.PageElements.td)
        Dim span As XName = ns.GetName(PageXml.PageElements.span)
        Dim style As XName = ns.GetName(PageXml.PageElements.style)
        Dim a As XName = ns.GetName(PageXml.PageElements.a)
        Try
            ' Both names are read up front. TriggerName labels the dependency trees and forms the
            ' file name; keyName indexes the complex dependency queries. If either column lookup
            ' fails, the exception goes to the Catch below.
            Dim TriggerName As String = ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue
            Dim keyName As String = ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue
            Dim refs As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependsOn As Dictionary(Of Integer, ResultSet) = Nothing
            ' Dependency results are fetched only when the DocumentDependencies switch is on.
            ' Otherwise refs and dependsOn stay Nothing and are passed to BuildATree as Nothing.
            If ExecutorSwitches.DocumentDependencies Then
                refs =
                    ProcessQuery("ReferencedBy", Queries, QueryType.ComplexQuery, DatabaseDdlTriggersDocumenter.DbName, keyName)
                dependsOn =
                    ProcessQuery("DDLTriggers_References", Queries, QueryType.ComplexQuery, DatabaseDdlTriggersDocumenter.DbName, keyName)
            End If
            ' The main query is looked up again for every detail page. It is the same result set
            ' the list page joined, indexed by database name.
            Dim mainQueryResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery("DDLTriggers_Main", Queries, QueryType.SimpleQuery, DatabaseDdlTriggersDocumenter.DbName, Nothing)
            ' The event rows are the main-query rows whose EventTriggerName column equals this
            ' row's TriggerName column, compared with ResultSetColumn.Equals on the two column
            ' objects. The Where is deferred and runs when BuildTriggerEvents2005 counts and loops
            ' over it, reading this row's TriggerName column again for each candidate row.
            Dim queryResults As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                mainQueryResults.Where(Function(x) ResultSetColumn.Equals(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row),
                                                                          ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.EventTriggerName, x))).
                    Select(Function(r) r)

            'determine the output of this page
            Dim page As New XElement(html,
                New XElement(head,
                    New XElement(meta, New XAttribute(httpEquiv, ""), New XAttribute(content, "")),
                    New XElement(linkTag, New XAttribute(rel, ""), New XAttribute(href, ""), New XAttribute([type], "")),
                    New XElement(linkTag, New XAttribute(rel, ""), New XAttribute(href, "")),
                    New XElement(script, New XAttribute(src, ""), New XAttribute([type], ""), String.Empty),
                    New XElement(script, New XAttribute(src, ""), New XAttribute([type], ""), String.Empty),
                    New XElement(script, New XAttribute(src, ""), New XAttribute([type], ""), String.Empty),
                    New XElement(script, New XAttribute([type], ""), ""),
                    New XElement(title, "")),
                New XElement(body,
                    New XElement(h1,
                                 New XElement(img, New XAttribute(src, ""), New XAttribute(alt, "")),
                                 "",
                                 ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue()),
                    New XElement(h3, ""),
                    New XElement(table, New XAttribute(id, "DatabaseDdlTriggers"),
                        New XElement(tr, New XElement(th, ""), New XElement(th, "")),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ObjectId, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ObjectId, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsEnabled, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsEnabled, row).GetValue(), 3))),
                        CreateTriggerDefinition(row),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsMsShipped, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsMsShipped, row).GetValue(), 3))),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsNotForReplication, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsNotForReplication, row).GetValue(), 3))),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsFirst, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsFirst, row).GetValue(), 3))),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsLast, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsLast, row).GetValue(), 3))),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.CreateDate, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.CreateDate, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ModifyDate, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ModifyDate, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TypeDesc, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TypeDesc, row).GetValue()))),
                    New XElement(h3, ""),
                    ReturnExtendedProperty(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ExtendedPropertyName, row).GetValue(),
                                           ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.Description, row).GetValue()),
                    New XElement(h3, ""),
                    BuildTriggerEvents2005(Queries, queryResults),
                    New XElement(h3, "", ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue(), ""),
                    DocumenterHelper.BuildATree(refs, TriggerName, Queries, DatabaseDdlTriggersDocumenter, "referenced by"),
                    New XElement(h3, "", ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue(), ""),
                    DocumenterHelper.BuildATree(dependsOn, TriggerName, Queries, DatabaseDdlTriggersDocumenter, "depends on"),
                    ReturnSql(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerDefinition, row).GetValue()),
                    New XElement(span, New XAttribute(style, ""), ""),
                    New XElement(a, New XAttribute(href, ""), "")))
            'NOTE: the file link values are really the title property!
            PathConcat(DatabaseDdlTriggersDocumenter.DbName, page, DatabaseDdlTriggersDocumenter.StoreDirectory.FullName, "" & ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue.ToString & "", False)
            ' The link is built from TriggerName with the same concatenation as the file-name
            ' argument passed to PathConcat just above. That call's return value is not used, so
            ' the link and the stored file are tied only by this shared expression.
            link = "" & ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue.ToString & ""
        Catch ex As Exception
            ' Any failure while building or storing the page is logged, and an error page is
            ' stored instead under the same trigger-based file name, so the list page's link still
            ' resolves.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorsAndWarnings.CoreFileError, "General document error.  Please send to support@docs.example: DatabaseTriggers.Details2005()", ex))
            ' The inner Try covers the case where TriggerName itself can't be read, because the
            ' fallback file name and link both depend on it.
            Try
                PathConcat(DatabaseDdlTriggersDocumenter.DbName, ReturnErrorPage("Database Triggers 2000"), DatabaseDdlTriggersDocumenter.StoreDirectory.FullName, "" & ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue.ToString & "", False)
                link = "" & ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue.ToString & ""
            Catch ex2 As Exception
                ' When even the trigger name is unavailable, the link returned to the list page
                ' becomes ReturnMainErrorPage(2).
                link = ReturnMainErrorPage(2)
            End Try
        End Try
        Return link
    End Function

    ''' <summary>
    ''' Builds the 2005 event section: a one-column table holding each event row's EventType value,
    ''' or a paragraph when there are none.
    ''' </summary>
    Private Function BuildTriggerEvents2005(ByVal queries As QueryList, ByVal rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim p As XName = ns.GetName(PageXml.PageElements.p)
        ' Count runs the caller's deferred Where, and the For Each below runs it a second time.
        If rows.Count > 0 Then
            ' The element name is passed as a string and converted implicitly to an XName. With no
            ' namespace, this gives the same name as the ns-based XNames used elsewhere.
            Dim eventTable As New XElement(PageXml.PageElements.table)
            Dim headerRow As New XElement(PageXml.PageElements.tr)
            ' The header label comes from the main query's metadata for the EventType column.
            Dim eventHeader As New XElement(PageXml.PageElements.th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.EventType, queries))
            headerRow.Add(eventHeader)
            eventTable.Add(headerRow)
            ' One tr is added per event row, in the order the filtered main-query dictionary
            ' yields them.
            For Each eventRow As KeyValuePair(Of Integer, ResultSet) In rows
                Dim dataRow As New XElement(PageXml.PageElements.tr)
                Dim eventCell As New XElement(PageXml.PageElements.td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.EventType, eventRow).GetValue())
                dataRow.Add(eventCell)
                eventTable.Add(dataRow)
            Next
            Return eventTable
        End If
        ' With no event rows, a single p element takes the place of the table; the p XName is used
        ' only here.
        Dim noEvents As New XElement(p)
        noEvents.Add("")
        Return noEvents
    End Function

    ''' <summary>
    ''' Builds the 2008-layout list page using the same steps as PageBuilder_DbDdlTriggers_2005. The
    ''' only difference is that each row's link comes from Details2008, so a change to the list
    ''' layout has to be made in both methods.
    ''' </summary>
    Private Function PageBuilder_DbDdlTriggers() As String
        Dim link As String
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        'elements and attributes
        Dim html As XName = ns.GetName(PageXml.PageElements.html)
        Dim head As XName = ns.GetName(PageXml.PageElements.head)
        Dim meta As XName = ns.GetName(PageXml.PageElements.meta)
        Dim httpEquiv As XName = ns.GetName(PageXml.PageElements.httpEquiv)
        Dim content As XName = ns.GetName(PageXml.PageElements.content)
        Dim linkTag As XName = ns.GetName(PageXml.PageElements.link)
        Dim rel As XName = ns.GetName(PageXml.PageElements.rel)
        Dim href As XName = ns.GetName(PageXml.PageElements.href)
        Dim [type] As XName = ns.GetName(PageXml.PageElements.type)
        Dim title As XName = ns.GetName(PageXml.PageElements.title)
        Dim body As XName = ns.GetName(PageXml.PageElements.body)
        Dim h1 As XName = ns.GetName(PageXml.PageElements.h1)
        Dim table As XName = ns.GetName(PageXml.PageElements.table)
        Dim id As XName = ns.GetName(PageXml.PageElements.id)
        Dim tr As XName = ns.GetName(PageXml.PageElements.tr)
        Dim th As XName = ns.GetName(PageXml.PageElements.th)
        Dim td As XName = ns.GetName(PageXml.PageElements.td)
        Dim img As XName = ns.GetName(PageXml.PageElements.img)
        Dim src As XName = ns.GetName(PageXml.PageElements.src)
        Dim alt As XName = ns.GetName(PageXml.PageElements.alt)
        Dim a As XName = ns.GetName(PageXml.PageElements.a)
        Try
            ' Same early return as the 2005 builder: without a query list the result is Nothing,
            ' with no page and no log entry.
            Dim queries As QueryList = DatabaseDdlTriggersDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.DatabaseTriggers)
            If queries Is Nothing Then Return Nothing

            ' The selected ids are compared as text against each row's TriggerName in the Join
            ' below.
            Dim l As List(Of String) = DatabaseDdlTriggersDocumenter.QueriesProxy.GetSelectedObjectIds("[DDL Triggers]")

            Dim rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                ProcessQuery("DDLTriggers_Main", queries, QueryType.SimpleQuery, DatabaseDdlTriggersDocumenter.DbName, Nothing)
            ' Join keeps each main-query row whose TriggerName equals a selected id, with one
            ' output per match. A Nothing result set throws here and is handled by the Catch.
            rs =
                rs.Join(l, Function(x)
                               Return ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, x).GetValue()
                           End Function, Function(y) y, Function(x, y) x).AsEnumerable()
            ' Count runs the deferred join. Zero matches lead to the page without a table.
            If rs.Count > 0 Then
                ' Building this page enumerates the row Select right away, which calls Details2008
                ' for each row and produces every detail page first.
                Dim page As New XElement(html,
                    New XElement(head,
                        New XElement(meta, New XAttribute(httpEquiv, ""), New XAttribute(content, "")),
                        New XElement(linkTag, New XAttribute(rel, ""), New XAttribute(href, ""), New XAttribute([type], "")),
                        New XElement(title, "")),
                    New XElement(body,
                        New XElement(h1, ""),
                        New XElement(table, New XAttribute(id, "DatabaseDdlTriggers"),
                            New XElement(tr,
                                New XElement(th, String.Empty),
                                New XElement(th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, queries)),
                                New XElement(th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.Description, queries)),
                                New XElement(th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsEnabled, queries)),
                                New XElement(th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TypeDesc, queries))),
                            rs.Select(Function(x) New XElement(tr,
                                New XElement(td, New XElement(img, New XAttribute(src, ""), New XAttribute(alt, ""))),
                                New XElement(td, New XElement(a, New XAttribute(href, Details2008(x, queries)),
                                                              ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, x).GetValue())),
                                New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.Description, x).GetValue()),
                                New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsEnabled, x).GetValue(), 2)),
                                New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TypeDesc, x).GetValue()))))))
                'NOTE: the file link values are really the title property!
                link = PathConcat(DatabaseDdlTriggersDocumenter.DbName, page, DatabaseDdlTriggersDocumenter.StoreDirectory.FullName, PageBuilder_Footer, False)
                ' Returns the list page's link as soon as the table page has been passed to
                ' PathConcat.
                Return link
            Else
                'no triggers
                Dim page As New XElement(html,
                    New XElement(head,
                        New XElement(meta, New XAttribute(httpEquiv, ""), New XAttribute(content, "")),
                        New XElement(linkTag, New XAttribute(rel, ""), New XAttribute(href, ""), New XAttribute([type], "")),
                        New XElement(title, "")),
                    New XElement(body,
                        New XElement(h1, ""),
                        ""))
                'NOTE: the file link values are really the title property!
                link =
                    PathConcat(DatabaseDdlTriggersDocumenter.DbName,
                               page,
                               DatabaseDdlTriggersDocumenter.StoreDirectory.FullName,
                               PageBuilder_Footer, False)
            End If
        Catch ex As Exception
            ' One failing row, including a failure inside Details2008, replaces the entire list
            ' page with an error page written under the same footer argument.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorsAndWarnings.CoreFileError, "Failed to document the DEL triggers.", ex))
            link = PathConcat(DatabaseDdlTriggersDocumenter.DbName, ReturnErrorPage("DES triggers"), DatabaseDdlTriggersDocumenter.StoreDirectory.FullName, PageBuilder_Footer, False)
        End Try
        Return link
    End Function

    ''' <summary>
    ''' Builds the 2008 detail page. It matches Details2005 in its property table, extended
    ''' property, dependency trees and SQL; only the event section differs, coming from
    ''' BuildTriggerEvents2008 with an event group column.
    ''' </summary>
    Function Details2008(ByVal row As KeyValuePair(Of Integer, ResultSet), ByRef Queries As QueryList) As String
        Dim link As String
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        'elements and attributes
        Dim html As XName = ns.GetName(PageXml.PageElements.html)
        Dim head As XName = ns.GetName(PageXml.PageElements.head)
        Dim meta As XName = ns.GetName(PageXml.PageElements.meta)
        Dim httpEquiv As XName = ns.GetName(PageXml.PageElements.httpEquiv)
        Dim content As XName = ns.GetName(PageXml.PageElements.content)
        Dim linkTag As XName = ns.GetName(PageXml.PageElements.link)
        Dim rel As XName = ns.GetName(PageXml.PageElements.rel)
        Dim href As XName = ns.GetName(PageXml.PageElements.href)
        Dim [type] As XName = ns.GetName(PageXml.PageElements.type)
        Dim script As XName = ns.GetName(PageXml.PageElements.script)
        Dim src As XName = ns.GetName(PageXml.PageElements.src)
        Dim title As XName = ns.GetName(PageXml.PageElements.title)
        Dim body As XName = ns.GetName(PageXml.PageElements.body)
        Dim h1 As XName = ns.GetName(PageXml.PageElements.h1)
        Dim img As XName = ns.GetName(PageXml.PageElements.img)
        Dim alt As XName = ns.GetName(PageXml.PageElements.alt)
        Dim h3 As XName = ns.GetName(PageXml.PageElements.h3)
        Dim table As XName = ns.GetName(PageXml.PageElements.table)
        Dim id As XName = ns.GetName(PageXml.PageElements.id)
        Dim tr As XName = ns.GetName(PageXml.PageElements.tr)
        Dim th As XName = ns.GetName(PageXml.PageElements.th)
        Dim td As XName = ns.GetName(PageXml.PageElements.td)
        Dim span As XName = ns.GetName(PageXml.PageElements.span)
        Dim style As XName = ns.GetName(PageXml.PageElements.style)
        Dim a As XName = ns.GetName(PageXml.PageElements.a)
        Try
            ' TriggerName names the stored file and labels the trees; keyName is the key for the
            ' complex dependency queries.
            Dim TriggerName As String = ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue
            Dim keyName As String = ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue
            Dim refs As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependsOn As Dictionary(Of Integer, ResultSet) = Nothing
            ' Without the DocumentDependencies switch, no dependency queries run, and BuildATree
            ' receives Nothing for both trees.
            If ExecutorSwitches.DocumentDependencies Then
                refs =
                    ProcessQuery("ReferencedBy", Queries, QueryType.ComplexQuery, DatabaseDdlTriggersDocumenter.DbName, keyName)
                dependsOn =
                    ProcessQuery("DDLTriggers_References", Queries, QueryType.ComplexQuery, DatabaseDdlTriggersDocumenter.DbName, keyName)
            End If
            ' The main result set is looked up again here rather than passed in from the list
            ' builder.
            Dim mainQueryResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery("DDLTriggers_Main", Queries, QueryType.SimpleQuery, DatabaseDdlTriggersDocumenter.DbName, Nothing)
            ' The event rows are filtered lazily, by equality between EventTriggerName and this
            ' row's TriggerName, and the filter runs only when BuildTriggerEvents2008 enumerates
            ' it.
            Dim queryResults As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                mainQueryResults.Where(Function(x) ResultSetColumn.Equals(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row),
                                                                          ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.EventTriggerName, x))).
                    Select(Function(r) r)

            'determine the output of this page
            Dim page As New XElement(html,
                New XElement(head,
                    New XElement(meta, New XAttribute(httpEquiv, ""), New XAttribute(content, "")),
                    New XElement(linkTag, New XAttribute(rel, ""), New XAttribute(href, ""), New XAttribute([type], "")),
                    New XElement(linkTag, New XAttribute(rel, ""), New XAttribute(href, "")),
                    New XElement(script, New XAttribute(src, ""), New XAttribute([type], ""), String.Empty),
                    New XElement(script, New XAttribute(src, ""), New XAttribute([type], ""), String.Empty),
                    New XElement(script, New XAttribute(src, ""), New XAttribute([type], ""), String.Empty),
                    New XElement(script, New XAttribute([type], ""), ""),
                    New XElement(title, "")),
                New XElement(body,
                    New XElement(h1,
                                 New XElement(img, New XAttribute(src, ""), New XAttribute(alt, "")),
                                 "",
                                 ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue()),
                    New XElement(h3, ""),
                    New XElement(table, New XAttribute(id, "DatabaseDdlTriggers"),
                        New XElement(tr, New XElement(th, ""), New XElement(th, "")),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ObjectId, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ObjectId, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsEnabled, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsEnabled, row).GetValue(), 3))),
                        CreateTriggerDefinition(row),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsMsShipped, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsMsShipped, row).GetValue(), 3))),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsNotForReplication, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsNotForReplication, row).GetValue(), 3))),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsFirst, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsFirst, row).GetValue(), 3))),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsLast, row).GetHeader),
                                     New XElement(td, ReturnTrueFalseImage(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.IsLast, row).GetValue(), 3))),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.CreateDate, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.CreateDate, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ModifyDate, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ModifyDate, row).GetValue())),
                        New XElement(tr,
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TypeDesc, row).GetHeader),
                                     New XElement(td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TypeDesc, row).GetValue()))),
                    New XElement(h3, ""),
                    ReturnExtendedProperty(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.ExtendedPropertyName, row).GetValue(),
                                           ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.Description, row).GetValue()),
                    New XElement(h3, ""),
                    BuildTriggerEvents2008(Queries, queryResults),
                    New XElement(h3, "", ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue(), ""),
                    DocumenterHelper.BuildATree(refs, TriggerName, Queries, DatabaseDdlTriggersDocumenter, "referenced by"),
                    New XElement(h3, "", ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.KeyName, row).GetValue(), ""),
                    DocumenterHelper.BuildATree(dependsOn, TriggerName, Queries, DatabaseDdlTriggersDocumenter, "depends on"),
                    ReturnSql(ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerDefinition, row).GetValue()),
                    New XElement(span, New XAttribute(style, ""), ""),
                    New XElement(a, New XAttribute(href, ""), "")))
            'NOTE: the file link values are really the title property!
            PathConcat(DatabaseDdlTriggersDocumenter.DbName, page, DatabaseDdlTriggersDocumenter.StoreDirectory.FullName, "" & ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue.ToString & "", False)
            ' The link reuses the TriggerName concatenation given to PathConcat as the file name,
            ' so the list href and the stored file match.
            link = "" & ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue.ToString & ""
        Catch ex As Exception
            ' Failures are logged, and an error page is stored under the trigger's file name so
            ' the list link still works.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorsAndWarnings.CoreFileError, "General document error.  Please send to support@docs.example: DatabaseTriggers.Details2005()", ex))
            ' The fallback needs TriggerName again, so this inner Try catches a second failure
            ' when that column cannot be read.
            Try
                PathConcat(DatabaseDdlTriggersDocumenter.DbName, ReturnErrorPage("Database Triggers 2000"), DatabaseDdlTriggersDocumenter.StoreDirectory.FullName, "" & ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue.ToString & "", False)
                link = "" & ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.TriggerName, row).GetValue.ToString & ""
            Catch ex2 As Exception
                ' When the trigger name is unavailable, the list row links to
                ' ReturnMainErrorPage(2).
                link = ReturnMainErrorPage(2)
            End Try
        End Try
        Return link
    End Function

    ''' <summary>
    ''' Builds the 2008 event section: a two-column table pairing each event row's EventType with
    ''' its EventGroup, or a paragraph when there are none.
    ''' </summary>
    Private Function BuildTriggerEvents2008(ByVal queries As QueryList, ByVal rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim p As XName = ns.GetName(PageXml.PageElements.p)
        ' As in the 2005 version, Count and the loop each run the caller's deferred filter.
        If rows.Count > 0 Then
            Dim eventTable As New XElement(PageXml.PageElements.table)
            Dim headerRow As New XElement(PageXml.PageElements.tr)
            Dim eventHeader As New XElement(PageXml.PageElements.th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.EventType, queries))
            ' The second header comes from the EventGroup column metadata of the main query; a
            ' failed lookup gives an empty th.
            Dim groupHeader As New XElement(PageXml.PageElements.th, returnHeader("DDLTriggers_Main", DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.EventGroup, queries))
            headerRow.Add(eventHeader)
            headerRow.Add(groupHeader)
            eventTable.Add(headerRow)
            ' Each event row adds one tr with two cells, type then group, read from the same
            ' result-set row.
            For Each eventRow As KeyValuePair(Of Integer, ResultSet) In rows
                Dim dataRow As New XElement(PageXml.PageElements.tr)
                Dim eventCell As New XElement(PageXml.PageElements.td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.EventType, eventRow).GetValue())
                Dim groupCell As New XElement(PageXml.PageElements.td, ProcessColumn(DatabaseDdlTriggersDocumenter.DdlTriggerColumnNames.EventGroup, eventRow).GetValue())
                dataRow.Add(eventCell)
                dataRow.Add(groupCell)
                eventTable.Add(dataRow)
            Next
            Return eventTable
        End If
        ' With no event rows, a paragraph replaces the table, so the page always has an element
        ' under its events heading.
        Dim noEvents As New XElement(p)
        noEvents.Add("")
        Return noEvents
    End Function

End Class
