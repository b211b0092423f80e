' Builds the documentation page for one table column as an XML tree, saves it to the store
' directory under a name made from the table id, object type and column name, and returns that
' name so the caller can link to it. Column facts come from the column result-set entry through
' ProcessColumn with reference "4", while the owning table's id and name come from the table entry
' with reference "2". The page runs through general facts, attributes, extended properties,
' default constraint, usage, execute grant, dependencies and permissions, then ends with
' navigation links. A failure sets the shared DocumenterHtml.HasErrors flag and is logged, and an
' error page is written under the same name, so the caller gets a usable link in either case.
Imports ErrorLibrary
Imports SqlDocQueries

Partial Public Class TableQueries

    ''' <summary>
    ''' Takes the column's result-set entry (col) and the owning table's entry (row) and returns the
    ''' saved file's name without a leading backslash, ready to use as a relative link. Neither
    ''' parameter is reassigned here, so ByRef has no effect on the caller's values in this method.
    ''' </summary>
    Private Function ReturnColumnPage(ByRef col As KeyValuePair(Of Integer, ResultSet), ByRef row As KeyValuePair(Of Integer, ResultSet)) As String
        ' Any exception while reading values, building the XML or saving it goes to the Catch
        ' below, so this method hands the caller a link string instead of raising.
        Try
            ' Type, Id, Database and Max Length are read up front because all four are passed
            ' together to ConvertToNativeDataType to form the single Data Type cell.
            Dim dataType As String = ResultSetColumn.GetValue(ProcessColumn("Type", col, "4"))
            ' Passed as the last argument to ConvertToNativeDataType together with the type,
            ' database and length.
            Dim id As String = ResultSetColumn.GetValue(ProcessColumn("Id", col, "4"))
            Dim db As String = ResultSetColumn.GetValue(ProcessColumn("Database", col, "4"))
            ' Passed as the length argument when the native data type text is formed.
            Dim maxLength As String = ResultSetColumn.GetValue(ProcessColumn("Max Length", col, "4"))
            ' Embedded expressions fill the literal. An If(..., Nothing) that yields Nothing adds
            ' no content, so a non-computed column's General table has only the Data Type,
            ' Nullable and Computed rows. Because of ToLower, "Yes" and "YES" count as computed.
            ' Most flags go to ReturnTrueFalseImage as they are, but Default System Named and
            ' Execute Code Is Granted are compared with "1" first, so "1" becomes "yes" and "0" or
            ' any other value becomes "no". The default-constraint section shows four rows when
            ' Has Default is "yes" and otherwise only the Has Default row. The table link is built
            ' from the table id, so table 12 links to "TParams12.xml".
            Dim f As XElement =
                <File>
                    <Hdr>
                        <Brd Color="#1f3763" Title="Column"/>
                        <Cel Sz="10" Lnk="Index.xml" Fg="Maroon"/>
                        <Ttl>Column Documentation</Ttl>
                    </Hdr>
                    <Rs>
                        <Hd><Img Src="Column.png" Alt="Column"/>Column: <%= ResultSetColumn.GetValue(ProcessColumn("Name", col, "4")) %></Hd>
                        <Ss>General</Ss>
                        <MdTbl Ref="4">
                            <R>
                                <H>Property</H>
                                <H>Value</H>
                            </R>
                            <R>
                                <C>Data Type</C>
                                <C><%= CommonHtmlDocumentationHelper.ConvertToNativeDataType(dataType, db, maxLength, id) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Nullable", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Nullable", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Computed", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Computed", col, "4")), 4) %></C>
                            </R>
                            <%= If(ResultSetColumn.GetValue(ProcessColumn("Computed", col, "4")).ToLower.Equals("yes"),
                                <R>
                                    <C><%= ResultSetColumn.GetHeader(ProcessColumn("Expression", col, "4")) %></C>
                                    <C><%= ResultSetColumn.GetValue(ProcessColumn("Expression", col, "4")) %></C>
                                </R>, Nothing) %>
                        </MdTbl>
                        <Ss>Attributes</Ss>
                        <MdTbl Ref="4">
                            <R>
                                <H>Property</H>
                                <H>Value</H>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Collation", col, "4")) %></C>
                                <C><%= ResultSetColumn.GetValue(ProcessColumn("Collation", col, "4")) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Identity", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Identity", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Primary Key", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Primary Key", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Foreign Key", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Foreign Key", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Unique", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Unique", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Row Guid", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Row Guid", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Sparse", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Sparse", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Replicated", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Replicated", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Filestream", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Filestream", col, "4")), 4) %></C>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Persisted", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Persisted", col, "4")), 4) %></C>
                            </R>
                        </MdTbl>
                        <Ss>Extended Properties</Ss>
                        <%= DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("Extended Property Name", col, "4")), ResultSetColumn.GetValue(ProcessColumn("Extended Property Value", col, "4"))) %>
                        <Ss>Default Constraint</Ss>
                        <%= If(ResultSetColumn.GetValue(ProcessColumn("Has Default", col, "4")).ToLower.Equals("yes"),
                            <MdTbl Ref="4">
                                <R>
                                    <H>Property</H>
                                    <H>Value</H>
                                </R>
                                <R>
                                    <C><%= ResultSetColumn.GetHeader(ProcessColumn("Has Default", col, "4")) %></C>
                                    <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Has Default", col, "4")), 4) %></C>
                                </R>
                                <R>
                                    <C><%= ResultSetColumn.GetHeader(ProcessColumn("Default Name", col, "4")) %></C>
                                    <C><%= ResultSetColumn.GetValue(ProcessColumn("Default Name", col, "4")) %></C>
                                </R>
                                <R>
                                    <C><%= ResultSetColumn.GetHeader(ProcessColumn("Default Definition", col, "4")) %></C>
                                    <C><%= ResultSetColumn.GetValue(ProcessColumn("Default Definition", col, "4")) %></C>
                                </R>
                                <R>
                                    <C><%= ResultSetColumn.GetHeader(ProcessColumn("Default System Named", col, "4")) %></C>
                                    <C><%= DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn("Default System Named", col, "4")) = "1", "yes", "no"), 4) %></C>
                                </R>
                            </MdTbl>,
                            <MdTbl Ref="4">
                                <R>
                                    <H>Property</H>
                                    <H>Value</H>
                                </R>
                                <R>
                                    <C><%= ResultSetColumn.GetHeader(ProcessColumn("Has Default", col, "4")) %></C>
                                    <C><%= DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn("Has Default", col, "4")), 4) %></C>
                                </R>
                            </MdTbl>) %>
                        <%= ReturnColumnUsage(col) %>
                        <Ss>Execute Granted</Ss>
                        <MdTbl Ref="4">
                            <R>
                                <H>Property</H>
                                <H>Value</H>
                            </R>
                            <R>
                                <C><%= ResultSetColumn.GetHeader(ProcessColumn("Execute Code Is Granted", col, "4")) %></C>
                                <C><%= DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn("Execute Code Is Granted", col, "4")) = "1", "yes", "no"), 4) %></C>
                            </R>
                        </MdTbl>
                        <%= ReturnColumnDependencies(col) %>
                        <%= ReturnColumnPermissions(col) %>
                        <Rf Tp="A">Top</Rf>
                        <FrmLnk Lnk=<%= "TParams" & ResultSetColumn.GetValue(ProcessColumn("Table Id", row, "2")) & ".xml" %>>Go To Table: <%= ResultSetColumn.GetValue(ProcessColumn("Table Name", row, "2")) %></FrmLnk>
                        <Spr/>
                        <FrmLnk Lnk="Tables.xml">Go To Tables</FrmLnk>
                    </Rs>
                </File>
            ' The leading backslash joins the name to the store directory. The name has the
            ' table id, the object type and the column name, so table 12, object type "T" and
            ' column "Price" give "File-12-T-Price.xml". Same-named columns of different tables
            ' get different files.
            DocumenterHelper.PathConcat(documenter.DbName, f, documenter.StoreDirectory.FullName, "\File-" & ResultSetColumn.GetValue(ProcessColumn("Table Id", row, "2")) & "-" & ResultSetColumn.GetValue(ProcessColumn("Object Type", col, "4")) & "-" & ResultSetColumn.GetValue(ProcessColumn("Column Name", col, "4")) & ".xml", False)
            ' This must give the same name as the path passed to PathConcat above, minus the
            ' leading backslash. If the two expressions drift apart, links point at a file that
            ' was never written.
            Return "File-" & ResultSetColumn.GetValue(ProcessColumn("Table Id", row, "2")) & "-" & ResultSetColumn.GetValue(ProcessColumn("Object Type", col, "4")) & "-" & ResultSetColumn.GetValue(ProcessColumn("Column Name", col, "4")) & ".xml"
        Catch ex As Exception
            ' HasErrors is shared for the whole run, so one failing column marks the complete
            ' output as having errors while generation continues with whatever the caller does
            ' next.
            DocumenterHtml.HasErrors = True
            ' The original exception is kept as the inner exception, so the log holds the real
            ' cause under the general message.
            ErrorLogger.Log(New SqlDocException("Error in TableQueries when creating a column page.", "Check exception details for more information.", ex))
            ' The error page is saved under the same name the normal path would use, so links to
            ' this column still resolve. Reading Table Id, Object Type or Column Name again can
            ' throw once more if they caused the first failure, and the inner Catch handles that
            ' case.
            Try
                'Create a new file for this column and populate its properties.
                DocumenterHelper.PathConcat(documenter.DbName, DocumenterHelper.ReturnErrorPage("Column"), documenter.StoreDirectory.FullName, "\File-" & ResultSetColumn.GetValue(ProcessColumn("Table Id", row, "2")) & "-" & ResultSetColumn.GetValue(ProcessColumn("Object Type", col, "4")) & "-" & ResultSetColumn.GetValue(ProcessColumn("Column Name", col, "4")) & ".xml", False)
                'Return its path to the main page to be used as a link.
                Return "File-" & ResultSetColumn.GetValue(ProcessColumn("Table Id", row, "2")) & "-" & ResultSetColumn.GetValue(ProcessColumn("Object Type", col, "4")) & "-" & ResultSetColumn.GetValue(ProcessColumn("Column Name", col, "4")) & ".xml"
            Catch ex2 As Exception
                ' Reached when even the error page cannot be saved or its name cannot be built.
                ' The caller then gets the result of ReturnMainErrorPage(3) as the link string
                ' instead of a column file name, so no exception from the nested page-writing code
                ' reaches the caller.
                Return DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try
    End Function

End Class
