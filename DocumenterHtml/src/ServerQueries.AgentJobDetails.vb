' Builds one HTML documentation page for a single SQL Server Agent job and returns a link to it.
' The job's own row arrives as `a`, while two server queries run through `r` fetch header rows and
' step rows, which are narrowed to this job by matching their second column against the job id in
' `a`. The filtered rows go to BuildMetaData and BuildRevisionTable, and the first two elements of
' each result are placed in the body after a details table. The finished XElement tree is saved
' under the store directory as the job name plus the extension. Any failure falls back to an error
' page.
Imports System.Xml.Linq
Imports SqlDocQueries
Imports DocumenterTypes
Imports ErrorLibrary

Partial Public Class ServerQueries

#Region " Functions"
    Private Function WriteAgentJobPage(ByVal a As KeyValuePair(Of Integer, ResultSet), ByVal r As QueryList) As String

        Try
            ' Neither query is filtered to this job, and both run again on every call; the per-job
            ' selection happens in the LINQ filters below.
            Dim agent_jobs_header As Dictionary(Of Integer, ResultSet) = ProcessQuery(agent_jobs_header_script, r, QueryType.ServerQuery, String.Empty, Nothing)
            Dim agent_jobs As Dictionary(Of Integer, ResultSet) = ProcessQuery(agent_jobs_main_script, r, QueryType.ServerQuery, String.Empty, Nothing)
            Dim metaList As New List(Of String)
            ' These are the header columns handed to BuildMetaData together with this job's header
            ' rows to form the properties section.
            metaList.Add(agent_jobs_name) : metaList.Add(agent_jobs_enabled) : metaList.Add(agent_jobs_date_created) : metaList.Add(agent_jobs_notify_level_email)
            metaList.Add(agent_jobs_notify_level_netsend) : metaList.Add(agent_jobs_notify_level_page)
            metaList.Add(agent_jobs_notify_email_operator_id) : metaList.Add(agent_jobs_notify_netsend_operator_id) : metaList.Add(agent_jobs_notify_page_operator_id)
            metaList.Add(agent_jobs_delete_level) : metaList.Add(agent_jobs_owner_sid) : metaList.Add(agent_jobs_description)
            metaList.Add(agent_jobs_category_id)
            'Construct Properties Here
            Dim properties As List(Of XElement) = BuildMetaData((From m In agent_jobs_header Where m.Value.ResultSetColumns(1).Value = ProcessColumn(agent_jobs_job_id, a).GetValue Select m).ToList,
                                                                metaList, agent_jobs_properties_title)
            'Construct Revision Table
            Dim rTable As List(Of XElement) = BuildRevisionTable((From m In agent_jobs Where m.Value.ResultSetColumns(1).Value = ProcessColumn(agent_jobs_job_id, a).GetValue Select m).ToList,
                                                                 agent_jobs_steps_title, ResultSetColumn.GetValue(ProcessColumn(agent_jobs_name, a)))


            Dim root As New XElement(html_)
            Dim head As New XElement(head_)
            head.Add(New XElement(meta_, New XAttribute(http_equiv_, meta_http_equiv_value_), New XAttribute(content_, meta_content_value_)))
            head.Add(New XElement(link_, New XAttribute(rel_, link_rel_value_), New XAttribute(type_, link_type_value_), New XAttribute(href_, link_href_value_)))
            head.Add(New XElement(title_, agent_jobs_page_title_))
            root.Add(head)

            Dim Content As New XElement(body_)
            Dim heading As New XElement(h1_)
            heading.Add(New XElement(img_, New XAttribute(src_, logo_src_value_), New XAttribute(alt_, logo_alt_value_)))
            heading.Add(agent_jobs_heading_text_)
            heading.Add(ResultSetColumn.GetValue(ProcessColumn(agent_jobs_name, a)))
            Content.Add(heading)
            Content.Add(New XElement(h2_, agent_jobs_details_heading_))

            Dim Details As New XElement(table_)
            Details.Add(New XElement(tr_, New XElement(th_, column_name_text_), New XElement(th_, column_value_text_)))
            ' Each details row pairs a column's header with its value taken from the job's own row
            ' `a`, not from the header query results.
            Details.Add(New XElement(tr_, New XElement(td_, ResultSetColumn.GetHeader(ProcessColumn(agent_jobs_name, a))),
                                          New XElement(td_, ResultSetColumn.GetValue(ProcessColumn(agent_jobs_name, a)))))
            Details.Add(New XElement(tr_, New XElement(td_, ResultSetColumn.GetHeader(ProcessColumn(agent_jobs_owner_name, a))),
                                          New XElement(td_, ResultSetColumn.GetValue(ProcessColumn(agent_jobs_owner_name, a)))))
            Details.Add(New XElement(tr_, New XElement(td_, ResultSetColumn.GetHeader(ProcessColumn(agent_jobs_category_name, a))),
                                          New XElement(td_, ResultSetColumn.GetValue(ProcessColumn(agent_jobs_category_name, a)))))
            Content.Add(Details)
            ' Indexing 0 and 1 requires each builder to return at least two elements; with fewer,
            ' an exception sends control to the handler below.
            Content.Add(properties(0))
            Content.Add(properties(1))
            Content.Add(rTable(0))
            Content.Add(rTable(1))
            Content.Add(New XElement(p_, New XAttribute(class_, footer_class_value_), footer_text_))
            Content.Add(New XElement(script_, New XAttribute(type_, script_type_value_), script_text_))

            root.Add(Content)

            ' The saved file name and the returned link are built from the same job name and
            ' extension, so the link points at the page just written.
            DocumenterHelper.PathConcat(String.Empty, root, _Documenter.StoreDirectory.FullName,
                        String.Concat(_Doc_Directory, ResultSetColumn.GetValue(ProcessColumn(agent_jobs_name, a)), _Extension_), True)
            Return String.Concat(_Doc_Link_, ResultSetColumn.GetValue(ProcessColumn(agent_jobs_name, a)), _Extension_)

        Catch ex As Exception
            ' Sets the shared error flag and logs, then writes an error page at the path the job
            ' page would have used, so the returned link still resolves.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(_System, "Error processing Agent job.", ex))
            Try
                DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(_Msg_2), _Documenter.StoreDirectory.FullName,
                        String.Concat(_Doc_Directory, ResultSetColumn.GetValue(ProcessColumn(agent_jobs_name, a)).ToString, _Extension_), False)
                Return String.Concat(_Doc_Link_, ResultSetColumn.GetValue(ProcessColumn(agent_jobs_name, a)).ToString, _Extension_)
            Catch inner_ex As Exception
                ' Reached when the error page itself cannot be written or the job name cannot be
                ' read; returns the general error page result for code 2 instead of a job link.
                Return DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

#End Region
End Class
