' Builds the trigger pages of a database's documentation as XML element trees and writes each one
' through DocumenterHelper.PathConcat. General loads the trigger query set, runs the schema lookup
' query, keeps only rows whose id is among the selected trigger ids, and writes one list page.
' Each name cell on that list links to the value returned by Details, so each trigger's detail
' page is written while the list is being built. Details assembles a property grid, optional lock
' sections, dependency and code trees and the definition SQL for one row. Every lookup goes
' through ProcessQuery, ProcessColumn or ProcessHeader, which log failures, set the shared
' DocumenterHtml.HasErrors flag and return Nothing instead of throwing.
Imports ErrorLibrary
Imports ErrorLibrary.ErrorLogger
Imports SqlDocQueries
Imports SqlDocQueries.ResultSetColumn
Imports TestSwiches

''' <summary>
''' Holds no state of its own beyond the owning documenter, so one instance can render any number of
''' trigger rows, and each call rereads what it needs through that documenter.
''' </summary>
Public Class Triggers

    ''' <summary>
    ''' Owning documenter that supplies DbName, ServerVersion, QueriesProxy and StoreDirectory to
    ''' every method here; it is assigned only in the constructor.
    ''' </summary>
    Private TriggersDocumenter As DocumenterHtml

    ''' <summary>
    ''' Stores the reference it is given; the ByRef parameter is never reassigned, so the caller's
    ''' variable is left unchanged.
    ''' </summary>
    Public Sub New(ByRef doc As DocumenterHtml)
        TriggersDocumenter = doc
    End Sub

    ''' <summary>
    ''' Looks up one named column in the result set carried by a row and returns it, or Nothing when
    ''' the column is absent or the lookup throws. Both failure paths log UDQHRC02 with the column,
    ''' query name, database name and server version. Callers pass the result straight into
    ''' ResultSetColumn.GetValue or GetHeader without checking it.
    ''' </summary>
    Public Function ProcessColumn(ByRef column As String,
                                  ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Initialised before the Try so the catch block can still format its message when reading
        ' QueryName throws; the query name then appears as empty text.
        Dim queryname As String = String.Empty
        Try
            queryname = rs.Value.QueryName
            Dim rsc As ResultSetColumn = Nothing
            If rs.Value IsNot Nothing Then
                rsc = rs.Value.GetColumnByName(column)
            End If
            ' An absent column is not an exception: it is logged here, and the method still
            ' returns Nothing through the Return below.
            If rsc Is Nothing Then
                DocumenterHtml.HasErrors = True
                Log(
                    New DocumenterException("UDQHRC02",
                                            String.Format(My.Resources._UDQHRC02, column, queryname, TriggersDocumenter.DbName, TriggersDocumenter.ServerVersion), Nothing))
            End If
            Return rsc
        Catch ex As Exception
            ' HasErrors is shared across the type, so one failed lookup marks the whole
            ' documentation run as having errors.
            DocumenterHtml.HasErrors = True
            Log(
                New DocumenterException("UDQHRC02",
                                        String.Format(My.Resources._UDQHRC02, column, queryname, TriggersDocumenter.DbName, TriggersDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Fetches the cached rows of a named query for one database. For SimpleQuery the rows are
    ''' Results(DbName); for ComplexQuery they are further narrowed by key, which Details builds
    ''' from the trigger's name, object id and type description. Any other QueryType leaves result
    ''' as Nothing, which is logged. Each dictionary entry's ResultSet is treated by callers as a
    ''' single row.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String,
                                 ByRef queries As QueryList,
                                 ByVal qt As QueryType,
                                 ByRef DbName As String,
                                 ByRef key As String) As Dictionary(Of Integer, ResultSet)
        Try
            Dim result As Dictionary(Of Integer, ResultSet) = Nothing
            ' The key argument plays no part here, which is why General passes Nothing for it.
            If qt = QueryType.SimpleQuery Then
                result =
                    queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName)
            End If
            ' Any failure in these chained lookups, such as a query name, database or key with no
            ' entry, is caught below and logged with the query name and server version.
            If qt = QueryType.ComplexQuery Then
                result =
                    queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.ComplexResultQuery)().Results(
                        DbName)(key)
            End If
            ' A null result is logged with the plain UDQHRC01 message, which, unlike the catch
            ' path, does not include the query name.
            If result Is Nothing Then
                DocumenterHtml.HasErrors = True
                Log(
                    New DocumenterException("UDQHRC01",
                                            My.Resources._UDQHRC01, Nothing))
            End If
            Return result
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            Log(
                New DocumenterException("UDQHRC01",
                                        String.Format(My.Resources._UDQHRC01_A, query, TriggersDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column's header text from the query's declared result set layout rather than from a
    ''' data row, so the list page can label its columns without needing any row. If GetColumnByName
    ''' yields Nothing, reading Header throws, and the catch logs UDQHRC02_B and returns Nothing.
    ''' </summary>
    Private Function ProcessHeader(ByRef q As String,
                                   ByRef s As String,
                                   ByRef queries As QueryList) As String
        Try
            Dim o As String = queries.QueryDictionary(q).QueryDetails.ResultSet.GetColumnByName(s).Header
            Return o
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            Log(
                New DocumenterException("UDQHRC02",
                                        String.Format(My.Resources._UDQHRC02_B, q, s, TriggersDocumenter.DbName, TriggersDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds and writes the trigger list page and returns the relative location reported by
    ''' PathConcat. There are three outcomes: no query set returns Nothing and writes nothing; at
    ''' least one selected trigger writes the grid page; otherwise a placeholder page is written.
    ''' Any exception writes an error page under the same file name.
    ''' </summary>
    Public Function General() As String
        ' Assigned on every path that reaches the final Return; only the early return for a
        ' missing query set leaves it unused.
        Dim relativeFileLocation As String
        Try
            ' The Triggers member of DocumentedTypes selects which query set the proxy hands back.
            Dim queries As QueryList = TriggersDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Triggers)

            If queries Is Nothing Then
                Return Nothing
            Else
                ' Ids chosen for the "[Triggers]" category; they act as the filter for the join
                ' below.
                Dim triggerIds As List(Of String) = TriggersDocumenter.QueriesProxy.GetSelectedObjectIds("[Triggers]")
                ' Inner join of schema rows against the selected ids, comparing the id column's
                ' string value by equality. For example, a row with id "42" is kept only if "42"
                ' appears in triggerIds, and it appears twice if "42" is listed twice. The query
                ' is deferred, so it runs once for Count and again when the grid rows are
                ' generated. If ProcessQuery returns Nothing, building or enumerating the query
                ' throws, and the outer catch writes the error page.
                Dim rsTrigger =
                        From row In
                        ProcessQuery(My.Resources.LookupSchema,
                                     queries, QueryType.SimpleQuery,
                                     TriggersDocumenter.DbName,
                                     Nothing)
                        Join ids In triggerIds On
                            ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupColumnId, row)) Equals ids _
                        Select row

                ' Count forces the first evaluation of the join, which runs ProcessColumn on every
                ' schema row.
                If rsTrigger.Count > 0 Then
                    ' The first header cell is left empty to sit above the icon column. The
                    ' remaining headers must stay in the same order as the value cells generated
                    ' per row. The embedded LINQ expression yields one GridRow per matching
                    ' trigger, and LINQ to XML adds each element as a child of Grid. Evaluating
                    ' Details(row) for a Link target writes that trigger's detail page as a side
                    ' effect. The numeric last arguments to the DocumenterHelper calls are passed
                    ' through as they stand.
                    Dim x = <Page>
                                    <PageHeader>
                                        <Setting Key="12000089" Value="1.000.000.000"/>
                                        <Reference Kind="DD000A11" Target="list.target" Format="2.000.000.000"/>
                                        <Caption>Trigger List</Caption>
                                    </PageHeader>
                                    <PageBody>
                                        <Heading>Type Name</Heading>
                                        <Grid Tag=<%= My.Resources.LookupSchema %>>
                                            <GridRow>
                                                <GridHeader></GridHeader>
                                                <GridHeader><%= ProcessHeader(My.Resources.LookupSchema, My.Resources.LookupName, queries) %></GridHeader>
                                                <GridHeader><%= ProcessHeader(My.Resources.LookupSchema, My.Resources.LookupOwner, queries) %></GridHeader>
                                                <GridHeader><%= ProcessHeader(My.Resources.LookupSchema, My.Resources.LookupType, queries) %></GridHeader>
                                                <GridHeader><%= ProcessHeader(My.Resources.LookupSchema, My.Resources.LookupExpand, queries) %></GridHeader>
                                                <GridHeader><%= ProcessHeader(My.Resources.LookupSchema, My.Resources.LookupKeepAlive, queries) %></GridHeader>
                                                <GridHeader><%= ProcessHeader(My.Resources.LookupSchema, My.Resources.LookupSerializable, queries) %></GridHeader>
                                                <GridHeader><%= ProcessHeader(My.Resources.LookupSchema, My.Resources.LookupTimeStampUpdate, queries) %></GridHeader>
                                                <GridHeader><%= ProcessHeader(My.Resources.LookupSchema, My.Resources.LookupDescription, queries) %></GridHeader>
                                            </GridRow>
                                            <%= From row In rsTrigger
                                                Select <GridRow>
                                                           <GridColumn><Icon Path="icon.list" Label="icon.label"/></GridColumn>
                                                           <GridColumn><Link Target=<%= Details(row) %>><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupName, row)) %></Link></GridColumn>
                                                           <GridColumn><%= DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupOwnerId, row)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupOwner, row)), TriggersDocumenter.QueriesProxy, 1) %></GridColumn>
                                                           <GridColumn><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupType, row)) %></GridColumn>
                                                           <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupExpand, row)), 2) %></GridColumn>
                                                           <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupKeepAlive, row)), 2) %></GridColumn>
                                                           <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupSerializable, row)), 2) %></GridColumn>
                                                           <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupTimeStampUpdate, row)), 2) %></GridColumn>
                                                           <GridColumn><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDescription, row)) %></GridColumn>
                                                       </GridRow> %>
                                        </Grid>
                                    </PageBody>
                                </Page>
                    ' Writes the page under StoreDirectory with the LookupInnerTriggerList file
                    ' name, and keeps the location PathConcat reports as this method's result.
                    relativeFileLocation = DocumenterHelper.PathConcat(TriggersDocumenter.DbName, x, TriggersDocumenter.StoreDirectory.FullName,
                                                                       My.Resources.LookupInnerTriggerList, False)
                Else
                    ' No selected trigger matched. A page with the same header and a fixed message
                    ' is written to the same file name, so anything linking to the list still
                    ' finds a file.
                    Dim x = <Page>
                                    <PageHeader>
                                        <Setting Key="12000089" Value="1.000.000.000"/>
                                        <Reference Kind="DD000A11" Target="list.target" Format="2.000.000.000"/>
                                        <Caption><%= My.Resources._UDQHTR01_B %></Caption>
                                    </PageHeader>
                                    <PageBody><Heading>Type Name</Heading>There are no programmable objects to list in this server version.</PageBody>
                                </Page>
                    relativeFileLocation = DocumenterHelper.PathConcat(TriggersDocumenter.DbName, x, TriggersDocumenter.StoreDirectory.FullName,
                                                                       My.Resources.LookupInnerTriggerList, False)
                End If

            End If

        Catch ex As Exception
            ' Details handles its own failures, so this mostly catches failures in loading
            ' queries, in the join, or in writing the page.
            DocumenterHtml.HasErrors = True
            Log(
                New SqlDocException(My.Resources._UDQHTR01,
                                    My.Resources._UDQHTR01_A, ex))
            ' The error page goes to the same LookupInnerTriggerList file name as the normal page,
            ' so the returned location is the same either way.
            Dim x = DocumenterHelper.ReturnErrorPage(My.Resources._UDQHTR01_B)
            relativeFileLocation = DocumenterHelper.PathConcat(TriggersDocumenter.DbName, x, TriggersDocumenter.StoreDirectory.FullName,
                                                               My.Resources.LookupInnerTriggerList, False)
        End Try
        ' Returns Nothing only when the query set itself was missing.
        Return relativeFileLocation
    End Function

    ''' <summary>
    ''' Builds, writes and references the detail page of one trigger row. The written file name
    ''' contains _content_rst_file_extension between the prefix and the id, but the returned
    ''' reference omits it. For example, with prefix P, content part C, id 42 and extension E, the
    ''' file is written as P C 42 E while P 42 E is returned for use as the list page's link target.
    ''' </summary>
    Public Function Details(ByRef row As KeyValuePair(Of Integer, ResultSet)) As String
        Dim tvid As String = String.Empty
        Try
            ' The query set is fetched again on every call, which means once per trigger row
            ' rendered by General.
            Dim queries As QueryList = TriggersDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Triggers)
            ' Read from the LookupColumnId column; it is the root id passed to both BuildATree
            ' calls, while the composite key below uses the separate LookupObjectId column.
            Dim objectId As String = ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupColumnId, row))
            ' Five slots, indices 0 to 4: name, separator, object id, separator, type description,
            ' joined in that order. The result must equal the key under which the ComplexQuery
            ' results are stored, or ProcessQuery returns Nothing for both queries.
            Dim typeid As String() = New String(4) {}
            typeid(0) = ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupName, row))
            typeid(1) = My.Resources.KeySeparator
            typeid(2) = ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupObjectId, row))
            typeid(3) = My.Resources.KeySeparator
            typeid(4) = ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupTypeDesc, row))
            tvid = String.Concat(typeid)

            ' Both stay Nothing when the DocumentDependencies switch is off, and they are still
            ' handed to BuildATree further down.
            Dim triggerCodeEx As Dictionary(Of Integer, ResultSet) = Nothing
            Dim triggerDepEx As Dictionary(Of Integer, ResultSet) = Nothing
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                triggerCodeEx = ProcessQuery(My.Resources.TriggerCode, queries, QueryType.ComplexQuery,
                                 TriggersDocumenter.DbName, tvid)
                triggerDepEx = ProcessQuery(My.Resources.TriggerDependencies, queries, QueryType.ComplexQuery,
                                 TriggersDocumenter.DbName, tvid)
            End If

            ' Unlike the list page, each property header here comes from the row's own column
            ' through GetHeader. The parent, owner and type cells become links through
            ' DocumenterHelper, and the type link receives the current HasErrors value. The two
            ' lock helpers each return a two-item list that is embedded in place. Nothing entries
            ' are skipped by LINQ to XML, so an absent lock section adds no elements. The page
            ' then shows the dependency tree, the code tree and the definition SQL, in that order.
            Dim x = <Page>
                            <PageHeader>
                                <Setting Key="12000089" Value="1.000.000.000"/>
                                <Reference Kind="DD000A11" Target="detail.target" Format="2.000.000.000"/>
                                <Reference Kind="DD000A11" Target="detail.alternate"/>
                                <Resource Path="resource.one" Format="resource.format"></Resource>
                                <Resource Path="resource.two" Format="resource.format"></Resource>
                                <Resource Path="resource.three" Format="resource.format"></Resource>
                                <Resource Format="resource.format">resource.content</Resource>
                                <Caption><%= My.Resources._UDQHTR01_B %></Caption>
                            </PageHeader>
                            <PageBody>
                                <Heading><Icon Path="icon.detail" Label="icon.label"/>TRIGGER <%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupName, row)) %></Heading>
                                <Section>PROPERTIES</Section>
                                <Grid Tag=<%= My.Resources.LookupSchema %>>
                                    <GridRow>
                                        <GridHeader>Property</GridHeader>
                                        <GridHeader>Value</GridHeader>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupName, row)) %></GridColumn>
                                        <GridColumn><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupName, row)) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupColumnId, row)) %></GridColumn>
                                        <GridColumn><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupColumnId, row)) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupParentId, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupParentName, row)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupParentOwner, row)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupParentId, row)), TriggersDocumenter.QueriesProxy, 2) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupOwner, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupOwnerId, row)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupOwner, row)), TriggersDocumenter.QueriesProxy, 2) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupType, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupTargetName, row)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupTargetType, row)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupObjectId, row)), TriggersDocumenter.QueriesProxy, DocumenterHtml.HasErrors, My.Resources.LinkTargetQuery, My.Resources.LinkTargetColumn, 2) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail01, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail01, row)), 3) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail02, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail02, row)), 3) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail03, row)) %></GridColumn>
                                        <GridColumn><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail03, row)) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail04, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail04, row)), 3) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail05, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail05, row)), 3) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail06, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail06, row)), 3) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail07, row)) %></GridColumn>
                                        <GridColumn><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail07, row)), 3) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail08, row)) %></GridColumn>
                                        <GridColumn><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail08, row)) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail09, row)) %></GridColumn>
                                        <GridColumn><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail09, row)) %></GridColumn>
                                    </GridRow>
                                    <GridRow>
                                        <GridColumn><%= ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDetail10, row)) %></GridColumn>
                                        <GridColumn><%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDetail10, row)) %></GridColumn>
                                    </GridRow>
                                </Grid>
                                <Section>DESCRIPTION</Section>
                                <%= DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupPropertyName, row)), ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDescription, row))) %>
                                <%= CreateDataSourceLocksInterior(row) %>
                                <%= CreateOLEDBLocksInterior(row) %>
                                <Section>DEPENDENCIES OF <%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupName, row)) %> :</Section>
                                <%= DocumenterHelper.BuildATree(triggerDepEx, objectId, queries, TriggersDocumenter, "TRIGGER DEPENDENCIES") %>
                                <Section>CODE OF <%= ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupName, row)) %> :</Section>
                                <%= DocumenterHelper.BuildATree(triggerCodeEx, objectId, queries, TriggersDocumenter, "TRIGGER CODE") %>
                                <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDefinition, row))) %>
                                <Block Style="source">END</Block>
                                <Link Target="index.target">Type Name</Link>
                            </PageBody>
                        </Page>
            ' Writes the page; the location PathConcat returns is discarded here because the
            ' caller needs the reference built below instead.
            DocumenterHelper.PathConcat(TriggersDocumenter.DbName, x, TriggersDocumenter.StoreDirectory.FullName,
                                        String.Concat(My.Resources._docs_syntaxobject_syntaxobject,
                                                      My.Resources._content_rst_file_extension,
                                                      ResultSetColumn.GetValue(Me.ProcessColumn(My.Resources.LookupColumnId, row)).ToString(),
                                                      My.Resources._xml_file_extension), False)
            ' Built without the _content_rst_file_extension part, so it differs from the name the
            ' page was written under.
            Dim syntaxREFERENCE As String = String.Concat(My.Resources._docs_syntaxobject_syntaxobject,
                                                          ResultSetColumn.GetValue(Me.ProcessColumn(My.Resources.LookupColumnId, row)).ToString(), My.Resources._xml_file_extension)
            Return syntaxREFERENCE
        Catch ex As Exception
            ' On failure, logs the error and tries to write an error page under the same file name
            ' as the normal page, then returns the same reference so the list link is unchanged.
            ' The inner Try exists because the id lookup used for that name may itself be what
            ' failed. In that case the value from ReturnMainErrorPage becomes the link target.
            DocumenterHtml.HasErrors = True
            Log(
                New SqlDocException(My.Resources._UDQHTD01,
                                    My.Resources._UDQHTD01_A, ex))
            Try
                Dim x = DocumenterHelper.ReturnErrorPage(My.Resources._UDQHTD01_B)
                DocumenterHelper.PathConcat(TriggersDocumenter.DbName, x, TriggersDocumenter.StoreDirectory.FullName,
                                            String.Concat(My.Resources._docs_syntaxobject_syntaxobject,
                                                          My.Resources._content_rst_file_extension,
                                                          ResultSetColumn.GetValue(Me.ProcessColumn(My.Resources.LookupColumnId, row)).ToString(), My.Resources._xml_file_extension), False)
                Dim syntaxREFERENCE = String.Concat(My.Resources._docs_syntaxobject_syntaxobject,
                                                    ResultSetColumn.GetValue(Me.ProcessColumn(My.Resources.LookupColumnId, row)).ToString(), My.Resources._xml_file_extension)
                Return syntaxREFERENCE
            Catch exx As Exception
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Returns a section title and a two-row grid of data source lock flags, but only when all five
    ''' columns have non-empty values. Because the conditions use And rather than AndAlso, all five
    ''' lookups run even after one fails, so every missing column gets logged.
    ''' </summary>
    Private Function CreateDataSourceLocksInterior(ByVal row As KeyValuePair(Of Integer, ResultSet)) As _
        List(Of XElement)
        If (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupNoExpand, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupExpand, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupKeepAlive, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupSerializable, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupTimeStampUpdate, row)))) Then
            ' Header cells and value cells are built in the same column order (NoExpand, Expand,
            ' KeepAlive, Serializable, TimeStampUpdate) so that each flag sits under its own
            ' header.
            Dim itemList As List(Of XElement)
            Dim title As New XElement("Section", "DATA SOURCE LOCKS")
            Dim xg As New XElement("Grid")
            Dim e1 As New XElement("GridRow")
            Dim e111 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupNoExpand, row)))
            Dim e112 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupExpand, row)))
            Dim e113 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupKeepAlive, row)))
            Dim e114 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupSerializable, row)))
            Dim e115 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupTimeStampUpdate, row)))
            e1.Add(e111)
            e1.Add(e112)
            e1.Add(e113)
            e1.Add(e114)
            e1.Add(e115)
            xg.Add(e1)
            Dim e2 As New XElement("GridRow")
            ' Each value is rendered as an image by ReturnTrueFalseImage with the same level
            ' argument used by the property grid rows.
            Dim e21 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupNoExpand, row)), 3))
            Dim e22 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupExpand, row)), 3))
            Dim e23 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupKeepAlive, row)), 3))
            Dim e24 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupSerializable, row)), 3))
            Dim e25 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupTimeStampUpdate, row)), 3))
            e2.Add(e21)
            e2.Add(e22)
            e2.Add(e23)
            e2.Add(e24)
            e2.Add(e25)
            xg.Add(e2)
            ' Title first, then grid, so the section heading comes before the table when the list
            ' is embedded in the page.
            itemList = New List(Of XElement)
            itemList.Add(title)
            itemList.Add(xg)
            Return itemList
        End If
        ' Placeholder list with two Nothing entries, matching the shape of the populated result;
        ' when embedded in the page, LINQ to XML ignores the Nothing content, so no section
        ' appears.
        Dim orlist As List(Of XElement) = New List(Of XElement)()
        orlist.Add(Nothing)
        orlist.Add(Nothing)
        Return orlist
    End Function

    ''' <summary>
    ''' Same pattern as the data source locks, for six OLE DB lock flags: the section appears only
    ''' when every flag column has a non-empty value, and all six lookups run regardless, each
    ''' failure being logged.
    ''' </summary>
    Private Function CreateOLEDBLocksInterior(ByVal row As KeyValuePair(Of Integer, ResultSet)) As List(Of XElement)
        If (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupAllowBlocking, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupAllowRowLocks, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupAllowPageLocks, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDisallowRowLocks, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDisallowPageLocks, row)))) _
           And (Not String.IsNullOrEmpty(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDisallowBlocking, row)))) Then
            Dim itemList As List(Of XElement)
            Dim title As New XElement("Section", "OLE DB LOCKS")
            Dim xg As New XElement("Grid")
            Dim e1 As New XElement("GridRow")
            ' Header order here must match the value cells below, from AllowBlocking through
            ' DisallowBlocking.
            Dim e111 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupAllowBlocking, row)))
            Dim e112 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupAllowRowLocks, row)))
            Dim e113 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupAllowPageLocks, row)))
            Dim e114 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDisallowRowLocks, row)))
            Dim e115 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDisallowPageLocks, row)))
            Dim e116 As New XElement("GridHeader", ResultSetColumn.GetHeader(ProcessColumn(My.Resources.LookupDisallowBlocking, row)))
            e1.Add(e111)
            e1.Add(e112)
            e1.Add(e113)
            e1.Add(e114)
            e1.Add(e115)
            e1.Add(e116)
            xg.Add(e1)
            Dim e2 As New XElement("GridRow")
            ' Values are rendered as true/false images in the same order as the headers above
            ' them.
            Dim e21 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupAllowBlocking, row)), 3))
            Dim e22 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupAllowRowLocks, row)), 3))
            Dim e23 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupAllowPageLocks, row)), 3))
            Dim e24 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDisallowRowLocks, row)), 3))
            Dim e25 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDisallowPageLocks, row)), 3))
            Dim e26 As New XElement("GridColumn", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(My.Resources.LookupDisallowBlocking, row)), 3))
            e2.Add(e21)
            e2.Add(e22)
            e2.Add(e23)
            e2.Add(e24)
            e2.Add(e25)
            e2.Add(e26)
            xg.Add(e2)
            ' Title first, then grid, so the heading precedes its table in the page.
            itemList = New List(Of XElement)
            itemList.Add(title)
            itemList.Add(xg)
            Return itemList
        End If
        ' Returned when any flag is empty; embedding two Nothing entries adds nothing to the page,
        ' so the OLE DB section is omitted.
        Dim orlist As List(Of XElement) = New List(Of XElement)()
        orlist.Add(Nothing)
        orlist.Add(Nothing)
        Return orlist
    End Function

End Class
