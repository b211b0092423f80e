' Generates the HTML documentation pages for partition schemes: one list page for the database
' plus one detail page per listed scheme, each built as an XElement tree and written out through
' DocumenterHelper.PathConcat. General fetches the partition scheme queries, keeps only the
' selected rows, and builds the list table. While that table is built it calls Details for each
' row, so every detail page is written as a side effect and its returned link becomes the row's
' anchor. ProcessQuery and ProcessColumn pull result sets and column values out of the QueryList.
' Each failure sets the shared DocumenterHtml.HasErrors flag, is logged, and yields Nothing or an
' error page rather than stopping the run.
Imports ErrorLibrary
Imports SqlDocQueries
Imports DocumenterTypes
Imports ObjectSelectorComponent
Imports TestSwiches

Public Class PartitionSchemes
    ''' <summary>
    ''' Source of QueriesProxy, DbName and StoreDirectory for every page builder, so it must be set
    ''' before General or Details is called.
    ''' </summary>
    Private _doc As DocumenterHtml = Nothing
    Public Sub New(ByRef doc As DocumenterHtml)

        ' Only the reference is kept, so the ByRef parameter never reassigns the caller's variable
        ' here.
        _doc = doc

    End Sub


#Region "Function to Process Individual Queries"
    ''' <summary>
    ''' Retrieves the Result Set Column from a given Query based on its name
    ''' </summary>
    ''' <param name="column">Name of the Column</param>
    ''' <param name="rs">Result Set </param>
    ''' <returns>An instance of a Result Set Column</returns>
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Looks the column up by name in the row's ResultSet and returns it as is, leaving callers
        ' to read its value or header.
        Try
            Dim result As ResultSetColumn = rs.Value.GetColumnByName(column)
            ' A missing column is logged and Nothing is still returned, so callers that chain
            ' GetValue or GetHeader onto the result fall into their own Catch blocks.
            If result Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(n.nk(-421608942), String.Format(n.nk(-421607970), column), Nothing))
            End If
            Return result
        Catch ex As Exception
            ' Any lookup exception, including a row whose Value is Nothing, is logged with the
            ' inner exception and the method drops through to return Nothing.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421608942), String.Format(n.nk(-421607948), column), ex))
        End Try

        ' Reached only after the Catch block, so every failure path returns Nothing.
        Return Nothing
    End Function
    ''' <summary>
    ''' Retrieves a specific Result Set for a Named Query and a given Database 
    ''' </summary>
    ''' <param name="query">The Specific Query Key</param>
    ''' <param name="queries">The Query List</param>
    ''' <param name="qt">Type of Query. If the Query is a Simple Query the presence of a key is ignored</param>
    ''' <param name="DbName">The Database within which to read the query</param>
    ''' <param name="key">This is the Object Name for which the Complex Query was called. This is required as there might be more than one result set to be read</param>
    ''' <returns>A Query Result Set</returns>
    Public Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, _
                                ByVal qt As QueryType, ByRef DbName As String, _
                                Optional ByRef key As String = Nothing) As Dictionary(Of Integer, ResultSet)
        ' Reads the stored results of the named query for one database, with rows keyed by an
        ' integer row index.
        Try
            Dim rs As Dictionary(Of Integer, ResultSet) = Nothing
            ' A simple query holds one result dictionary per database, so the key argument is not
            ' used on this path.
            If (qt = QueryType.SimpleQuery) Then
                rs = queries.QueryDictionary(query).QueryAs(Of Query.Queries.SimpleResultQuery)().Results(DbName)
            End If
            ' A complex query holds results per database and then per object key, so a missing or
            ' Nothing key makes the dictionary indexer throw, which is logged below.
            If (qt = QueryType.ComplexQuery) Then
                rs = queries.QueryDictionary(query).QueryAs(Of Query.Queries.ComplexResultQuery)().Results(DbName)(key)
            End If
            ' Also reached when qt is neither SimpleQuery nor ComplexQuery, because neither branch
            ' assigns rs.
            If rs Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException(n.nk(-421608052), n.nk(-421640139), Nothing))
            End If

            Return rs
        Catch ex As Exception
            ' A query name or database absent from the dictionaries throws KeyNotFoundException
            ' here, and the method then returns Nothing.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421608052), String.Format(n.nk(-421607948), query), ex))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Retrieves the Header of a Column of a given Query
    ''' </summary>
    ''' <param name="query">The Specific Query Key</param>
    ''' <param name="column">Name of the Column</param>
    ''' <param name="queries">The Query List</param>
    ''' <returns>The Header of the Column</returns>
    Private Function ProcessQuery(ByRef query As String, ByRef column As String, ByRef queries As QueryList) As String
        ' This overload reads the header from the query's declared result set definition, not from
        ' returned rows, so it works even when a database returned no rows; any missing link in
        ' the chain throws and is logged.
        Try
            Dim header As String = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(column).Header
            Return header
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException(n.nk(-421608103), String.Format(n.nk(-421608091), query, column), ex))
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Builds an HTML Page that contains the General List of all Partition Schemes in the given database
    ''' </summary>
    ''' <returns>The path of the stored page</returns>
    Public Function General() As String
        ' Every element and attribute name comes from the empty namespace, so the output carries
        ' no xmlns declarations and the names are plain tag names.
        Dim x As XNamespace = XNamespace.Get(String.Empty)
        Dim root As XName = x.GetName(n.nk(-421642040)) ' root XML Tag
        Dim headSection As XName = x.GetName(n.nk(-421641987))
        Dim metaElement As XName = x.GetName(n.nk(-421641994))
        Dim metaAttribute1 As XName = x.GetName(n.nk(-421642005))
        Dim metaAttribute2 As XName = x.GetName(n.nk(-421642086))
        Dim linkElement As XName = x.GetName(n.nk(-421642104))
        Dim linkAttribute As XName = x.GetName(n.nk(-421642051))
        Dim href As XName = x.GetName(n.nk(-421642057))
        Dim typeAttribute As XName = x.GetName(n.nk(-421642072))
        Dim titleElement As XName = x.GetName(n.nk(-421642147))
        Dim bodySection As XName = x.GetName(n.nk(-421642159))
        Dim headingElement As XName = x.GetName(n.nk(-421642166))
        Dim tbl As XName = x.GetName(n.nk(-421642115))
        Dim tr As XName = x.GetName(n.nk(-421642136))
        Dim th As XName = x.GetName(n.nk(-421642141))
        Dim td As XName = x.GetName(n.nk(-421642214))
        Dim imageElement As XName = x.GetName(n.nk(-421642227))
        Dim sourceAttribute As XName = x.GetName(n.nk(-421642233))
        Dim imageAttribute As XName = x.GetName(n.nk(-421642183))
        Dim anchorElement As XName = x.GetName(n.nk(-421642189))

        Try

            ' Returning Nothing here writes no file, not even an error page, so callers must
            ' accept a Nothing path.
            Dim Queries As QueryList = _doc.QueriesProxy.GetQueries(DocumentedTypes.Partition_Schemes)
            If (Queries Is Nothing) Then
                Return Nothing
            End If

            ' These ids set which rows appear on the list page.
            Dim Order As List(Of String) = _doc.QueriesProxy.GetSelectedObjectIds(n.nk(-421650210))
            ' The returned dictionary is treated as a sequence of row-index/ResultSet pairs so it
            ' can be joined below.
            Dim result As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(n.nk(-421650228), Queries, QueryType.SimpleQuery, _doc.DbName)
            ' Inner join of the query rows with the selected ids, using one column's value
            ' converted to String as the key. Enumerable.Join keeps the order of the query rows,
            ' drops rows whose key is not selected, and repeats a row once per duplicate id. The
            ' join is deferred and runs again each time result is enumerated.
            result = result.Join(Of String, String, KeyValuePair(Of Integer, ResultSet))(Order, Function(p) ProcessColumn(n.nk(-421631628), p).GetValue(), Function(q) q, Function(p, q) p).AsEnumerable()

            Dim page As XElement
            ' Count runs the join once; with no matching rows the page gets only the heading and a
            ' text line in place of a table.
            If result.Count = 0 Then
                Dim PartitionSchemes As New XElement(root)

                With PartitionSchemes
                    Dim head As New XElement(headSection)
                    With head
                        Dim meta As New XElement(metaElement)
                        meta.Add(New XAttribute(metaAttribute1, n.nk(-421641261)))
                        meta.Add(New XAttribute(metaAttribute2, n.nk(-421641223)))
                        .Add(meta)

                        Dim link As New XElement(linkElement)
                        link.Add(New XAttribute(linkAttribute, n.nk(-421641230)))
                        link.Add(New XAttribute(href, n.nk(-421641315)))
                        link.Add(New XAttribute(typeAttribute, n.nk(-421641340)))
                        .Add(link)

                        Dim title As New XElement(titleElement)
                        title.Add(n.nk(-421650190))
                        .Add(title)
                    End With
                    .Add(head)

                    Dim body As New XElement(bodySection)
                    With body
                        Dim heading As New XElement(headingElement)
                        heading.Add(n.nk(-421608147))
                        .Add(heading)
                        ' A bare text node added after the heading as the body content of the
                        ' empty-list page.
                        .Add(n.nk(-421608243))
                    End With
                    .Add(body)
                End With
                page = PartitionSchemes
            Else

                Dim PartitionSchemes As New XElement(root)

                With PartitionSchemes
                    Dim head As New XElement(headSection)
                    With head
                        Dim meta As New XElement(metaElement)
                        meta.Add(New XAttribute(metaAttribute1, n.nk(-421641261)))
                        meta.Add(New XAttribute(metaAttribute2, n.nk(-421641223)))
                        .Add(meta)

                        Dim link As New XElement(linkElement)
                        link.Add(New XAttribute(linkAttribute, n.nk(-421641230)))
                        link.Add(New XAttribute(href, n.nk(-421641315)))
                        link.Add(New XAttribute(typeAttribute, n.nk(-421641340)))
                        .Add(link)

                        Dim title As New XElement(titleElement)
                        title.Add(n.nk(-421650190))
                        .Add(title)
                    End With
                    .Add(head)

                    Dim body As New XElement(bodySection)
                    With body
                        Dim heading As New XElement(headingElement)
                        heading.Add(n.nk(-421608147))
                        .Add(heading)

                        'Add a Table and its Structure
                        Dim tbl1 As New XElement(tbl)
                        ' Table layout is one header row followed by one data row per joined
                        ' result, with four columns each: icon, name link, linked object, and a
                        ' last value column.
                        With tbl1
                            'The First Row will contain the List of Column Names
                            Dim namesrow As New XElement(tr)
                            With namesrow
                                Dim names As New XElement(th)
                                ' The first header cell is left empty because the first column in
                                ' each data row holds only an image.
                                names.Add(String.Empty)
                                .Add(names)

                                names = New XElement(th)
                                ' Headers come from the query definition through the private
                                ' overload, so they match the column captions the query declares.
                                names.Add(ProcessQuery(n.nk(-421650228), n.nk(-421641816), Queries))
                                .Add(names)

                                names = New XElement(th)
                                names.Add(ProcessQuery(n.nk(-421650228), n.nk(-421608806), Queries))
                                .Add(names)

                                names = New XElement(th)
                                names.Add(ProcessQuery(n.nk(-421650228), n.nk(-421638832), Queries))
                                .Add(names)
                            End With
                            .Add(namesrow)

                            'One Row for each Partition Scheme
                            tbl1.Add(result.Select(Function(p As KeyValuePair(Of Integer, ResultSet))
                                                       ' Runs lazily when tbl1.Add enumerates the Select,
                                                       ' which is when each detail page gets written.
                                                       Dim datarow As New XElement(tr)
                                                       With datarow
                                                           Dim cell As New XElement(td)
                                                           With cell
                                                               Dim img As New XElement(imageElement)
                                                               img.Add(New XAttribute(sourceAttribute, n.nk(-421608669)))
                                                               img.Add(New XAttribute(imageAttribute, n.nk(-421608714)))
                                                               .Add(img)
                                                           End With
                                                           .Add(cell)

                                                           cell = New XElement(td)
                                                           With cell
                                                               Dim anchor As New XElement(anchorElement)
                                                               ' Details writes the scheme's own page and returns
                                                               ' the link stored in href, so the list page and the
                                                               ' detail pages are produced in one pass; on a
                                                               ' failure Details still returns a fallback link
                                                               ' instead of throwing.
                                                               anchor.Add(New XAttribute(href, Details(p, Queries)))
                                                               anchor.Add(ProcessColumn(n.nk(-421641816), p).GetValue())
                                                               .Add(anchor)
                                                           End With
                                                           .Add(cell)

                                                           cell = New XElement(td)
                                                           With cell
                                                               ' Builds a link to a related object from an id
                                                               ' column and a type value; HasErrors is passed along
                                                               ' for the helper to record failures. The final
                                                               ' numeric argument here is 1 where the detail page
                                                               ' passes 2.
                                                               .Add(DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ProcessColumn(n.nk(-421652028), p).GetValue(), n.nk(-421658514), ProcessColumn(n.nk(-421608806), p).GetValue(), _doc.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421608776), n.nk(-421608869), 1))
                                                           End With
                                                           .Add(cell)

                                                           cell = New XElement(td)
                                                           With cell
                                                               .Add(ProcessColumn(n.nk(-421638832), p).GetValue())
                                                           End With
                                                           .Add(cell)
                                                       End With
                                                       Return datarow
                                                   End Function))
                        End With
                        .Add(tbl1)
                    End With
                    .Add(body)
                End With
                page = PartitionSchemes
            End If

            'Store the file related to the Partition_Schemes 
            Dim path As String = DocumenterHelper.PathConcat(_doc.DbName, page, _doc.StoreDirectory.FullName(), n.nk(-421608317), False)

            ' PathConcat stores the page under the database and store directory and returns the
            ' path handed back to the caller.
            Return path
        Catch ex As Exception
            ' Any failure while building the list, including a Nothing result from ProcessQuery
            ' reaching the Join, ends up here.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421608776), n.nk(-421608353), ex))

            'Create an Error File
            Dim path As String = DocumenterHelper.PathConcat(_doc.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421650190)), _doc.StoreDirectory.FullName(), n.nk(-421608317), False)

            ' An error page is written under the same file name, so links to the list page still
            ' resolve.
            Return path
        End Try
    End Function
    ''' <summary>
    ''' Used to build the HTML Page which is used to display the details related to a specific partition scheme
    ''' </summary>
    ''' <param name="row">The Partition Scheme currently being analyzed</param>
    ''' <returns>The link to the stored page</returns>
    Public Function Details(ByRef row As KeyValuePair(Of Integer, ResultSet), ByRef Queries As QueryList) As String
        ' Same empty-namespace name setup as in General, plus the names for script, section, note
        ' and table attribute elements used only on detail pages.
        Dim x As XNamespace = XNamespace.Get(String.Empty)
        Dim root As XName = x.GetName(n.nk(-421642040)) ' root XML Tag
        Dim headSection As XName = x.GetName(n.nk(-421641987))
        Dim metaElement As XName = x.GetName(n.nk(-421641994))
        Dim metaAttribute1 As XName = x.GetName(n.nk(-421642005))
        Dim metaAttribute2 As XName = x.GetName(n.nk(-421642086))
        Dim linkElement As XName = x.GetName(n.nk(-421642104))
        Dim linkAttribute As XName = x.GetName(n.nk(-421642051))
        Dim href As XName = x.GetName(n.nk(-421642057))
        Dim typeAttribute As XName = x.GetName(n.nk(-421642072))
        Dim scriptElement As XName = x.GetName(n.nk(-421641591))
        Dim sourceAttribute As XName = x.GetName(n.nk(-421642233))
        Dim titleElement As XName = x.GetName(n.nk(-421642147))
        Dim bodySection As XName = x.GetName(n.nk(-421642159))
        Dim headingElement As XName = x.GetName(n.nk(-421642166))
        Dim imageElement As XName = x.GetName(n.nk(-421642227))
        Dim imageAttribute As XName = x.GetName(n.nk(-421642183))
        Dim sectionElement As XName = x.GetName(n.nk(-421641540))
        Dim tbl As XName = x.GetName(n.nk(-421642115))
        Dim tableAttribute As XName = x.GetName(n.nk(-421642127))
        Dim tr As XName = x.GetName(n.nk(-421642136))
        Dim th As XName = x.GetName(n.nk(-421642141))
        Dim td As XName = x.GetName(n.nk(-421642214))
        Dim noteElement As XName = x.GetName(n.nk(-421641545))
        Dim noteAttribute As XName = x.GetName(n.nk(-421641554))
        Dim anchorElement As XName = x.GetName(n.nk(-421642189))

        Try

            '----------------------------------------------------------------------------------------------
            ' Get Basic Information About the Item Being Analyzed
            '----------------------------------------------------------------------------------------------

            Dim currentRow As KeyValuePair(Of Integer, ResultSet) = row
            ' The key column's value is used below for the dependency trees, the file name, and
            ' the link that is returned.
            Dim name As String = ProcessColumn(n.nk(-421631628), row).GetValue()

            ' Loads the full result set of a separate query covering every partition scheme,
            ' filtered below to this scheme's rows.
            Dim PartitionSchemeResultSet As Dictionary(Of Integer, ResultSet) = ProcessQuery(n.nk(-421608352), Queries, QueryType.SimpleQuery, _doc.DbName)
            ' A different column serves as the key into the complex dependency queries.
            Dim QueryRequired As String = ProcessColumn(n.nk(-421641816), row).GetValue()

            Dim DependentObjectsResultSet As Dictionary(Of Integer, ResultSet) = Nothing
            Dim DependentonResultSet As Dictionary(Of Integer, ResultSet) = Nothing

            ' With the switch off both dependency result sets stay Nothing and are still handed to
            ' BuildATree below.
            If ExecutorSwitches.DocumentDependencies Then
                DependentObjectsResultSet = ProcessQuery(n.nk(-421608395), Queries, QueryType.ComplexQuery, _doc.DbName, QueryRequired)
                DependentonResultSet = ProcessQuery(n.nk(-421607475), Queries, QueryType.ComplexQuery, _doc.DbName, QueryRequired)
            End If

            ' Keeps the rows of the second query whose key column matches the current row's,
            ' comparing the two ResultSetColumn objects through their Equals. A Nothing
            ' PartitionSchemeResultSet throws here and goes to the Catch block.
            Dim partResult As List(Of KeyValuePair(Of Integer, ResultSet)) = (From partition In PartitionSchemeResultSet Where ProcessColumn(n.nk(-421631628), currentRow).Equals(ProcessColumn(n.nk(-421631628), partition)) Select partition).ToList


            Dim PartitionScheme As New XElement(root)

            With PartitionScheme
                Dim head As New XElement(headSection)
                With head
                    Dim meta As New XElement(metaElement)
                    meta.Add(New XAttribute(metaAttribute1, n.nk(-421641261)))
                    meta.Add(New XAttribute(metaAttribute2, n.nk(-421641223)))
                    .Add(meta)

                    Dim link As New XElement(linkElement)
                    link.Add(New XAttribute(linkAttribute, n.nk(-421641230)))
                    link.Add(New XAttribute(href, n.nk(-421640931)))
                    link.Add(New XAttribute(typeAttribute, n.nk(-421641340)))
                    .Add(link)

                    link = New XElement(linkElement)
                    link.Add(New XAttribute(linkAttribute, n.nk(-421641230)))
                    link.Add(New XAttribute(href, n.nk(-421640959)))
                    .Add(link)

                    ' The first three script elements reference external sources. The empty string
                    ' content keeps each one serialized with an explicit closing tag rather than
                    ' self-closed.
                    Dim script As New XElement(scriptElement)
                    script.Add(New XAttribute(sourceAttribute, n.nk(-421640994)))
                    script.Add(New XAttribute(typeAttribute, n.nk(-421640962)))
                    script.Add(String.Empty)
                    .Add(script)

                    script = New XElement(scriptElement)
                    script.Add(New XAttribute(sourceAttribute, n.nk(-421640988)))
                    script.Add(New XAttribute(typeAttribute, n.nk(-421640962)))
                    script.Add(String.Empty)
                    .Add(script)

                    script = New XElement(scriptElement)
                    script.Add(New XAttribute(sourceAttribute, n.nk(-421641027)))
                    script.Add(New XAttribute(typeAttribute, n.nk(-421640962)))
                    script.Add(String.Empty)
                    .Add(script)

                    ' This fourth script has no source and carries inline script text.
                    script = New XElement(scriptElement)
                    script.Add(New XAttribute(typeAttribute, n.nk(-421640962)))
                    script.Add(n.nk(-421607524))
                    .Add(script)

                    Dim title As New XElement(titleElement)
                    title.Add(n.nk(-421636528))
                    .Add(title)
                End With
                .Add(head)

                Dim body As New XElement(bodySection)
                With body
                    'Partition Scheme Name
                    Dim heading As New XElement(headingElement)
                    With heading
                        Dim img As New XElement(imageElement)
                        img.Add(New XAttribute(sourceAttribute, n.nk(-421607739)))
                        img.Add(New XAttribute(imageAttribute, n.nk(-421608714)))
                        .Add(img)
                        .Add(n.nk(-421607787))
                        .Add(ProcessColumn(n.nk(-421641816), row).GetValue())
                    End With
                    .Add(heading)

                    Dim section As New XElement(sectionElement)
                    section.Add(n.nk(-421640334))
                    .Add(section)
                    .Add(New XComment(n.nk(-421634864)))

                    'Properties of the Partition Scheme
                    Dim tbl1 As New XElement(tbl)
                    ' The properties table gets an attribute value that is the same query key used
                    ' for the list query.
                    tbl1.Add(New XAttribute(tableAttribute, n.nk(-421650228)))
                    With tbl1
                        Dim namesrow As New XElement(tr)
                        With namesrow
                            Dim names As New XElement(th)
                            names.Add(n.nk(-421640419))
                            .Add(names)

                            names = New XElement(th)
                            names.Add(n.nk(-421638418))
                            .Add(names)
                        End With
                        .Add(namesrow)

                        ' Each property row pairs a column's header from the row data with its
                        ' value, unlike the list page, which takes headers from the query
                        ' definition.
                        Dim row1 As New XElement(tr)
                        With row1
                            Dim td11 As New XElement(td)
                            td11.Add(ProcessColumn(n.nk(-421641816), row).GetHeader())
                            .Add(td11)

                            Dim td12 As New XElement(td)
                            td12.Add(ProcessColumn(n.nk(-421641816), row).GetValue())
                            .Add(td12)
                        End With
                        .Add(row1)

                        Dim row2 As New XElement(tr)
                        With row2
                            Dim td21 As New XElement(td)
                            td21.Add(ProcessColumn(n.nk(-421631628), row).GetHeader())
                            .Add(td21)

                            Dim td22 As New XElement(td)
                            td22.Add(ProcessColumn(n.nk(-421631628), row).GetValue())
                            .Add(td22)
                        End With
                        .Add(row2)

                        Dim row3 As New XElement(tr)
                        With row3
                            Dim td31 As New XElement(td)
                            td31.Add(ProcessColumn(n.nk(-421608806), row).GetHeader())
                            .Add(td31)

                            Dim td32 As New XElement(td)
                            ' Same object link as on the list page, but with different trailing
                            ' arguments, including 2 in place of 1.
                            td32.Add(DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ProcessColumn(n.nk(-421652028), row).GetValue(), n.nk(-421658514), ProcessColumn(n.nk(-421608806), row).GetValue(), _doc.QueriesProxy, DocumenterHtml.HasErrors, n.nk(-421608776), n.nk(-421607745), 2))
                            .Add(td32)
                        End With
                        .Add(row3)

                        Dim row4 As New XElement(tr)
                        With row4
                            Dim td41 As New XElement(td)
                            td41.Add(ProcessColumn(n.nk(-421609472), row).GetHeader())
                            .Add(td41)

                            Dim td42 As New XElement(td)
                            td42.Add(ProcessColumn(n.nk(-421609472), row).GetValue())
                            .Add(td42)
                        End With
                        .Add(row4)
                    End With
                    .Add(tbl1)

                    section = New XElement(sectionElement)
                    section.Add(n.nk(-421640485))
                    .Add(section)

                    ' The extended property block is built from two column values of the current
                    ' row.
                    .Add(DocumenterHelper.ReturnExtendedProperty(ProcessColumn(n.nk(-421638739), row).GetValue(), ProcessColumn(n.nk(-421638832), row).GetValue()))

                    section = New XElement(sectionElement)
                    section.Add(n.nk(-421607872))
                    .Add(section)

                    ' The file group table is built from the matching rows of the second query,
                    ' not from the current row.
                    .Add(ReturnFileGroups(partResult))

                    '---------------------------------------------------------------------------------
                    'Build Dependent Objects Information
                    '---------------------------------------------------------------------------------
                    section = New XElement(sectionElement)
                    With section
                        .Add(n.nk(-421640624))
                        .Add(ProcessColumn(n.nk(-421641816), row).GetValue())
                        .Add(n.nk(-421640591))
                    End With
                    .Add(section)
                    ' The dependency tree for dependent objects is built from the complex query
                    ' result, or from Nothing when dependencies are not documented.
                    .Add(DocumenterHelper.BuildATree(DependentObjectsResultSet, name, Queries, _doc, n.nk(-421640599)))

                    section = New XElement(sectionElement)
                    With section
                        .Add(n.nk(-421640677))
                        .Add(ProcessColumn(n.nk(-421641816), row).GetValue())
                        .Add(n.nk(-421640702))
                    End With
                    .Add(section)
                    ' Same as the tree above, but for the objects this scheme depends on.
                    .Add(DocumenterHelper.BuildATree(DependentonResultSet, name, Queries, _doc, n.nk(-421640654)))

                    '---------------------------------------------------------------------------------

                    .Add(DocumenterHelper.ReturnSql(ProcessColumn(n.nk(-421639716), row).GetValue()))

                    ' A fixed note element with one attribute and text, placed after the SQL
                    ' block.
                    Dim note As New XElement(noteElement)
                    note.Add(New XAttribute(noteAttribute, n.nk(-421639736)))
                    note.Add(n.nk(-421639682))
                    .Add(note)

                    'Return To Main Page
                    Dim anchor As New XElement(anchorElement)
                    ' Link back to the list page, labelled with the list page's heading text.
                    anchor.Add(New XAttribute(href, n.nk(-421639697)))
                    anchor.Add(n.nk(-421608147))
                    .Add(anchor)
                End With
                .Add(body)
            End With

            ' The file name is a prefix, the key column value and a suffix; the return path from
            ' PathConcat is ignored because the link is built below.
            DocumenterHelper.PathConcat(_doc.DbName, PartitionScheme, _doc.StoreDirectory.FullName, n.nk(-421607916) & ProcessColumn(n.nk(-421631628), row).GetValue().ToString() & n.nk(-421639756), False)

            ' The link uses a different prefix but the same key value and suffix as the stored
            ' file, so the anchor on the list page points at the page just written.
            Return n.nk(-421639768) & ProcessColumn(n.nk(-421631628), row).GetValue().ToString() & n.nk(-421639756)
        Catch ex As Exception

            ' Reached when any column lookup, query result or helper call fails while building the
            ' page.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421607891), n.nk(-421607745), ex))
            ' Writes an error page under the same file name so the list page link still resolves.
            ' If the key column itself cannot be read, this inner attempt fails too.
            Try
                'Create an Error File
                DocumenterHelper.PathConcat(_doc.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421650190)), _doc.StoreDirectory.FullName(), n.nk(-421607916) & ProcessColumn(n.nk(-421631628), row).GetValue().ToString() & n.nk(-421639756), False)

                Return n.nk(-421639768) & ProcessColumn(n.nk(-421631628), row).GetValue().ToString() & n.nk(-421639756)
            Catch es As Exception
                ' Last fallback when even the error page name cannot be built; the list row then
                ' links to a general error page.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Builds the table that lists the given rows related to the Partition Scheme
    ''' </summary>
    ''' <returns>An XML Structure representing the table</returns>
    Private Function ReturnFileGroups(ByRef dependents As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        ' Count enumerates the sequence once to test for emptiness; a Nothing or empty input
        ' produces a fixed fragment parsed as XML.
        If dependents Is Nothing OrElse dependents.Count = 0 Then
            Return XElement.Parse(n.nk(-421606961))
        Else
            ' The table is built as markup text and parsed once at the end, so every fragment must
            ' combine into one well-formed element.
            Dim XmlCodeResponse As String = String.Empty
            XmlCodeResponse &= n.nk(-421637021)
            XmlCodeResponse &= n.nk(-421637103)
            XmlCodeResponse &= n.nk(-421607031)
            XmlCodeResponse &= n.nk(-421606993)
            XmlCodeResponse &= n.nk(-421607078)
            XmlCodeResponse &= n.nk(-421637072)
            ' Each row adds an opening fragment, three cells and a closing fragment, matching the
            ' six opening fragments that set up the header row.
            For Each File As KeyValuePair(Of Integer, ResultSet) In dependents
                XmlCodeResponse &= n.nk(-421637103)

                ' Convert.ToString turns a Nothing value into an empty string, and
                ' SecurityElement.Escape replaces <, >, &, " and ' with entities, so column text
                ' cannot break the XElement.Parse below.
                XmlCodeResponse &= n.nk(-421637084) & System.Security.SecurityElement.Escape(Convert.ToString(ProcessColumn(n.nk(-421607048), File).GetValue())) & n.nk(-421636135)
                XmlCodeResponse &= n.nk(-421637084) & System.Security.SecurityElement.Escape(Convert.ToString(ProcessColumn(n.nk(-421631893), File).GetValue())) & n.nk(-421636135)
                XmlCodeResponse &= n.nk(-421637084) & System.Security.SecurityElement.Escape(Convert.ToString(ProcessColumn(n.nk(-421607065), File).GetValue())) & n.nk(-421636135)

                XmlCodeResponse &= n.nk(-421637072)
            Next
            ' Closes the outer element opened by the first fragment; without it the parse fails.
            XmlCodeResponse &= n.nk(-421636147)
            ' A malformed string throws XmlException here, and Details' Catch block handles it.
            Return XElement.Parse(XmlCodeResponse)
        End If
    End Function


#End Region


End Class
