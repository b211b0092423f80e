' Builds one documentation page for the single row passed in and returns the link text that points
' to that page. The method runs a series of queries through ProcessQuery and narrows most of them
' to the current row with the Is...ForRow predicates. It then assembles the page as a LINQ to XML
' tree: a head, a title bar, a properties table, and one heading plus one section for each kind of
' related data, built by the Return... helpers and DocumenterHelper. The finished tree goes to
' DocumenterHelper.PathConcat under Documenter.StoreDirectory, with a file name taken from one
' column of the row. Any exception sets DocumenterHtml.HasErrors and is logged, and an error page
' is produced under the same file name so the returned link still has a target.
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports SqlDocQueries
Imports SqlTools
Imports DocumenterTypes
Imports TestSwiches

Partial Public Class TableQueries

#Region "Main Definition"

    ''' <summary>
    ''' Produces the page for one row and returns link text built from a fixed prefix, one column
    ''' value and a fixed suffix. Neither ByRef parameter is reassigned here. rs is passed through
    ''' unchanged to ProcessQuery, ProcessColumn and every section helper, so all of them read from
    ''' the same query list. The two switches in TestSwiches decide whether the dependency and
    ''' statistics queries run at all.
    ''' </summary>
    Private Function ReturnTableDefinition(ByRef row As KeyValuePair(Of Integer, ResultSet),
                                           ByRef rs As QueryList) As String
        ' Every path assigns this before the final Return: the normal path, the error-page path in
        ' the Catch, and the nested fallback that calls ReturnMainErrorPage.
        Dim result As String

        ' All element and attribute names are resolved once per call and reused for every node
        ' below. XName.Get hands back one shared instance for equal name strings, so creating many
        ' elements with the same name stays cheap.
        Dim htmlTag As XName = XName.Get(EncodedStrings.Read(-421642040))
        Dim headTag As XName = XName.Get(EncodedStrings.Read(-421641987))
        Dim metaTag As XName = XName.Get(EncodedStrings.Read(-421641994))
        Dim metaNameAttribute As XName = XName.Get(EncodedStrings.Read(-421642005))
        Dim contentAttribute As XName = XName.Get(EncodedStrings.Read(-421642086))
        Dim linkTag As XName = XName.Get(EncodedStrings.Read(-421642104))
        Dim relAttribute As XName = XName.Get(EncodedStrings.Read(-421642051))
        Dim hrefAttribute As XName = XName.Get(EncodedStrings.Read(-421642057))
        Dim typeAttribute As XName = XName.Get(EncodedStrings.Read(-421642072))
        Dim scriptTag As XName = XName.Get(EncodedStrings.Read(-421641591))
        Dim srcAttribute As XName = XName.Get(EncodedStrings.Read(-421642233))
        Dim titleTag As XName = XName.Get(EncodedStrings.Read(-421642147))
        Dim bodyTag As XName = XName.Get(EncodedStrings.Read(-421642159))
        Dim titleBarTag As XName = XName.Get(EncodedStrings.Read(-421642166))
        Dim imageTag As XName = XName.Get(EncodedStrings.Read(-421642227))
        Dim altAttribute As XName = XName.Get(EncodedStrings.Read(-421642183))
        Dim headingTag As XName = XName.Get(EncodedStrings.Read(-421641540))
        Dim tableTag As XName = XName.Get(EncodedStrings.Read(-421642115))
        Dim classAttribute As XName = XName.Get(EncodedStrings.Read(-421642127))
        Dim rowTag As XName = XName.Get(EncodedStrings.Read(-421642136))
        Dim headerCellTag As XName = XName.Get(EncodedStrings.Read(-421642141))
        Dim cellTag As XName = XName.Get(EncodedStrings.Read(-421642214))
        Dim footerTag As XName = XName.Get(EncodedStrings.Read(-421641545))
        Dim footerAttribute As XName = XName.Get(EncodedStrings.Read(-421641554))
        Dim anchorTag As XName = XName.Get(EncodedStrings.Read(-421642189))

        Try
            ' Local copy of the ByRef parameter. Visual Basic does not allow a ByRef parameter
            ' inside a query or lambda expression, and every Where clause below captures
            ' currentRow. KeyValuePair is a structure, so this is a value copy taken at this
            ' point.
            Dim currentRow As KeyValuePair(Of Integer, ResultSet) = row

            ' The column read with key -421634344 serves several purposes. It is the root name
            ' passed to both BuildATree calls, it is passed as a key to both permission helpers,
            ' and it is the variable part of the output file name and the returned link.
            Dim objectName As String =
                ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421634344), row, EncodedStrings.Read(-421652494)))
            ' Joins two column values with a stored separator. If the columns held A and B, the
            ' parameter would be A, then the separator text, then B. This combined value is the
            ' only row-specific argument given to the queries in this method, and only the two
            ' parameterized dependency queries receive it.
            Dim qualifiedName As String =
                ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641816), row, EncodedStrings.Read(-421652494))) &
                EncodedStrings.Read(-421635106) &
                ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421630789), row, EncodedStrings.Read(-421652494)))

            ' Both stay Nothing when DocumentDependencies is off. They are still passed to
            ' BuildATree further down, so BuildATree receives Nothing in that case.
            Dim dependentsResults As Dictionary(Of Integer, ResultSet) = Nothing
            Dim dependenciesResults As Dictionary(Of Integer, ResultSet) = Nothing

            ' These two queries run as QueryType.Parameterized with the database name and
            ' qualifiedName. All the other queries run as QueryType.Normal with Nothing as the
            ' parameter.
            If TestSwiches.ExecutorSwitches.DocumentDependencies Then
                dependentsResults = ProcessQuery(EncodedStrings.Read(-421614026), rs, QueryType.Parameterized, Documenter.DbName, qualifiedName)
                dependenciesResults = ProcessQuery(EncodedStrings.Read(-421613104), rs, QueryType.Parameterized, Documenter.DbName, qualifiedName)
            End If

            ' permissionResults is used twice: filtered here into uniquePermissions, and passed
            ' whole to ReturnObjectLevelPermissions along with that filtered list.
            Dim permissionResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614646), rs, QueryType.Normal, Documenter.DbName, Nothing)

            ' This is a deferred query, so the Where, Order By and Select helpers run only when
            ' the loop below enumerates it. Distinct compares String() arrays by reference rather
            ' than by content. Two separate arrays that both hold the same values therefore both
            ' pass through, unless PermissionValues hands back the very same array instance.
            Dim permissionRows As IEnumerable(Of String()) =
                From item In permissionResults
                Where IsPermissionForRow(item, currentRow)
                Order By PermissionSortKey(item)
                Select PermissionValues(item)
                Distinct

            ' Holds each permission row once, compared by content. Rows appear in the order the
            ' sorted query yields them, and the first occurrence wins.
            Dim uniquePermissions As New List(Of List(Of String))

            ' Each array is copied into a List(Of String) so it can be compared element by element
            ' with SequenceEqual. For example, if the query yields two arrays that both hold the
            ' values X, Y, Z, the first is added and the second matches it and is skipped. The
            ' check is a linear scan over everything kept so far.
            For Each permission As String() In permissionRows
                Dim values As New List(Of String)

                For Each value As String In permission
                    values.Add(value)
                Next

                Dim alreadyListed As Boolean = False

                For Each listed As List(Of String) In uniquePermissions
                    ' SequenceEqual needs the same length and equal strings at each position, so
                    ' the same values in a different order count as a new entry.
                    If listed.SequenceEqual(values) Then
                        alreadyListed = True
                        Exit For
                    End If
                Next

                If Not alreadyListed Then
                    uniquePermissions.Add(values)
                End If
            Next

            ' Ten stored permission-type strings in a fixed order. The list goes unchanged to
            ' ReturnObjectLevelPermissions together with uniquePermissions.
            Dim permissionTypes As New List(Of String)
            permissionTypes.Add(EncodedStrings.Read(-421641625))
            permissionTypes.Add(EncodedStrings.Read(-421641701))
            permissionTypes.Add(EncodedStrings.Read(-421600439))
            permissionTypes.Add(EncodedStrings.Read(-421600388))
            permissionTypes.Add(EncodedStrings.Read(-421641719))
            permissionTypes.Add(EncodedStrings.Read(-421605454))
            permissionTypes.Add(EncodedStrings.Read(-421641672))
            permissionTypes.Add(EncodedStrings.Read(-421600397))
            permissionTypes.Add(EncodedStrings.Read(-421600410))
            permissionTypes.Add(EncodedStrings.Read(-421641689))

            ' Like the other QueryType.Normal queries, this one carries no row-specific parameter.
            ' Narrowing to the current row happens in memory through IsColumnPermissionForRow.
            Dim columnPermissionResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421613070), rs, QueryType.Normal, Documenter.DbName, Nothing)

            ' Sorted by three keys in turn before Distinct. Distinct here relies on how
            ' ObjectColumnPermissionRow defines equality. AsQueryable wraps the in-memory sequence
            ' without running it, so the filter still executes only when
            ' ReturnColumnLevelPermissionsForObject enumerates it.
            Dim columnPermissions As IQueryable(Of ObjectColumnPermissionRow) =
                (From item In columnPermissionResults
                 Where IsColumnPermissionForRow(item, currentRow)
                 Order By ColumnPermissionFirstKey(item), ColumnPermissionSecondKey(item), ColumnPermissionThirdKey(item)
                 Select ToColumnPermissionRow(item)
                 Distinct).AsQueryable()

            ' Passed unfiltered to ReturnPartitionsTable together with currentRow. The same
            ' pattern applies to columnResults and statisticsResults: the helper receives the full
            ' result and the row.
            Dim partitionResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421652672), rs, QueryType.Normal, Documenter.DbName, Nothing)

            ' Stays Nothing when DocumentStatistics is off and reaches ReturnStatisticsTable in
            ' that state.
            Dim statisticsResults As Dictionary(Of Integer, ResultSet) = Nothing

            If TestSwiches.DocumenterSwitches.DocumentStatistics Then
                statisticsResults = ProcessQuery(EncodedStrings.Read(-421613180), rs, QueryType.Normal, Documenter.DbName, Nothing)
            End If

            Dim columnResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421652596), rs, QueryType.Normal, Documenter.DbName, Nothing)

            Dim indexResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614692), rs, QueryType.Normal, Documenter.DbName, Nothing)
            ' Deferred like the other filtered queries in this method. IsIndexForRow runs only
            ' when ReturnIndexesTable enumerates indexRows, and that call is still inside the Try,
            ' so a failure in any predicate also ends in the error page.
            Dim indexRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In indexResults
                Where IsIndexForRow(item, currentRow)
                Select item

            Dim defaultResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614718), rs, QueryType.Normal, Documenter.DbName, Nothing)
            Dim defaultRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In defaultResults
                Where IsDefaultForRow(item, currentRow)
                Select item

            Dim triggerResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614759), rs, QueryType.Normal, Documenter.DbName, Nothing)
            Dim triggerRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In triggerResults
                Where IsTriggerForRow(item, currentRow)
                Select item

            Dim uniqueResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614731), rs, QueryType.Normal, Documenter.DbName, Nothing)
            Dim uniqueRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In uniqueResults
                Where IsUniqueForRow(item, currentRow)
                Select item

            Dim checkResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421652552), rs, QueryType.Normal, Documenter.DbName, Nothing)
            Dim checkRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In checkResults
                Where IsCheckForRow(item, currentRow)
                Select item

            Dim foreignKeyResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614828), rs, QueryType.Normal, Documenter.DbName, Nothing)
            Dim foreignKeyRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In foreignKeyResults
                Where IsForeignKeyForRow(item, currentRow)
                Select item

            Dim referencingKeyResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614800), rs, QueryType.Normal, Documenter.DbName, Nothing)
            Dim referencingKeyRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In referencingKeyResults
                Where IsReferencingKeyForRow(item, currentRow)
                Select item

            Dim computedResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421652574), rs, QueryType.Normal, Documenter.DbName, Nothing)
            Dim computedRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In computedResults
                Where IsComputedForRow(item, currentRow)
                Select item

            ' Compared further down against a stored value to decide whether the corresponding
            ' properties cell becomes a link or plain text.
            Dim objectKind As String =
                ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613142), row, EncodedStrings.Read(-421652494)))

            ' Only a non-empty value is trimmed. If GetValue returns Nothing, the
            ' objectKind.Equals call in the properties table throws, and the Catch below produces
            ' the error page.
            If Not String.IsNullOrEmpty(objectKind) Then
                objectKind = objectKind.Trim()
            End If

            Dim detailResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614896), rs, QueryType.Normal, Documenter.DbName, Nothing)
            ' First throws InvalidOperationException when no detail row matches the current row.
            ' That exception is caught below, so a missing detail row yields the error page, not a
            ' partly built one.
            Dim detailRow As KeyValuePair(Of Integer, ResultSet) =
                (From item In detailResults
                 Where IsDetailForRow(item, currentRow)
                 Select item).First()

            Dim synonymResults As Dictionary(Of Integer, ResultSet) =
                ProcessQuery(EncodedStrings.Read(-421614955), rs, QueryType.Normal, Documenter.DbName, Nothing)
            Dim synonymRows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) =
                From item In synonymResults
                Where IsSynonymForRow(item, currentRow)
                Select item

            ' Root of the page tree. The head is added before the body, and each section is added
            ' in the order its Add call runs, so the order of these calls is the order in the
            ' output.
            Dim page As New XElement(htmlTag)

            Dim head As New XElement(headTag)
            ' The head content is fixed and built entirely from stored strings. None of it depends
            ' on the row.
            head.Add(New XElement(metaTag,
                                  New XAttribute(metaNameAttribute, EncodedStrings.Read(-421641261)),
                                  New XAttribute(contentAttribute, EncodedStrings.Read(-421641223))))
            head.Add(New XElement(linkTag,
                                  New XAttribute(relAttribute, EncodedStrings.Read(-421641230)),
                                  New XAttribute(hrefAttribute, EncodedStrings.Read(-421640931)),
                                  New XAttribute(typeAttribute, EncodedStrings.Read(-421641340))))
            head.Add(New XElement(linkTag,
                                  New XAttribute(relAttribute, EncodedStrings.Read(-421641230)),
                                  New XAttribute(hrefAttribute, EncodedStrings.Read(-421640959))))
            ' The String.Empty content makes LINQ to XML write this element with a separate
            ' closing tag rather than as a self-closed empty element. The same holds for the next
            ' two script elements.
            head.Add(New XElement(scriptTag,
                                  New XAttribute(srcAttribute, EncodedStrings.Read(-421640994)),
                                  New XAttribute(typeAttribute, EncodedStrings.Read(-421640962)),
                                  String.Empty))
            head.Add(New XElement(scriptTag,
                                  New XAttribute(srcAttribute, EncodedStrings.Read(-421640988)),
                                  New XAttribute(typeAttribute, EncodedStrings.Read(-421640962)),
                                  String.Empty))
            head.Add(New XElement(scriptTag,
                                  New XAttribute(srcAttribute, EncodedStrings.Read(-421641027)),
                                  New XAttribute(typeAttribute, EncodedStrings.Read(-421640962)),
                                  String.Empty))
            ' Unlike the three elements above, this one has no source attribute and carries a
            ' stored text body as its content.
            head.Add(New XElement(scriptTag,
                                  New XAttribute(typeAttribute, EncodedStrings.Read(-421640962)),
                                  EncodedStrings.Read(-421629652)))
            head.Add(New XElement(titleTag, EncodedStrings.Read(-421636102)))
            page.Add(head)

            Dim body As New XElement(bodyTag)

            ' Holds an image, a stored text and then the column value read with key -421641816.
            ' That column also supplies the first property row and the text of the two dependency
            ' headings.
            Dim titleBar As New XElement(titleBarTag)
            titleBar.Add(New XElement(imageTag,
                                      New XAttribute(srcAttribute, EncodedStrings.Read(-421613231)),
                                      New XAttribute(altAttribute, EncodedStrings.Read(-421615601))))
            titleBar.Add(EncodedStrings.Read(-421613201))
            titleBar.Add(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641816), row, EncodedStrings.Read(-421652494))))
            body.Add(titleBar)

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421640334)))

            ' The class attribute reuses key -421652494, the same key passed as the third
            ' ProcessColumn argument for every read of the main row.
            Dim propertiesTable As New XElement(tableTag, New XAttribute(classAttribute, EncodedStrings.Read(-421652494)))

            ' The header row holds two stored labels. Each row below pairs
            ' ResultSetColumn.GetHeader with ResultSetColumn.GetValue for one column key, so the
            ' left cell shows the column's header and the right cell shows its value.
            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(headerCellTag, EncodedStrings.Read(-421640419)),
                                             New XElement(headerCellTag, EncodedStrings.Read(-421638418))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421641816), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641816), row, EncodedStrings.Read(-421652494))))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421634344), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421634344), row, EncodedStrings.Read(-421652494))))))

            ' The value cell is a link from LinkByOwner built from three columns of the row, one
            ' of which is the column whose header labels this row. The other link helpers in this
            ' table receive the same literal 2 as their last argument.
            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421641867), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag,
                                                          DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641891), row, EncodedStrings.Read(-421652494))),
                                                                                       ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641906), row, EncodedStrings.Read(-421652494))),
                                                                                       ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641867), row, EncodedStrings.Read(-421652494))),
                                                                                       Documenter.QueriesProxy,
                                                                                       2))))

            ' Same pattern as the previous row, but LinkBySchema builds the link from two columns.
            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421630789), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag,
                                                          DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421630837), row, EncodedStrings.Read(-421652494))),
                                                                                        ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421630789), row, EncodedStrings.Read(-421652494))),
                                                                                        Documenter.QueriesProxy,
                                                                                        2))))

            ' IIf always evaluates both branches before it chooses one.
            ' LinkByObjectIdAndTypeWithoutSchema is therefore called for every row, even when
            ' objectKind does not match and its result is thrown away. The chosen value is
            ' returned as Object. The If operator used in a later row evaluates only the branch it
            ' picks.
            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421607065), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag,
                                                          IIf(objectKind.Equals(EncodedStrings.Read(-421658530)),
                                                              DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613284), row, EncodedStrings.Read(-421652494))),
                                                                                                                  EncodedStrings.Read(-421658530),
                                                                                                                  ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421607065), row, EncodedStrings.Read(-421652494))),
                                                                                                                  Documenter.QueriesProxy,
                                                                                                                  DocumenterHtml.HasErrors,
                                                                                                                  EncodedStrings.Read(-421610355),
                                                                                                                  EncodedStrings.Read(-421613272),
                                                                                                                  2),
                                                              ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421607065), row, EncodedStrings.Read(-421652494)))))))

            ' The next four rows read from detailRow rather than row. Their third ProcessColumn
            ' argument is -421614896, the same key used to run the detail query, while every
            ' main-row read uses -421652494.
            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421631294), detailRow, EncodedStrings.Read(-421614896)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421631294), detailRow, EncodedStrings.Read(-421614896))))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421631241), detailRow, EncodedStrings.Read(-421614896)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421631241), detailRow, EncodedStrings.Read(-421614896))))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421613411), detailRow, EncodedStrings.Read(-421614896)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613411), detailRow, EncodedStrings.Read(-421614896))))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421631258), detailRow, EncodedStrings.Read(-421614896)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421631258), detailRow, EncodedStrings.Read(-421614896))))))

            ' ReturnTrueFalseImage renders the column value through the helper instead of writing
            ' it as text. Every such row in this table passes the same literal 3.
            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421632076), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421632076), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421613418), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613418), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421610324), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421610324), row, EncodedStrings.Read(-421652494))))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421613381), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613381), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421613405), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613405), row, EncodedStrings.Read(-421652494))))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421613490), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613490), row, EncodedStrings.Read(-421652494))))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421613457), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613457), row, EncodedStrings.Read(-421652494))), 3))))

            ' If short-circuits, so only one branch runs. When the value differs from the stored
            ' comparison string, it is passed as the single argument to the stored format string.
            ' When it equals that string, a fixed stored text is shown instead.
            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421613559), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag,
                                                          If(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613559), row, EncodedStrings.Read(-421652494))) <> EncodedStrings.Read(-421636114),
                                                             String.Format(EncodedStrings.Read(-421613519),
                                                                           ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421613559), row, EncodedStrings.Read(-421652494)))),
                                                             EncodedStrings.Read(-421613535)))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421612596), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421612596), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421612567), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421612567), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421610415), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421610415), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421632402), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421632402), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421644134), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421644134), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421629410), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421629410), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421612661), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421612661), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421629394), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421629394), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421612626), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421612626), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421633239), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421633239), row, EncodedStrings.Read(-421652494))), 3))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421640407), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421640407), row, EncodedStrings.Read(-421652494))))))

            propertiesTable.Add(New XElement(rowTag,
                                             New XElement(cellTag, ResultSetColumn.GetHeader(ProcessColumn(EncodedStrings.Read(-421641975), row, EncodedStrings.Read(-421652494)))),
                                             New XElement(cellTag, ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641975), row, EncodedStrings.Read(-421652494))))))

            ' The properties table is complete at this point. Everything added after it is a
            ' heading followed by the content for that heading.
            body.Add(propertiesTable)

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421640485)))
            ' Built by ReturnExtendedProperty from two separate columns of the main row.
            body.Add(DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421638739), row, EncodedStrings.Read(-421652494))),
                                                             ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421638832), row, EncodedStrings.Read(-421652494)))))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421653383)))
            ' The columns section receives the full column result and currentRow. Indexes, foreign
            ' keys, referencing keys, default constraints, triggers, unique constraints and
            ' synonyms receive only their rows already filtered to this row.
            body.Add(ReturnColumnsTable(columnResults, rs, currentRow))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421612724)))
            body.Add(ReturnIndexesTable(indexRows, rs))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421612683)))
            body.Add(ReturnForeignKeysTable(foreignKeyRows, rs))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421612773)))
            body.Add(ReturnReferencingKeysTable(referencingKeyRows, rs))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421652725)))
            ' Check constraints receive both the filtered rows and currentRow.
            body.Add(ReturnCheckConstraintsTable(checkRows, rs, currentRow))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421612739)))
            body.Add(ReturnDefaultConstraintsTable(defaultRows, rs))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421612840)))
            body.Add(ReturnTriggersTable(triggerRows, rs))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421610375)))
            body.Add(ReturnUniqueConstraintsTable(uniqueRows, rs))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421653429)))
            ' The argument order differs from the other helpers here: rs comes first, then the
            ' unfiltered partition result, then the row.
            body.Add(ReturnPartitionsTable(rs, partitionResults, currentRow))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421652684)))
            ' Computed columns receive the filtered rows and currentRow.
            body.Add(ReturnComputedColumnsTable(computedRows, rs, currentRow))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421612908)))
            body.Add(ReturnSynonymsTable(synonymRows, rs))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421603571)))
            ' Receives the filtered unique list, the full permission result, the ten permission
            ' types, the shared HasErrors flag, the database name and server version, and key
            ' -421634344, the same column key behind objectName.
            body.Add(DocumenterHelper.ReturnObjectLevelPermissions(uniquePermissions,
                                                                   row,
                                                                   permissionResults,
                                                                   permissionTypes,
                                                                   Documenter.QueriesProxy,
                                                                   DocumenterHtml.HasErrors,
                                                                   EncodedStrings.Read(-421612865),
                                                                   Documenter.DbName,
                                                                   Documenter.ServerVersion,
                                                                   EncodedStrings.Read(-421634344)))

            body.Add(New XElement(headingTag, EncodedStrings.Read(-421603608)))
            ' Receives the sorted column-permission query, which is enumerated inside this helper.
            ' The final argument is the same key -421634344 used for object-level permissions.
            body.Add(DocumenterHelper.ReturnColumnLevelPermissionsForObject(columnPermissions,
                                                                            Documenter.QueriesProxy,
                                                                            DocumenterHtml.HasErrors,
                                                                            EncodedStrings.Read(-421610397),
                                                                            EncodedStrings.Read(-421613025),
                                                                            Documenter.DbName,
                                                                            Documenter.ServerVersion,
                                                                            EncodedStrings.Read(-421634344)))

            ' No heading is added before the statistics section here, unlike the other sections.
            ' statisticsResults may be Nothing when the statistics switch is off.
            body.Add(ReturnStatisticsTable(rs, statisticsResults, currentRow))

            ' The heading text is three pieces in a row: a stored prefix, the column value read
            ' with key -421641816, and a stored suffix. The dependents heading below follows the
            ' same pattern.
            body.Add(New XElement(headingTag,
                                  EncodedStrings.Read(-421640624),
                                  ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641816), row, EncodedStrings.Read(-421652494))),
                                  EncodedStrings.Read(-421640591)))
            ' Renders the dependencies result as a tree rooted at objectName. It receives
            ' Documenter itself as well as rs. When dependencies are switched off, the first
            ' argument is Nothing.
            body.Add(DocumenterHelper.BuildATree(dependenciesResults, objectName, rs, Documenter, EncodedStrings.Read(-421640599)))

            body.Add(New XElement(headingTag,
                                  EncodedStrings.Read(-421640677),
                                  ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421641816), row, EncodedStrings.Read(-421652494))),
                                  EncodedStrings.Read(-421640702)))
            ' Same call for the dependents result, with its own stored final argument.
            body.Add(DocumenterHelper.BuildATree(dependentsResults, objectName, rs, Documenter, EncodedStrings.Read(-421640654)))

            ' The last content section is built by ReturnSql from a single column of the main row.
            body.Add(DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421639716), row, EncodedStrings.Read(-421652494)))))

            ' The footer and the closing anchor are built only from stored strings and do not
            ' depend on the row.
            body.Add(New XElement(footerTag,
                                  New XAttribute(footerAttribute, EncodedStrings.Read(-421639736)),
                                  EncodedStrings.Read(-421639682)))
            body.Add(New XElement(anchorTag,
                                  New XAttribute(hrefAttribute, EncodedStrings.Read(-421639697)),
                                  EncodedStrings.Read(-421613883)))

            ' Added last, so the body follows the head inside the root element.
            page.Add(body)

            ' The file name is a stored prefix, then the column value with key -421634344, then a
            ' stored suffix. For a column value of 42, the name is that prefix, then 42, then the
            ' suffix.
            DocumenterHelper.PathConcat(Documenter.DbName,
                                        page,
                                        Documenter.StoreDirectory.FullName,
                                        EncodedStrings.Read(-421613005) &
                                        ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421634344), row, EncodedStrings.Read(-421652494))).ToString() &
                                        EncodedStrings.Read(-421639756),
                                        False)

            ' Uses a different stored prefix from the file name but the same suffix. For the
            ' column value 42, this gives the second prefix, then 42, then the same suffix. The
            ' Catch builds exactly the same string, so callers get identical link text whether the
            ' real page or the error page was produced.
            result = EncodedStrings.Read(-421639768) &
                     ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421634344), row, EncodedStrings.Read(-421652494))).ToString() &
                     EncodedStrings.Read(-421639756)

        Catch ex As Exception
            ' DocumenterHtml.HasErrors is shared state that the helper calls above also receive.
            ' It is set before logging, so the failure is recorded even if the logging call itself
            ' throws.
            DocumenterHtml.HasErrors = True

            ' Logs two stored strings with the original exception attached as the inner exception.
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(EncodedStrings.Read(-421614006),
                                                                         EncodedStrings.Read(-421612074),
                                                                         ex))

            ' The error-page path can fail too, for example if reading the column for the file
            ' name is what threw in the first place. This nested Try keeps that second failure
            ' from leaving the method.
            Try
                Dim dbName As String = Documenter.DbName
                ' Built from a single stored string. It takes the place of the table page under
                ' the same file name.
                Dim errorPage As XElement = DocumenterHelper.ReturnErrorPage(EncodedStrings.Read(-421612129))

                ' Same directory, same file-name parts and same last argument as the normal path,
                ' so a link to this row's page points at the error page instead.
                DocumenterHelper.PathConcat(dbName,
                                            errorPage,
                                            Documenter.StoreDirectory.FullName,
                                            EncodedStrings.Read(-421613005) &
                                            ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421634344), row, EncodedStrings.Read(-421652494))).ToString() &
                                            EncodedStrings.Read(-421639756),
                                            False)

                ' Identical to the link built on the normal path.
                result = EncodedStrings.Read(-421639768) &
                         ResultSetColumn.GetValue(ProcessColumn(EncodedStrings.Read(-421634344), row, EncodedStrings.Read(-421652494))).ToString() &
                         EncodedStrings.Read(-421639756)
            Catch exInner As Exception
                ' Last fallback. The link text is replaced by whatever ReturnMainErrorPage returns
                ' for the literal 2, and no row data is used.
                result = DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try

        ' Reached on every path that does not end in an exception from the logging step above,
        ' with result always assigned by then.
        Return result
    End Function

#End Region

End Class
