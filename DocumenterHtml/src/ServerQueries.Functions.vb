' Builds the XML documents behind the function pages of the HTML documentation: an overview page
' that lists the selected functions, and a detail page for one function. The overview path fetches
' the function queries and runs the "sp_fncns" query. It keeps only rows whose ObjectId is
' selected, turns them into a table of name, schema, description and return type, and writes the
' page under the "Programmability" folder of the store directory. The detail page reads the
' columns of one result through ProcessColumn and is written under
' "Programmability\<ObjectId>_fn". Both page builders catch their own exceptions, set the shared
' DocumenterHtml.HasErrors flag, log the error and write an error page in place of the failed one.
Imports SqlDocQueries
Imports DocumenterTypes
Imports SqlDocQueries.ResultSetColumn
Imports ObjectSelectorComponent
Imports ErrorLibrary

Partial Public Class ServerQueries

    ''' <summary>
    ''' Builds the detail page for one function from a single result entry and returns its relative
    ''' link. Each field is looked up by column name through ProcessColumn, so GetHeader supplies
    ''' the property label and GetValue supplies the value shown beside it.
    ''' </summary>
    Private Function ServerFunctionPage(ByVal queryout As KeyValuePair(Of Integer, ResultSet)) As String
        Dim ret As String
        Dim root As XElement
        ' An empty namespace keeps every element and attribute name unqualified, so the literal
        ' below emits plain names such as FunctionsList and ret.
        Dim ns As XNamespace = XNamespace.Get(String.Empty) 'No namespace
        Dim elist As XName = ns.GetName("FunctionsList")
        Dim edatatable As XName = ns.GetName("FunctionsDataTable")
        Dim etablename As XName = ns.GetName("TableName")
        Dim ecolumns As XName = ns.GetName("Columns")
        Dim ecolumn As XName = ns.GetName("Column")
        Dim edatatype As XName = ns.GetName("DataType")
        Dim erow As XName = ns.GetName("Row")
        Dim evalue As XName = ns.GetName("val")
        Dim eschema As XName = ns.GetName("schema")
        Dim eoutput As XName = ns.GetName("output")
        Dim ereturn As XName = ns.GetName("return")
        Dim eret As XName = ns.GetName("ret")
        Dim eheader As XName = ns.GetName("Header")
        Dim enulls As XName = ns.GetName("nulls")
        Dim ecol As XName = ns.GetName("col")
        Dim edocumentation As XName = ns.GetName("Documentation")
        Dim ename As XName = ns.GetName("name")
        Dim erows As XName = ns.GetName("rows")
        Dim ecolumnname As XName = ns.GetName("ColumnName")
        Dim edatatypename As XName = ns.GetName("DataTypeName")
        Dim eelement As XName = ns.GetName("Element")
        Dim esqlblock As XName = ns.GetName("SqlBlock")
        Dim etype As XName = ns.GetName("type")

        Try
            ' The Details table opens with a Property/Value header pair, then has one row per
            ' column from Name to ModifyDate. Parameters and Returns go through HeaderValueRow
            ' instead, and the Sql value is handed to DocumenterHelper.ReturnSql ahead of the
            ' Definition element.
            root = <<%= elist %>>
                       <<%= edatatable %>>
                           <<%= etablename %> <%= ecolumns %>="System.String" <%= ecolumn %>="Function"/>
                           <<%= edatatype %> <%= erow %>="FunctionsTable" <%= evalue %>="FunctionDetails" <%= eschema %>="FunctionsStyle"/>
                           <<%= eoutput %>>Function documentation</>
                       </>
                       <<%= ereturn %>>
                           <<%= eret %>><<%= eheader %> <%= enulls %>="FunctionIcon" <%= ecol %>="Function icon"/>Function: <%= ResultSetColumn.GetValue(ProcessColumn("Name", queryout)) %></>
                           <<%= edocumentation %>>Details</>
                           <<%= ename %>>
                               <<%= erows %>>
                                   <<%= ecolumnname %>>Property</>
                                   <<%= ecolumnname %>>Value</>
                               </>
                               <<%= erows %>>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetHeader(ProcessColumn("Name", queryout)) %></>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetValue(ProcessColumn("Name", queryout)) %></>
                               </>
                               <<%= erows %>>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetHeader(ProcessColumn("ObjectId", queryout)) %></>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetValue(ProcessColumn("ObjectId", queryout)) %></>
                               </>
                               <<%= erows %>>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetHeader(ProcessColumn("FunctionType", queryout)) %></>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetValue(ProcessColumn("FunctionType", queryout)) %></>
                               </>
                               <<%= erows %>>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetHeader(ProcessColumn("CreateDate", queryout)) %></>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetValue(ProcessColumn("CreateDate", queryout)) %></>
                               </>
                               <<%= erows %>>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetHeader(ProcessColumn("ModifyDate", queryout)) %></>
                                   <<%= edatatypename %>><%= ResultSetColumn.GetValue(ProcessColumn("ModifyDate", queryout)) %></>
                               </>
                               <%= HeaderValueRow(ResultSetColumn.GetHeader(ProcessColumn("Parameters", queryout)), ResultSetColumn.GetValue(ProcessColumn("Parameters", queryout))) %>
                               <%= HeaderValueRow(ResultSetColumn.GetHeader(ProcessColumn("Returns", queryout)), ResultSetColumn.GetValue(ProcessColumn("Returns", queryout))) %>
                           </>
                           <%= DocumenterHelper.ReturnSql(ResultSetColumn.GetValue(ProcessColumn("Sql", queryout))) %>
                           <<%= eelement %> <%= esqlblock %>="sql">Definition</>
                           <<%= etype %> <%= evalue %>="FunctionScript">FunctionEnd</>
                       </>
                   </>

            'Full page
            DocumenterHelper.PathConcat(String.Empty, root, _Documenter.StoreDirectory.FullName, "Programmability\" & ResultSetColumn.GetValue(ProcessColumn("ObjectId", queryout)) & "_fn", True)
            ' Worked example: an ObjectId of 1234 gives "Programmability\1234_fn" as the name
            ' passed to PathConcat and "Programmability/1234_fn" as the link returned here. The
            ' written name uses a backslash, while the link uses a forward slash.
            ret = "Programmability/" & ResultSetColumn.GetValue(ProcessColumn("ObjectId", queryout)) & "_fn"
        Catch ex As Exception
            ' The error is logged and not rethrown, so this method still returns a link. HasErrors
            ' is a shared flag that records that some page failed.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException("ServerQueries", "fnctns", ex))
            ' A second attempt writes an error page at the same ObjectId-based name, so a link to
            ' this function still resolves. ObjectId is read again here, so if reading it was what
            ' failed, this throws too and falls to the inner Catch.
            Try
                'Failed but place holder page for menu
                DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage("Function page"), _Documenter.StoreDirectory.FullName, "Programmability\" & ResultSetColumn.GetValue(ProcessColumn("ObjectId", queryout)).ToString() & "_fn", False)
                ret = "Programmability/" & ResultSetColumn.GetValue(ProcessColumn("ObjectId", queryout)).ToString() & "_fn"
            Catch ex2 As Exception
                'Big fail
                ret = DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
        ' ret holds the "Programmability/<ObjectId>_fn" link on both the success and placeholder
        ' paths. It holds the value from ReturnMainErrorPage(2) only when the placeholder page
        ' also fails.
        Return ret
    End Function

    ''' <summary>
    ''' Extracts headers and values for columns defined in tcns
    ''' </summary>
    ''' <param name="queriesout">Dictionary of results for defined columns</param>
    ''' <returns>XElement of headers and values for each column</returns>
    Private Function ServerFunctionsColumnsTable(ByRef queriesout As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), ByVal r As QueryList) As XElement
        ' Produces a table named "fncns_columns" that lists Name, CreateDate and ModifyDate for
        ' each entry. Its header labels come from FunctionsColumnHeader for that table name and
        ' the query list r, not from the rows themselves.
        Dim root As XElement
        Dim csche As XNamespace = XNamespace.Get(String.Empty)
        Dim uname As XName = csche.GetName("name")
        Dim ucols As XName = csche.GetName("columns")
        Dim urows As XName = csche.GetName("rows")
        Dim ncolAttrname As XName = csche.GetName("ColumnName")
        Dim dtcolName As XName = csche.GetName("DataTypeName")
        Dim ucolheader As XName = csche.GetName("Header")
        Dim unulls As XName = csche.GetName("nulls")
        Dim ucol As XName = csche.GetName("col")
        Dim utype As XName = csche.GetName("type")
        Dim uval As XName = csche.GetName("val")

        ' Count() walks the whole sequence, and the Select below walks it again, so a deferred
        ' LINQ query passed in is evaluated twice.
        If queriesout.Count > 0 Then
            ' The first header cell is left empty so that it sits over the icon cell that starts
            ' every data row.
            root = <<%= uname %> <%= ucols %>="fncns_columns">
                       <<%= urows %>>
                           <<%= ncolAttrname %>><%= String.Empty %></>
                           <<%= ncolAttrname %>><%= FunctionsColumnHeader("fncns_columns", "Name", r) %></>
                           <<%= ncolAttrname %>><%= FunctionsColumnHeader("fncns_columns", "CreateDate", r) %></>
                           <<%= ncolAttrname %>><%= FunctionsColumnHeader("fncns_columns", "ModifyDate", r) %></>
                       </>
                       <%= From column In queriesout
                           Select <<%= urows %>>
                                      <<%= dtcolName %>><<%= ucolheader %> <%= unulls %>="FunctionIcon" <%= ucol %>="Function icon"/></>
                                      <<%= dtcolName %>><%= ResultSetColumn.GetValue(ProcessColumn("Name", column)) %></>
                                      <<%= dtcolName %>><%= ResultSetColumn.GetValue(ProcessColumn("CreateDate", column)) %></>
                                      <<%= dtcolName %>><%= ResultSetColumn.GetValue(ProcessColumn("ModifyDate", column)) %></>
                                  </> %>
                   </>
            Return root
        Else
            ' With no entries, the caller still gets a single empty element, so an enclosing
            ' literal always has a node to embed.
            Return XElement.Parse("<no_temporal_table_columns_in_database/>")
        End If

    End Function

    ''' <summary>
    ''' Builds and writes the functions overview page and returns whatever PathConcat returns for
    ''' it. When GetQueries yields no query list, it returns Nothing without writing a page.
    ''' </summary>
    Private Function ServerFunctionsListPage() As String
        Dim root As XElement
        Dim queries As QueryList
        Dim queryout As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))
        Dim ns As XNamespace = XNamespace.Get(String.Empty) 'No namespace
        Dim elist As XName = ns.GetName("FunctionsList")
        Dim edatatable As XName = ns.GetName("FunctionsDataTable")
        Dim etablename As XName = ns.GetName("TableName")
        Dim ecolumns As XName = ns.GetName("Columns")
        Dim ecolumn As XName = ns.GetName("Column")
        Dim edatatype As XName = ns.GetName("DataType")
        Dim erow As XName = ns.GetName("Row")
        Dim evalue As XName = ns.GetName("val")
        Dim eschema As XName = ns.GetName("schema")
        Dim eoutput As XName = ns.GetName("output")
        Dim ereturn As XName = ns.GetName("return")
        Dim eret As XName = ns.GetName("ret")

        Try
            'Get selected files
            queries = _Documenter.QueriesProxy.GetQueries(DocumentedTypes.Functions)
            ' With no query list there is nothing to run, so the method returns before any page,
            ' error page or HasErrors flag is produced.
            If queries Is Nothing Then
                Return Nothing
            End If
            ' Selection is matched against each row's ObjectId value. Rows whose ObjectId is not
            ' in the list are dropped, and an id listed twice yields two rows.
            Dim selectedfiles As List(Of String) = _Documenter.QueriesProxy.GetSelectedObjectIds("Functions")
            ' Runs the "sp_fncns" query as normal documentation. Each result pairs an integer key
            ' with a ResultSet, and the join below reads that ResultSet's ObjectId column.
            queryout = ProcessQuery("sp_fncns", queries, QueryType.NormalDocumentation, "fncns", Nothing)

            'Filter out selected results
            queryout = (From query In queryout Join selected In selectedfiles On CType(query.Value.GetColumnByName("ObjectId").Value, String) Equals selected Select query).AsEnumerable

            ' The join above is deferred, so it runs only when ServerFunctionsTable counts and
            ' enumerates queryout while this literal is built. A failure there is therefore still
            ' caught by the Catch below. The ObjectId value is converted to String before matching
            ' because selectedfiles holds strings.
            root = <<%= elist %>>
                       <<%= edatatable %>>
                           <<%= etablename %> <%= ecolumns %>="System.String" <%= ecolumn %>="Function"/>
                           <<%= edatatype %> <%= erow %>="FunctionsTable" <%= evalue %>="FunctionsOverview" <%= eschema %>="FunctionsStyle"/>
                           <<%= eoutput %>>Functions documentation</>
                       </>
                       <<%= ereturn %>>
                           <<%= eret %>>Functions overview</>
                           <%= ServerFunctionsTable(queryout, queries) %>
                       </>
                   </>
            Return DocumenterHelper.PathConcat(String.Empty, root, _Documenter.StoreDirectory.FullName, "Programmability", True)
        Catch ex As Exception
            ' The error page is written to the same "Programmability" location as the overview, so
            ' a link to the overview still opens a page.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New ErrorLibrary.SqlDocException("ServerQueries", "fncs", ex))
            Return DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage("Functions page"), _Documenter.StoreDirectory.FullName, "Programmability", True)
        End Try
    End Function

    ''' <summary>
    ''' Produces the overview table named "sp_fncns": a header row whose first cell is empty above
    ''' the icon column, then one row per entry holding the icon, Name, schema, Description and
    ''' ReturnType.
    ''' </summary>
    Private Function ServerFunctionsTable(ByRef queriesout As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), ByVal r As QueryList) As XElement
        Dim root As XElement
        Dim csche As XNamespace = XNamespace.Get(String.Empty)
        Dim uname As XName = csche.GetName("name")
        Dim ucols As XName = csche.GetName("columns")
        Dim urows As XName = csche.GetName("rows")
        Dim ncolAttrname As XName = csche.GetName("ColumnName")
        Dim dtcolName As XName = csche.GetName("DataTypeName")
        Dim ucolheader As XName = csche.GetName("Header")
        Dim unulls As XName = csche.GetName("nulls")
        Dim ucol As XName = csche.GetName("col")
        Dim utype As XName = csche.GetName("type")
        Dim uval As XName = csche.GetName("val")

        ' Here queriesout is the deferred join from ServerFunctionsListPage, so Count() executes
        ' that join, and the Select below executes it once more.
        If queriesout.Count > 0 Then
            root = <<%= uname %> <%= ucols %>="sp_fncns">
                       <<%= urows %>>
                           <<%= ncolAttrname %>><%= String.Empty %></>
                           <<%= ncolAttrname %>><%= FunctionsColumnHeader("sp_fncns", "Name", r) %></>
                           <<%= ncolAttrname %>><%= FunctionsColumnHeader("sp_fncns", "schema", r) %></>
                           <<%= ncolAttrname %>><%= FunctionsColumnHeader("sp_fncns", "Description", r) %></>
                           <<%= ncolAttrname %>><%= FunctionsColumnHeader("sp_fncns", "ReturnType", r) %></>
                       </>
                       <%= From query In queriesout
                           Select <<%= urows %>>
                                      <<%= dtcolName %>><<%= ucolheader %> <%= unulls %>="FunctionIcon" <%= ucol %>="Function icon"/></>
                                      <<%= dtcolName %>><%= ResultSetColumn.GetValue(ProcessColumn("Name", query)) %></>
                                      <<%= dtcolName %>><%= ResultSetColumn.GetValue(ProcessColumn("schema", query)) %></>
                                      <<%= dtcolName %>><%= ResultSetColumn.GetValue(ProcessColumn("Description", query)) %></>
                                      <<%= dtcolName %>><%= ResultSetColumn.GetValue(ProcessColumn("ReturnType", query)) %></>
                                  </> %>
                   </>
            Return root
        Else
            ' An empty selection, or a selection that matches no rows, yields a lone NoFunctions
            ' element in place of the table.
            Return XElement.Parse("<NoFunctions/>")
        End If

    End Function

End Class
