' Builds the "views" story page for the documented database as an XML tree and passes it to
' DocumenterHelper.PathConcat together with the store directory and the relative path
' "store\content\story.html". The view queries come from ViewsDocumenter.QueriesProxy. The
' "views-definition" query runs through ProcessQuery, and only results whose integer key, as a
' string, matches a selected object id are kept. When at least one result survives, the page gets
' a header, a row of column-header paragraphs and one text element per view, whose content is the
' output of Transform with HtmlWriter.Xslt. Otherwise an "empty content" page is built, and any
' exception turns into a logged error page sent to the same path.
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports SqlDocQueries

Partial Public Class Views

    ''' <summary>
    ''' Returns whatever PathConcat returns for the built page, or Nothing when the proxy yields no
    ''' view query list, in which case no page is produced and nothing is logged.
    ''' </summary>
    Private Function WriteViewsStoryPage() As String
        Dim views As QueryList
        Dim selectedIds As List(Of String)
        ' Each pair links an integer object id to its ResultSet; the id is compared as text
        ' against the selected ids, so its string form must match theirs exactly.
        Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))
        ' XNamespace.Get(String.Empty) is the empty namespace, so every XName built from it is a
        ' plain unqualified local name such as "story" or "div".
        Dim namespaceNs As XNamespace = XNamespace.Get(String.Empty)
        Dim nameStory As XName = namespaceNs.GetName("story")
        Dim nameHd As XName = namespaceNs.GetName("header")
        Dim nameImg As XName = namespaceNs.GetName("img")
        Dim nameSrc As XName = namespaceNs.GetName("src")
        Dim nameAlt As XName = namespaceNs.GetName("alt")
        Dim nameA As XName = namespaceNs.GetName("a")
        Dim nameHref As XName = namespaceNs.GetName("href")
        Dim nameCls As XName = namespaceNs.GetName("class")
        Dim nameTitle As XName = namespaceNs.GetName("title")
        Dim nameCaption As XName = namespaceNs.GetName("caption")
        Dim nameDiv As XName = namespaceNs.GetName("div")
        Dim nameSubCaption As XName = namespaceNs.GetName("subcaption")
        ' Both nameDiv and nameDivLnk resolve to the local name "div", so the inner link block is
        ' also a div element, told apart only by its id attribute.
        Dim nameDivLnk As XName = namespaceNs.GetName("div")
        Dim nameId As XName = namespaceNs.GetName("id")
        Dim nameLnk As XName = namespaceNs.GetName("lnk")
        Dim namePar As XName = namespaceNs.GetName("par")
        Dim nameText As XName = namespaceNs.GetName("text")
        Dim namePre As XName = namespaceNs.GetName("pre")
        Dim nameTellMore As XName = namespaceNs.GetName("tellmore")
        Dim nameEmptyGallery As XName = namespaceNs.GetName("emptygallery")
        Dim nameEmpty As XName = namespaceNs.GetName("empty")
        Try
            ' A Nothing list ends the method at once, before the selected ids are read or any
            ' query runs.
            views = ViewsDocumenter.QueriesProxy.GetQueries(DocumentedTypes.Views)
            If views Is Nothing Then
                Return Nothing
            End If
            ' The "views" key picks the ids chosen for views; if this returns Nothing, the Join
            ' below throws ArgumentNullException and control falls to the Catch block.
            selectedIds = ViewsDocumenter.QueriesProxy.GetSelectedObjectIds("views")
            ' Runs "views-definition" as a simple query against ViewsDocumenter.DbName; the last
            ' argument is passed as Nothing.
            results = ProcessQuery("views-definition", views, QueryType.Simple, ViewsDocumenter.DbName, Nothing)
            ' Join is an inner join that keeps the result x once per matching selected id, so
            ' unselected views drop out and a repeated id repeats its view. For example, keys 3,
            ' 7, 9 with selected ids "7", "9", "9" give keys 7, 9, 9. The join is deferred:
            ' Count() below enumerates it, and the Select in the page enumerates it again.
            results = results.Join(selectedIds, Function(x) CStr(x.Key), Function(y) y, Function(x, y) x).AsEnumerable()
            ' Zero matches, either because the query returned nothing or because no returned id
            ' was selected, lead to the empty-content page instead.
            If results.Count() > 0 Then
                ' The header holds the view icon, a "home" link to index.html and the "views"
                ' caption. The body div holds the subcaption and the "views-definition" div, which
                ' contains the lnk block with one blank paragraph followed by seven column-header
                ' paragraphs, all built by ViewsColumnHeader from the same query list. The
                ' sequence from results.Select is passed as further content of that div, so each
                ' per-view text element becomes a sibling of lnk, not a child of it.
                Return DocumenterHelper.PathConcat(ViewsDocumenter.DbName, New XElement(nameStory,
                                                                             New XElement(nameHd,
                                                                                          New XElement(nameImg,
                                                                                                       New XAttribute(nameSrc, "story/ico_mini_view.gif"),
                                                                                                       New XAttribute(nameAlt, "views")
                                                                                                      ),
                                                                                          New XElement(nameA,
                                                                                                       New XAttribute(nameHref, "index.html"),
                                                                                                       New XAttribute(nameCls, "home"),
                                                                                                       New XAttribute(nameTitle, "back to index")
                                                                                                      ),
                                                                                          New XElement(nameCaption,
                                                                                                       "views"
                                                                                                      )
                                                                                         ),
                                                                             New XElement(nameDiv,
                                                                                          New XElement(nameSubCaption,
                                                                                                       "views"
                                                                                                      ),
                                                                                          New XElement(nameDivLnk,
                                                                                                       New XAttribute(nameId, "views-definition"),
                                                                                                       New XElement(nameLnk,
                                                                                                                    New XElement(namePar,
                                                                                                                                 String.Empty
                                                                                                                                ),
                                                                                                                    New XElement(namePar,
                                                                                                                                 ViewsColumnHeader("views-definition", "views : Definition", views)
                                                                                                                                ),
                                                                                                                    New XElement(namePar,
                                                                                                                                 ViewsColumnHeader("views-definition", "views : Dependecies", views)
                                                                                                                                ),
                                                                                                                    New XElement(namePar,
                                                                                                                                 ViewsColumnHeader("views-definition", "views : Referenced By Procedures", views)
                                                                                                                                ),
                                                                                                                    New XElement(namePar,
                                                                                                                                 ViewsColumnHeader("views-definition", "views : Referenced By View", views)
                                                                                                                                ),
                                                                                                                    New XElement(namePar,
                                                                                                                                 ViewsColumnHeader("views-definition", "views : Views vs Tables", views)
                                                                                                                                ),
                                                                                                                    New XElement(namePar,
                                                                                                                                 ViewsColumnHeader("views-definition", "views : Extended properties", views)
                                                                                                                                ),
                                                                                                                    New XElement(namePar,
                                                                                                                                 ViewsColumnHeader("views-definition", "views : More", views)
                                                                                                                                )
                                                                                                                   ),
                                                                                                       results.Select(New Func(Of KeyValuePair(Of Integer, ResultSet), XElement)(
                                                                                                                          Function(x As KeyValuePair(Of Integer, ResultSet)) As XElement
                                                                                                                              ' Builds one text element per surviving result, in
                                                                                                                              ' the order the join yields them.
                                                                                                                              Dim el As New XElement(nameText)
                                                                                                                              ' The first child is a plain label made from the
                                                                                                                              ' page name that GetPageFameFromId derives from the
                                                                                                                              ' id.
                                                                                                                              el.Add(String.Format("Definition of {0}", GetPageFameFromId(x.Key)))
                                                                                                                              ' The second child is whatever Transform returns for
                                                                                                                              ' this result set and HtmlWriter.Xslt, given a
                                                                                                                              ' per-view path. For a view whose database name is
                                                                                                                              ' "Sales" and page name is "vOrders", that path is
                                                                                                                              ' "store\content\dbs\Sales\views\vOrders.sql.html".
                                                                                                                              ' If Transform returns Nothing, XElement.Add ignores
                                                                                                                              ' it and only the label remains.
                                                                                                                              el.Add(Transform(x.Value, HtmlWriter.Xslt, String.Format("store\content\dbs\{0}\views\{1}.sql.html", GetDbNameFromId(x.Key), GetPageFameFromId(x.Key))))
                                                                                                                              ' Returning the element lets XElement accept the
                                                                                                                              ' whole projected sequence as child content in one
                                                                                                                              ' argument.
                                                                                                                              Return el
                                                                                                                          End Function
                                                                                                                         )
                                                                                                                     )
                                                                                                      )
                                                                                         )
                                                                            ), ViewsDocumenter.StoreDirectory.FullName, "store\content\story.html", False)
            Else
                ' This branch uses "empty content" as the header caption and replaces the whole
                ' id'd link block with that same text, keeping the icon, home link and subcaption.
                ' It goes to the same relative path, so readers of story.html find a page in
                ' either case.
                Return DocumenterHelper.PathConcat(ViewsDocumenter.DbName, New XElement(nameStory,
                                                                             New XElement(nameHd,
                                                                                          New XElement(nameImg,
                                                                                                       New XAttribute(nameSrc, "story/ico_mini_view.gif"),
                                                                                                       New XAttribute(nameAlt, "views")
                                                                                                      ),
                                                                                          New XElement(nameA,
                                                                                                       New XAttribute(nameHref, "index.html"),
                                                                                                       New XAttribute(nameCls, "home"),
                                                                                                       New XAttribute(nameTitle, "back to index")
                                                                                                      ),
                                                                                          New XElement(nameCaption,
                                                                                                       "empty content"
                                                                                                      )
                                                                                         ),
                                                                             New XElement(nameDiv,
                                                                                          New XElement(nameSubCaption,
                                                                                                       "views"
                                                                                                      ),
                                                                                          "empty content"
                                                                                         )
                                                                            ), ViewsDocumenter.StoreDirectory.FullName, "store\content\story.html", False)
            End If
        Catch ex As Exception
            ' Sets the shared DocumenterHtml.HasErrors flag so the failure stays visible after
            ' this method returns a page instead of rethrowing.
            DocumenterHtml.HasErrors = True
            ' Wraps the original exception in a SqlDocException tagged "content.views" for both of
            ' its first two arguments before handing it to ErrorLogger.
            ErrorLogger.Log(New SqlDocException("content.views", "content.views", ex))
            ' Writes the page from ReturnErrorPage to the same location as the normal page. This
            ' call is outside the Try, so if PathConcat itself failed in the Try and fails again
            ' here, that exception propagates to the caller.
            Return DocumenterHelper.PathConcat(ViewsDocumenter.DbName, DocumenterHelper.ReturnErrorPage("empty content"), ViewsDocumenter.StoreDirectory.FullName, "store\content\story.html", False)
        End Try
    End Function
End Class
