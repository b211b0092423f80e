' Generates the HTML pages that document database actions. ReturnActionsContents fetches the
' action query list and keeps only the result sets whose p column matches an id from
' GetSelectedObjectIds. It then wraps ReturnActionsList's output in a full page saved through
' PathConcat. ReturnActionsHeader builds a summary table whose body holds, in key order, the
' string that each CreateActionsResultSet call returns after it writes that action's detail page.
' CreateActionsResultSet and ReturnActionsContents catch failures, set DocumenterHtml.HasErrors,
' log a SqlDocException and return an error page in place of the normal one.
Imports SqlDocQueries
Imports SqlDocQueries.ResultSetColumn
Imports SqlTools

Partial Public Class ServerQueries


    ''' <summary>
    ''' Get the header to the Actions table
    ''' </summary>
    ''' <param name="rs">Result Sets from the queries executed</param>
    ''' <returns>XElement</returns>
    Private Function ReturnActionsHeader(ByRef rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), _
                                         ByVal r As QueryList) As XElement
        ' Every XName is made in the empty namespace, so the generated tags serialize with no
        ' prefix or xmlns declaration.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _table As XName = ns.GetName(Resources.Html.Tag.table)
        Dim _tr As XName = ns.GetName(Resources.Html.Tag.tr)
        Dim _th As XName = ns.GetName(Resources.Html.Tag.th)
        Dim _head As XName = ns.GetName(Resources.Html.Tag.head)
        Dim _body As XName = ns.GetName(Resources.Html.Tag.body)
        Dim _tableBig As XName = ns.GetName(Resources.Html.Attributes.StylePadding11)
        Dim _custom As XName = ns.GetName(Resources.Html.Attributes.StylePadding4)
        Dim _width As XName = ns.GetName(Resources.Html.Attributes.Width_150)
        Dim _details As XName = ns.GetName(Resources.Html.Attributes.Width_75)

        ' Count enumerates rs once and the body query enumerates it again, so a lazily filtered
        ' sequence is evaluated twice. An empty sequence returns the parsed Class_None markup in
        ' place of a table.
        If rs.Count > 0 Then
            Dim table As New XElement(_table)
            table.Add(New XAttribute(_tableBig, Resources.Docs.Table))
            With table
                ' The head holds a single header row of three cells: Action, Size and Details.
                .Add(New XElement(_head, String.Empty, _
                            New XElement(_tr, _
                                    New XElement(_th, Resources.Html.Text.Action, _
                                        New XAttribute(_custom, Resources.Html.Text.Action)), _
                                    New XElement(_th, Resources.Html.Text.Size, _
                                        New XAttribute(_width, "70")), _
                                    New XElement(_th, Resources.Html.Text.Details, _
                                        New XAttribute(_width, "90")))))
                ' XElement's constructor iterates the query at once, so CreateActionsResultSet
                ' runs once per result set while the table is built, and each returned string
                ' becomes text in the body. Ordering by key means keys 3, 1, 2 produce entries for
                ' 1, 2, 3.
                .Add(New XElement(_body, _
                        From res In rs _
                            Order By res.Key Ascending _
                                         Select CreateActionsResultSet(res, r)))
            End With
            Return table
        Else
            Return XElement.Parse(Resources.Html.Text.Class_None)
        End If
    End Function

    ''' <summary>
    ''' Get the header to the Action Information table
    ''' </summary>
    ''' <param name="rs">Result Sets from the queries executed</param>
    ''' <returns>string</returns>
    Private Function CreateActionsResultSet(ByVal rs As KeyValuePair(Of Integer, ResultSet), _
                                            ByVal r As QueryList) As String
        ' Builds one action's detail table from the single result set rs and writes it to disk. It
        ' returns the path string from PathConcat, which ReturnActionsHeader places in the summary
        ' table.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _column As XName = ns.GetName(Resources.Html.Tag.column)
        Dim _data As XName = ns.GetName(Resources.Html.Tag.data)
        Dim _row As XName = ns.GetName(Resources.Html.Tag.row)
        Dim _table As XName = ns.GetName(Resources.Html.Tag.table)
        Dim _thead As XName = ns.GetName(Resources.Html.Tag.thead)
        Dim _tbody As XName = ns.GetName(Resources.Html.Tag.tbody)
        Dim _th As XName = ns.GetName(Resources.Html.Tag.th)
        Dim _td As XName = ns.GetName(Resources.Html.Tag.td)
        Dim _head As XName = ns.GetName(Resources.Html.Tag.head)
        Dim _body As XName = ns.GetName(Resources.Html.Tag.body)

        Dim _span As XName = ns.GetName(Resources.Html.Tag.span)
        Dim _one As XName = ns.GetName(Resources.Css.class_one)
        Dim _two As XName = ns.GetName(Resources.Css.class_two)

        Dim _link As XName = ns.GetName(Resources.Html.Tag.a)
        Dim _href As XName = ns.GetName(Resources.Html.Attributes.href)
        Dim _align As XName = ns.GetName(Resources.Html.Attributes.align)
        Dim _end As XName = ns.GetName(Resources.Html.Align.End)
        Dim _custom As XName = ns.GetName(Resources.Html.Attributes.StylePadding4)
        Dim _colgroup As XName = ns.GetName(Resources.Html.Tag.colgroup)
        Dim _width As XName = ns.GetName(Resources.Html.Attributes.Width_150)
        Dim _details As XName = ns.GetName(Resources.Html.Attributes.Width_75)
        Try
            ' Runs the ActionOne query against the current database before the table is built; any
            ' exception from here on goes to the fallback path below.
            Dim results As Dictionary(Of Integer, ResultSet) = ProcessQuery(Resources.Sql.sb, r, QueryType.ActionOne, _Documenter.DbName, Nothing)
            Dim table As New XElement(_table)
            With table
                ' The column group fixes widths of 60, 120 and 20 for the three columns.
                .Add(New XElement(_colgroup, _
                                  New XElement(_column, _
                                               New XAttribute(_width, "60")), _
                                  New XElement(_column, _
                                               New XAttribute(_width, "120")), _
                                  New XElement(_column, _
                                               New XAttribute(_width, "20"))))
                ' The head has two rows: the aa column's header name beside an empty cell, then
                ' aa's value beside an empty cell. Each filled cell repeats its text as the value
                ' of the padding style attribute.
                .Add(New XElement(_head, _
                        New XElement(_row, _
                            New XElement(_th, String.Empty, _
                                New XAttribute(_custom, Resources.Docs.TableAction)), _
                            New XElement(_th, GetHeader(ProcessColumn(Resources.Sql.aa, rs)), _
                                New XAttribute(_custom, GetHeader(ProcessColumn(Resources.Sql.aa, rs))))), _
                                New XElement(_row, _
                                    New XElement(_td, String.Empty, _
                                        New XAttribute(_custom, Resources.Docs.TableProcedure)), _
                                    New XElement(_td, GetValue(ProcessColumn(Resources.Sql.aa, rs)), _
                                        New XAttribute(_custom, GetValue(ProcessColumn(Resources.Sql.aa, rs)))))))
                ' Description row, filled from the value of the p column.
                .Add(New XElement(_row, _
                                  New XElement(_td, String.Empty, _
                                               New XAttribute(_custom, Resources.Docs.TableDescription)), _
                                  New XElement(_td, GetValue(ProcessColumn(Resources.Sql.p, rs)), _
                                               New XAttribute(_custom, GetValue(ProcessColumn(Resources.Sql.p, rs))))))
                ' The last row carries only the TableAction label and an empty cell.
                .Add(New XElement(_row, _
                                New XElement(_td, Resources.Docs.TableAction, _
                                    New XAttribute(_custom, Resources.Docs.TableAction)), _
                                New XElement(_td)))
            End With
            ' Saved under the database name in the store directory, with a name joining
            ' Folder.Actions and Resources.Docs.sql; False is passed here, where
            ' ReturnActionsContents passes True.
            Return PathConcat(_Documenter.DbName, table, _Documenter.StoreDirectory.FullName, _
                                Resources.Docs.Folder.Actions & Resources.Docs.sql, False)
        Catch ex As Exception
            ' Marks the run as having errors and logs the failure before trying a fallback page.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary. _
                                SqlDocException(Resources.Errors.TableLog, _
                                                Resources.Errors.Table, ex))
            ' The fallback name joins ActionsAction, this action's p value and the HTML extension,
            ' so a p value of 12 gives ActionsAction + "12" + extension. The nested Try also
            ' catches failures in this fallback, for example when the p value cannot be read from
            ' rs.
            Try
                Return PathConcat(_Documenter.DbName.ToString, ReturnErrorPage(Resources.Sql.aa), _
                                   _Documenter.StoreDirectory.FullName, Resources.Docs.Folder.ActionsAction & _
                                   GetValue(ProcessColumn(Resources.Sql.p, rs)).ToString & Resources.Html.Extension)
            Catch eex As Exception
                ' If even the fallback page cannot be produced, the main error page is returned.
                Return ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Build the Actions contents page
    ''' </summary>
    ''' <returns>string</returns>
    Private Function ReturnActionsContents() As String
        ' Builds the top-level Actions contents page and returns the path PathConcat gives for it,
        ' or Nothing when no action query list exists.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _html As XName = ns.GetName(Resources.Html.Tag.html)
        Dim _head As XName = ns.GetName(Resources.Html.Tag.head)
        Dim _link As XName = ns.GetName(Resources.Html.Tag.link)
        Dim _rel As XName = ns.GetName(Resources.Html.Attributes.rel)
        Dim _type As XName = ns.GetName(Resources.Html.Attributes.type)
        Dim _meta As XName = ns.GetName(Resources.Html.Tag.meta)
        Dim _httpEquiv As XName = ns.GetName(Resources.Html.Attributes.httpEquiv)
        Dim _content As XName = ns.GetName(Resources.Html.Attributes.content)
        Dim _name As XName = ns.GetName(Resources.Html.Attributes.name)
        Dim _title As XName = ns.GetName(Resources.Html.Tag.title)
        Dim _body As XName = ns.GetName(Resources.Html.Tag.body)
        Dim _heading As XName = ns.GetName(Resources.Html.Tag.h1)
        Try
            Dim q As QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Actions)
            ' With no query list there is nothing to document, so no page is written and the
            ' caller receives Nothing.
            If q Is Nothing Then Return Nothing

            Dim ids As List(Of String) = _Documenter.QueriesProxy. _
                                            GetSelectedObjectIds(Resources.Sql.aa)
            Dim _Rs As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = _
                                                ProcessQuery(Resources.Sql.aa, q, QueryType.SimpleQuery, _Documenter.DbName, Nothing)
            ' The inner join keeps only result sets whose p value equals one of ids. A result set
            ' whose id is absent is dropped, and an id listed twice makes its result set appear
            ' twice. The join is deferred until the sequence is enumerated.
            _Rs = From res In _Rs Join objectId In ids On GetValue(ProcessColumn(Resources.Sql.p, res)) _
                                                                       Equals objectId Select res

            ' The page head links the stylesheet and sets the meta tag and title; the body is an
            ' h1 heading followed by the list that ReturnActionsList builds.
            Dim actions As New XElement(_html, _
                                New XElement(_head, _
                                    New XElement(_link, _
                                        New XAttribute(_rel, Resources.Html.Head.LinkRel), _
                                        New XAttribute(_type, Resources.Html.Head.LinkType)), _
                                    New XElement(_meta, _
                                        New XAttribute(_httpEquiv, Resources.Html.Head.MetaHttpEquiv), _
                                        New XAttribute(_content, Resources.Html.Head.ActionsMetaContent), _
                                        New XAttribute(_name, Resources.Html.Head.MetaName)), _
                                    New XElement(_title, Resources.Docs.ActionsTitle)), _
                                New XElement(_body, _
                                    New XElement(_heading, Resources.Docs.ActionsHeading), _
                                    ReturnActionsList(_Rs, q)))

            ' Saved with an empty database name under the Resources.Docs.Action name, unlike the
            ' per-action pages, which use the database name.
            Return PathConcat(String.Empty, actions, _Documenter.StoreDirectory.FullName, _
                                         Resources.Docs.Action, True)
        Catch ex As Exception
            ' On any failure the error is logged and an error page is saved at the same path the
            ' normal page would use.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException(Resources.Errors.TableLog, _
                                                                          Resources.Errors.Table, ex))
            Return PathConcat(String.Empty, ReturnErrorPage(Resources.Sql.aa), _
                               _Documenter.StoreDirectory.FullName, Resources.Docs.Action, True)
        End Try
    End Function

End Class
