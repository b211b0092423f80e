' Builds the XML documentation page for one database view from two result-set rows, then hands the
' page to DocumenterHelper.PathConcat with a relative path made from the "v" and "n" columns. Row
' a supplies the dependency tree, the property table, the data type, the flag columns and the
' extended properties. Row r supplies only the identifier and content of the source-code box. The
' whole page is built as an XElement before anything is passed on, so a failure in any embedded
' expression means the normal page is never handed over. On failure the run is flagged, the
' exception is logged, and an error page is passed to the same location. The caller always gets
' back a string to link to.
Imports System.Xml.Linq
Imports SqlDocQueries
Imports DocumenterTypes
Imports ErrorLibrary

Partial Public Class Views

    ''' <summary>
    ''' Returns the relative path the page was passed under ("Views/&lt;v&gt;/&lt;n&gt;.xml"), the
    ''' "./"-prefixed path of the error page, or, if that fails too, the value of
    ''' ReturnMainErrorPage(3). Both parameters are ByRef, but neither is reassigned here. Every
    ''' column is looked up by name through ProcessColumn, so a must carry columns such as "v", "n",
    ''' "TreeView", "DataType" and the Def_ flags, and r must carry "v" and "TreeView". Only the
    ''' Int32/ResultSet pairs themselves are passed on, so any other row state comes from the
    ''' caller.
    ''' </summary>
    Private Function WriteViewPage(ByRef a As KeyValuePair(Of Int32, ResultSet), ByRef r As KeyValuePair(Of Int32, ResultSet)) As String

        ' Each of the three exit routes assigns res: the normal page, the error page and the main
        ' error page. The Return at the end therefore never sees it unassigned.
        Dim res As String

        ' Reading columns, building the page and passing it to PathConcat all happen inside this
        ' Try. Any exception they raise is turned into an error page instead of reaching the
        ' caller.
        Try

            ' Every <%= %> expression runs while ViewPage is being constructed. Most rows pair
            ' GetHeader and GetValue of the same column, so the label comes from the result set.
            ' The Datatype row has a fixed label and combines DataType, TypeSchema, MaxLength and
            ' Precision through ConvertToNativeDataType. All Def_ flags except Def_Recompile go
            ' through ReturnTrueFalseImage with the argument 4; Def_Recompile shows its raw value.
            ' TreeView from a appears twice. The source CodeBox's no attribute is "p" + r's v +
            ' ".xml". The stylesheet path climbs two levels, matching the Views/<v>/ folder depth.
            Dim ViewPage As XElement = <Page>
                                           <Header>
                                               <Meta name="page" content="View"/>
                                               <Link type="text/xsl" no="style" href="../../style.xsl"/>
                                               <PageTitle>View</PageTitle>
                                           </Header>
                                           <Content>
                                               <Box>
                                                   <Title title="Dependencies" help="./help/tooltips.htm#DependencyTree"/>Dependency tree<%= ResultSetColumn.GetValue(ProcessColumn("TreeView", a)) %>
                                               </Box>
                                               <BoxTitle>View</BoxTitle>
                                               <Table width="20%">
                                                   <ColumnRow>
                                                       <ColumnHeader>Property</ColumnHeader>
                                                       <ColumnHeader>Value</ColumnHeader>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("n", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= ResultSetColumn.GetValue(ProcessColumn("n", a)) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("TreeView", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= ResultSetColumn.GetValue(ProcessColumn("TreeView", a)) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>Datatype</Column>
                                                       <Column>
                                                           <%= CommonHtmlDocumentationHelper.ConvertToNativeDataType(ResultSetColumn.GetValue(ProcessColumn("DataType", a)), ResultSetColumn.GetValue(ProcessColumn("TypeSchema", a)), ResultSetColumn.GetValue(ProcessColumn("MaxLength", a)), ResultSetColumn.GetValue(ProcessColumn("Precision", a))) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Owner", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= ResultSetColumn.GetValue(ProcessColumn("Owner", a)) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("CreatedDate", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= ResultSetColumn.GetValue(ProcessColumn("CreatedDate", a)) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("ModifiedDate", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= ResultSetColumn.GetValue(ProcessColumn("ModifiedDate", a)) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Recompile", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= ResultSetColumn.GetValue(ProcessColumn("Def_Recompile", a)) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Quoted_Identifer", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Quoted_Identifer", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_ANSI_Nulls", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_ANSI_Nulls", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Auto_Recompile", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Auto_Recompile", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Schema_Bound", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Schema_Bound", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Replication", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Replication", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Unsafe", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Unsafe", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_External_Access", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_External_Access", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Check_Option", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Check_Option", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Encrypted", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Encrypted", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Indexed", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Indexed", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Has_Triggers", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Has_Triggers", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                                   <ColumnRow>
                                                       <Column>
                                                           <%= ResultSetColumn.GetHeader(ProcessColumn("Def_Metadata", a)) %>
                                                       </Column>
                                                       <Column>
                                                           <%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Def_Metadata", a)), 4) %>
                                                       </Column>
                                                   </ColumnRow>
                                               </Table>
                                               <BoxTitle>Extended Properties</BoxTitle>
                                               <%= DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("db", a)), ResultSetColumn.GetValue(ProcessColumn("Extended Property", a))) %>
                                               <SubBoxTitle link="./help/tooltips.htm#SourceCode">Source Code</SubBoxTitle>
                                               <CodeBox no=<%= "p" + ResultSetColumn.GetValue(ProcessColumn("v", r)) + ".xml" %>>Definition<%= ResultSetColumn.GetValue(ProcessColumn("TreeView", r)) %>
                                               </CodeBox>
                                               <Break/>
                                               <CodeBox no="footer">End of definition</CodeBox>
                                           </Content>
                                       </Page>

            ' The relative path is "/Views/" + v + "/" + n + ".xml", both values taken from row a.
            ' For v = "dbo" and n = "Orders" it becomes "/Views/dbo/Orders.xml". The res
            ' assignment below repeats the same concatenation without the leading slash, so the
            ' returned link and this location differ only in that first character.
            DocumenterHelper.PathConcat(ViewsDocumenter.DbName, ViewPage, ViewsDocumenter.StoreDirectory.FullName, "/Views/" + ResultSetColumn.GetValue(ProcessColumn("v", a)) + "/" + ResultSetColumn.GetValue(ProcessColumn("n", a)) + ".xml", False)


            'Result
            res = "Views/" + ResultSetColumn.GetValue(ProcessColumn("v", a)) + "/" + ResultSetColumn.GetValue(ProcessColumn("n", a)) + ".xml"


        Catch ex As Exception
            ' The error flag is set before logging or any fallback runs. The run is therefore
            ' marked as having errors even if one of those later steps throws.
            DocumenterHtml.HasErrors = True
            ' The caught exception is handed to the SqlDocException along with the two description
            ' strings, so the logged entry carries the original failure.
            ErrorLogger.Log(New SqlDocException("View Truncated Page Error", "While retrieving Truncated elements", ex))
            ' The fallback has its own Try because it reads v and n from row a again. If those
            ' reads are what failed above, they fail here as well, and the inner Catch supplies
            ' the result instead.
            Try

                ' The generic "View" error page from ReturnErrorPage is passed with the same
                ' relative path the normal page would have used, so the link returned for this
                ' view names the same file either way. The path assigned to res in this branch
                ' starts with "./", unlike the success branch's "Views/...". Callers that compare
                ' or combine these strings see that difference.
                DocumenterHelper.PathConcat(ViewsDocumenter.DbName, DocumenterHelper.ReturnErrorPage("View"), ViewsDocumenter.StoreDirectory.FullName, "/Views/" + ResultSetColumn.GetValue(ProcessColumn("v", a)) + "/" + ResultSetColumn.GetValue(ProcessColumn("n", a)) + ".xml", False)


                'Result
                res = "./Views/" + ResultSetColumn.GetValue(ProcessColumn("v", a)) + "/" + ResultSetColumn.GetValue(ProcessColumn("n", a)) + ".xml"

            Catch eex As Exception
                ' This is reached only when the error page could not be passed on either, for
                ' example when the "v" or "n" column itself cannot be read. The caller then
                ' receives ReturnMainErrorPage(3) instead of a path under Views.
                res = DocumenterHelper.ReturnMainErrorPage(3)


            End Try
        End Try


        ' This is the single exit point. The inner Try ends in a Catch that cannot throw, and the
        ' outer Catch assigns res on every route. An exception can still escape only from setting
        ' HasErrors or from ErrorLogger.Log in the outer handler.
        Return res
    End Function

End Class
