' Builds the HTML documentation for database messages: a listing page of the selected messages and
' one detail page per message, both written under the documenter's store directory. General
' fetches the message queries and keeps only rows whose L_SQLText value is among the selected
' object ids. While General builds each listing row, it calls Details, which writes that message's
' page and returns the relative link used as the row's anchor. ProcessQuery, ProcessColumn and
' GetReferenceHeader wrap lookups into query results; each logs failures, sets the shared
' DocumenterHtml.HasErrors flag and returns Nothing instead of throwing. The DocumenterHtml given
' to the constructor supplies the database name, server version, queries proxy and output
' directory used throughout.
Imports SqlDocQueries

Public Class MessageTypes
    ''' <summary>
    ''' Set only by the constructor and read by every method for DbName, ServerVersion, QueriesProxy
    ''' and StoreDirectory.
    ''' </summary>
    Private MessageTypesDocumenter As DocumenterHtml = Nothing
    Sub New(ByRef doc As DocumenterHtml)
        Me.MessageTypesDocumenter = doc
    End Sub
    ''' <summary>
    ''' Looks up one named column in a result row. A missing column does not throw here: it is
    ''' logged with the query name, database and server version, HasErrors is raised, and Nothing is
    ''' returned. Source is filled first so the error text can name the query.
    ''' </summary>
    Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        Dim res As ResultSetColumn
        Dim Source As String = String.Empty
        Try
            Source = rs.Value.QueryName
            Dim col = If(rs.Value Is Nothing, Nothing, rs.Value.GetColumnByName(column))
            If col Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLibrary.ErrorLogger.Log(New DocumenterException(L_MissingColumn, [String].Format(L_MissingColumnMsg, column, Source, Me.MessageTypesDocumenter.DbName, Me.MessageTypesDocumenter.ServerVersion)))
            End If
            res = col
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ' The exception path formats L_MissingColumnMsgHelp rather than L_MissingColumnMsg and
            ' attaches the caught exception to the logged error.
            ErrorLibrary.ErrorLogger.Log(New DocumenterException(L_MissingColumn, [String].Format(L_MissingColumnMsgHelp, column, Source, Me.MessageTypesDocumenter.DbName, Me.MessageTypesDocumenter.ServerVersion), ex))
            Return Nothing
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the result sets of a named query for the given database, keyed by integer. Only
    ''' QueryType.SimpleQuery is handled; any other type leaves r as Nothing, which is logged as
    ''' having no result sets. A key missing from QueryDictionary or a failing query throws; the
    ''' error is logged with the query name and server version, and Nothing is returned.
    ''' </summary>
    Function ProcessQuery(ByRef query As String, ByRef queries As QueryList, ByVal qt As QueryType, ByRef DbName As String) As Dictionary(Of Integer, ResultSet)
        Dim res As Dictionary(Of Integer, ResultSet)
        Try
            Dim r As Dictionary(Of Integer, ResultSet) = Nothing

            Select Case qt
                Case QueryType.SimpleQuery
                    ' QueryAs views the stored query as a simple result query, and Results(DbName)
                    ' supplies its result sets for that database.
                    r = queries.QueryDictionary(query).QueryAs(Of SqlDocQueries.Query.Queries.SimpleResultQuery).Results(DbName)
            End Select

            ' A Nothing result is logged here but is still returned to the caller.
            If r Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLibrary.ErrorLogger.Log(New DocumenterException(L_NoResultSets, L_NoResultSetsMsg))
            End If
            res = r
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException(L_NoResultSets, [String].Format(L_SqlException, query, Me.MessageTypesDocumenter.ServerVersion), ex))
            Return Nothing
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Reads the display header of column c from the result-set definition of query q; the listing
    ''' uses it for its column titles. If the query or column is missing, the exception is logged
    ''' with both names and Nothing is returned, so page generation continues.
    ''' </summary>
    Private Function GetReferenceHeader(ByRef q As String, ByRef c As String, ByRef Queries As QueryList) As String
        Dim res As String

        Try
            Dim tmpHeader As String = Queries.QueryDictionary(q).QueryDetails.ResultSet.GetColumnByName(c).Header
            res = tmpHeader
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New DocumenterException(L_MissingHeader, [String].Format(L_MissingHeaderMsg, q, c, Me.MessageTypesDocumenter.DbName, Me.MessageTypesDocumenter.ServerVersion), ex))
            Return Nothing
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Writes the messages listing page and returns the value DocumenterHelper.PathConcat returns
    ''' for it. The only early exit is when no queries exist for the Messages type; then nothing is
    ''' written and Nothing is returned.
    ''' </summary>
    Function General() As String
        Dim res As String

        Try
            Dim Rows As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))
            Dim q = MessageTypesDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Messages)

            If q Is Nothing Then
                Return Nothing
            End If

            ' The selected ids stored under L_TempResultsSetId decide which messages get
            ' documented.
            Dim sel = MessageTypesDocumenter.QueriesProxy.GetSelectedObjectIds(L_TempResultsSetId)
            ' Inner join on each row's L_SQLText value: a row with no matching selected id is
            ' dropped, and an id listed twice yields its row twice. The join is deferred, so
            ' Rows.Count and the later Rows.Select each enumerate it again and rerun the key
            ' lookups, though ProcessQuery itself runs once.
            Rows = ProcessQuery(L_MessagesQuery, q, QueryType.SimpleQuery, MessageTypesDocumenter.DbName) _
               .Join(sel,
                     Function(row) ProcessColumn(L_SQLText, row).GetValue,
                     Function(string_id) string_id,
                     Function(row, string_id) row)


            ' With at least one selected message the table page is built; otherwise a page holding
            ' the no-message text is written under the same file name.
            If Rows.Count > 0 Then

                ' Evaluating this literal calls Details for every row, so each detail page is
                ' written to disk as a side effect of producing its anchor href. Header titles
                ' come from the query definition and cell values from each row. The first column
                ' holds only the icon, which is why its header cell is empty.
                Dim Script = <Page>
                                 <Head>
                                     <Meta name=<%= L_MetaName %> content=<%= L_MetaContent %>/>
                                     <Link rel=<%= L_StyleRel %> href=<%= L_StyleSheet %> type=<%= L_StyleType %>/>
                                     <Title><%= L_ReturnText %></Title>
                                 </Head>
                                 <Body>
                                     <Heading><%= L_MessagesHeading %></Heading>
                                     <Table>
                                         <Row>
                                             <HeaderCell></HeaderCell>
                                             <HeaderCell><%= GetReferenceHeader(L_MessagesQuery, L_MessageName, q) %></HeaderCell>
                                             <HeaderCell><%= GetReferenceHeader(L_MessagesQuery, L_OwnerName, q) %></HeaderCell>
                                             <HeaderCell><%= GetReferenceHeader(L_MessagesQuery, L_MessageInfo, q) %></HeaderCell>
                                             <HeaderCell><%= GetReferenceHeader(L_MessagesQuery, "Message_Description", q) %></HeaderCell>
                                         </Row>
                                         <%= Rows.Select(Function(row) <Row>
                                                                           <Cell><Image src=<%= L_MessageIcon %> alt=<%= L_MessageIconAlt %>/></Cell>
                                                                           <Cell><Anchor href=<%= Details(row, q) %>><%= ProcessColumn(L_MessageName, row).GetValue %></Anchor></Cell>
                                                                           <Cell><%= DocumenterHelper.LinkByOwner(ProcessColumn(L_OwnerId, row).GetValue,
                                                                                                                  ProcessColumn(L_OwnerType, row).GetValue,
                                                                                                                  ProcessColumn(L_OwnerName, row).GetValue,
                                                                                                                  MessageTypesDocumenter.QueriesProxy, 1) %></Cell>
                                                                           <Cell><%= ProcessColumn(L_MessageInfo, row).GetValue %></Cell>
                                                                           <Cell><%= ProcessColumn("Message_Description", row).GetValue %></Cell>
                                                                       </Row>) %>
                                     </Table>
                                 </Body>
                             </Page>


                res = DocumenterHelper.PathConcat(MessageTypesDocumenter.DbName, Script, MessageTypesDocumenter.StoreDirectory.FullName, "Messages Script.html", False)
            Else
                Dim Script = <Page>
                                 <Head>
                                     <Meta name=<%= L_MetaName %> content=<%= L_MetaContent %>/>
                                     <Link rel=<%= L_StyleRel %> href=<%= L_StyleSheet %> type=<%= L_StyleType %>/>
                                     <Title><%= L_ReturnText %></Title>
                                 </Head>
                                 <Body>
                                     <Heading><%= L_HomeText %></Heading>
                                     <%= L_No_Message_Was_Found_As_Primary %>
                                 </Body>
                             </Page>


                res = DocumenterHelper.PathConcat(MessageTypesDocumenter.DbName, Script, MessageTypesDocumenter.StoreDirectory.FullName, "Messages Script.html", False)
            End If

        Catch ex As Exception
            ' Any exception raised while building the listing replaces the whole page with the
            ' generic error page under the same file name, and that result is returned.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException("Sql Documentor", L_ErrorCreatingMessagesObject, ex))
            res = DocumenterHelper.PathConcat(MessageTypesDocumenter.DbName, DocumenterHelper.ReturnErrorPage(L_ReturnText), MessageTypesDocumenter.StoreDirectory.FullName, "Messages Script.html", False)
        End Try
        Return res
    End Function


    ''' <summary>
    ''' Writes one message's detail page into the Messages subfolder and returns its relative link
    ''' for the listing anchor. The language query is run again for every message, then filtered to
    ''' rows whose L_MessageId equals this message's L_SQLText value.
    ''' </summary>
    Function Details(ByRef row As KeyValuePair(Of Integer, ResultSet), ByRef Queries As QueryList) As String
        Try
            ' The copy is needed because VB lambdas cannot capture a ByRef parameter, and the
            ' Where lambda below reads this row.
            Dim currentRow = row
            Dim results = ProcessQuery(L_MessageLanguages, Queries, QueryType.SimpleQuery, MessageTypesDocumenter.DbName)
            ' Language rows are sorted by alias and projected into three-value arrays of alias,
            ' message text and language message id.
            Dim l = results _
                   .Where(Function(lanRow) ProcessColumn(L_MessageId, lanRow).GetValue = ProcessColumn(L_SQLText, currentRow).GetValue) _
                   .OrderBy(Function(lanRow) ProcessColumn(L_Langauge_Alias, lanRow).GetValue) _
                   .Select(Function(lanRow) {ProcessColumn(L_Langauge_Alias, lanRow).GetValue, ProcessColumn(L_MessageText, lanRow).GetValue, ProcessColumn(L_LanguageMessageId, lanRow).GetValue}) _
                   .Distinct

            ' Unique triples, kept in alias order. Each triple is held as a list of strings so
            ' that SequenceEqual can compare entries element by element; for example, rows (en,
            ' Hello, 1), (en, Hello, 1), (fr, Bonjour, 2) leave two entries.
            Dim languages As New List(Of List(Of String))

            For Each lan In l
                Dim t As New List(Of String)
                ' The As String loop variable converts each projected value to String, so triples
                ' compare by text.
                For Each a As String In lan
                    t.Add(a)
                Next

                Dim found As Boolean = False

                ' Linear search keeps the first occurrence and drops exact repeats; the work grows
                ' with the square of the number of language rows per message.
                For Each s In languages
                    If s.SequenceEqual(t) Then
                        found = True
                        Exit For
                    End If
                Next

                If Not found Then
                    languages.Add(t)

                End If

            Next

            ' These five column keys go to DocumenterHelper.ReturnObjectLevelPermissions, together
            ' with the deduplicated languages and the raw language results.
            Dim ids As New List(Of String)
            ids.Add(L_MessageText_Object_ID)
            ids.Add(L_PermissionGrantee)
            ids.Add(L_PermissionType)
            ids.Add(L_PermissionState)
            ids.Add(L_PermissionGrantor)

            ' The detail page uses the details style sheet and title. Its owner and language links
            ' pass level 2 where the listing passes 1, and the page is written one folder below
            ' the listing. The description comes from the extended property keyed by the
            ' L_Message_Type value; the permissions section and the message definition rendered as
            ' SQL follow it.
            Dim Messages = <Page>
                               <Head>
                                   <Meta name=<%= L_MetaName %> content=<%= L_MetaContent %>/>
                                   <Link rel=<%= L_StyleRel %> href=<%= L_DetailsStyleSheet %> type=<%= L_StyleType %>/>
                                   <Title><%= L_DetailsPageTitle %></Title>
                               </Head>
                               <Body>
                                   <Heading><Image src=<%= L_DetailsIcon %> alt=<%= L_MessageIconAlt %>/><%= L_DetailsHeading %><%= ProcessColumn(L_MessageName, row).GetValue %></Heading>
                                   <SubHeading><%= L_PropertiesHeading %></SubHeading>
                                   <Table class=<%= L_MessagesQuery %>>
                                       <Row>
                                           <HeaderCell><%= L_PropertyHeader %></HeaderCell>
                                           <HeaderCell><%= L_ValueHeader %></HeaderCell>
                                       </Row>
                                       <Row>
                                           <Cell><%= ProcessColumn(L_MessageName, row).GetHeader %></Cell>
                                           <Cell><%= ProcessColumn(L_MessageName, row).GetValue %></Cell>
                                       </Row>
                                       <Row>
                                           <Cell><%= ProcessColumn(L_SQLText, row).GetHeader %></Cell>
                                           <Cell><%= ProcessColumn(L_SQLText, row).GetValue %></Cell>
                                       </Row>
                                       <Row>
                                           <Cell><%= ProcessColumn(L_OwnerName, row).GetHeader %></Cell>
                                           <Cell><%= DocumenterHelper.LinkByOwner(ProcessColumn(L_OwnerId, row).GetValue,
                                                                                  ProcessColumn(L_OwnerType, row).GetValue,
                                                                                  ProcessColumn(L_OwnerName, row).GetValue,
                                                                                  MessageTypesDocumenter.QueriesProxy, 2) %></Cell>
                                       </Row>
                                       <Row>
                                           <Cell><%= ProcessColumn(L_MessageDetail, row).GetHeader %></Cell>
                                           <Cell><%= ProcessColumn(L_MessageDetail, row).GetValue %></Cell>
                                       </Row>
                                       <Row>
                                           <Cell><%= ProcessColumn(L_Language_Alias, row).GetHeader %></Cell>
                                           <Cell><%= DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ProcessColumn(L_Language_ID, row).GetValue,
                                                                                                         L_LanguageType,
                                                                                                         ProcessColumn(L_Language_Alias, row).GetValue,
                                                                                                         MessageTypesDocumenter.QueriesProxy, DocumenterHtml.HasErrors, L_ID,
                                                                                                         "Sql_Document_CodeReview", 2) %></Cell>
                                       </Row>
                                   </Table>
                                   <SubHeading><%= L_DescriptionHeading %></SubHeading>
                                   <%= DocumenterHelper.ReturnExtendedProperty(ProcessColumn(L_Message_Type, row).GetValue, ProcessColumn("Message_Description", row).GetValue) %>
                                   <SubHeading><%= L_PermissionsHeading %></SubHeading>
                                   <%= DocumenterHelper.ReturnObjectLevelPermissions(languages, row, results, ids,
                                                                                     MessageTypesDocumenter.QueriesProxy,
                                                                                     DocumenterHtml.HasErrors,
                                                                                     L_DatabasePermission,
                                                                                     MessageTypesDocumenter.DbName,
                                                                                     MessageTypesDocumenter.ServerVersion,
                                                                                     L_SQLText) %>
                                   <%= DocumenterHelper.ReturnSql(ProcessColumn(L_MessageDefinition, row).GetValue) %>
                                   <Script file=<%= L_ScriptSource %>><%= L_ScriptText %></Script>
                                   <Anchor href=<%= L_HomeLink %>><%= L_HomeText %></Anchor>
                               </Body>
                           </Page>

            ' The file is stored with a backslash path, but the returned href uses a forward
            ' slash. For example, an L_SQLText value of 50001 gives Messages\50001.html on disk
            ' and Messages/50001.html as the link.
            DocumenterHelper.PathConcat(MessageTypesDocumenter.DbName, Messages, MessageTypesDocumenter.StoreDirectory.FullName, "Messages\" & ProcessColumn(L_SQLText, row).GetValue & ".html", False)
            Return "Messages/" & ProcessColumn(L_SQLText, row).GetValue & ".html"
        Catch ex As Exception
            ' On failure the message still gets a page: the generic error page is written under
            ' the same name and its link is returned, so the listing anchor points at a file that
            ' is written.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException("Sql_Document_General_Failure", "Sql_Document_CodeReview", ex))
            Try
                DocumenterHelper.PathConcat(MessageTypesDocumenter.DbName, DocumenterHelper.ReturnErrorPage(L_ReturnText), MessageTypesDocumenter.StoreDirectory.FullName, "Messages\" + ProcessColumn(L_SQLText, row).GetValue.ToString + ".html", False)
                Return "Messages/" + ProcessColumn(L_SQLText, row).GetValue.ToString + ".html"
            Catch exNested As Exception
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

End Class
