' Builds XML documentation pages for the asymmetric keys of one database and saves them through
' DocumenterHelper.PathConcat. General picks a SQL Server 2005 or 2008 path from the server
' version. Each path looks up the key query, keeps only the selected keys, and writes one summary
' page whose rows link to one detail page per key. Detail pages are written while the summary's
' row links are being built, and each adds a properties table, extended properties and
' deduplicated permissions. The Helpers region fetches result sets, columns and headers, logging
' any failure and setting the shared DocumenterHtml.HasErrors flag instead of throwing.
Imports SqlDocQueries

''' <summary>
''' Writes the asymmetric key documentation files for one database. Every file goes under
''' AsymmetricKeysDocumenter.StoreDirectory, and the queries, database name and server version all come from AsymmetricKeysDocumenter.
''' </summary>
Public Class AsymmetricKeys
    ''' <summary>
    ''' The documenter passed to the constructor. Every query proxy, database name, server version
    ''' and output directory in this class is read from it, so it must be set to a real instance
    ''' before General is called.
    ''' </summary>
    Dim AsymmetricKeysDocumenter As DocumenterHtml = Nothing

    ''' <summary>
    ''' Keeps the caller's documenter. Since doc is never reassigned here, ByRef behaves the same as
    ''' ByVal.
    ''' </summary>
    Sub New(ByRef doc As DocumenterHtml)
        AsymmetricKeysDocumenter = doc
    End Sub

    ''' <summary>
    ''' Returns the result of the version-specific writer. When FormattedServerVersion is neither
    ''' Sql2005 nor Sql2008 it returns Nothing and no files are written. This method has no Try, so
    ''' a null documenter fails here rather than being logged.
    ''' </summary>
    Function General() As String
        ' A Sql2008 server fails this test and reaches the next line, which calls ReturnSql2008.
        ' Only one branch can match, because a single value is compared against two different enum
        ' members.
        If AsymmetricKeysDocumenter.FormattedServerVersion = SqlTools.SqlServerVersion.Sql2005 Then Return ReturnSql2005()
        If AsymmetricKeysDocumenter.FormattedServerVersion = SqlTools.SqlServerVersion.Sql2008 Then Return ReturnSql2008()
        Return Nothing
    End Function

