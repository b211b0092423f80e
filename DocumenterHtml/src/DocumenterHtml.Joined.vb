Imports SqlDocQueries

' Members of DocumenterHtml that its section builders call and that stood nowhere.
Partial Public Class DocumenterHtml

    ' Element and attribute names and fixed texts of the section builders.
    Private Const XSchemaFileName As String = "Schemas.xml"
    Private Const DocQueries_QueryPathName_dbo_DocSelectServices As String = "RemoteServiceBindings_Documentation"
    Private Const DocQueries_QueryPathName_dbo_DocSelectRoutes As String = "Routes_Documentation"
    Private Const DocQueries_QueryPathName_dbo_DocSelectTriggers As String = "Triggers_Documentation"
    Private Const DocQueries_QueryPathName_dbo_DocSelectBrokerServices As String = "Services_Documentation"
    Private Const DocQueries_QueryPathName_dbo_DocSelectMessageTypes As String = "MessageTypes_Documentation"
    Private Const DocQueries_QueryPathName_dbo_DocSelectEventNotifications As String = "EventNotifications_Documentation"
    Private Shared ReadOnly ClassAttr As XName = "class"
    Private Const HeaderClass As String = "header"
    Private Const StopList As String = "Stoplists"
    Private Shared ReadOnly crt As XName = "crt"
    Private Shared ReadOnly dsc As XName = "dsc"
    Private Shared ReadOnly blk As XName = "blk"
    Private Shared ReadOnly ttl As XName = "ttl"
    Private Shared ReadOnly entry As XName = "entry"
    Private Shared ReadOnly headline As XName = "headline"
    Private Shared ReadOnly xl_id As XName = "id"
    Private Const xv_md As String = "md"
    Private Const CustomDocumentation As String = "Users"
    Private Const XmlCollectionDocumentation As String = "XML Schema Collections"
    Private Const ViewDocumentation As String = "Views"
    Private Const CertificateDocumentation As String = "Certificates"


    ''' <summary>Column names of the database DDL trigger queries, as DatabaseDdlTriggers reads them.</summary>
    Public ReadOnly Property DdlTriggerColumnNames As New DdlTriggerColumns()

    Public NotInheritable Class DdlTriggerColumns
        Public ReadOnly CreateDate As String = "create_date"
        Public ReadOnly Description As String = "description"
        Public ReadOnly EventGroup As String = "event_group"
        Public ReadOnly EventTriggerName As String = "event_trigger_name"
        Public ReadOnly EventType As String = "event_type"
        Public ReadOnly ExtendedPropertyName As String = "extended_property_name"
        Public ReadOnly InsteadOfTrigger As String = "instead_of_trigger"
        Public ReadOnly IsEnabled As String = "is_enabled"
        Public ReadOnly IsFirst As String = "is_first"
        Public ReadOnly IsInsteadOfTrigger As String = "is_instead_of_trigger"
        Public ReadOnly IsLast As String = "is_last"
        Public ReadOnly IsMsShipped As String = "is_ms_shipped"
        Public ReadOnly IsNotForReplication As String = "is_not_for_replication"
        Public ReadOnly KeyName As String = "key_name"
        Public ReadOnly ModifyDate As String = "modify_date"
        Public ReadOnly ObjectId As String = "object_id"
        Public ReadOnly TriggerDefinition As String = "trigger_definition"
        Public ReadOnly TriggerName As String = "trigger_name"
        Public ReadOnly TypeDesc As String = "type_desc"
    End Class

    ' Values the table writers compare bit columns with.
    Public ReadOnly Property TrueString As String = "true"
    Public ReadOnly Property FalseString As String = "false"
    Public ReadOnly Property BitTrueString As String = "1"

    ' The builders wrap their rows under several names; all are WrapResults.
    Private Shared Function AddResult2(elements As IEnumerable(Of XElement), results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Return WrapResults(elements, results)
    End Function

    Private Shared Function ObjectList(elements As IEnumerable(Of XElement), results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Return WrapResults(elements, results)
    End Function

    Private Shared Function ProcessItems(elements As IEnumerable(Of XElement), results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Return WrapResults(elements, results)
    End Function

    Private Shared Function RenderResultSets(elements As IEnumerable(Of XElement), results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Return WrapResults(elements, results)
    End Function

    Private Shared Function CreateTemplateXElements(elements As IEnumerable(Of XElement), results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Return WrapResults(elements, results)
    End Function

    Private Shared Function forEachInRddForEachInRd(elements As IEnumerable(Of XElement), results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Return WrapResults(elements, results)
    End Function

    ''' <summary>
    ''' One documented row as an element.
    ''' </summary>
    Private Shared Function AddResultSet(row As KeyValuePair(Of Integer, ResultSet)) As XElement
        Return row.Value.TemplateXElement
    End Function

    ''' <summary>
    ''' The heading element of a section, holding the link to its general page.
    ''' </summary>
    Private Shared Function Aq(name As XName, link As String) As XElement
        Return New XElement(name, link)
    End Function

    ''' <summary>
    ''' The heading text of a section, as an attribute of the section element.
    ''' </summary>
    Private Shared Function HeaderTextStandard(name As XName, text As String) As XAttribute
        Return New XAttribute(name, text)
    End Function

    ''' <summary>
    ''' Datatypes section: the writer's general page, as DocumentDatabaseGeneral links the
    ''' database's general page.
    ''' </summary>
    Private Function DocumentDatatypes() As XElement
        Return GeneralPageGroup(Function() New Datatypes(Me).General())
    End Function

    ''' <summary>
    ''' Defaults section, in the same form as DocumentDatatypes.
    ''' </summary>
    Private Function DocumentDefaults() As XElement
        Return GeneralPageGroup(Function() New Defaults(Me).General())
    End Function

    Private Function GeneralPageGroup(general As Func(Of String)) As XElement
        Try
            Dim page As String = general()
            If page Is Nothing Then Return Nothing
            Return New XElement("Group", New XElement("Header", New XElement("Entry", New XAttribute("Reference", page), New XAttribute("Category", ""), "")))
        Catch ex As Exception
            HasErrors = True
            ErrorLibrary.ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function

End Class

''' <summary>
''' Element names, fixed texts, query keys and column names of the section builders and the
''' table page writer. Selection and query keys are the names ObjectSelectorStorage uses.
''' </summary>
Friend NotInheritable Class Strings

    Private Sub New()
    End Sub

    ' DocumenterHtml.DdlDetailSections: element names, alignment, sub heading; the query keys of its sections.
    Public Const rsob As String = "rsob"
    Public Const rssp As String = "rssp"
    Public Const left As String = "left"
    Public Const subHdHTML As String = "Details"
    Public Const AsymmetricKey As String = "AsymmetricKeys_Documentation"
    Public Const Synonym As String = "Synonyms_Documentation"
    Public Const databaseDDLTrigger As String = "DDLTriggers_Main"
    Public Const Rule As String = "Rules_Documentation"
    Public Const XmlSchemaCollection As String = "XmlSchemaCollections_Documentation"

    ' TableQueries.TableIndexesPage: page element names and texts.
    Public Const SECTION As String = "html"
    Public Const HEAD As String = "head"
    Public Const META As String = "meta"
    Public Const NAME As String = "name"
    Public Const CONTENT As String = "content"
    Public Const LINK As String = "link"
    Public Const REL As String = "rel"
    Public Const HREF As String = "href"
    Public Const TYPE As String = "type"
    Public Const SECTION_TITLE As String = "title"
    Public Const BODY As String = "body"
    Public Const HEADING As String = "h1"
    Public Const IMAGE As String = "img"
    Public Const SOURCE As String = "src"
    Public Const ALTERNATE As String = "alt"
    Public Const SUB_HEADING As String = "h2"
    Public Const TABLE As String = "table"
    Public Const ID As String = "id"
    Public Const ROW As String = "tr"
    Public Const TABLE_HEADER As String = "th"
    Public Const CELL As String = "td"
    Public Const PARAGRAPH As String = "p"
    Public Const ALIGN As String = "align"
    Public Const ANCHOR As String = "a"
    Public Const LINE_BREAK As String = "br"
    Public Const META_NAME As String = "generator"
    Public Const META_CONTENT As String = "SqlDoc"
    Public Const STYLESHEET As String = "stylesheet"
    Public Const STYLESHEET_PATH As String = "../../Style.css"
    Public Const TEXT_CSS As String = "text/css"
    Public Const TABLES As String = "Tables"
    Public Const LOGO_PATH As String = "../../images/logo.gif"
    Public Const LOGO_TEXT As String = "Logo"
    Public Const HEADING_TEXT As String = "Table"
    Public Const PROPERTIES As String = "Properties"
    Public Const PROPERTIES_TABLE As String = "Properties"
    Public Const [PROPERTY] As String = "Property"
    Public Const VALUE As String = "Value"
    Public Const INDEX_TITLE As String = "Indexes"
    Public Const ALIGN_VALUE As String = "center"
    Public Const PARAGRAPH_TEXT As String = "Top"
    Public Const DATABASE_LINK As String = "../../"
    Public Const BACK_TO_DATABASE As String = "Back to database "
    Public Const INDEX_LINK As String = "../../Index.xml"
    Public Const INDEX_TEXT As String = "Index"

    ' TableQueries.TableIndexesPage: query keys and column names.
    Public Const TABLE_NAME As String = "Tables_Documentation"
    Public Const DATABASE_NAME As String = "dbProperties_Tables"
    Public Const DATABASE_COLUMN As String = "name"
    Public Const SCHEMA As String = "schema_name"
    Public Const OBJECT_NAME As String = "name"
    Public Const HAS_PRIMARY_KEY As String = "has_primary_key"
    Public Const CREATE_DATE As String = "create_date"
    Public Const HAS_IDENTITY As String = "has_identity"
    Public Const MODIFY_DATE As String = "modify_date"
    Public Const ROW_COUNT As String = "row_count"
    Public Const FILE_GROUP As String = "file_group"
    Public Const DATA_SPACE As String = "data_space"
    Public Const INDEX_SPACE As String = "index_space"
    Public Const DESCRIPTION As String = "description"

End Class

''' <summary>
''' Selection keys (as the object tree stores ticked objects) and query keys of the users,
''' XML schema collections, views and certificates sections.
''' </summary>
Friend NotInheritable Class EnvironmentConstants

    Private Sub New()
    End Sub

    Public Const DbUserCode As String = "[Users]"
    Public Const LoginNameCode As String = "[Users with Login]"
    Public Const DbWindowsUserCode As String = "[Windows Users]"
    Public Const DbWindowsGroupCode As String = "[Windows Groups]"
    Public Const DbRoleCode As String = "[Roles]"
    Public Const UserCode As String = "Users_Documentation"
    Public Const DbXmlCollectionCode As String = "[Xml Schema Collections]"
    Public Const XmlCollectionCode As String = "XmlSchemaCollections_Documentation"
    Public Const DbViewCode As String = "[Views]"
    Public Const ViewCode As String = "Views_Documentation"
    Public Const DbCertificateCode As String = "[Certificates]"
    Public Const CertificateCode As String = "Certificates_Documentation"

End Class
