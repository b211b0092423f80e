' Builds the HTML documentation page for one table, writes it to the store directory and returns
' the page's file name. Named queries are run through ProcessQuery against Documenter.DbName. Most
' of them come back for the whole database and are narrowed here in memory to rows that match the
' table row. The filtered sequences then go to the Return* section builders while one nested
' XElement tree is assembled. Any exception sets DocumenterHtml.HasErrors, is logged, and leads to
' an error page written under the same file name, with ReturnMainErrorPage as the last resort.
Imports ErrorLibrary
Imports SqlDocQueries
Imports TestSwiches

Partial Public Class TableQueries

    ''' <summary>
    ''' a is the table's row from the table list, and r is the query list handed to every
    ''' ProcessQuery call and section builder. Neither parameter is reassigned, so the ByRef passing
    ''' leaves the caller's variables unchanged. The result is the relative file name of the written
    ''' page, or, if even the error page cannot be written, whatever ReturnMainErrorPage(2) returns.
    ''' </summary>
    Private Function ProcessTableByColumn(ByRef a As KeyValuePair(Of Integer, ResultSet), ByRef r As QueryList) As String

        ' One Try wraps the whole body, so a failing query, filter or section builder ends in an
        ' error page instead of an exception reaching the caller.
        Try
            ' VB does not allow a ByRef parameter inside a lambda, and every query expression
            ' below compiles to lambdas, so the filters read this local copy of a instead.
            Dim TableRow As KeyValuePair(Of Integer, ResultSet) = a
            ' The schema name is passed to BuildATree for both dependency trees near the end of
            ' the page.
            Dim strSchemaName As String = ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", a, ""))
            ' Two values from the table row are joined with a dot into a two-part name. It is the
            ' parameter value for both parameterized dependency queries.
            Dim strFullTableName As String = ResultSetColumn.GetValue(ProcessColumn("Object_Name", a, "")) & "." & ResultSetColumn.GetValue(ProcessColumn("", a, ""))

            ' This stays Nothing when dependency documentation is switched off, and Nothing is
            ' still handed to BuildATree below.
            Dim dctDependencies As Dictionary(Of Integer, ResultSet) = Nothing
            ' Like the dependencies result, this remains Nothing unless the switch below is on.
            Dim dctDependents As Dictionary(Of Integer, ResultSet) = Nothing
            ' The dependency and dependent lookups only run when
            ' ExecutorSwitches.DocumentDependencies is set.
            If ExecutorSwitches.DocumentDependencies = True Then
                ' A parameterized query gets the full table name and returns rows for this table
                ' only. The Standard queries below get Nothing and are filtered afterwards.
                dctDependencies = ProcessQuery("TableSelect", r, QueryType.Parameterized, Documenter.DbName, strFullTableName)
                ' The dependents result is the second input for BuildATree, placed before the
                ' dependencies tree in the page.
                dctDependents = ProcessQuery("", r, QueryType.Parameterized, Documenter.DbName, strFullTableName)
            End If

            ' This Standard query returns rows for the whole database, and the query expression
            ' below narrows them to this table.
            Dim dctSysColumnsSystemTypes As Dictionary(Of Integer, ResultSet) = ProcessQuery("SysColumnsSystemTypes", r, QueryType.Standard, Documenter.DbName, Nothing)
            ' Matching rows are ordered by column id and projected to two-element string arrays of
            ' name and column id. Distinct on String() compares array references, not contents, so
            ' repeated pairs survive it and the loop below removes them.
            Dim Rows As IEnumerable(Of String()) = (From Item In dctSysColumnsSystemTypes
                                                    Where ResultSetColumn.GetValue(ProcessColumn("SysColumns_Name", Item, "SysColumnsSystemTypes")).Equals(ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", TableRow, "")))
                                                    Order By ResultSetColumn.GetValue(ProcessColumn("SysColumns_Column_Id", Item, "SysColumnsSystemTypes"))
                                                    Select New String() {ResultSetColumn.GetValue(ProcessColumn("SysColumns_Name", Item, "SysColumnsSystemTypes")), ResultSetColumn.GetValue(ProcessColumn("SysColumns_Column_Id", Item, "SysColumnsSystemTypes"))}).Distinct()
            ' This holds unique [name, column id] pairs in column-id order and is passed to
            ' ReturnObjectLevelPermissions.
            Dim TypesTables As New List(Of List(Of String))

            'build the types table
            For Each Row In Rows
                ' The array is copied into a List(Of String) so it can be compared with, and
                ' stored among, the existing entries.
                Dim ListOfString As New List(Of String)

                ' Each array has two elements here, so the list ends up as name followed by column
                ' id.
                For Each Col In Row
                    ListOfString.Add(Col)
                Next

                ' This flag records whether an entry with the same contents is already stored.
                Dim Bool As Boolean = False
                ' The scan is linear over the stored entries, so the whole dedup is quadratic in
                ' the number of rows. That only matters for very wide tables.
                For Each e As List(Of String) In TypesTables
                    ' SequenceEqual compares element by element in order, so {"A","1"} equals
                    ' {"A","1"} but not {"1","A"}.
                    If e.SequenceEqual(ListOfString) Then
                        Bool = True
                        Exit For
                    End If
                Next

                ' Only the first occurrence is kept, which preserves the column-id ordering. For
                ' example, {"A","1"},{"A","1"},{"B","2"} yields two entries: A/1 then B/2.
                If Bool = False Then TypesTables.Add(ListOfString)

            Next

            ' There are ten permission column keys, in the same order as the permission fields
            ' given to ObjectColumnPermissionRow below, leaving out Object_Name.
            ' ReturnObjectLevelPermissions receives this list together with dctColumnPermissions.
            Dim ColumnPermissionsHeaders As New List(Of String)
            ' Keep this order matched with the constructor arguments further down when adding or
            ' removing a permission column.
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_GrantorUser_name")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_PermissionType")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_Not_For_Replication")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_Grant_With_Grant_Option")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_GrantType")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_Deny")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_GrantorUser_principal_type_desc")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_Database_userOrRole_name")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_Database_userOrRole_principal_type_desc")
            ColumnPermissionsHeaders.Add("CategorySection_Object_Permission_Database_userOrRole_authentication_type_desc")

            ' Column permissions are fetched for the whole database. The full dictionary goes to
            ' the object-level builder, and a filtered copy goes to the column-level builder.
            Dim dctColumnPermissions As Dictionary(Of Integer, ResultSet) = ProcessQuery("ColumnPermissions", r, QueryType.Standard, Documenter.DbName, Nothing)
            ' Rows must match the table's schema and object name and have Type_Desc "USER_TABLE".
            ' They are sorted by grantor, then grantee, then extended property value. Distinct
            ' relies on ObjectColumnPermissionRow's own equality. AsQueryable wraps the in-memory
            ' result to fit the IQueryable type that ReturnColumnLevelPermissionsForObject is
            ' given.
            Dim rowColumnPermissions As IQueryable(Of ObjectColumnPermissionRow) = (From Item In dctColumnPermissions
                                                                                     Where ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", Item, "ColumnPermissions")).Equals(ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", TableRow, ""))) AndAlso ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "ColumnPermissions")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) AndAlso ResultSetColumn.GetValue(ProcessColumn("Type_Desc", Item, "ColumnPermissions")).Equals("USER_TABLE")
                                                                                     Order By ResultSetColumn.GetValue(ProcessColumn("CategorySection_Object_Permission_GrantorUser_name", Item, "ColumnPermissions")), ResultSetColumn.GetValue(ProcessColumn("CategorySection_Object_Permission_Database_userOrRole_name", Item, "ColumnPermissions")), ResultSetColumn.GetValue(ProcessColumn("ObjectExtendedProperty_Value", Item, "ColumnPermissions"))
                                                                                     Select New ObjectColumnPermissionRow(ProcessColumn("CategorySection_Object_Permission_GrantorUser_name", Item, "ColumnPermissions"), ProcessColumn("Object_Name", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_PermissionType", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_Not_For_Replication", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_Grant_With_Grant_Option", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_GrantType", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_Deny", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_GrantorUser_principal_type_desc", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_Database_userOrRole_name", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_Database_userOrRole_principal_type_desc", Item, "ColumnPermissions"), ProcessColumn("CategorySection_Object_Permission_Database_userOrRole_authentication_type_desc", Item, "ColumnPermissions"))).Distinct.AsQueryable
            ' Column statistics are fetched unfiltered, and ReturnColumnStatistics receives
            ' TableRow to pick this table's rows.
            Dim dctColumnStatistics As Dictionary(Of Integer, ResultSet) = ProcessQuery("StatisticsOnColumns", r, QueryType.Standard, Documenter.DbName, Nothing)
            ' This stays Nothing unless statistics documentation is on, and ReturnIndexStatistics
            ' is still called with it.
            Dim dctIndexStatistics As Dictionary(Of Integer, ResultSet) = Nothing
            ' This is gated by DocumenterSwitches, a different switch holder from the
            ' ExecutorSwitches used for dependencies.
            If DocumenterSwitches.DocumentStatistics = True Then dctIndexStatistics = ProcessQuery("StatisticsOnIndexes", r, QueryType.Standard, Documenter.DbName, Nothing)

            ' The result is passed whole, with TableRow, to ReturnColumns, which does its own
            ' narrowing.
            Dim dctInformationSchema As Dictionary(Of Integer, ResultSet) = ProcessQuery("InformationSchema", r, QueryType.Standard, Documenter.DbName, Nothing)

            ' Like the other filters from here on, this query is deferred. It runs against
            ' TableRow only when the section builder enumerates it during page construction.
            Dim dctindexes As Dictionary(Of Integer, ResultSet) = ProcessQuery("Indexes", r, QueryType.Standard, Documenter.DbName, Nothing)
            ' Indexes are matched on Object_Name alone, without comparing schema.
            Dim QueryIndexes As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctindexes Where ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "Indexes")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item
            ' The key statistics result serves only the foreign key filter on the next line.
            Dim dctKeyStatistics As Dictionary(Of Integer, ResultSet) = ProcessQuery("ExecKeyStatistics", r, QueryType.Standard, Documenter.DbName, Nothing)
            ' Only FOREIGN KEY CONSTRAINTS rows with a non-empty column list for this table are
            ' kept, so constraint rows without columns do not produce empty entries.
            Dim dctKeyStatisticsWhereNotNull As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctKeyStatistics Where ResultSetColumn.GetValue(ProcessColumn("Index_ConstraintType", Item, "ExecKeyStatistics")).Equals("FOREIGN KEY CONSTRAINTS") AndAlso ResultSetColumn.GetValue(ProcessColumn("Index_Columns_In_Index", Item, "ExecKeyStatistics")) <> "" AndAlso ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "ExecKeyStatistics")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item
            ' This is a separate result set from dctKeyStatistics, whose rows come back in
            ' primary-key order for the sorted foreign key section.
            Dim dctKeyStatisticsWherePrimaryKey As Dictionary(Of Integer, ResultSet) = ProcessQuery("ExecKeyStatisticsSortedByPrimaryKeys", r, QueryType.Standard, Documenter.DbName, Nothing)
            ' Unlike the filter above, this one does not require a non-empty column list.
            Dim QuerySortedBy As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctKeyStatisticsWherePrimaryKey Where ResultSetColumn.GetValue(ProcessColumn("Index_ConstraintType", Item, "ExecKeyStatisticsSortedByPrimaryKeys")).Equals("FOREIGN KEY CONSTRAINTS") AndAlso ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "ExecKeyStatisticsSortedByPrimaryKeys")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item
            ' Key references for the whole database, narrowed next to the tables that reference
            ' this one.
            Dim dctKeyReferences As Dictionary(Of Integer, ResultSet) = ProcessQuery("", r, QueryType.Standard, Documenter.DbName, Nothing)
            ' The same shape as the foreign key filter, but keyed on the REFERENCING TABLES
            ' constraint type, again skipping rows whose column list is empty.
            Dim dctReferencingTables As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctKeyReferences Where ResultSetColumn.GetValue(ProcessColumn("Index_ConstraintType", Item, "")).Equals("REFERENCING TABLES") AndAlso ResultSetColumn.GetValue(ProcessColumn("Index_Columns_In_Index", Item, "")) <> "" AndAlso ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item
            ' Referencing views are matched by object name and handed with TableRow to
            ' ReturnReferencingViews.
            Dim dctReferencingViews As Dictionary(Of Integer, ResultSet) = ProcessQuery("", r, QueryType.Standard, Documenter.DbName, Nothing)
            Dim ReferencingViews As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctReferencingViews Where ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item
            ' Triggers for the whole database are filtered to this table by object name.
            Dim dctTriggers As Dictionary(Of Integer, ResultSet) = ProcessQuery("", r, QueryType.Standard, Documenter.DbName, Nothing)
            Dim Triggers As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctTriggers Where ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item
            ' Constraints follow the same fetch-then-filter-by-object-name pattern.
            Dim dctConstraints As Dictionary(Of Integer, ResultSet) = ProcessQuery("", r, QueryType.Standard, Documenter.DbName, Nothing)
            Dim Constraints As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctConstraints Where ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item
            ' Defaults are filtered by object name, and ReturnDefaults also receives TableRow.
            Dim dctDefaults As Dictionary(Of Integer, ResultSet) = ProcessQuery("", r, QueryType.Standard, Documenter.DbName, Nothing)
            Dim Defaults As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctDefaults Where ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item
            ' The extended property value decides, in the property table, whether a link is built
            ' or the raw value is shown.
            Dim ExtendedProperty As String = ResultSetColumn.GetValue(ProcessColumn("ObjectExtendedProperty_Value", a, ""))
            ' The trim is skipped for Nothing and for empty values; the page header treats a
            ' Nothing value the same as an empty one.
            If Not String.IsNullOrEmpty(ExtendedProperty) Then
                ' Trimming here means a value made only of whitespace becomes empty and is treated
                ' like a missing one by the IsNullOrEmpty check in the page tree.
                ExtendedProperty = ExtendedProperty.Trim
            End If
            ' The table info query supplies the four header/value rows read from QueryInfo instead
            ' of from a.
            Dim dctTableInfo As Dictionary(Of Integer, ResultSet) = ProcessQuery("", r, QueryType.Standard, Documenter.DbName, Nothing)
            ' First throws InvalidOperationException when no info row matches the table. The Catch
            ' then turns that into an error page instead of a partial page.
            Dim QueryInfo As KeyValuePair(Of Integer, ResultSet) = (From Item In dctTableInfo Where ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item).First
            ' Dependent objects for the whole database, narrowed to this table for
            ' ReturnDependentObjects.
            Dim dctDependentObjects As Dictionary(Of Integer, ResultSet) = ProcessQuery("", r, QueryType.Standard, Documenter.DbName, Nothing)
            Dim DependentObjects As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From Item In dctDependentObjects Where ResultSetColumn.GetValue(ProcessColumn("Object_Name", Item, "")).Equals(ResultSetColumn.GetValue(ProcessColumn("Object_Name", TableRow, ""))) Select Item

            ' The tree is a head element followed by a body. The body holds a title ("Table " plus
            ' the object name), a property table of header/value rows built through GetHeader and
            ' GetValue, and then each section builder's output in a fixed order. Deferred filters
            ' are enumerated here. A builder that returns Nothing adds no content, because
            ' XContainer ignores null content. IIf evaluates both its branches, so the link
            ' builder runs even when the raw value is shown.
            Dim PageHtml As XElement = New XElement("",
                New XElement("",
                    New XElement("", New XAttribute("", ""), New XAttribute("", "")),
                    New XElement("", New XAttribute("", ""), New XAttribute("", ""), New XAttribute("", "")),
                    New XElement("", New XAttribute("", ""), New XAttribute("", "")),
                    New XElement("", New XAttribute("", ""), New XAttribute("", ""), String.Empty),
                    New XElement("", New XAttribute("", ""), New XAttribute("", ""), String.Empty),
                    New XElement("", New XAttribute("", ""), New XAttribute("", ""), String.Empty),
                    New XElement("", New XAttribute("", ""), ""),
                    New XElement("", "")),
                New XElement("",
                    New XElement("",
                        New XElement("", New XAttribute("", ""), New XAttribute("", "")),
                        "Table ",
                        ResultSetColumn.GetValue(ProcessColumn("Object_Name", a, ""))),
                    New XElement("", ""),
                    New XElement("", New XAttribute("", ""),
                        New XElement("",
                            New XElement("", ""),
                            New XElement("", "")),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("Object_Name", a, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("Object_Name", a, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("Database_Schema_Name", a, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", a, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("", a, "")), ResultSetColumn.GetValue(ProcessColumn("", a, "")), ResultSetColumn.GetValue(ProcessColumn("", a, "")), Documenter.QueriesProxy, 2))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn("", a, "")), ResultSetColumn.GetValue(ProcessColumn("", a, "")), Documenter.QueriesProxy, 2))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", IIf(String.IsNullOrEmpty(ExtendedProperty), DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ResultSetColumn.GetValue(ProcessColumn("", a, "")), "", ResultSetColumn.GetValue(ProcessColumn("", a, "")), Documenter.QueriesProxy, DocumenterHtml.HasErrors, "", "", 2), ResultSetColumn.GetValue(ProcessColumn("", a, ""))))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", QueryInfo, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("", QueryInfo, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", QueryInfo, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("", QueryInfo, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", QueryInfo, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("", QueryInfo, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", QueryInfo, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("", QueryInfo, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("", a, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("", a, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", If(ResultSetColumn.GetValue(ProcessColumn("", a, "")) <> "", String.Format("", ResultSetColumn.GetValue(ProcessColumn("", a, ""))), ""))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("", a, "")), 3))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("", a, "")))),
                        New XElement("",
                            New XElement("", ResultSetColumn.GetHeader(ProcessColumn("", a, ""))),
                            New XElement("", ResultSetColumn.GetValue(ProcessColumn("", a, ""))))),
                    New XElement("", "Extended Properties"),
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("", a, "")), ResultSetColumn.GetValue(ProcessColumn("", a, ""))),
                    New XElement("", ""),
                    ReturnColumns(dctInformationSchema, r, TableRow),
                    New XElement("", ""),
                    ReturnIndexes(QueryIndexes, r),
                    New XElement("", ""),
                    ReturnTriggers(Triggers, r),
                    New XElement("", ""),
                    ReturnConstraints(Constraints, r),
                    New XElement("", ""),
                    ReturnReferencingViews(ReferencingViews, r, TableRow),
                    New XElement("", ""),
                    ReturnForeignKeys(dctKeyStatisticsWhereNotNull, r),
                    New XElement("", ""),
                    ReturnSortedForeignKeys(QuerySortedBy, r),
                    New XElement("", ""),
                    ReturnReferencingTables(dctReferencingTables, r),
                    New XElement("", ""),
                    ReturnColumnStatistics(r, dctColumnStatistics, TableRow),
                    New XElement("", ""),
                    ReturnDefaults(Defaults, r, TableRow),
                    New XElement("", ""),
                    ReturnDependentObjects(DependentObjects, r),
                    New XElement("", ""),
                    DocumenterHelper.ReturnObjectLevelPermissions(TypesTables, a, dctColumnPermissions, ColumnPermissionsHeaders, Documenter.QueriesProxy, DocumenterHtml.HasErrors, "", Documenter.DbName, Documenter.ServerVersion, "Database_Schema_Name"),
                    New XElement("", ""),
                    DocumenterHelper.ReturnColumnLevelPermissionsForObject(rowColumnPermissions, Documenter.QueriesProxy, DocumenterHtml.HasErrors, "", "", Documenter.DbName, Documenter.ServerVersion, "Database_Schema_Name"),
                    ReturnIndexStatistics(r, dctIndexStatistics, TableRow),
                    New XElement("", "", ResultSetColumn.GetValue(ProcessColumn("Object_Name", a, "")), ""),
                    DocumenterHelper.BuildATree(dctDependents, strSchemaName, r, Documenter, ""),
                    New XElement("", "", ResultSetColumn.GetValue(ProcessColumn("Object_Name", a, "")), ""),
                    DocumenterHelper.BuildATree(dctDependencies, strSchemaName, r, Documenter, ""),
                    DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("Definition", a, ""))),
                    New XElement("", New XAttribute("", ""), ""),
                    New XElement("", New XAttribute("", ""), "")))

            ' The page is written under the store directory. Its file name is built from a fixed
            ' prefix, the row's Database_Schema_Name value and ".html".
            DocumenterHelper.PathConcat(Documenter.DbName, PageHtml, Documenter.StoreDirectory.FullName, "" & ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", a, "")).ToString & ".html", False)
            ' The returned name is computed exactly as the written one, so a change to one
            ' expression has to be repeated in the other and in the Catch branch.
            Return "" & ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", a, "")).ToString & ".html"
        Catch ex As Exception
            ' The error flag is set before anything else, so it stays set even if logging or the
            ' error page fails.
            DocumenterHtml.HasErrors = True
            ' The original exception is kept as the inner exception of the logged SqlDocException.
            ErrorLogger.Log(New SqlDocException("Could not create the Table page for the table", "", ex))
            ' A nested Try is needed because building the error page's name reads from a again and
            ' writes a file, and either step can fail a second time.
            Try
                ' The error page is written under the same file name as the table page, so the
                ' name returned below refers to a file that exists.
                DocumenterHelper.PathConcat(Documenter.DbName, DocumenterHelper.ReturnErrorPage("Caught an exception while trying to create the Table page"), Documenter.StoreDirectory.FullName, "" & ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", a, "")).ToString & ".html", False)
                ' The error path returns the same name as a successful run, so callers cannot tell
                ' the two apart from the return value alone.
                Return "" & ResultSetColumn.GetValue(ProcessColumn("Database_Schema_Name", a, "")).ToString & ".html"
            Catch ex2 As Exception
                ' This is reached only when the error page could not be written either, and the
                ' main error page's result is returned instead.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

End Class