#Region "XML Return"
    ''' <summary>
    ''' Writes the summary page for SQL Server 2005 and, through ProcessAsymmetric_keys, one detail
    ''' page per listed key. Every outcome (rows, no rows or an exception) targets the same file
    ''' name, Asymmetric_Keys_Asymmetric_Keys_Query.xml, and the caller receives whatever PathConcat
    ''' returns. When no query list exists for asymmetric keys it returns Nothing and writes
    ''' nothing.
    ''' </summary>
    Private Function ReturnSql2005() As String
        Try
            ' The query list for the asymmetric key type holds both the key query and the
            ' permissions query used later by the detail pages, which is why it is passed down to
            ' them.
            Dim queries As SqlDocQueries.QueryList = AsymmetricKeysDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Asymmetric_keys)
            If queries Is Nothing Then Return Nothing
            ' Ids chosen for documentation under the "[Asymmetric Keys]" group. The join below
            ' compares them with each row's Asymmetric_Key_Id value, so an empty list leaves no
            ' rows, and the empty page is written instead.
            Dim selected As List(Of String) = AsymmetricKeysDocumenter.QueriesProxy.GetSelectedObjectIds("[Asymmetric Keys]")
            ' Result rows for this database, keyed by an integer. If ProcessQuery logged a failure
            ' and returned Nothing, the join below throws on the null source, and the Catch writes
            ' the error page.
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = ProcessQuery("AsymmetricKeys_Documentation", queries, QueryType.SimpleQuery, AsymmetricKeysDocumenter.DbName)
            ' The inner join keeps a row only where its key id equals some selected id. Join
            ' yields one output per match, so an id listed twice in selected would give that key
            ' two summary rows and would write its detail page twice. The query stays deferred:
            ' Count and the Select below each run it again.
            results = (From item In results _
                       Join selectedId In selected On ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", item)) Equals selectedId _
                       Select item).AsEnumerable()

            ' Count enumerates the join once here. The rows are enumerated a second time when the
            ' Select inside the XElement is consumed.
            If results.Count > 0 Then
                ' The table starts with a header row: a blank icon column, then headers taken from
                ' the query definition by GetColumnHeader. One row per key follows. The XElement
                ' constructor enumerates results.Select at once, so ProcessAsymmetric_keys runs
                ' for each key and writes that key's detail file before this summary is saved. The
                ' file name it returns becomes the link's external_anchor. The owner cell comes
                ' from DocumenterHelper.LinkByOwner using Owner_Type, Owner_Id and Owner.
                Dim xe As XElement = New XElement("documentation_part", _
                                                  New XElement("summary", _
                                                               New XElement("data_row", _
                                                                            New XAttribute("number_of_elements", "4"), _
                                                                            New XAttribute("total_number_of_elements", "4")), _
                                                               New XElement("descriptor", _
                                                                            New XAttribute("column_header", "Name"), _
                                                                            New XAttribute("external_anchor", "Asymmetric_Key_Name"), _
                                                                            New XAttribute("external_anchor_value", "Name")), _
                                                               New XElement("caption", "Asymmetric Keys")), _
                                                  New XElement("data", _
                                                               New XElement("header", "Database"), _
                                                               New XElement("table", _
                                                                            New XAttribute("query", "Asymmetric_keys_Asymmetric_Keys_Query"), _
                                                                            New XElement("row", _
                                                                                         New XElement("column", String.Empty), _
                                                                                         New XElement("column", GetColumnHeader("AsymmetricKeys_Documentation", "Name", queries)), _
                                                                                         New XElement("column", GetColumnHeader("AsymmetricKeys_Documentation", "Owner", queries)), _
                                                                                         New XElement("column", GetColumnHeader("AsymmetricKeys_Documentation", "Algorithm", queries)), _
                                                                                         New XElement("column", GetColumnHeader("AsymmetricKeys_Documentation", "Key_Length", queries))), _
                                                                            results.Select(Function(row) New XElement("row", _
                                                                                                                      New XElement("value", _
                                                                                                                                   New XElement("icon", _
                                                                                                                                                New XAttribute("source", "images/asymmetric_key_small.png"), _
                                                                                                                                                New XAttribute("description", "Asymmetric key icon"))), _
                                                                                                                      New XElement("value", _
                                                                                                                                   New XComment("Link to the asymmetric key details"), _
                                                                                                                                   New XElement("link", _
                                                                                                                                                New XAttribute("external_anchor", ProcessAsymmetric_keys(row, queries)), _
                                                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Name", row)))), _
                                                                                                                      New XElement("value", _
                                                                                                                                   DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("Owner_Type", row)), _
                                                                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Owner_Id", row)), _
                                                                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Owner", row)), _
                                                                                                                                                                AsymmetricKeysDocumenter.QueriesProxy, 1)), _
                                                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Algorithm", row))), _
                                                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Key_Length", row))))))))

                ' The summary is saved last, after every detail page. What PathConcat returns is
                ' passed up unchanged through General.
                Return DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, xe, AsymmetricKeysDocumenter.StoreDirectory.FullName, "Asymmetric_Keys_Asymmetric_Keys_Query.xml", False)
            End If

            ' No selected key matched. The same summary block is kept, but the data element holds
            ' a plain text message in place of the table, and the page is saved under the same
            ' file name as the populated page.
            Dim emptyXml As XElement = New XElement("documentation_part", _
                                                    New XElement("summary", _
                                                                 New XElement("data_row", _
                                                                              New XAttribute("number_of_elements", "4"), _
                                                                              New XAttribute("total_number_of_elements", "4")), _
                                                                 New XElement("descriptor", _
                                                                              New XAttribute("column_header", "Name"), _
                                                                              New XAttribute("external_anchor", "Asymmetric_Key_Name"), _
                                                                              New XAttribute("external_anchor_value", "Name")), _
                                                                 New XElement("caption", "Asymmetric Keys")), _
                                                    New XElement("data", _
                                                                 New XElement("header", "Database"), _
                                                                 "There are no asymmetric keys in this database."))

            Return DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, emptyXml, AsymmetricKeysDocumenter.StoreDirectory.FullName, "Asymmetric_Keys_Asymmetric_Keys_Query.xml", False)
        Catch ex As Exception
            ' Any exception raised directly in this method lands here, for example from the null
            ' join source. HasErrors is a shared flag that this class only ever sets to True.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException("Documenter", "Unable to document the Asymmetric_keys", ex))
            ' An error page replaces the summary under the usual file name, so a failure still
            ' leaves a file at Asymmetric_Keys_Asymmetric_Keys_Query.xml. If PathConcat itself
            ' throws here, the exception leaves General uncaught.
            Return DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Asymmetric Keys"), AsymmetricKeysDocumenter.StoreDirectory.FullName, "Asymmetric_Keys_Asymmetric_Keys_Query.xml", False)
        End Try
    End Function

    ''' <summary>
    ''' Builds and saves the detail page for one key row, and returns the file name the summary link
    ''' should point to. queries is only read, so ByRef has no effect beyond passing the reference.
    ''' The permissions query is fetched again on every call, so documenting n keys performs n
    ''' lookups of the same result set.
    ''' </summary>
    Private Function ProcessAsymmetric_keys(ByVal input As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByRef queries As SqlDocQueries.QueryList) As String
        Try
            ' All permission rows for the database. The filter below picks this key's rows by
            ' matching Object_Id to the key's Asymmetric_Key_Id.
            Dim results As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("Asymmetric_keys_Permissions_Query", queries, QueryType.SimpleQuery, AsymmetricKeysDocumenter.DbName)
            ' Each matching permission row becomes a three-item array of grantee, permission name
            ' and state, ordered by grantee. Arrays compare by reference, so Distinct keeps every
            ' array; the content check in the loop below is what removes repeated triples.
            Dim types = (From i In results _
                         Where ResultSetColumn.GetValue(ProcessColumn("Object_Id", i)) = ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)) _
                         Order By ResultSetColumn.GetValue(ProcessColumn("Grantee", i)) _
                         Select New String() {ResultSetColumn.GetValue(ProcessColumn("Grantee", i)), _
                                              ResultSetColumn.GetValue(ProcessColumn("Permission_Name", i)), _
                                              ResultSetColumn.GetValue(ProcessColumn("State_Desc", i))}).Distinct()

            ' Copies each array into a List(Of String) and adds it only if no list already in
            ' permissions has the same items in the same order. For example, rows (public,
            ' CONTROL, GRANT), (public, CONTROL, GRANT) and (public, VIEW DEFINITION, GRANT) leave
            ' two lists. The first occurrence wins, so the grantee order from the query is kept.
            ' The check scans the whole list for each row, so its cost grows with the square of
            ' the row count.
            Dim permissions As New List(Of List(Of String))
            For Each i In types
                Dim permission = New List(Of String)
                For Each j In i
                    permission.Add(j)
                Next
                Dim exists = False
                For Each j In permissions
                    If j.SequenceEqual(permission) Then exists = True : Exit For
                Next
                If exists = False Then
                    permissions.Add(permission)
                End If
            Next

            ' Five column names, passed in this order to ReturnObjectLevelPermissions together
            ' with the permission lists, the key row and the full permission result set.
            Dim columns = New List(Of String)
            columns.Add("Asymmetric_Key_thumbprint")
            columns.Add("Algorithm")
            columns.Add("Key_Length")
            columns.Add("Public_Key")
            columns.Add("Provider_Key_Name")

            ' Detail page layout: a header with the large icon and the key name, then a Properties
            ' table, then Extended Properties, Permissions, a footer note and a back link. The
            ' table's first row labels the Header and Value columns, and each later row pairs
            ' ResultSetColumn.GetHeader with GetValue for the same column. Public_Key and Sid
            ' values are wrapped in a formatted element with format binary, and String_Sid with
            ' style wrap. Attested_By goes through ReturnRowIfHasValue instead of a fixed row. A
            ' column missing from the row is logged by ProcessColumn and reaches GetHeader or
            ' GetValue as Nothing.
            Dim xml As XElement = New XElement("documentation_part", _
                                               New XElement("summary", _
                                                            New XElement("data_row", _
                                                                         New XAttribute("number_of_elements", "4"), _
                                                                         New XAttribute("total_number_of_elements", "4")), _
                                                            New XElement("descriptor", _
                                                                         New XAttribute("column_header", "Name"), _
                                                                         New XAttribute("external_anchor", "Asymmetric_Key_Details"), _
                                                                         New XAttribute("external_anchor_value", "Name")), _
                                                            New XElement("caption", "Asymmetric Key")), _
                                               New XElement("data", _
                                                            New XElement("header", _
                                                                         New XElement("icon", _
                                                                                      New XAttribute("source", "images/asymmetric_key.png"), _
                                                                                      New XAttribute("description", "Asymmetric key icon")), _
                                                                         "Asymmetric Key: ", _
                                                                         ResultSetColumn.GetValue(ProcessColumn("Name", input))), _
                                                            New XElement("section", "Properties"), _
                                                            New XElement("table", _
                                                                         New XAttribute("query", "Asymmetric_keys_Asymmetric_Keys_Query"), _
                                                                         New XAttribute("style", "properties"), _
                                                                         New XElement("row", _
                                                                                      New XElement("column", "Header"), _
                                                                                      New XElement("column", "Value")), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Name", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Name", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Asymmetric_Key_Id", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Owner", input))), _
                                                                                      New XElement("value", DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("Owner_Type", input)), _
                                                                                                                                         ResultSetColumn.GetValue(ProcessColumn("Owner_Id", input)), _
                                                                                                                                         ResultSetColumn.GetValue(ProcessColumn("Owner", input)), _
                                                                                                                                         AsymmetricKeysDocumenter.QueriesProxy, 2))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Key_Thumbprint", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Key_Thumbprint", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Algorithm", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Algorithm", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Key_Length", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Key_Length", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Private_Key_Encryption_Type", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Private_Key_Encryption_Type", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Public_Key", input))), _
                                                                                      New XElement("value", _
                                                                                                   New XElement("formatted", _
                                                                                                                New XAttribute("format", "binary"), _
                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Public_Key", input))))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Sid", input))), _
                                                                                      New XElement("value", _
                                                                                                   New XElement("formatted", _
                                                                                                                New XAttribute("format", "binary"), _
                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Sid", input))))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("String_Sid", input))), _
                                                                                      New XElement("value", _
                                                                                                   New XElement("formatted", _
                                                                                                                New XAttribute("style", "wrap"), _
                                                                                                                ResultSetColumn.GetValue(ProcessColumn("String_Sid", input))))), _
                                                                         DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("Attested_By", input)), _
                                                                                                              ResultSetColumn.GetValue(ProcessColumn("Attested_By", input)))), _
                                                            New XElement("section", "Extended Properties"), _
                                                            DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("type", input)), _
                                                                                                    ResultSetColumn.GetValue(ProcessColumn("value", input))), _
                                                            New XElement("section", "Permissions"), _
                                                            DocumenterHelper.ReturnObjectLevelPermissions(permissions, input, results, columns, _
                                                                                                          AsymmetricKeysDocumenter.QueriesProxy, DocumenterHtml.HasErrors, "ASYMMETRIC KEY", _
                                                                                                          AsymmetricKeysDocumenter.DbName, AsymmetricKeysDocumenter.ServerVersion, "Asymmetric_Key_Id"), _
                                                            New XElement("note", _
                                                                         New XAttribute("format", "footer"), _
                                                                         "Generated by the SQL documenter"), _
                                                            New XElement("link", _
                                                                         New XAttribute("external_anchor", "Asymmetric_Keys_Index.xml"), _
                                                                         "Back to the asymmetric keys")))

            ' The detail file name is Assembly_Modules_ followed by the key id, so id 256 gives
            ' Assembly_Modules_256.xml. The return of PathConcat is discarded here, and the name
            ' is rebuilt on the next line.
            DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, xml, AsymmetricKeysDocumenter.StoreDirectory.FullName, "Assembly_Modules_" & ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)).ToString & ".xml", False)
            ' This string becomes the summary link's external_anchor, so it must be built exactly
            ' like the file name above. Changing one without the other leaves the link pointing at
            ' a file that was not written.
            Return "Assembly_Modules_" & ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)).ToString & ".xml"
        Catch ex As Exception
            ' A failure anywhere above, including inside one of the DocumenterHelper calls, is
            ' logged and the shared flag is set. The summary page keeps building for the other
            ' keys, because this method returns a name instead of rethrowing.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException("Documenter", "Unable to document the Asymmetric_key", ex))
            ' Writes an error page under the same per-key name so the summary link still resolves.
            ' Computing that name reads the key id again, so this step has its own Try in case the
            ' id or the save fails a second time.
            Try
                DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Asymmetric Keys"), _
                   AsymmetricKeysDocumenter.StoreDirectory.FullName, "Assembly_Modules_" & ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)).ToString & ".xml", False)
                Return "Assembly_Modules_" & ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)).ToString & ".xml"
            Catch ex2 As Exception
                ' Last resort: the value from ReturnMainErrorPage becomes the summary link's
                ' anchor in place of a per-key file name.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Same flow as ReturnSql2005, for SQL Server 2008 servers, with the same query names,
    ''' selection group, summary layout and summary file name. The only difference is that each
    ''' row's link comes from ProcessAsymmetric_keys2008. A change to the summary in one method has
    ''' to be repeated in the other to keep the two versions alike.
    ''' </summary>
    Private Function ReturnSql2008() As String
        Try
            Dim queries As SqlDocQueries.QueryList = AsymmetricKeysDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Asymmetric_keys)
            ' Nothing is written when the key type has no query list, and General then returns
            ' Nothing as well.
            If queries Is Nothing Then Return Nothing
            ' With an empty selection, or with no rows for this database, the join leaves nothing
            ' and the empty page below is written.
            Dim selected As List(Of String) = AsymmetricKeysDocumenter.QueriesProxy.GetSelectedObjectIds("[Asymmetric Keys]")
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = ProcessQuery("AsymmetricKeys_Documentation", queries, QueryType.SimpleQuery, AsymmetricKeysDocumenter.DbName)
            ' Rows pass only when Asymmetric_Key_Id equals a selected id. The query is deferred,
            ' so it runs once for Count and again for the Select that builds the rows.
            results = (From item In results _
                       Join selectedId In selected On ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", item)) Equals selectedId _
                       Select item).AsEnumerable()

            If results.Count > 0 Then
                ' Building this element calls ProcessAsymmetric_keys2008 once per surviving row,
                ' so all 2008 detail files exist before the summary is saved at the Return below.
                Dim xe As XElement = New XElement("documentation_part", _
                                                  New XElement("summary", _
                                                               New XElement("data_row", _
                                                                            New XAttribute("number_of_elements", "4"), _
                                                                            New XAttribute("total_number_of_elements", "4")), _
                                                               New XElement("descriptor", _
                                                                            New XAttribute("column_header", "Name"), _
                                                                            New XAttribute("external_anchor", "Asymmetric_Key_Name"), _
                                                                            New XAttribute("external_anchor_value", "Name")), _
                                                               New XElement("caption", "Asymmetric Keys")), _
                                                  New XElement("data", _
                                                               New XElement("header", "Database"), _
                                                               New XElement("table", _
                                                                            New XAttribute("query", "Asymmetric_keys_Asymmetric_Keys_Query"), _
                                                                            New XElement("row", _
                                                                                         New XElement("column", String.Empty), _
                                                                                         New XElement("column", GetColumnHeader("AsymmetricKeys_Documentation", "Name", queries)), _
                                                                                         New XElement("column", GetColumnHeader("AsymmetricKeys_Documentation", "Owner", queries)), _
                                                                                         New XElement("column", GetColumnHeader("AsymmetricKeys_Documentation", "Algorithm", queries)), _
                                                                                         New XElement("column", GetColumnHeader("AsymmetricKeys_Documentation", "Key_Length", queries))), _
                                                                            results.Select(Function(row) New XElement("row", _
                                                                                                                      New XElement("value", _
                                                                                                                                   New XElement("icon", _
                                                                                                                                                New XAttribute("source", "images/asymmetric_key_small.png"), _
                                                                                                                                                New XAttribute("description", "Asymmetric key icon"))), _
                                                                                                                      New XElement("value", _
                                                                                                                                   New XComment("Link to the asymmetric key details"), _
                                                                                                                                   New XElement("link", _
                                                                                                                                                New XAttribute("external_anchor", ProcessAsymmetric_keys2008(row, queries)), _
                                                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Name", row)))), _
                                                                                                                      New XElement("value", _
                                                                                                                                   DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("Owner_Type", row)), _
                                                                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Owner_Id", row)), _
                                                                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Owner", row)), _
                                                                                                                                                                AsymmetricKeysDocumenter.QueriesProxy, 1)), _
                                                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Algorithm", row))), _
                                                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Key_Length", row))))))))

                Return DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, xe, AsymmetricKeysDocumenter.StoreDirectory.FullName, "Asymmetric_Keys_Asymmetric_Keys_Query.xml", False)
            End If

            ' Empty result: the summary block plus a text message instead of a table, saved under
            ' the same name as the populated page.
            Dim emptyXml As XElement = New XElement("documentation_part", _
                                                    New XElement("summary", _
                                                                 New XElement("data_row", _
                                                                              New XAttribute("number_of_elements", "4"), _
                                                                              New XAttribute("total_number_of_elements", "4")), _
                                                                 New XElement("descriptor", _
                                                                              New XAttribute("column_header", "Name"), _
                                                                              New XAttribute("external_anchor", "Asymmetric_Key_Name"), _
                                                                              New XAttribute("external_anchor_value", "Name")), _
                                                                 New XElement("caption", "Asymmetric Keys")), _
                                                    New XElement("data", _
                                                                 New XElement("header", "Database"), _
                                                                 "There are no asymmetric keys in this database."))

            Return DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, emptyXml, AsymmetricKeysDocumenter.StoreDirectory.FullName, "Asymmetric_Keys_Asymmetric_Keys_Query.xml", False)
        Catch ex As Exception
            ' Logged with the same message as the 2005 path, so the log entry alone does not show
            ' which version branch failed.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException("Documenter", "Unable to document the Asymmetric_keys", ex))
            ' Error page at the summary file name. An exception from this call is not caught in
            ' this method or in General.
            Return DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Asymmetric Keys"), AsymmetricKeysDocumenter.StoreDirectory.FullName, "Asymmetric_Keys_Asymmetric_Keys_Query.xml", False)
        End Try
    End Function

    ''' <summary>
    ''' Detail page for one key on SQL Server 2008. Permission handling, the column list, the file
    ''' name and the error handling match ProcessAsymmetric_keys. The properties table also offers
    ''' Provider_Type, Cryptographic_Provider_Guid and Cryptographic_Provider_Algid through
    ''' ReturnRowIfHasValue.
    ''' </summary>
    Private Function ProcessAsymmetric_keys2008(ByVal input As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByRef queries As SqlDocQueries.QueryList) As String
        Try
            ' Fetched once per key, as in the 2005 version, so every key scans the full permission
            ' result set.
            Dim results As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery("Asymmetric_keys_Permissions_Query", queries, QueryType.SimpleQuery, AsymmetricKeysDocumenter.DbName)
            ' Grantee, permission name and state triples for this key, sorted by grantee. Because
            ' arrays compare by reference, Distinct leaves content duplicates for the loop below
            ' to remove.
            Dim types = (From i In results _
                         Where ResultSetColumn.GetValue(ProcessColumn("Object_Id", i)) = ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)) _
                         Order By ResultSetColumn.GetValue(ProcessColumn("Grantee", i)) _
                         Select New String() {ResultSetColumn.GetValue(ProcessColumn("Grantee", i)), _
                                              ResultSetColumn.GetValue(ProcessColumn("Permission_Name", i)), _
                                              ResultSetColumn.GetValue(ProcessColumn("State_Desc", i))}).Distinct()

            ' Content-based removal of duplicates keeps only the first of two equal triples.
            ' ('guest', 'SELECT', 'DENY') and ('guest', 'SELECT', 'GRANT') both stay, because
            ' their states differ.
            Dim permissions As New List(Of List(Of String))
            For Each i In types
                Dim permission = New List(Of String)
                For Each j In i
                    permission.Add(j)
                Next
                Dim exists = False
                For Each j In permissions
                    If j.SequenceEqual(permission) Then exists = True : Exit For
                Next
                If exists = False Then
                    permissions.Add(permission)
                End If
            Next

            ' The same five column names as the 2005 detail page, passed in this order to
            ' ReturnObjectLevelPermissions.
            Dim columns = New List(Of String)
            columns.Add("Asymmetric_Key_thumbprint")
            columns.Add("Algorithm")
            columns.Add("Key_Length")
            columns.Add("Public_Key")
            columns.Add("Provider_Key_Name")

            ' The same layout as the 2005 detail page, with three extra provider rows after
            ' Attested_By, each handled by ReturnRowIfHasValue.
            Dim xml As XElement = New XElement("documentation_part", _
                                               New XElement("summary", _
                                                            New XElement("data_row", _
                                                                         New XAttribute("number_of_elements", "4"), _
                                                                         New XAttribute("total_number_of_elements", "4")), _
                                                            New XElement("descriptor", _
                                                                         New XAttribute("column_header", "Name"), _
                                                                         New XAttribute("external_anchor", "Asymmetric_Key_Details"), _
                                                                         New XAttribute("external_anchor_value", "Name")), _
                                                            New XElement("caption", "Asymmetric Key")), _
                                               New XElement("data", _
                                                            New XElement("header", _
                                                                         New XElement("icon", _
                                                                                      New XAttribute("source", "images/asymmetric_key.png"), _
                                                                                      New XAttribute("description", "Asymmetric key icon")), _
                                                                         "Asymmetric Key: ", _
                                                                         ResultSetColumn.GetValue(ProcessColumn("Name", input))), _
                                                            New XElement("section", "Properties"), _
                                                            New XElement("table", _
                                                                         New XAttribute("query", "Asymmetric_keys_Asymmetric_Keys_Query"), _
                                                                         New XAttribute("style", "properties"), _
                                                                         New XElement("row", _
                                                                                      New XElement("column", "Header"), _
                                                                                      New XElement("column", "Value")), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Name", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Name", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Asymmetric_Key_Id", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Owner", input))), _
                                                                                      New XElement("value", DocumenterHelper.LinkByOwner(ResultSetColumn.GetValue(ProcessColumn("Owner_Type", input)), _
                                                                                                                                         ResultSetColumn.GetValue(ProcessColumn("Owner_Id", input)), _
                                                                                                                                         ResultSetColumn.GetValue(ProcessColumn("Owner", input)), _
                                                                                                                                         AsymmetricKeysDocumenter.QueriesProxy, 2))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Key_Thumbprint", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Key_Thumbprint", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Algorithm", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Algorithm", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Key_Length", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Key_Length", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Private_Key_Encryption_Type", input))), _
                                                                                      New XElement("value", ResultSetColumn.GetValue(ProcessColumn("Private_Key_Encryption_Type", input)))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Public_Key", input))), _
                                                                                      New XElement("value", _
                                                                                                   New XElement("formatted", _
                                                                                                                New XAttribute("format", "binary"), _
                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Public_Key", input))))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("Sid", input))), _
                                                                                      New XElement("value", _
                                                                                                   New XElement("formatted", _
                                                                                                                New XAttribute("format", "binary"), _
                                                                                                                ResultSetColumn.GetValue(ProcessColumn("Sid", input))))), _
                                                                         New XElement("row", _
                                                                                      New XElement("value", ResultSetColumn.GetHeader(ProcessColumn("String_Sid", input))), _
                                                                                      New XElement("value", _
                                                                                                   New XElement("formatted", _
                                                                                                                New XAttribute("style", "wrap"), _
                                                                                                                ResultSetColumn.GetValue(ProcessColumn("String_Sid", input))))), _
                                                                         DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("Attested_By", input)), _
                                                                                                              ResultSetColumn.GetValue(ProcessColumn("Attested_By", input))), _
                                                                         DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("Provider_Type", input)), _
                                                                                                              ResultSetColumn.GetValue(ProcessColumn("Provider_Type", input))), _
                                                                         DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("Cryptographic_Provider_Guid", input)), _
                                                                                                              ResultSetColumn.GetValue(ProcessColumn("Cryptographic_Provider_Guid", input))), _
                                                                         DocumenterHelper.ReturnRowIfHasValue(ResultSetColumn.GetHeader(ProcessColumn("Cryptographic_Provider_Algid", input)), _
                                                                                                              ResultSetColumn.GetValue(ProcessColumn("Cryptographic_Provider_Algid", input)))), _
                                                            New XElement("section", "Extended Properties"), _
                                                            DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn("type", input)), _
                                                                                                    ResultSetColumn.GetValue(ProcessColumn("value", input))), _
                                                            New XElement("section", "Permissions"), _
                                                            DocumenterHelper.ReturnObjectLevelPermissions(permissions, input, results, columns, _
                                                                                                          AsymmetricKeysDocumenter.QueriesProxy, DocumenterHtml.HasErrors, "ASYMMETRIC KEY", _
                                                                                                          AsymmetricKeysDocumenter.DbName, AsymmetricKeysDocumenter.ServerVersion, "Asymmetric_Key_Id"), _
                                                            New XElement("note", _
                                                                         New XAttribute("format", "footer"), _
                                                                         "Generated by the SQL documenter"), _
                                                            New XElement("link", _
                                                                         New XAttribute("external_anchor", "Asymmetric_Keys_Index.xml"), _
                                                                         "Back to the asymmetric keys")))

            ' Saved as Assembly_Modules_ plus the key id, the same naming as the 2005 path, so
            ' both versions produce identical detail file names for the same key ids.
            DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, xml, AsymmetricKeysDocumenter.StoreDirectory.FullName, "Assembly_Modules_" & ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)).ToString & ".xml", False)
            ' Must match the file name saved above, since it becomes the anchor of the summary
            ' link.
            Return "Assembly_Modules_" & ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)).ToString & ".xml"
        Catch ex As Exception
            ' The failure is logged and flagged but not rethrown, so the summary keeps building
            ' for the remaining keys.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException("Documenter", "Unable to document the Asymmetric_key", ex))
            ' Error page under the key's own file name. If computing that name or saving fails
            ' too, the fallback below applies.
            Try
                DocumenterHelper.PathConcat(AsymmetricKeysDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Asymmetric Keys"), _
                   AsymmetricKeysDocumenter.StoreDirectory.FullName, "Assembly_Modules_" & ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)).ToString & ".xml", False)
                Return "Assembly_Modules_" & ResultSetColumn.GetValue(ProcessColumn("Asymmetric_Key_Id", input)).ToString & ".xml"
            Catch ex2 As Exception
                ' The returned value is used as the link anchor when no per-key file could be
                ' written.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try

    End Function
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Looks up a named column in one result row and never throws. A missing column or any
    ''' exception is logged with the column, query name, database and server version, HasErrors is
    ''' set, and Nothing is returned. Callers pass the result straight into ResultSetColumn.GetValue
    ''' or GetHeader.
    ''' </summary>
    Function ProcessColumn(ByRef column As String, _
                           ByRef rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As SqlDocQueries.ResultSetColumn
        ' Starts empty so the log message has a value even when reading the query name fails.
        Dim name As String = String.Empty
        Try
            ' QueryName is read before the null check on rs.Value. A row with no result set
            ' therefore throws here and is logged by the Catch with an empty query name.
            name = rs.Value.QueryName
            Dim c As Object = Nothing
            ' The lookup result is held as Object and cast on return.
            If rs.Value IsNot Nothing Then c = rs.Value.GetColumnByName(column)

            ' Missing column: the miss is logged and flagged, and execution still reaches the
            ' Return below, which gives Nothing.
            If c Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLibrary.ErrorLogger.Log(New DocumenterException("DocumenterHtml", _
                         String.Format("Could not find the {0} column for the {1} query in the {2} ({3})", _
                                       column, name, AsymmetricKeysDocumenter.DbName, AsymmetricKeysDocumenter.ServerVersion), Nothing))
            End If

            ' CType on a null Object yields Nothing, so both the found and the missing cases
            ' return through this line.
            Return CType(c, SqlDocQueries.ResultSetColumn)
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException("DocumenterHtml", _
                     String.Format("Could not find the {0} column for the {1} query in the {2} ({3})", _
                                   column, name, AsymmetricKeysDocumenter.DbName, AsymmetricKeysDocumenter.ServerVersion), ex))
        End Try

        ' Reached only after the Catch has logged an exception.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the rows of the named query for one database, keyed by integer. Only
    ''' QueryType.SimpleQuery is handled; any other type leaves res as Nothing, which is logged like
    ''' a missing query. Any exception from the lookups is logged and turns into Nothing, so callers
    ''' must cope with a null result.
    ''' </summary>
    Function ProcessQuery(ByRef query As String, ByRef queries As SqlDocQueries.QueryList, _
                          ByVal qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, SqlDocQueries.ResultSet)
        Try
            Dim res As Dictionary(Of Integer, SqlDocQueries.ResultSet) = Nothing
            If qt = QueryType.SimpleQuery Then
                ' The lookup chain goes from the query definition by name, to a SimpleResultQuery
                ' view of it, to that query's results for this database name. Every caller in this
                ' class passes the documenter's DbName.
                res = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery)().Results(DbName)
            End If
            ' A chain that completes but yields Nothing is logged without the query name; the
            ' Catch message below includes it.
            If res Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLibrary.ErrorLogger.Log(New DocumenterException("DocumenterHtml", _
                       "Unable to find the query in the queries", Nothing))
            End If
            Return res
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException("DocumenterHtml", _
                     String.Format("Unable to find the {0} query in the queries for {1}", _
                                     query, AsymmetricKeysDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a column header from the query's definition (QueryDetails.ResultSet), not from a
    ''' returned row, so headers need only the query list. Any failure along the chain is logged and
    ''' gives Nothing. XElement treats Nothing as no content, so the summary header row gets an
    ''' empty column element.
    ''' </summary>
    Private Function GetColumnHeader(ByRef query As String, ByRef column As String, ByRef queries As SqlDocQueries.QueryList) As String
        Try
            Dim name As String = queries.QueryDictionary(query).QueryDetails.ResultSet.GetColumnByName(column).Header
            Return name
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException("DocumenterHTML", _
                String.Format("Unable to get the column {1} from the {0} query for database {2} version {3}.", _
                              query, column, AsymmetricKeysDocumenter.DbName, AsymmetricKeysDocumenter.ServerVersion), ex))
        End Try
        Return Nothing
    End Function

#End Region

End Class
