' Generates the documentation pages for the LoadedAssemblies and Logistics documented types as XML
' trees and writes each one into the store directory. PortData and CreateFolderContents are the
' entry points. Each one fetches a query list, runs it, keeps only the results whose entity id is
' among the selected object ids, wraps a summary table in a common page frame and writes the page
' under a fixed file name. WriteDetailsToXml builds the data-page table, and for each row it calls
' CreateTablesAndReturnHtml, which writes that result's own detail page and returns the text
' placed in the row. FolderContents builds a similar row list for the results that share one
' entity id. PortData, CreateTablesAndReturnHtml and CreateFolderContents catch their own
' exceptions, set DocumenterHtml.HasErrors, log the error and write an error page in place of the
' content.
Imports System.Xml
Imports System.Xml.Linq
Imports DocumenterTypes
Imports SqlDocQueries

Partial Public Class ServerQueries

#Region "Redefinitions"

#End Region

#Region " Data page "

    ''' <summary>
    ''' Builds the data-page summary table. The first element is a header row of four cells: an
    ''' empty corner cell and three column headers, which GetQueryColumnHeader looks up for one
    ''' query key. After it comes one row element per result. Each row holds the string
    ''' CreateTablesAndReturnHtml returns after writing that result's detail page, so building this
    ''' table also writes every detail page. The three header column keys are among the five columns
    ''' the detail page lists.
    ''' </summary>
    Private Function WriteDetailsToXml(ByRef docInfos As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), ByVal queries As SqlDocQueries.QueryList) As System.Xml.Linq.XElement

        ' XNamespace.Get with an empty string gives the empty namespace, so every XName below is
        ' an unqualified local name taken from the n.nk lookup.
        Dim rootXmlOrSchema As XNamespace = System.Xml.Linq.XNamespace.Get("")

        ' Variable names for the same key differ between methods: key -421642214 is
        ' queryResultsSet here but denormalizedNameWithAddedGuids in the other methods. Match
        ' elements across methods by key, not by variable name.
        Dim docInfo As XName = rootXmlOrSchema.GetName(n.nk(-421642115))
        Dim queryAttribute As XName = rootXmlOrSchema.GetName(n.nk(-421642127))
        Dim tableName As XName = rootXmlOrSchema.GetName(n.nk(-421642136))
        Dim tableHello As XName = rootXmlOrSchema.GetName(n.nk(-421642141))
        Dim queryResultsSet As XName = rootXmlOrSchema.GetName(n.nk(-421642214))
        Dim section As XName = rootXmlOrSchema.GetName(n.nk(-421642227))
        Dim partName As XName = rootXmlOrSchema.GetName(n.nk(-421642233))
        Dim queryResultsSetColumns As XName = rootXmlOrSchema.GetName(n.nk(-421642183))
        Dim header As XName = rootXmlOrSchema.GetName(n.nk(-421642189))
        Dim sectionSubTopic As XName = rootXmlOrSchema.GetName(n.nk(-421642057))

        ' Count enumerates the joined sequence once, and the query inside the XElement below
        ' enumerates it a second time.
        If docInfos.Count > 0 Then

            ' XElement's constructor enumerates the LINQ query at once, so
            ' CreateTablesAndReturnHtml runs for each result, in docInfos order, before this
            ' method returns. For example, three joined results give the attribute, the header row
            ' and three row elements, and three detail pages are written on the way.
            Dim docTranslation As New XElement(docInfo, _
                                               New XAttribute(queryAttribute, n.nk(-421648957)), _
                                               New XElement(tableName, _
                                                            New XElement(tableHello, String.Empty), _
                                                            New XElement(tableHello, _
                                                                         GetQueryColumnHeader(n.nk(-421648957), n.nk(-421641816), queries)), _
                                                            New XElement(tableHello, _
                                                                         GetQueryColumnHeader(n.nk(-421648957), n.nk(-421641975), queries)), _
                                                            New XElement(tableHello, _
                                                                         GetQueryColumnHeader(n.nk(-421648957), n.nk(-421640407), queries))), _
                                               From m In docInfos Select New XElement(queryResultsSet, CreateTablesAndReturnHtml(m, queries)))

            Return docTranslation

        Else

            ' With no results, a fixed fragment parsed from text is returned in place of the
            ' table. XElement.Parse throws if that text is not well-formed XML, and inside
            ' PortData such an exception ends in the error page.
            Return XElement.Parse(n.nk(-421618557))

        End If

    End Function

    ''' <summary>
    ''' Writes the data page for the LoadedAssemblies type. It returns Nothing, writing nothing,
    ''' when there is no query list. Otherwise it returns what PathConcat gives back for the written
    ''' page, or for the error page if any step throws. The catch writes to the same file name as
    ''' the normal path, so a failure still leaves a page under that name.
    ''' </summary>
    Private Function PortData() As String

        Dim returnValue As String
        Dim contentForPage As XElement

        Dim rootXmlOrSchema As XNamespace = System.Xml.Linq.XNamespace.Get("")

        ' Names for the common page frame; CreateTablesAndReturnHtml and CreateFolderContents
        ' build the same frame from the same keys.
        Dim columnDetail As XName = rootXmlOrSchema.GetName(n.nk(-421642040))
        Dim imageToPage As XName = rootXmlOrSchema.GetName(n.nk(-421641987))
        Dim image As XName = rootXmlOrSchema.GetName(n.nk(-421641994))
        Dim imageAttributeType As XName = rootXmlOrSchema.GetName(n.nk(-421642005))
        Dim parentContext As XName = rootXmlOrSchema.GetName(n.nk(-421642086))
        Dim itemOrder As XName = rootXmlOrSchema.GetName(n.nk(-421642104))
        Dim sectionTopic As XName = rootXmlOrSchema.GetName(n.nk(-421642051))
        Dim sectionSubTopic As XName = rootXmlOrSchema.GetName(n.nk(-421642057))
        Dim sectionHeader As XName = rootXmlOrSchema.GetName(n.nk(-421642072))
        Dim sectionResults As XName = rootXmlOrSchema.GetName(n.nk(-421642147))
        Dim sectionResult As XName = rootXmlOrSchema.GetName(n.nk(-421642159))
        Dim sectionResultType As XName = rootXmlOrSchema.GetName(n.nk(-421642166))

        Try

            ' The query list is chosen by documented type; CreateFolderContents asks for Logistics
            ' in the same way.
            Dim assemblies As QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.LoadedAssemblies)

            ' This early return skips both the page write and the catch, so callers must accept
            ' Nothing as a result.
            If assemblies Is Nothing Then Return Nothing

            ' Only results whose entity id appears in this list reach the page; the selection key
            ' differs from the one CreateFolderContents uses.
            Dim objectsSelected As List(Of String) = _Documenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421648944))

            ' Runs the query list as a basic query. The join that follows is an inner join on
            ' Entity.Id that keeps the order of these results. With results for ids A, B and C and
            ' selected ids C and A, the rows come out as A, then C. A selected id listed twice
            ' yields its result twice, so its row appears twice and its detail page is written
            ' twice.
            Dim docInfos As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = ProcessQuery(n.nk(-421648957),
                                                                                               assemblies,
                                                                                               QueryType.BasicQuery,
                                                                                               n.nk(-421657358), Nothing)

            'Only select the listed assemblies

            docInfos = docInfos.Join(objectsSelected, Function(m) m.Value.Entity.Id, Function(id) id, Function(m, id) m)

            ' The frame holds an image element with type and parent attributes, an item-order
            ' element carrying topic, subtopic and header attributes, and a results text. After
            ' these comes the section result, holding a type text and the summary table. Building
            ' this element already calls WriteDetailsToXml, so every detail page is written before
            ' the summary page itself.
            Dim contentColumn As XElement = New XElement(columnDetail, _
                                                         New XElement(imageToPage, _
                                                                      New XElement(image, _
                                                                                   New XAttribute(imageAttributeType, n.nk(-421641261)), _
                                                                                   New XAttribute(parentContext, n.nk(-421641223))), _
                                                                      New XElement(itemOrder, _
                                                                                   New XAttribute(sectionTopic, n.nk(-421641230)), _
                                                                                   New XAttribute(sectionSubTopic, n.nk(-421598070)), _
                                                                                   New XAttribute(sectionHeader, n.nk(-421641340))), _
                                                                      New XElement(sectionResults, _
                                                                                   n.nk(-421649882))), _
                                                         New XElement(sectionResult, _
                                                                      New XElement(sectionResultType, _
                                                                                   n.nk(-421618239)), _
                                                                      WriteDetailsToXml(docInfos, assemblies)) _
                                                        )

            contentForPage = contentColumn

            ' Writes the finished page into the store directory under a fixed file name and keeps
            ' PathConcat's return value as the method result.
            returnValue = _
                            DocumenterHelper.PathConcat(String.Empty, _
                                                        contentForPage,
                                                        _Documenter.StoreDirectory.FullName,
                                                        n.nk(-421618197), True)

        Catch e As Exception

            ' The method does not rethrow, so apart from the error page, this flag and the log
            ' entry are the only record of the failure.
            DocumenterHtml.HasErrors = True

            ' SqlDocException wraps the caught exception with two n.nk texts. The first key is
            ' shared by the three handlers in this class; the second is different in each method.
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421598153), n.nk(-421618298), e))

            ' The error page uses the same file name and arguments as the normal page, so it takes
            ' that page's place. If this write throws too, the exception leaves the method.
            returnValue = _
                            DocumenterHelper.PathConcat(String.Empty,
                                                        DocumenterHelper.ReturnErrorPage(n.nk(-421597292)),
                                                        _Documenter.StoreDirectory.FullName,
                                                        n.nk(-421618197), True)

        End Try

        ' Nothing is returned only from the early exit; the Try and Catch paths both assign
        ' returnValue.
        Return returnValue

    End Function

    ''' <summary>
    ''' Writes the detail page for one result and returns the text that the calling table puts in
    ''' that result's row. The page holds the common frame, a section naming the result, a table of
    ''' header/value pairs for five columns read through ProcessColumn, the result's SQL rendered by
    ''' DocumenterHelper.ReturnSql, and closing search-result and header elements. FolderContents
    ''' calls it with Nothing for queries.
    ''' </summary>
    Private Function CreateTablesAndReturnHtml(ByVal docGroup As KeyValuePair(Of Integer, ResultSet), ByRef queries As SqlDocQueries.QueryList) As String

        Dim rootXmlOrSchema As XNamespace = System.Xml.Linq.XNamespace.Get("")

        Dim columnDetail As XName = rootXmlOrSchema.GetName(n.nk(-421642040))
        Dim imageToPage As XName = rootXmlOrSchema.GetName(n.nk(-421641987))
        Dim image As XName = rootXmlOrSchema.GetName(n.nk(-421641994))
        Dim imageAttributeType As XName = rootXmlOrSchema.GetName(n.nk(-421642005))
        Dim parentContext As XName = rootXmlOrSchema.GetName(n.nk(-421642086))
        Dim itemOrder As XName = rootXmlOrSchema.GetName(n.nk(-421642104))
        Dim sectionTopic As XName = rootXmlOrSchema.GetName(n.nk(-421642051))
        Dim sectionSubTopic As XName = rootXmlOrSchema.GetName(n.nk(-421642057))
        Dim sectionHeader As XName = rootXmlOrSchema.GetName(n.nk(-421642072))
        Dim sectionResults As XName = rootXmlOrSchema.GetName(n.nk(-421642147))
        Dim sectionResult As XName = rootXmlOrSchema.GetName(n.nk(-421642159))
        Dim sectionResultType As XName = rootXmlOrSchema.GetName(n.nk(-421642166))

        ' Names for the section element, its two attributes, and the column element that follows
        ' it.
        Dim section As XName = rootXmlOrSchema.GetName(n.nk(-421642227))
        Dim partName As XName = rootXmlOrSchema.GetName(n.nk(-421642233))
        Dim queryResultsSetColumns As XName = rootXmlOrSchema.GetName(n.nk(-421642183))
        Dim queryResultsSetColumn As XName = rootXmlOrSchema.GetName(n.nk(-421641540))

        Dim docInfo As XName = rootXmlOrSchema.GetName(n.nk(-421642115))

        Dim tableName As XName = rootXmlOrSchema.GetName(n.nk(-421642136))
        Dim tableHello As XName = rootXmlOrSchema.GetName(n.nk(-421642141))
        Dim denormalizedNameWithAddedGuids As XName = rootXmlOrSchema.GetName(n.nk(-421642214))
        ' Names for the search-result element and its class attribute, placed after the SQL block.
        Dim querySearchResult As XName = rootXmlOrSchema.GetName(n.nk(-421641545))
        Dim classAttribute As XName = rootXmlOrSchema.GetName(n.nk(-421641554))
        Dim header As XName = rootXmlOrSchema.GetName(n.nk(-421642189))

        Try

            ' The first table row holds two fixed texts; each later row pairs GetHeader and
            ' GetValue for one column key. Header and value each call ProcessColumn again, and the
            ' row order follows the order of the keys here. The section's text also ends with the
            ' value of the first listed column.
            Dim pageHeading As New XElement(columnDetail, _
                                               New XElement(imageToPage, _
                                                            New XElement(image, _
                                                                         New XAttribute(imageAttributeType, n.nk(-421641261)), _
                                                                         New XAttribute(parentContext, n.nk(-421641223))), _
                                                            New XElement(itemOrder, _
                                                                         New XAttribute(sectionTopic, n.nk(-421641230)), _
                                                                         New XAttribute(sectionSubTopic, n.nk(-421641315)), _
                                                                         New XAttribute(sectionHeader, n.nk(-421641340))), _
                                                            New XElement(sectionResults, _
                                                                         n.nk(-421618358))), _
                                               New XElement(sectionResult, _
                                                            New XElement(sectionResultType, _
                                                                         New XElement(section, _
                                                                                      New XAttribute(partName, n.nk(-421618315)), _
                                                                                      New XAttribute(queryResultsSetColumns, n.nk(-421599003))), _
                                                                         n.nk(-421618419), _
                                                                         SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421641816), docGroup))), _
                                                            New XElement(queryResultsSetColumn, _
                                                                         n.nk(-421640334)), _
                                                            New XElement(docInfo, _
                                                                         New XElement(tableName, _
                                                                                      New XElement(tableHello, _
                                                                                                   n.nk(-421640419)), _
                                                                                      New XElement(tableHello, _
                                                                                                   n.nk(-421638418))), _
                                                                         New XElement(tableName, _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421641816), docGroup))), _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421641816), docGroup)))), _
                                                                         New XElement(tableName, _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421651737), docGroup))), _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421651737), docGroup)))), _
                                                                         New XElement(tableName, _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421619650), docGroup))), _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421619650), docGroup)))), _
                                                                         New XElement(tableName, _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421641975), docGroup))), _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421641975), docGroup)))), _
                                                                         New XElement(tableName, _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetHeader(Me.ProcessColumn(n.nk(-421640407), docGroup))), _
                                                                                      New XElement(denormalizedNameWithAddedGuids, _
                                                                                                   SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421640407), docGroup))))), _
                                                            DocumenterHelper.ReturnSql(SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421639716), docGroup))), _
                                                            New XElement(querySearchResult, _
                                                                         New XAttribute(classAttribute, n.nk(-421639736)), _
                                                                         n.nk(-421639682)), _
                                                            New XElement(header, _
                                                                         New XAttribute(sectionSubTopic, n.nk(-421618375)), _
                                                                         n.nk(-421618239))))

            'document file for each table for the database folder.
            DocumenterHelper.PathConcat(String.Empty, pageHeading, _Documenter.StoreDirectory.FullName,
                                        n.nk(-421651821) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421651737), docGroup)) & n.nk(-421639756), True)

            ' The file name and this reference both take the value of column -421651737 and the
            ' same suffix, but each has a different prefix. For a column value X, the file is the
            ' file prefix plus X plus the suffix, and the caller gets the reference prefix plus X
            ' plus the suffix.
            Return n.nk(-421618397) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421651737), docGroup)) & n.nk(-421639756)

        Catch e As Exception

            ' Same flag and logging as PortData; only the second message key differs.
            DocumenterHtml.HasErrors = True

            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421598153), n.nk(-421618495), e))

            ' Writes an error page under the detail page's own file name and still returns the
            ' normal reference, so the row in the summary table keeps pointing at a page. This is
            ' the only PathConcat call in the class that passes False as its last argument.
            Try
                DocumenterHelper.PathConcat(String.Empty, _
                                            DocumenterHelper.ReturnErrorPage(n.nk(-421649882)), _Documenter.StoreDirectory.FullName,
                                            n.nk(-421651821) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421651737), docGroup)).ToString & n.nk(-421639756), False)

                Return n.nk(-421618397) & SqlDocQueries.ResultSetColumn.GetValue(Me.ProcessColumn(n.nk(-421651737), docGroup)).ToString & n.nk(-421639756)

            Catch te As Exception

                ' Reached if the fallback fails as well, for example when reading the column value
                ' throws, since the same lookup is repeated above. The row then holds the result
                ' of ReturnMainErrorPage(2) instead of a reference.
                Return DocumenterHelper.ReturnMainErrorPage(2)

            End Try


        End Try


    End Function

#End Region

#Region " Folder "

    ''' <summary>
    ''' Collects every entry of docInfos whose entity id equals docGroup's entity id and whose
    ''' Queries reports IsValueCreated. It returns them as rows after a one-cell header row. Each
    ''' row holds the reference from CreateTablesAndReturnHtml, so each matching entry's detail page
    ''' is written while the element is built. The declared return type is Object, but both paths
    ''' return an XElement.
    ''' </summary>
    Private Function FolderContents(ByVal docInfos As Dictionary(Of Integer, ResultSet), ByVal docGroup As KeyValuePair(Of Integer, ResultSet)) As Object
        Dim matchingInfos As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))

        Dim rootXmlOrSchema As XNamespace = System.Xml.Linq.XNamespace.Get("")

        ' Keys -421642115, -421642136, -421642141 and -421642214 name the same outer, header-row,
        ' header-cell and row elements that WriteDetailsToXml builds.
        Dim queryResultsSet As XName = rootXmlOrSchema.GetName(n.nk(-421642115))
        Dim queryResultsSetColumns As XName = rootXmlOrSchema.GetName(n.nk(-421642136))
        Dim queryResultsSetColumn As XName = rootXmlOrSchema.GetName(n.nk(-421642141))
        Dim classAttribute As XName = rootXmlOrSchema.GetName(n.nk(-421641554))
        Dim denormalizedNameWithAddedGuids As XName = rootXmlOrSchema.GetName(n.nk(-421642214))
        ' This key is used only for the element returned when nothing matches.
        Dim queryResultsSetColumnNamespace As XName = rootXmlOrSchema.GetName(n.nk(-421639572))

        ' Matching is by Entity.Id, not by dictionary key, so several keys can match one group.
        ' docGroup itself matches whenever it is in docInfos and its Queries reports
        ' IsValueCreated.
        matchingInfos = docInfos.Where(Function(m) m.Value.Queries.IsValueCreated AndAlso m.Value.Entity.Id = docGroup.Value.Entity.Id)

        ' Count runs the filter once, and the query below runs it again while the element is
        ' built.
        If matchingInfos.Count > 0 Then

            Dim content As New XElement(queryResultsSet, _
                                        New XElement(queryResultsSetColumns, _
                                                     New XElement(queryResultsSetColumn, _
                                                                  New XAttribute(classAttribute, n.nk(-421654156)), _
                                                                  n.nk(-421619097))), _
                                        (From m In matchingInfos
                                         Where m.Value.Queries.IsValueCreated
                                         Select
                                             New XElement(denormalizedNameWithAddedGuids,
                                                          CreateTablesAndReturnHtml(m, Nothing))))

            Return content

        Else

            ' With no match, the result is a single element holding fixed text, and no detail page
            ' is written.
            Return New XElement(queryResultsSetColumnNamespace, n.nk(-421619157))

        End If

    End Function

    ''' <summary>
    ''' Writes the folder page for the Logistics type, following PortData's steps with its own
    ''' selection key, query key, texts and file name. Its summary table comes from
    ''' WriteFolderDetailsToXml instead of WriteDetailsToXml. It returns Nothing when there is no
    ''' query list. Otherwise it returns PathConcat's result for the page, or, after an exception,
    ''' for an error page under the same name.
    ''' </summary>
    Private Function CreateFolderContents() As String

        Dim returnString As String
        Dim assemblyContentsPage As XElement

        Dim rootXmlOrSchema As XNamespace = System.Xml.Linq.XNamespace.Get("")

        Dim columnDetail As XName = rootXmlOrSchema.GetName(n.nk(-421642040))
        Dim imageToPage As XName = rootXmlOrSchema.GetName(n.nk(-421641987))
        Dim image As XName = rootXmlOrSchema.GetName(n.nk(-421641994))
        Dim imageAttributeType As XName = rootXmlOrSchema.GetName(n.nk(-421642005))
        Dim parentContext As XName = rootXmlOrSchema.GetName(n.nk(-421642086))
        Dim itemOrder As XName = rootXmlOrSchema.GetName(n.nk(-421642104))
        Dim sectionTopic As XName = rootXmlOrSchema.GetName(n.nk(-421642051))
        Dim sectionSubTopic As XName = rootXmlOrSchema.GetName(n.nk(-421642057))
        Dim sectionHeader As XName = rootXmlOrSchema.GetName(n.nk(-421642072))
        Dim sectionResults As XName = rootXmlOrSchema.GetName(n.nk(-421642147))
        Dim sectionResult As XName = rootXmlOrSchema.GetName(n.nk(-421642159))
        Dim sectionResultType As XName = rootXmlOrSchema.GetName(n.nk(-421642166))

        Try

            ' As in PortData, this early return bypasses the catch and writes no file.
            Dim folderQueries As QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Logistics)

            If folderQueries Is Nothing Then Return Nothing

            Dim selectedIds As List(Of String) = _Documenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421649263))

            ' The query key passed to ProcessQuery differs from the selection key above and from
            ' PortData's keys; the fourth argument is the same as PortData's.
            Dim folderInfos As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = ProcessQuery(n.nk(-421649280),
                                                                                                        folderQueries,
                                                                                                        QueryType.BasicQuery,
                                                                                    n.nk(-421657358), Nothing)

            ' Same inner join on Entity.Id as in PortData: order follows folderInfos, unselected
            ' results drop out, and a repeated selected id repeats its result.
            folderInfos = folderInfos.Join(selectedIds, Function(m) m.Value.Entity.Id, Function(id) id, Function(m, id) m)

            ' Same frame as PortData with the same subtopic key; only the results text, the
            ' result-type text and the table differ. WriteFolderDetailsToXml runs while this
            ' element is built.
            Dim contentColumn As XElement = New XElement(columnDetail, _
                                                         New XElement(imageToPage, _
                                                                      New XElement(image, _
                                                                                   New XAttribute(imageAttributeType, n.nk(-421641261)), _
                                                                                   New XAttribute(parentContext, n.nk(-421641223))), _
                                                                      New XElement(itemOrder, _
                                                                                   New XAttribute(sectionTopic, n.nk(-421641230)), _
                                                                                   New XAttribute(sectionSubTopic, n.nk(-421598070)), _
                                                                                   New XAttribute(sectionHeader, n.nk(-421641340))), _
                                                                      New XElement(sectionResults, _
                                                                                   n.nk(-421649173))), _
                                                         New XElement(sectionResult, _
                                                                      New XElement(sectionResultType, _
                                                                                   n.nk(-421618604)), _
                                                                      WriteFolderDetailsToXml(folderInfos, folderQueries)) _
                                                        )

            assemblyContentsPage = contentColumn

            ' Written under a fixed file name of its own, distinct from the data page's.
            returnString = _
            DocumenterHelper.PathConcat(String.Empty, _
                                        assemblyContentsPage, _Documenter.StoreDirectory.FullName, n.nk(-421618566), True)

        Catch e As Exception

            DocumenterHtml.HasErrors = True

            ' Logged under the shared first key with a message key used only by this method.
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(n.nk(-421598153), n.nk(-421618670), e))

            ' The error page replaces the folder page under the same file name.
            returnString = _
            DocumenterHelper.PathConcat(String.Empty, _
                                        DocumenterHelper.ReturnErrorPage(n.nk(-421597292)), _Documenter.StoreDirectory.FullName, n.nk(-421618566), True)
        End Try

        Return returnString


    End Function

#End Region

End Class
