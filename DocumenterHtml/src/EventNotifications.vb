' Writes HTML documentation pages for the event notifications of one database: a summary page that
' lists the selected notifications, and one detail page for each listed notification. General
' chooses the SQL 2005-and-later branch or the SQL 2000 branch from the owning documenter's
' formatted server version. Each branch fetches the event-notification query list and runs the
' registered-notifications query, keeping only rows whose object id is among the ids selected for
' this type, then builds the page with XML literals. While the summary rows are generated, each
' row calls its branch's Details method, which writes that notification's page as a side effect
' and returns the link placed in the row's anchor. ProcessQuery, ProcessColumn and ObtainHeader
' wrap result-set lookups so that a failure is logged and sets the shared HasErrors flag instead
' of stopping the run.
Imports SqlTools
Imports DocumenterTypes
Imports SqlDocQueries
Imports SqlDocQueries.Query.Queries
Imports ErrorLibrary
Imports ObjectSelectorComponent

''' <summary>
''' Holds no state besides the documenter reference. Every page is rebuilt from query results on
''' each call, so calling General again calls PathConcat again for the summary file and every detail
''' file.
''' </summary>
Public Class EventNotifications

    ''' <summary>
    ''' Set only by the constructor. Every method reads it for DbName, ServerVersion,
    ''' FormattedServerVersion, QueriesProxy and StoreDirectory. It must not be Nothing when General
    ''' runs, because General reads it outside any Try.
    ''' </summary>
    Private EventNotificationsDocumenter As DocumenterHtml = Nothing

    ''' <summary>
    ''' The parameter is ByRef, but only the reference is stored. Reassigning the caller's variable
    ''' later does not change the documenter this instance uses.
    ''' </summary>
    Sub New(ByRef doc As DocumenterHtml)
        EventNotificationsDocumenter = doc
    End Sub

    ''' <summary>
    ''' Returns one named column of a single result-set row, or Nothing after logging. Callers pass
    ''' the result straight into ResultSetColumn.GetValue or GetHeader, so a Nothing here reaches
    ''' those helpers, and their handling of it decides what lands in the page.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Initialised before the Try so the Catch message can still format a query name, left
        ' empty, when the failure comes before QueryName is read.
        Dim queryName As String = String.Empty
        Try
            ' QueryName is read before the Nothing check below. A row whose Value is Nothing
            ' therefore fails here and is reported through the Catch with an empty query name, not
            ' through the column-null message.
            queryName = rs.Value.QueryName
            Dim tmp As Object = Nothing
            If Not rs.Value Is Nothing Then
                tmp = rs.Value.GetColumnByName(column)
            End If
            ' A lookup that yields Nothing is logged with the column, query, database and server
            ' version. The method still falls through and returns Nothing through the cast below.
            If tmp Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(My.Resources.DocumenterExceptions_001, String.Format(My.Resources.DocumenterColumnNullErrorMsg, column, queryName, EventNotificationsDocumenter.DbName, EventNotificationsDocumenter.ServerVersion), Nothing))
            End If
            ' CType of Nothing gives Nothing. A non-Nothing value of another type raises
            ' InvalidCastException, which the Catch logs.
            Return CType(tmp, ResultSetColumn)
        Catch ex As Exception
            ' Sets the shared flag through the class name, so it is visible to the whole
            ' documenter run. It is only ever set to True in this class.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(My.Resources.DocumenterExceptions_001, String.Format(My.Resources.DocumenterColumnErrorMsg, column, queryName, EventNotificationsDocumenter.DbName, EventNotificationsDocumenter.ServerVersion), ex))
        End Try
        ' Reached only after one of the Catch paths has logged.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the result dictionary of the named query for the given database, or Nothing after
    ''' logging. Only QueryType.SimpleQuery is resolved; any other type leaves rs as Nothing and is
    ''' logged as an empty result. The Summary and Details methods do not check for Nothing, so a
    ''' Nothing here surfaces as an exception in their LINQ queries and sends them to their own
    ''' error pages.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, ByVal qt As QueryType, _
                                                                                    ByRef DbName As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim rs As Dictionary(Of Integer, ResultSet) = Nothing
            If qt = QueryType.SimpleQuery Then
                ' Three steps can throw here: the dictionary lookup by query name, the QueryAs
                ' conversion and the Results lookup by database name. Any such failure goes to the
                ' Catch and is reported as a missing query together with the server version.
                rs = queries.QueryDictionary( _
                          query). _
                        QueryAs(Of SimpleResultQuery)().Results(DbName)
            End If

            ' Also reached when every lookup succeeds but the results for this database are
            ' Nothing.
            If rs Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(My.Resources.DocumenterExceptions_002, My.Resources.DocumenterQueryResultEmpty, Nothing))
            End If
            Return rs
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(My.Resources.DocumenterExceptions_002, String.Format(My.Resources.DocumenterQueryMissing, query, EventNotificationsDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a header from the query's declared result-set definition, not from returned rows, so
    ''' header cells can be filled without looking at any row. A failure anywhere along the property
    ''' chain logs and returns Nothing. The XML literal ignores Nothing content, so that header cell
    ''' comes out empty.
    ''' </summary>
    Private Function ObtainHeader(ByRef queryName As String, ByRef columnName As String, ByRef queries As QueryList) As String
        Try
            Dim header = queries.QueryDictionary(queryName).QueryDetails.ResultSet.GetColumnByName(columnName).Header
            Return header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(My.Resources.DocumenterExceptions_003, String.Format(My.Resources.DocumenterColumnMissingErrorMsg, _
                                                                                                            queryName, columnName, EventNotificationsDocumenter.DbName, EventNotificationsDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

#Region " Public Methods "

    ''' <summary>
    ''' Only SQL 2005 and later, and SQL 2000, are handled. Any other formatted version returns
    ''' Nothing and writes no files.
    ''' </summary>
    Public Function General() As String
        ' Relies on the ordering of the SqlServerVersion values. The string returned is whatever
        ' DocumenterHelper.PathConcat gave the chosen Summary method for the summary file.
        If EventNotificationsDocumenter.FormattedServerVersion >= SqlServerVersion.SQL2005 Then
            Return Summary_05()
        ElseIf EventNotificationsDocumenter.FormattedServerVersion = SqlServerVersion.SQL2000 Then
            Return Summary_00()
        End If
        Return Nothing
    End Function

#End Region

#Region " 2005 "

    ''' <summary>
    ''' Builds the summary page for SQL 2005 and later and returns what PathConcat returns for it.
    ''' Three outcomes write the same summary file name. A table is written when at least one
    ''' selected notification remains, a fixed no-notifications page when none remain, and the
    ''' shared error page when anything inside the Try throws. Only a missing query list returns
    ''' Nothing without writing.
    ''' </summary>
    Private Function Summary_05() As String
        Dim doc As XElement = Nothing

        ' XNamespace.Get with an empty string is the empty namespace. Every element built below
        ' therefore has no namespace and serialises as a bare tag name taken from the resources.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)

        ' Tag and attribute names come from resources, so the literals below use embedded names.
        ' The short closing form </> closes whichever name was opened.
        Dim _html As XName = ns.GetName(My.Resources.HtmlTag)
        Dim _head As XName = ns.GetName(My.Resources.HeadTag)
        Dim _meta As XName = ns.GetName(My.Resources.MetaTag)
        Dim _httpEquiv As XName = ns.GetName(My.Resources.HttpEquivAttr)
        Dim _content As XName = ns.GetName(My.Resources.ContentAttr)
        Dim _link As XName = ns.GetName(My.Resources.LinkTag)
        Dim _rel As XName = ns.GetName(My.Resources.RelAttr)
        Dim _href As XName = ns.GetName(My.Resources.HrefAttr)
        Dim _type As XName = ns.GetName(My.Resources.TypeAttr)
        Dim _title As XName = ns.GetName(My.Resources.TitleTag)
        Dim _body As XName = ns.GetName(My.Resources.BodyTag)
        Dim _heading As XName = ns.GetName(My.Resources.HeadingTag)
        Dim _table As XName = ns.GetName(My.Resources.TableTag)
        Dim _tr As XName = ns.GetName(My.Resources.TrTag)
        Dim _th As XName = ns.GetName(My.Resources.ThTag)
        Dim _td As XName = ns.GetName(My.Resources.TdTag)
        Dim _img As XName = ns.GetName(My.Resources.ImgTag)
        Dim _src As XName = ns.GetName(My.Resources.SrcAttr)
        Dim _alt As XName = ns.GetName(My.Resources.AltAttr)
        Dim _anchor As XName = ns.GetName(My.Resources.AnchorTag)

        Try
            ' A Nothing query list ends the method before any file is written, and General then
            ' passes that Nothing on to its caller.
            Dim q As QueryList = EventNotificationsDocumenter.QueriesProxy.GetQueries(DocumentedTypes.EventNotifications)
            If q Is Nothing Then Return Nothing

            ' Holds the object ids chosen for this type. An empty list filters out every row,
            ' which leads to the no-notifications page.
            Dim ids As List(Of String) = EventNotificationsDocumenter.QueriesProxy.GetSelectedObjectIds(My.Resources.EVENT_NOTIFICATIONS_SELECTION)
            ' Declared as IEnumerable so the join below can replace it with a deferred query over
            ' the same rows.
            Dim rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, q, QueryType.SimpleQuery, EventNotificationsDocumenter.DbName)
            ' This is an inner join on object id: a row survives only if its OBJECT_ID value
            ' equals one of the selected ids, and an id listed twice yields the row twice. The
            ' query is deferred. It runs once for Count and again when the table rows are
            ' generated, calling ProcessColumn for every row each time.
            rs = (From a In rs _
                  Join o In ids On ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, a)) Equals o _
                  Select a).AsEnumerable()

            ' Count() runs the join. With no matching rows, the Else branch writes the same file
            ' with a placeholder body instead of an empty table.
            If rs.Count() > 0 Then
                ' The first header cell is left empty to sit above the icon column, and the other
                ' five headers match the five data cells in order. Each row's anchor href is the
                ' return value of Details_05, so building this element writes one detail file per
                ' row, in row order. When a Details call reaches its last fallback, the value from
                ' ReturnMainErrorPage becomes that row's link.
                doc = <<%= _html %>>
                          <<%= _head %>>
                              <<%= _meta %> <%= _httpEquiv %>=<%= My.Resources.MetaHttpEquiv %> <%= _content %>=<%= My.Resources.MetaContent %>/>
                              <<%= _link %> <%= _rel %>=<%= My.Resources.LinkRel %> <%= _href %>=<%= My.Resources.StyleSheetPath %> <%= _type %>=<%= My.Resources.LinkType %>/>
                              <<%= _title %>><%= My.Resources.EventNotifications %></>
                          </>
                          <<%= _body %>>
                              <<%= _heading %>><%= My.Resources.EventNotificationsHeader %></>
                              <<%= _table %>>
                                  <<%= _tr %>>
                                      <<%= _th %>></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.ERRORLOG_NAME, q) %></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.SOURCE_NAME, q) %></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.EVENT_NOTIFICATIONS_NAME, q) %></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.EVENT_TYPES_NAME, q) %></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.REF_SERVICE_NAME, q) %></>
                                  </>
                                  <%= From a In rs _
                                      Select <<%= _tr %>>
                                                 <<%= _td %>><<%= _img %> <%= _src %>=<%= My.Resources.ImgSrc %> <%= _alt %>=<%= My.Resources.ImgAlt %>/></>
                                                 <<%= _td %>><<%= _anchor %> <%= _href %>=<%= Details_05(a, q) %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.ERRORLOG_NAME, a)) %></></>
                                                 <<%= _td %>><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(My.Resources.OWNER_SCHEMA, a)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.OWNER_NAME, a)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.SOURCE_NAME, a)), EventNotificationsDocumenter.QueriesProxy, 1) %></>
                                                 <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_NOTIFICATIONS_NAME, a)) %></>
                                                 <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_TYPES_NAME, a)) %></>
                                                 <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.REF_SERVICE_NAME, a)) %></>
                                             </> %>
                              </>
                          </>
                      </>

                Return DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, doc, EventNotificationsDocumenter.StoreDirectory.FullName, My.Resources.DocFileEventNotifications, False)
            Else
                ' Uses the same head as the table page, so the stylesheet and title match. The
                ' body holds only the no-notifications heading, followed by fixed English text
                ' that is not read from resources.
                doc = _
                    <<%= _html %>>
                        <<%= _head %>>
                            <<%= _meta %> <%= _httpEquiv %>=<%= My.Resources.MetaHttpEquiv %> <%= _content %>=<%= My.Resources.MetaContent %>/>
                            <<%= _link %> <%= _rel %>=<%= My.Resources.LinkRel %> <%= _href %>=<%= My.Resources.StyleSheetPath %> <%= _type %>=<%= My.Resources.LinkType %>/>
                            <<%= _title %>><%= My.Resources.EventNotifications %></>
                        </>
                        <<%= _body %>><<%= _heading %>><%= My.Resources.NoEventNotificationsHeader %></>There are no Event Notifications Registered in this database.</>
                    </>

                Return DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, doc, EventNotificationsDocumenter.StoreDirectory.FullName, My.Resources.DocFileEventNotifications, False)
            End If
        Catch ex As Exception
            ' Any exception that escapes the Try ends here, including one raised while the table
            ' rows are generated. The flag is set and the failure logged.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(My.Resources.DocumenterQueryErrorMsg, My.Resources.EventNotificationsQueryErrorMsg, ex))
            ' The error page is written under the same summary file name as the normal page, so
            ' that file is produced even on failure.
            Return DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, DocumenterHelper.ReturnErrorPage(My.Resources.EventNotifications), EventNotificationsDocumenter.StoreDirectory.FullName, My.Resources.DocFileEventNotifications, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the detail page for one notification row and returns the link the summary row uses.
    ''' The file is named ELAName + object id + DOCFileAppend, while the returned link is
    ''' DetailsLinkPrefix + object id + DOCFileAppend, so those two prefixes must keep referring to
    ''' the same file. For an object id of 42, both strings end in 42 followed by DOCFileAppend. The
    ''' row is passed ByVal because it is only read.
    ''' </summary>
    Private Function Details_05(ByVal rs As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Dim doc As XElement = Nothing

        Dim ns As XNamespace = XNamespace.Get(String.Empty)

        Dim _html As XName = ns.GetName(My.Resources.HtmlTag)
        Dim _head As XName = ns.GetName(My.Resources.HeadTag)
        Dim _meta As XName = ns.GetName(My.Resources.MetaTag)
        Dim _httpEquiv As XName = ns.GetName(My.Resources.HttpEquivAttr)
        Dim _content As XName = ns.GetName(My.Resources.ContentAttr)
        Dim _link As XName = ns.GetName(My.Resources.LinkTag)
        Dim _rel As XName = ns.GetName(My.Resources.RelAttr)
        Dim _href As XName = ns.GetName(My.Resources.HrefAttr)
        Dim _type As XName = ns.GetName(My.Resources.TypeAttr)
        Dim _title As XName = ns.GetName(My.Resources.TitleTag)
        Dim _body As XName = ns.GetName(My.Resources.BodyTag)
        Dim _heading As XName = ns.GetName(My.Resources.HeadingTag)
        Dim _img As XName = ns.GetName(My.Resources.ImgTag)
        Dim _src As XName = ns.GetName(My.Resources.SrcAttr)
        Dim _alt As XName = ns.GetName(My.Resources.AltAttr)
        Dim _subHeading As XName = ns.GetName(My.Resources.SubHeadingTag)
        Dim _table As XName = ns.GetName(My.Resources.TableTag)
        Dim _width As XName = ns.GetName(My.Resources.WidthAttr)
        Dim _tr As XName = ns.GetName(My.Resources.TrTag)
        Dim _th As XName = ns.GetName(My.Resources.ThTag)
        Dim _td As XName = ns.GetName(My.Resources.TdTag)
        Dim _paragraph As XName = ns.GetName(My.Resources.ParagraphTag)
        Dim _class As XName = ns.GetName(My.Resources.ClassAttr)
        Dim _anchor As XName = ns.GetName(My.Resources.AnchorTag)

        Try
            ' ProcessQuery is called once per detail page, so the scope results are looked up
            ' again for every summary row. A Nothing result makes the LINQ below throw, which
            ' sends this page to the Catch.
            Dim scope As Dictionary(Of Integer, ResultSet) = ProcessQuery(My.Resources.QUERY_EVENT_NOTIFICATIONS_SCOPE, queries, QueryType.SimpleQuery, EventNotificationsDocumenter.DbName)

            ' Keeps the scope rows that belong to this notification by comparing OBJECT_ID values.
            ' ToList materialises them once, so EventTypes_05 can count and enumerate them without
            ' running ProcessColumn again. An empty list produces the empty event-types table.
            Dim eventTypes As List(Of KeyValuePair(Of Integer, ResultSet)) = (From a In scope _
                    Where ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, a)) = ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)) _
                    Select a).ToList()

            ' The heading puts the ERRORLOG_NAME value after the details-heading text. Each
            ' property row pairs GetHeader and GetValue for the same column key, so a new property
            ' needs both calls with one key. The extended-property block, the events table and the
            ' SQL block are separate elements returned by helpers and placed between the fixed
            ' sections. The closing anchor targets SummaryPageLink.
            doc = <<%= _html %>>
                      <<%= _head %>>
                          <<%= _meta %> <%= _httpEquiv %>=<%= My.Resources.MetaHttpEquiv %> <%= _content %>=<%= My.Resources.MetaContent %>/>
                          <<%= _link %> <%= _rel %>=<%= My.Resources.LinkRel %> <%= _href %>=<%= My.Resources.StyleSheetDetailsPath %> <%= _type %>=<%= My.Resources.LinkType %>/>
                          <<%= _title %>><%= My.Resources.DetailsTitle %></>
                      </>
                      <<%= _body %>>
                          <<%= _heading %>><<%= _img %> <%= _src %>=<%= My.Resources.ImgSrcDetails %> <%= _alt %>=<%= My.Resources.ImgAlt %>/><%= My.Resources.DetailsHeading %><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.ERRORLOG_NAME, rs)) %></>
                          <<%= _subHeading %>><%= My.Resources.GeneralSection %></>
                          <<%= _table %> <%= _width %>=<%= My.Resources.TableWidth %>>
                              <<%= _tr %>>
                                  <<%= _th %>><%= My.Resources.PropertyHeader %></>
                                  <<%= _th %>><%= My.Resources.ValueHeader %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.ERRORLOG_NAME, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.ERRORLOG_NAME, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.OBJECT_ID, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.SOURCE_NAME, rs)) %></>
                                  <<%= _td %>><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(My.Resources.OWNER_SCHEMA, rs)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.OWNER_NAME, rs)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.SOURCE_NAME, rs)), EventNotificationsDocumenter.QueriesProxy, 2) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.EVENT_NOTIFICATIONS_NAME, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_NOTIFICATIONS_NAME, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.EVENT_TYPES_NAME, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_TYPES_NAME, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.CREATE_DATE, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.CREATE_DATE, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.MODIFY_DATE, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.MODIFY_DATE, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.BROKER_INSTANCE, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.BROKER_INSTANCE, rs)) %></>
                              </>
                          </>
                          <<%= _subHeading %>><%= My.Resources.ExtendedPropertiesSection %></>
                          <%= DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.EXTENDED_PROPERTY_CLASS, rs)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.REF_SERVICE_NAME, rs))) %>
                          <<%= _subHeading %>><%= My.Resources.EventsSection %></>
                          <%= EventTypes_05(eventTypes) %>
                          <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(My.Resources.DEFINITION, rs))) %>
                          <<%= _paragraph %> <%= _class %>=<%= My.Resources.FooterClass %>><%= My.Resources.FooterText %></>
                          <<%= _anchor %> <%= _href %>=<%= My.Resources.SummaryPageLink %>><%= My.Resources.EventNotificationsHeader %></>
                      </>
                  </>

            DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, doc, EventNotificationsDocumenter.StoreDirectory.FullName, String.Concat( _
                                                                My.Resources.ELAName, _
                                                                ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)), _
                                                                My.Resources.DOCFileAppend), False)
            ' The PathConcat result above is not used. Only this link is returned, built from the
            ' same OBJECT_ID value that named the file.
            Return String.Concat(My.Resources.DetailsLinkPrefix, _
                                 ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)), _
                                 My.Resources.DOCFileAppend)
        Catch ex As Exception
            ' A failure while building or writing the page is logged first. An error page is then
            ' written under the same id-based file name, so the summary row's link still names a
            ' file.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(My.Resources.DocumenterDetailsFileErrorMsg, My.Resources.EventNotificationsDetailsErrorMsg, ex))
            ' The fallback reads the object id again, now with ToString. If that also fails, the
            ' value from ReturnMainErrorPage(2) is returned and becomes the summary row's href.
            Try
                DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, DocumenterHelper.ReturnErrorPage(My.Resources.EventNotifications), EventNotificationsDocumenter.StoreDirectory.FullName, String.Concat(My.Resources.ELAName, _
                     ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)).ToString, My.Resources.DOCFileAppend), False)
                Return String.Concat(My.Resources.DetailsLinkPrefix, _
                     ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)).ToString, My.Resources.DOCFileAppend)
            Catch ex1 As Exception
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the event-types table as a string of resource fragments and parses it into one
    ''' XElement, with an event-type cell and a parent-type cell per row. Values are inserted
    ''' without escaping, so the fragments and values together must form well-formed XML. Otherwise
    ''' Parse throws, and because this runs while Details_05 builds its page, that page falls back
    ''' to the error page.
    ''' </summary>
    Private Function EventTypes_05(ByRef eventTypes As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        ' Nothing or an empty sequence returns the parsed empty-table resource instead, so the
        ' events section always has an element.
        If eventTypes Is Nothing OrElse eventTypes.Count() = 0 Then
            Return XElement.Parse(My.Resources.EmptyEventTypesTable)
        End If

        Dim html As String = String.Empty
        ' TableStart opens the single root element that XElement.Parse needs, and TableEnd at the
        ' end closes it, so the two must stay paired.
        html &= My.Resources.TableStart
        html &= My.Resources.RowStart
        ' The two header cells must match the two cells appended for each data row below.
        html &= My.Resources.EventTypeHeaderCell
        html &= My.Resources.ParentTypeHeaderCell
        html &= My.Resources.RowEnd

        For Each item As KeyValuePair(Of Integer, ResultSet) In eventTypes
            html &= My.Resources.RowStart
            ' Underscores become spaces for display, so a value such as CREATE_TABLE is shown as
            ' CREATE TABLE. The parent type in the next cell is left as returned.
            html = html & My.Resources.CellStart & ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_TYPE_NAME, item)).Replace("_"c, " "c) & My.Resources.CellEnd
            html = html & My.Resources.CellStart & ResultSetColumn.GetValue(ProcessColumn(My.Resources.PARENT_TYPE_NAME, item)) & My.Resources.CellEnd
            html &= My.Resources.RowEnd
        Next

        html &= My.Resources.TableEnd
        ' Parse is the only place the assembled string is checked, so any mismatch among the
        ' fragments shows up here as an XmlException.
        Return XElement.Parse(html)
    End Function

#End Region

#Region " 2000 "

    ''' <summary>
    ''' Has the same flow, outcomes and summary file name as Summary_05, for SQL 2000. It differs
    ''' only in that each row's link comes from Details_00.
    ''' </summary>
    Private Function Summary_00() As String
        Dim doc As XElement = Nothing

        Dim ns As XNamespace = XNamespace.Get(String.Empty)

        Dim _html As XName = ns.GetName(My.Resources.HtmlTag)
        Dim _head As XName = ns.GetName(My.Resources.HeadTag)
        Dim _meta As XName = ns.GetName(My.Resources.MetaTag)
        Dim _httpEquiv As XName = ns.GetName(My.Resources.HttpEquivAttr)
        Dim _content As XName = ns.GetName(My.Resources.ContentAttr)
        Dim _link As XName = ns.GetName(My.Resources.LinkTag)
        Dim _rel As XName = ns.GetName(My.Resources.RelAttr)
        Dim _href As XName = ns.GetName(My.Resources.HrefAttr)
        Dim _type As XName = ns.GetName(My.Resources.TypeAttr)
        Dim _title As XName = ns.GetName(My.Resources.TitleTag)
        Dim _body As XName = ns.GetName(My.Resources.BodyTag)
        Dim _heading As XName = ns.GetName(My.Resources.HeadingTag)
        Dim _table As XName = ns.GetName(My.Resources.TableTag)
        Dim _tr As XName = ns.GetName(My.Resources.TrTag)
        Dim _th As XName = ns.GetName(My.Resources.ThTag)
        Dim _td As XName = ns.GetName(My.Resources.TdTag)
        Dim _img As XName = ns.GetName(My.Resources.ImgTag)
        Dim _src As XName = ns.GetName(My.Resources.SrcAttr)
        Dim _alt As XName = ns.GetName(My.Resources.AltAttr)
        Dim _anchor As XName = ns.GetName(My.Resources.AnchorTag)

        Try
            Dim q As QueryList = EventNotificationsDocumenter.QueriesProxy.GetQueries(DocumentedTypes.EventNotifications)
            ' As in the 2005 branch, a missing query list returns Nothing and writes nothing.
            If q Is Nothing Then Return Nothing

            Dim ids As List(Of String) = EventNotificationsDocumenter.QueriesProxy.GetSelectedObjectIds(My.Resources.EVENT_NOTIFICATIONS_SELECTION)
            Dim rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, q, QueryType.SimpleQuery, EventNotificationsDocumenter.DbName)
            ' The same deferred inner join on selected object ids. It runs once for Count and once
            ' while the rows are generated.
            rs = (From a In rs _
                  Join o In ids On ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, a)) Equals o _
                  Select a).AsEnumerable()

            If rs.Count() > 0 Then
                ' Each row's href call to Details_00 writes that notification's detail file while
                ' this element is built.
                doc = <<%= _html %>>
                          <<%= _head %>>
                              <<%= _meta %> <%= _httpEquiv %>=<%= My.Resources.MetaHttpEquiv %> <%= _content %>=<%= My.Resources.MetaContent %>/>
                              <<%= _link %> <%= _rel %>=<%= My.Resources.LinkRel %> <%= _href %>=<%= My.Resources.StyleSheetPath %> <%= _type %>=<%= My.Resources.LinkType %>/>
                              <<%= _title %>><%= My.Resources.EventNotifications %></>
                          </>
                          <<%= _body %>>
                              <<%= _heading %>><%= My.Resources.EventNotificationsHeader %></>
                              <<%= _table %>>
                                  <<%= _tr %>>
                                      <<%= _th %>></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.ERRORLOG_NAME, q) %></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.SOURCE_NAME, q) %></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.EVENT_NOTIFICATIONS_NAME, q) %></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.EVENT_TYPES_NAME, q) %></>
                                      <<%= _th %>><%= ObtainHeader(My.Resources.QUERY_EVENT_NOTIFICATIONS_REGISTERED, My.Resources.REF_SERVICE_NAME, q) %></>
                                  </>
                                  <%= From a In rs _
                                      Select <<%= _tr %>>
                                                 <<%= _td %>><<%= _img %> <%= _src %>=<%= My.Resources.ImgSrc %> <%= _alt %>=<%= My.Resources.ImgAlt %>/></>
                                                 <<%= _td %>><<%= _anchor %> <%= _href %>=<%= Details_00(a, q) %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.ERRORLOG_NAME, a)) %></></>
                                                 <<%= _td %>><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(My.Resources.OWNER_SCHEMA, a)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.OWNER_NAME, a)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.SOURCE_NAME, a)), EventNotificationsDocumenter.QueriesProxy, 1) %></>
                                                 <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_NOTIFICATIONS_NAME, a)) %></>
                                                 <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_TYPES_NAME, a)) %></>
                                                 <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.REF_SERVICE_NAME, a)) %></>
                                             </> %>
                              </>
                          </>
                      </>

                Return DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, doc, EventNotificationsDocumenter.StoreDirectory.FullName, My.Resources.DocFileEventNotifications, False)
            Else
                ' Fallback page for an empty selection, written under the summary file name.
                doc = _
                    <<%= _html %>>
                        <<%= _head %>>
                            <<%= _meta %> <%= _httpEquiv %>=<%= My.Resources.MetaHttpEquiv %> <%= _content %>=<%= My.Resources.MetaContent %>/>
                            <<%= _link %> <%= _rel %>=<%= My.Resources.LinkRel %> <%= _href %>=<%= My.Resources.StyleSheetPath %> <%= _type %>=<%= My.Resources.LinkType %>/>
                            <<%= _title %>><%= My.Resources.EventNotifications %></>
                        </>
                        <<%= _body %>><<%= _heading %>><%= My.Resources.NoEventNotificationsHeader %></>There are no Event Notifications Registered in this database.</>
                    </>

                Return DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, doc, EventNotificationsDocumenter.StoreDirectory.FullName, My.Resources.DocFileEventNotifications, False)
            End If
        Catch ex As Exception
            ' Same logging and error-page path as the 2005 summary, under the same file name.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(My.Resources.DocumenterQueryErrorMsg, My.Resources.EventNotificationsQueryErrorMsg, ex))
            Return DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, DocumenterHelper.ReturnErrorPage(My.Resources.EventNotifications), EventNotificationsDocumenter.StoreDirectory.FullName, My.Resources.DocFileEventNotifications, False)
        End Try
    End Function

    ''' <summary>
    ''' Has the same page layout, file name and returned link as Details_05. It differs only in
    ''' calling EventTypes_00, whose table has no parent-type column.
    ''' </summary>
    Private Function Details_00(ByVal rs As KeyValuePair(Of Integer, ResultSet), ByRef queries As QueryList) As String
        Dim doc As XElement = Nothing

        Dim ns As XNamespace = XNamespace.Get(String.Empty)

        Dim _html As XName = ns.GetName(My.Resources.HtmlTag)
        Dim _head As XName = ns.GetName(My.Resources.HeadTag)
        Dim _meta As XName = ns.GetName(My.Resources.MetaTag)
        Dim _httpEquiv As XName = ns.GetName(My.Resources.HttpEquivAttr)
        Dim _content As XName = ns.GetName(My.Resources.ContentAttr)
        Dim _link As XName = ns.GetName(My.Resources.LinkTag)
        Dim _rel As XName = ns.GetName(My.Resources.RelAttr)
        Dim _href As XName = ns.GetName(My.Resources.HrefAttr)
        Dim _type As XName = ns.GetName(My.Resources.TypeAttr)
        Dim _title As XName = ns.GetName(My.Resources.TitleTag)
        Dim _body As XName = ns.GetName(My.Resources.BodyTag)
        Dim _heading As XName = ns.GetName(My.Resources.HeadingTag)
        Dim _img As XName = ns.GetName(My.Resources.ImgTag)
        Dim _src As XName = ns.GetName(My.Resources.SrcAttr)
        Dim _alt As XName = ns.GetName(My.Resources.AltAttr)
        Dim _subHeading As XName = ns.GetName(My.Resources.SubHeadingTag)
        Dim _table As XName = ns.GetName(My.Resources.TableTag)
        Dim _width As XName = ns.GetName(My.Resources.WidthAttr)
        Dim _tr As XName = ns.GetName(My.Resources.TrTag)
        Dim _th As XName = ns.GetName(My.Resources.ThTag)
        Dim _td As XName = ns.GetName(My.Resources.TdTag)
        Dim _paragraph As XName = ns.GetName(My.Resources.ParagraphTag)
        Dim _class As XName = ns.GetName(My.Resources.ClassAttr)
        Dim _anchor As XName = ns.GetName(My.Resources.AnchorTag)

        Try
            ' The scope query is looked up again for each detail page, and a Nothing result is
            ' caught below.
            Dim scope As Dictionary(Of Integer, ResultSet) = ProcessQuery(My.Resources.QUERY_EVENT_NOTIFICATIONS_SCOPE, queries, QueryType.SimpleQuery, EventNotificationsDocumenter.DbName)

            ' Materialised once, so the events table enumerates a fixed list.
            Dim eventTypes As List(Of KeyValuePair(Of Integer, ResultSet)) = (From a In scope _
                    Where ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, a)) = ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)) _
                    Select a).ToList()

            doc = <<%= _html %>>
                      <<%= _head %>>
                          <<%= _meta %> <%= _httpEquiv %>=<%= My.Resources.MetaHttpEquiv %> <%= _content %>=<%= My.Resources.MetaContent %>/>
                          <<%= _link %> <%= _rel %>=<%= My.Resources.LinkRel %> <%= _href %>=<%= My.Resources.StyleSheetDetailsPath %> <%= _type %>=<%= My.Resources.LinkType %>/>
                          <<%= _title %>><%= My.Resources.DetailsTitle %></>
                      </>
                      <<%= _body %>>
                          <<%= _heading %>><<%= _img %> <%= _src %>=<%= My.Resources.ImgSrcDetails %> <%= _alt %>=<%= My.Resources.ImgAlt %>/><%= My.Resources.DetailsHeading %><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.ERRORLOG_NAME, rs)) %></>
                          <<%= _subHeading %>><%= My.Resources.GeneralSection %></>
                          <<%= _table %> <%= _width %>=<%= My.Resources.TableWidth %>>
                              <<%= _tr %>>
                                  <<%= _th %>><%= My.Resources.PropertyHeader %></>
                                  <<%= _th %>><%= My.Resources.ValueHeader %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.ERRORLOG_NAME, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.ERRORLOG_NAME, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.OBJECT_ID, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.SOURCE_NAME, rs)) %></>
                                  <<%= _td %>><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(My.Resources.OWNER_SCHEMA, rs)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.OWNER_NAME, rs)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.SOURCE_NAME, rs)), EventNotificationsDocumenter.QueriesProxy, 2) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.EVENT_NOTIFICATIONS_NAME, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_NOTIFICATIONS_NAME, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.EVENT_TYPES_NAME, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_TYPES_NAME, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.CREATE_DATE, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.CREATE_DATE, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.MODIFY_DATE, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.MODIFY_DATE, rs)) %></>
                              </>
                              <<%= _tr %>>
                                  <<%= _td %>><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.BROKER_INSTANCE, rs)) %></>
                                  <<%= _td %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.BROKER_INSTANCE, rs)) %></>
                              </>
                          </>
                          <<%= _subHeading %>><%= My.Resources.ExtendedPropertiesSection %></>
                          <%= DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.EXTENDED_PROPERTY_CLASS, rs)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.REF_SERVICE_NAME, rs))) %>
                          <<%= _subHeading %>><%= My.Resources.EventsSection %></>
                          <%= EventTypes_00(eventTypes) %>
                          <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(My.Resources.DEFINITION, rs))) %>
                          <<%= _paragraph %> <%= _class %>=<%= My.Resources.FooterClass %>><%= My.Resources.FooterText %></>
                          <<%= _anchor %> <%= _href %>=<%= My.Resources.SummaryPageLink %>><%= My.Resources.EventNotificationsHeader %></>
                      </>
                  </>

            DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, doc, EventNotificationsDocumenter.StoreDirectory.FullName, String.Concat( _
                                                                My.Resources.ELAName, _
                                                                ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)), _
                                                                My.Resources.DOCFileAppend), False)
            ' The link prefix and the file-name prefix must name the same file for the summary
            ' anchor to reach this page.
            Return String.Concat(My.Resources.DetailsLinkPrefix, _
                                 ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)), _
                                 My.Resources.DOCFileAppend)
        Catch ex As Exception
            ' Logged, then an error page is written under the id-based name so the summary link
            ' has a target.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(My.Resources.DocumenterDetailsFileErrorMsg, My.Resources.EventNotificationsDetailsErrorMsg, ex))
            ' If reading the object id fails again, the ReturnMainErrorPage result is returned as
            ' the row's link.
            Try
                DocumenterHelper.PathConcat(EventNotificationsDocumenter.DbName, DocumenterHelper.ReturnErrorPage(My.Resources.EventNotifications), EventNotificationsDocumenter.StoreDirectory.FullName, String.Concat(My.Resources.ELAName, _
                     ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)).ToString, My.Resources.DOCFileAppend), False)
                Return String.Concat(My.Resources.DetailsLinkPrefix, _
                     ResultSetColumn.GetValue(ProcessColumn(My.Resources.OBJECT_ID, rs)).ToString, My.Resources.DOCFileAppend)
            Catch ex1 As Exception
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Single-column variant of EventTypes_05: one event-type header cell and one cell per row. It
    ''' follows the same underscore-to-space rewrite and the same empty-table and parse rules.
    ''' </summary>
    Private Function EventTypes_00(ByRef eventTypes As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        If eventTypes Is Nothing OrElse eventTypes.Count() = 0 Then
            Return XElement.Parse(My.Resources.EmptyEventTypesTable)
        End If

        Dim html As String = String.Empty
        html &= My.Resources.TableStart
        html &= My.Resources.RowStart
        ' Only one header cell, matching the single cell appended per row below.
        html &= My.Resources.EventTypeHeaderCell
        html &= My.Resources.RowEnd

        For Each item As KeyValuePair(Of Integer, ResultSet) In eventTypes
            html &= My.Resources.RowStart
            ' Underscores are replaced with spaces, as in the 2005 table.
            html = html & My.Resources.CellStart & ResultSetColumn.GetValue(ProcessColumn(My.Resources.EVENT_TYPE_NAME, item)).Replace("_"c, " "c) & My.Resources.CellEnd
            html &= My.Resources.RowEnd
        Next

        html &= My.Resources.TableEnd
        ' The assembled string must be well-formed for Parse to succeed, and a failure surfaces in
        ' Details_00's Catch.
        Return XElement.Parse(html)
    End Function

#End Region
End Class
