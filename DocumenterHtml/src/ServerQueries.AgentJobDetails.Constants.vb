' Element and attribute names, texts, file name parts, query keys (ObjectSelectorStorage's) and
' column names of the agent job page (ServerQueries.AgentJobDetails).
Partial Public Class ServerQueries

    Private Const _Doc_Directory As String = "Jobs\"
    Private Const _Doc_Link_ As String = "Jobs/"
    Private Const _Extension_ As String = ".html"
    Private Const _Msg_2 As String = "Agent Job"
    Private Const _System As String = "ServerQueries"
    Private Const agent_jobs_category_id As String = "category_id"
    Private Const agent_jobs_category_name As String = "category_name"
    Private Const agent_jobs_date_created As String = "date_created"
    Private Const agent_jobs_delete_level As String = "delete_level"
    Private Const agent_jobs_description As String = "description"
    Private Const agent_jobs_details_heading_ As String = "Details"
    Private Const agent_jobs_enabled As String = "enabled"
    Private Const agent_jobs_header_script As String = "Jobs_Documentation"
    Private Const agent_jobs_heading_text_ As String = "Agent Job: "
    Private Const agent_jobs_job_id As String = "job_id"
    Private Const agent_jobs_main_script As String = "Jobs_Steps"
    Private Const agent_jobs_name As String = "name"
    Private Const agent_jobs_notify_email_operator_id As String = "notify_email_operator_id"
    Private Const agent_jobs_notify_level_email As String = "notify_level_email"
    Private Const agent_jobs_notify_level_netsend As String = "notify_level_netsend"
    Private Const agent_jobs_notify_level_page As String = "notify_level_page"
    Private Const agent_jobs_notify_netsend_operator_id As String = "notify_netsend_operator_id"
    Private Const agent_jobs_notify_page_operator_id As String = "notify_page_operator_id"
    Private Const agent_jobs_owner_name As String = "owner_name"
    Private Const agent_jobs_owner_sid As String = "owner_sid"
    Private Const agent_jobs_page_title_ As String = "Agent Job"
    Private Const agent_jobs_properties_title As String = "Properties"
    Private Const agent_jobs_steps_title As String = "Steps"
    Private Const alt_ As String = "alt"
    Private Const body_ As String = "body"
    Private Const class_ As String = "class"
    Private Const column_name_text_ As String = "Property"
    Private Const column_value_text_ As String = "Value"
    Private Const content_ As String = "content"
    Private Const footer_class_value_ As String = "footer"
    Private Const footer_text_ As String = "SQL Server Agent"
    Private Const h1_ As String = "h1"
    Private Const h2_ As String = "h2"
    Private Const head_ As String = "head"
    Private Const href_ As String = "href"
    Private Const html_ As String = "html"
    Private Const http_equiv_ As String = "http-equiv"
    Private Const img_ As String = "img"
    Private Const link_ As String = "link"
    Private Const link_href_value_ As String = "../Style.css"
    Private Const link_rel_value_ As String = "stylesheet"
    Private Const link_type_value_ As String = "text/css"
    Private Const logo_alt_value_ As String = "Logo"
    Private Const logo_src_value_ As String = "../images/logo.gif"
    Private Const meta_ As String = "meta"
    Private Const meta_content_value_ As String = "text/html; charset=utf-8"
    Private Const meta_http_equiv_value_ As String = "Content-Type"
    Private Const p_ As String = "p"
    Private Const rel_ As String = "rel"
    Private Const script_ As String = "script"
    Private Const script_text_ As String = ""
    Private Const script_type_value_ As String = "text/javascript"
    Private Const src_ As String = "src"
    Private Const table_ As String = "table"
    Private Const td_ As String = "td"
    Private Const th_ As String = "th"
    Private Const title_ As String = "title"
    Private Const tr_ As String = "tr"
    Private Const type_ As String = "type"

    ' The properties and steps sections of the job page: a heading and the rows, as two elements.
    Private Function BuildMetaData(rows As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), columns As List(Of String), title As String) As List(Of XElement)
        Return New List(Of XElement) From {New XElement(h2_, title), RowsElement(table_, rows)}
    End Function

    Private Function BuildRevisionTable(rows As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), title As String, jobName As String) As List(Of XElement)
        Return New List(Of XElement) From {New XElement(h2_, title), RowsElement(table_, rows)}
    End Function

End Class
