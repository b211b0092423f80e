' Builds one table's documentation page as an XElement tree and saves it as an XML file under the
' schema's folder. WriteTablePage reads the table's properties from the table row and runs the
' table-scoped queries through ProcessQuery. It then fills the Overview, column data and legends
' sections, and appends the permission, statistics, dependency and script sections from the
' DocumenterHelper builders. The only state shared across pages is the DocumenterHtml.HasErrors
' flag and the ViewsDocumenter settings: database name, store directory, server version and query
' proxy. Every relative link and file path is built from DbName plus values read from the row.
Imports ErrorLibrary
Imports SqlDocQueries
Imports DocumenterTypes
Imports TestSwiches
Partial Public Class Views


    ''' <summary>
    ''' Builds the XML page for one table row and writes it under ViewsDocumenter.StoreDirectory. It returns the
    ''' page's path relative to that directory. When building fails, an error page is written to the
    ''' same relative path, and that path is still returned. If writing the error page fails as
    ''' well, the main error page's path is returned instead. This function does not throw.
    ''' </summary>
    Private Function WriteTablePage(ByRef tableRow As KeyValuePair(Of Integer, ResultSet), _
    ByRef queryList As QueryList) As String
        ' Holds the relative path handed back. The success path and the fallback path each set it
        ' just before returning.
        Dim rv As String
        Dim ObjectName, ObjectFullName As String
        Try


            ' Both names are read once, up front. ObjectFullName scopes the table-level queries
            ' and the in-memory permission filter, and ObjectName is the root passed to the
            ' dependency trees. A missing column makes ProcessColumn or GetValue fail here, which
            ' sends control straight to the Catch block.
            ObjectName = ResultSetColumn.GetValue(ProcessColumn("ObjectName", _
             tableRow))
            ObjectFullName = ResultSetColumn.GetValue(ProcessColumn("FullTableName", _
             tableRow))

            ' No object name is passed, so this result set comes back unfiltered here. It is
            ' handed to TableAdditionalInfoElement together with tableRow, which selects what
            ' belongs to this table.
            Dim AdditionalInfo As Dictionary(Of Integer, ResultSet) = ProcessQuery( _
             "TableAdditionalInfo", queryList, 0, ViewsDocumenter.DbName)

            ' These are assigned only when DocumentDependencies is on. Otherwise they stay Nothing
            ' and still reach BuildATree.
            Dim rsDependencyParents, rsDependencyChildren As Dictionary(Of Integer, ResultSet)

            ' The query is scoped by ObjectFullName and its rows are ordered by their "Order"
            ' column. The second entry of each row's Values is kept as a String array. Distinct on
            ' arrays compares references, not contents, so two arrays holding the same grant both
            ' survive it. That is why the loop below removes duplicates by content.
            Dim OrderedColumnPermissions As List(Of String()) = ProcessQuery("TableLevelColumnPermissions", _
                                                       queryList, QueryType.TableQuery_Normal, ViewsDocumenter.DbName, _
                                                       ObjectFullName).OrderBy(Function(mp) mp.Value.ColumnsRow.Item("Order")).Select(Function(k) k.Value.Values.ElementAt(1)).Distinct.ToList


            ' Content-unique permission rows, in the order they were first met. They go to
            ' ReturnObjectLevelPermissions.
            Dim objectpermissions As List(Of List(Of String)) = _
            New List(Of List(Of String))


            ' Removes duplicates by value, in quadratic time. Each array is copied into a List(Of
            ' String) and compared element by element against the rows already kept. For example,
            ' two separate arrays {"SELECT","u1"} and {"SELECT","u1"} both pass Distinct above,
            ' but only the first is added here.
            For Each rrw As String() In OrderedColumnPermissions
                Dim newrow As List(Of String) = New List(Of String)
                For Each v In rrw
                    newrow.Add(CStr(v))
                Next
                ' Set when an identical row is already in objectpermissions. Only unmatched rows
                ' are appended.
                Dim f As Boolean = False
                For Each exrw As List(Of String) In objectpermissions
                    If exrw.SequenceEqual(newrow) Then
                        f = True
                        Exit For
                    End If
                Next
                If f = False Then objectpermissions.Add(newrow)
            Next
            ' These eight names are passed with objectpermissions to ReturnObjectLevelPermissions.
            ' Their order is kept as written.
            Dim objectLevelPermissionTypes As List(Of String) = New List(Of String)
            objectLevelPermissionTypes.Add("Name")
            objectLevelPermissionTypes.Add("Grantee")
            objectLevelPermissionTypes.Add("GrantedBy")
            objectLevelPermissionTypes.Add("Type")
            objectLevelPermissionTypes.Add("UserType")
            objectLevelPermissionTypes.Add("State")

            objectLevelPermissionTypes.Add("GrantedOn")
            objectLevelPermissionTypes.Add("GrantedOn_type")

            ' This runs the same query name as above, but with query type 0 and no object name.
            ' The unfiltered dictionary is later given to TableColumnPermissionsElement, and the
            ' filtered list below is built from it.
            Dim ColumnLevelPermissions As Dictionary(Of Integer, ResultSet) = ProcessQuery("TableLevelColumnPermissions", _
                                                       queryList, 0, ViewsDocumenter.DbName)

            ' Keeps only the grants whose GrantedOn equals this table's full name, sorted by Name,
            ' then ColumnName, then permission_name. Each ColumnsRow is cast to
            ' ObjectColumnPermissionRow. A row of any other type makes CType throw, and control
            ' goes to the Catch block. The list is wrapped with AsQueryable for
            ' ReturnColumnLevelPermissionsForObject.
            Dim ColumnLevelPermissionsAsQueryable = (From colgrantpermission In _
                      ColumnLevelPermissions
                               Where colgrantpermission.Value.ColumnsRow.Item("GrantedOn") = ObjectFullName
                               Order By colgrantpermission.Value.ColumnsRow.Item("Name") _
                               , colgrantpermission.Value.ColumnsRow.Item("ColumnName") _
                               , colgrantpermission.Value.ColumnsRow.Item("permission_name")).Distinct.Select( _
                               Function(K) CType(K.Value.ColumnsRow, _
                                      ObjectColumnPermissionRow)).ToList.AsQueryable
            ' This is scoped by ObjectFullName. It is passed to ReturnObjectLevelPermissions along
            ' with the object-level permission rows.
            Dim ColumnLevelExtendedProperties As Dictionary(Of Integer, ResultSet) = ProcessQuery("ColumnLevelExtendedProperties", _
             queryList, 0, ViewsDocumenter.DbName, ObjectFullName)

            ' Root element of the saved XML file. The Overview, column data and every later
            ' section are appended to it in the order the page shows them.
            Dim tableElement As XElement = New XElement("Table")
            Dim overviewElement As XElement = New XElement("Overview")
            ' Menu links are relative and start with DbName, so they resolve against the database
            ' folder under the store directory.
            overviewElement.Add(New XElement("MenuItem", _
            New XAttribute("Text", "Click to Return to Home Page"), _
            New XAttribute("Link", ViewsDocumenter.DbName & "/home.html")))


            overviewElement.Add(New XElement("MenuItem", _
                       New XAttribute("Text", "Click to Go to Database Level Page"), _
                       New XAttribute("Link", ViewsDocumenter.DbName & "/database.html"), _
                       New XAttribute("View", "Click To View Object List")))

            overviewElement.Add(New XElement("MenuItem", _
                       New XAttribute("Text", "Table Full Name Part Links:")))
            overviewElement.Add(New XElement("MenuItem", _
             New XAttribute("Text", "Database: "), _
             New XAttribute("Link", ViewsDocumenter.DbName & "/database.html"), _
             New XAttribute("View", "Click To Go To Database Level Page")))
            ' The schema link is built from the row's SchemaName. For example, DbName "Sales" and
            ' schema "dbo" give "Sales/Schema(dbo)/Schema.html", which matches the Schema(...)
            ' folder used for the saved file below.
            overviewElement.Add(New XElement("MenuItem", _
             New XAttribute("Text", "Schema: "), _
             New XAttribute("Link", ViewsDocumenter.DbName & "/Schema(" & _
             ResultSetColumn.GetValue(ProcessColumn("SchemaName", tableRow)) _
             & ")/Schema.html"), _
             New XAttribute("View", "Click To Go To Schema View")))

            overviewElement.Add(New XElement("MenuItem", _
             New XAttribute("Text", "Link To Index Page"), _
             New XAttribute("Link", ViewsDocumenter.DbName & "/home.html#_IndexPage")))

            ' Holds a fixed Type=Table detail and one blank detail row. It goes into the Overview
            ' before the Description.
            Dim statisticsElement As XElement = New XElement("Statistics", _
New XElement("Detail", New XAttribute("Text", "Type"), _
New XAttribute("Value", "Table")), _
New XElement("Detail", New XAttribute("Text", ""), _
New XAttribute("Value", "")))


            overviewElement.Add(statisticsElement)
            ' The description text is the table's ExtendedProperty value from the row.
            overviewElement.Add(New XElement("Description", _
             ResultSetColumn.GetValue(ProcessColumn("ExtendedProperty", tableRow))))


            ' This TableColumnData element stays empty inside the Overview. The populated one is
            ' columnDataElement, which is attached to the Table root instead.
            Dim tcd As XElement = New XElement("TableColumnData")
            overviewElement.Add(tcd)
            ' Query type 1 is used for both dependency directions, each scoped by ObjectFullName.
            ' The children set feeds the "From" tree below and the parents set feeds the "To"
            ' tree.
            If ExecutorSwitches.DocumentDependencies = True Then


                rsDependencyParents = ProcessQuery(
                             "TableDependencyParents", queryList, 1, ViewsDocumenter.DbName, _
                                ObjectFullName)
                rsDependencyChildren = ProcessQuery( _
                        "TableDependencyChildren", queryList, 1, ViewsDocumenter.DbName, _
                      ObjectFullName)
            End If

            ' Stays Nothing unless statistics are switched on. TableStatisticsElement receives it either way.
            Dim rsStatistics As Dictionary(Of Integer, ResultSet) = Nothing

            ' No object name is passed here, unlike the dependency queries. The result, or
            ' Nothing, goes to TableStatisticsElement together with tableRow.
            If TestSwiches.ExecutorSwitches.DocumentStatistics = True Then
                rsStatistics = ProcessQuery("TableStatistics", queryList, 0, ViewsDocumenter.DbName)
            End If

            ' Built as a flat run of Table elements in pairs: the column's header text, then its
            ' value or a rendered link or image. The order of the pairs below is the order the
            ' properties appear on the page.
            Dim columnDataElement As XElement = New XElement("TableColumnData")


            ' Text entries that explain each page section. The element is attached to the Overview
            ' only after the column data has been added to the root.
            Dim legendsElement As XElement = New XElement("Legends")


            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "Table Column(s)"), _
            New XAttribute("Value", "The Table Columns that are present in the table.")))




            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "Object Level Permission(s)"), _
            New XAttribute("Value", "The Permissions present for this Table at the object level.")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "Column Level Permission(s)"), _
            New XAttribute("Value", "The Permissions present for this Table's Columns.")))

            legendsElement.Add(New XElement("Detail", _
             New XAttribute("Text", "Table Check Constraint(s)"), _
             New XAttribute("Value", "The Table's Check Constraints.")))


            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "Table Column(s)"), _
            New XAttribute("Value", "The Columns present in this table.")))

            ' The value ends with an empty string, so this entry's text stops after "the
            ' following: ".
            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "Table Column(s) Additional Info"), _
            New XAttribute("Value", "The Additional Information for this Table's Columns, this includes the following: " & _
                                        "")))


            ' Entries whose Text starts with dots are sub-items of the additional-info legend
            ' above them.
            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....ID"), _
            New XAttribute("Value", "The Column Identification Value for this Table's Column. ")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Type"), _
            New XAttribute("Value", "The Data Type Class of this Table's Column, values are: Simple, UserDefined, XmlDocument, XmlSchema.")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Max Length"), _
            New XAttribute("Value", "The Maximum Length of the Table's Column, values are: Value in Bytes, Unlimited, Not Applicable.")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Precision"), _
            New XAttribute("Value", "The Column precision as defined for numeric, decimal and high-precision columns.")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Scale"), _
            New XAttribute("Value", "The Column scale as defined in numeric, decimal and high-precision columns.")))

            legendsElement.Add(New XElement("Detail", _
           New XAttribute("Text", "....Ansi Padded"), _
           New XAttribute("Value", "The Flag to indicate whether the column is padded by ANSI specifications, values are: Yes, No")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Allows Nulls"), _
            New XAttribute("Value", "The Flag to indicate whether the column allows nulls, values are: Yes, No")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Is Input"), _
             New XAttribute("Value", "The Flag to indicate whether this Table Column can be used as a Parameter to a Stored Procedure, values are: Yes, No")))
            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Is Output"), _
             New XAttribute("Value", "The Flag to indicate whether this Table Column is the Return Value of a Stored Procedure, values are: Yes, No")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Is Identity"), _
             New XAttribute("Value", "The Flag to indicate whether the Column is an Identity. values are: Yes, No.")))
            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Is Computed"), _
            New XAttribute("Value", "The Flag to indicate whether this column is a computed column, values are: Yes, No")))
            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Is Persisted"), _
            New XAttribute("Value", "The Flag to indicate whether the computed column is persisted, values are: Yes, No")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Is Rowguid"), _
            New XAttribute("Value", "The Flag to indicate whether this column is eligible for a rowguid default, values are: Yes, No")))




            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Xml Document"), _
            New XAttribute("Value", "Applicable if Type is equal to 'XmlDocument'.")))


            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Xml Schema Namespace"), _
            New XAttribute("Value", "The Schema XML Namespace for the Table Xml Document Column.")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Schema Name"), _
            New XAttribute("Value", "The Schema Name of the Xml Schema collection to which the Xml Document Column is typed.")))
            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Schema Owner"), _
            New XAttribute("Value", "The Schema Owner of the Xml Schema collection to which the Xml Document Column is typed.")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Schema Create Date"), _
            New XAttribute("Value", "The Schema Create Date of the Xml Schema collection to which the Xml Document Column is typed.")))

            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "....Schema Modify Date"), _
            New XAttribute("Value", "The Schema Modify Date of the Xml Schema collection to which the Xml Document Column is typed.")))


            ' Legend for the migration rules that describe how the filter decides whether a target
            ' configuration is modified or dropped.
            legendsElement.Add(New XElement("Detail", _
            New XAttribute("Text", "Object Migration"), _
            New XAttribute("Value", "The Existance Rules that apply to today's configuration. If the declaration doesn't exist in the table below," & _
              " the configuration currently existing in the Target Database will be modified or dropped depending on its absence in the filter. If it is present, the configuration will be dropped or modifed depending on its presence in the filter.")))

            legendsElement.Add(New XElement("Detail", _
           New XAttribute("Text", "Table Column(s) Extended Property/Properties"), _
            New XAttribute("Value", "Custom Table Column Information, that can be loaded into your Target Database, using the Scripting Tool.")))

            legendsElement.Add(New XElement("Detail", _
          New XAttribute("Text", ".."), _
            New XAttribute("Value", "Custom Table's Column Security Information, that can be loaded into your Target Database, using the Scripting Tool.")))


            ' The header comes from GetHeader and the value from GetValue of the same column.
            ' Every property below follows this header-then-value pattern.
            columnDataElement.Add(New XElement("Table", _
                              ResultSetColumn.GetHeader(ProcessColumn( _
                              "ObjectName", tableRow)) _
            ))
            columnDataElement.Add(New XElement("Table", _
                              ResultSetColumn.GetValue(ProcessColumn( _
                              "ObjectName", tableRow)) _
            ))


            columnDataElement.Add(New XElement("Table", _
                              ResultSetColumn.GetHeader(ProcessColumn( _
                              "FullTableName", tableRow)) _
            ))
            columnDataElement.Add(New XElement("Table", _
                              ResultSetColumn.GetValue(ProcessColumn( _
                              "FullTableName", tableRow)) _
            ))

            columnDataElement.Add(New XElement("Table", _
                   ResultSetColumn.GetHeader(ProcessColumn( _
                   "SchemaName", tableRow)) _
          ))

            ' The schema value is rendered as a link by LinkBySchema from the SchemaName and
            ' DbName columns, with the query proxy and 2 as its last arguments.
            columnDataElement.Add(New XElement("Table", _
                             DocumenterHelper.LinkBySchema(ResultSetColumn.GetValue(ProcessColumn( _
                             "SchemaName", tableRow)), _
                             ResultSetColumn.GetValue(ProcessColumn( _
                             "DbName", tableRow)), _
                             ViewsDocumenter.QueriesProxy, 2)))






            columnDataElement.Add(New XElement("Table", _
               ResultSetColumn.GetHeader(ProcessColumn( _
               "DbName", tableRow)) _
            ))
            ' The owner value is rendered as a link by LinkByOwner from the Owner, DbName and
            ' ServerName columns, with the same proxy and 2 as the schema link.
            columnDataElement.Add(New XElement("Table", _
                             DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn( _
                             "Owner", tableRow)), _
                             ResultSetColumn.GetValue(ProcessColumn( _
                             "DbName", tableRow)), _
                             ResultSetColumn.GetValue(ProcessColumn( _
                             "ServerName", tableRow)), ViewsDocumenter.QueriesProxy, 2)))

            columnDataElement.Add(New XElement("Table", _
               ResultSetColumn.GetHeader(ProcessColumn( _
               "TableIsSystemVersioned", tableRow)) _
            ))
            ' Each flag value is turned into a true/false image by ReturnTrueFalseImage in YesNo
            ' mode. The flags from here to IsSchemaPublished all use this same form.
            columnDataElement.Add(New XElement("Table", _
              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
              "TableIsSystemVersioned", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "TableIsTracked", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
              "TableIsTracked", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "IsInSnapshot", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
              "IsInSnapshot", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "ObjectIsPublished", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
              "ObjectIsPublished", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "IsMergePublished", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
              "IsMergePublished", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "IsReplicated", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
              "IsReplicated", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "IsShipped", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
              "IsShipped", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "IsMSShipped", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
              "IsMSShipped", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
             ResultSetColumn.GetHeader(ProcessColumn( _
             "IsSchemaPublished", tableRow)) _
                        ))
            columnDataElement.Add(New XElement("Table", _
             DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn( _
             "IsSchemaPublished", tableRow)), ResultSet.TrueFalseEnum.YesNo)))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "DateCreated", tableRow)) _
                         ))
            ' The dates are written as GetValue returns them, with no formatting applied.
            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetValue(ProcessColumn( _
              "DateCreated", tableRow)) _
            ))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "DateModified", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetValue(ProcessColumn( _
              "DateModified", tableRow)) _
            ))

            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetHeader(ProcessColumn( _
              "TypeDesc", tableRow)) _
                         ))
            columnDataElement.Add(New XElement("Table", _
              ResultSetColumn.GetValue(ProcessColumn( _
              "TypeDesc", tableRow)) _
            ))


            ' The column data is attached to the root before the Overview, so it comes first in
            ' the saved XML. The legends are added to the Overview only now, after its statistics
            ' and description.
            tableElement.Add(columnDataElement)
            overviewElement.Add(legendsElement)
            tableElement.Add(overviewElement)


            ' This section follows the Overview. It is built from the unfiltered AdditionalInfo,
            ' which is narrowed to this table through tableRow.
            tableElement.Add(TableAdditionalInfoElement(AdditionalInfo, queryList, tableRow))


            tableElement.Add("<Legend Text=' ColumnLevelPermission(s) ' />")
            ' Gets the unfiltered ColumnLevelPermissions dictionary together with tableRow.
            tableElement.Add(TableColumnPermissionsElement(queryList, ColumnLevelPermissions, tableRow))


            tableElement.Add("<Legend Text=' TableCheckConstraint(s) ' />")
            ' Receives the de-duplicated object permissions, the column extended properties and
            ' the eight names list. HasErrors, the container CSS id, DbName, ServerVersion and the
            ' table name are passed along as well.
            tableElement.Add(DocumenterHelper.ReturnObjectLevelPermissions(objectpermissions, _
                                                                 tableRow, ColumnLevelExtendedProperties, objectLevelPermissionTypes, _
                                                                 ViewsDocumenter.QueriesProxy, DocumenterHtml.HasErrors, _
                "ContainerDetailMainContentInside", ViewsDocumenter.DbName, ViewsDocumenter.ServerVersion, _
                ResultSetColumn.GetValue(ProcessColumn("ObjectName", tableRow))))


            tableElement.Add("<Legend Text=' TableLevelExtendedProperty(ies) ' />")
            ' Receives the filtered, sorted column grants, with "ColumnLevelPermissions" and
            ' "Column" as its two labels.
            tableElement.Add(DocumenterHelper.ReturnColumnLevelPermissionsForObject(ColumnLevelPermissionsAsQueryable, _
                                                                          ViewsDocumenter.QueriesProxy, _
                                                                          DocumenterHtml.HasErrors, "ColumnLevelPermissions", "Column", _
                                                                          ViewsDocumenter.DbName, ViewsDocumenter.ServerVersion, ResultSetColumn.GetValue(ProcessColumn("ObjectName", tableRow))))


            ' rsStatistics may be Nothing when the statistics switch is off.
            tableElement.Add(TableStatisticsElement(queryList, _
            rsStatistics, tableRow))
            tableElement.Add("<Legend Text=' TableCharacteristic(s) ' />")
            ' The children set is rendered as a tree under this marker, rooted at ObjectName.
            tableElement.Add("<TableDependencyFromColumns Table='" & _
              ResultSetColumn.GetValue(ProcessColumn("ObjectName", tableRow)).ToString & "'" & " />")
            tableElement.Add(DocumenterHelper.BuildATree(rsDependencyChildren, _
                        ObjectName, _
                        queryList, ViewsDocumenter, "ContainerDetailLeftContent"))


            ' The parents set is rendered as a tree under this marker. Both trees stay Nothing-fed
            ' when DocumentDependencies is off.
            tableElement.Add("<TableDependencyToColumns Table='" & _
            ResultSetColumn.GetValue(ProcessColumn("ObjectName", tableRow)).ToString & "'" & " />")
            tableElement.Add(DocumenterHelper.BuildATree(rsDependencyParents, _
             ObjectName, _
             queryList, ViewsDocumenter, "ContainerDetailLeftContent"))

            ' Renders the table's CreateTSql text through ReturnSql.
            tableElement.Add(DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("CreateTSql", tableRow))))

            tableElement.Add(New XElement("SourcePointer", _
            New XAttribute("Text", "View Creation Script"), _
            New XAttribute("URI", "file:///" & ViewsDocumenter.DbName & ResultSetColumn.GetValue(ProcessColumn( _
            "CreateTSqlSourcePointer", tableRow)))))
            ' The summary page URI is built the same way from the FullName column, with ".html"
            ' appended.
            tableElement.Add(New XElement("SourcePointer", _
          New XAttribute("Text", "Item Summary Page"), _
          New XAttribute("URI", "file:///" & ViewsDocumenter.DbName & ResultSetColumn.GetValue(ProcessColumn( _
          "FullName", tableRow)) & ".html")))


            ' Writes the root under StoreDirectory at "\Schema(<SchemaName>)\<ObjectName>.xml",
            ' passing False as the last argument. For example, schema "dbo" and table "Orders"
            ' give "\Schema(dbo)\Orders.xml". The schema here is read with GetColumnByName rather
            ' than ProcessColumn.
            DocumenterHelper.PathConcat(ViewsDocumenter.DbName, tableElement, ViewsDocumenter.StoreDirectory.FullName, _
                "\Schema(" & tableRow.Value.GetColumnByName("SchemaName").Value.ToString & ")\" & "" & ResultSetColumn.GetValue(ProcessColumn("ObjectName", tableRow)).ToString & ".xml", False)
            ' Recomputes the same relative path that was just written, so the value returned names
            ' the file actually produced.
            rv = "\Schema(" & tableRow.Value.GetColumnByName("SchemaName").Value.ToString & ")\" & "" & ResultSetColumn.GetValue(ProcessColumn("ObjectName", _
               tableRow)).ToString & ".xml"


            Return rv
        Catch ex As Exception
            ' Sets the shared failure flag, which is also what the helper calls above receive as
            ' HasErrors, and then logs the exception.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException("DocumenterHtml.Views", _
             "CreateTables", ex))
            ' A nested Try so that a failure while writing the error page cannot escape. If the
            ' original exception came from reading SchemaName or ObjectName, the same reads fail
            ' again here and the main error page is used.
            Try
                ' The error page is written to the same "\Schema(...)\<name>.xml" path the real
                ' page would have used, so links to this table still resolve.
                DocumenterHelper.PathConcat(ViewsDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Table View"), ViewsDocumenter.StoreDirectory.FullName, "\Schema(" & ResultSetColumn.GetValue(ProcessColumn("SchemaName", _
                   tableRow)).ToString & ")\" & _
                    ResultSetColumn.GetValue(ProcessColumn("ObjectName", tableRow)).ToString & ".xml", False)
                rv = "\Schema(" & ResultSetColumn.GetValue(ProcessColumn( _
                    "SchemaName", tableRow)).ToString & ")\" & _
                   ResultSetColumn.GetValue(ProcessColumn("ObjectName", tableRow)).ToString & ".xml"
                Return rv
            Catch ex2 As Exception
                ' This is the last fallback. It returns the path of the database-level main error
                ' page, and nothing is written for this table.
                rv = DocumenterHelper.ReturnMainErrorPage(Views.HtmlType.Database)
                Return rv
            End Try
        End Try
    End Function
End Class
