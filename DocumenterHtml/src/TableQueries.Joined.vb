' Members of TableQueries that its page writers and the tables section call and that stood
' nowhere: element and attribute names, texts, file name, query and selection keys.
Partial Public Class TableQueries

    Private Const CodeHasSystemFunctions As String = "The code uses system functions."
    Private Const UserDefined As String = "User defined"
    Private Const SystemFn As String = "System function"
    Private Const Description As String = "Description"
    Private Const DetailsHead As String = "Details"
    Private Const PropertyHeader As String = "Property"
    Private Const ValueHeader As String = "Value"
    Private Const FnUpper As String = "Function link"
    Private Const FnLower As String = "The function link could not be built."
    Private Const XproHead As String = "Extended properties"
    Private Const XproSetValue As String = "True"
    Private Const XproUpper As String = "Property link"
    Private Const XproLower As String = "The property link could not be built."
    Private Const PageTitle As String = "Tables"
    Private Const HdrFunctions5 As String = "Views and functions"
    Private Const NoObjects As String = "No objects selected."
    Private Const ErrorTitle As String = "Tables"
    Private Const LogMessage As String = "The tables page could not be written."

    Private NotInheritable Class XhtmlElement
        Public Shared ReadOnly Html As XName = "html"
        Public Shared ReadOnly Head As XName = "head"
        Public Shared ReadOnly Meta As XName = "meta"
        Public Shared ReadOnly Link As XName = "link"
        Public Shared ReadOnly Title As XName = "title"
        Public Shared ReadOnly Body As XName = "body"
        Public Shared ReadOnly Heading As XName = "h1"
        Public Shared ReadOnly Table As XName = "table"
        Public Shared ReadOnly Bold As XName = "b"
    End Class

    Private NotInheritable Class XhtmlAttribute
        Public Shared ReadOnly HttpEquiv As XName = "http-equiv"
        Public Shared ReadOnly Content As XName = "content"
        Public Shared ReadOnly Rel As XName = "rel"
        Public Shared ReadOnly Type As XName = "type"
        Public Shared ReadOnly Href As XName = "href"
        Public Shared ReadOnly clss As XName = "class"
    End Class

    Private NotInheritable Class XhtmlNamespace
        Public Shared ReadOnly tr As XName = "tr"
        Public Shared ReadOnly th As XName = "th"
        Public Shared ReadOnly td As XName = "td"
    End Class

    Private NotInheritable Class HtmlHeader
        Public Const MetaHttpEquiv As String = "Content-Type"
        Public Const MetaContent As String = "text/html; charset=utf-8"
        Public Const LinkRel As String = "stylesheet"
        Public Const LinkType As String = "text/css"
        Public Const LinkHref As String = "../Style.css"
    End Class

    Private NotInheritable Class ChapterTitles
        Public Const USER_VIEW_FUNCTIONS As String = "Tables.html"
    End Class

    Private NotInheritable Class QueryKeyNames
        Public Const USER_VIEW_FUNCTIONS As String = "[Tables]"
    End Class

    ' Type codes of the object links (see DocumenterHelper.GenericResolveTypeShortcutToName).
    Private NotInheritable Class ObjectTypes
        Public Const [FUNCTION] As String = "FN"
        Public Const [PROPERTY] As String = "PROPERTY"
    End Class

    Private NotInheritable Class ExceptionMessages
        Public Const ColumnInvalid As String = "Column missing"
        Public Const NoColumnInQuery As String = "Column {0} is not in the result of query {1} (database {2}, server version {3})."
        Public Const ColumnError As String = "Column {0} of query {1} could not be read (database {2}, server version {3})."
        Public Const NoResultSets As String = "Query result missing"
        Public Const NoResultSet As String = "The query returned no result."
        Public Const NoDatabaseFound As String = "The result of query {0} could not be read (server version {1})."
        Public Const ColumnHeaderInvalid As String = "Column header missing"
        Public Const ColumnNotFound As String = "The header of query {0}, column {1} could not be read (database {2}, server version {3})."
    End Class

    ' File name parts, query key and column name of the table page (TableQueries.TableIndexesPage).
    Private NotInheritable Class Symbols
        Public Const NULL_STRING As String = ""
        Public Const TABLES As String = "tables"
        Public Const RESULT_SET As String = "Table_"
        Public Const RESULT_LINK As String = "Table_"
        Public Const ERROR_LINK As String = "Table_"
        Public Const SEPARATOR As String = "_"
        Public Const PERIOD As String = "."
        Public Const THIS_PROC As String = "TableQueries.PopulateIndexSection"
    End Class

    ' Error texts of the table page (TableQueries.TableIndexesPage).
    Private NotInheritable Class Messages
        Public Const ERROR_POPULATE_INDEX_SECTION As String = "The table page could not be written."
        Public Const ERROR_PAGE_TEXT As String = "Table"
    End Class

    ' The index rows of the table page, a child per row.
    Private Function PopulateIndex(rows As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), queries As SqlDocQueries.QueryList) As XElement
        Return New XElement("table", rows.Select(Function(row) row.Value.TemplateXElement))
    End Function

    ' The query key and header row index of the sequence page (TableQueries.Sequences).
    Private NotInheritable Class QueryName
        Public Const SequenceDefinition As String = "SequenceDefinition"
    End Class

    Private NotInheritable Class QueryIndex
        Public Const HeaderRow As Integer = 0
    End Class

    ' The row sections of the column, reference and statistics pages (TableQueries.ColumnHtmlPage,
    ' TableQueries.ReferencedBy, TableQueries.ColumnXmlPage, TableQueries.TableEntryPage): each shows the rows it is given.
    Private Function ReturnColumnUsage(column As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
        Return column.Value.TemplateXElement
    End Function

    Private Function ReturnColumnDependencies(column As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
        Return column.Value.TemplateXElement
    End Function

    Private Function ReturnColumnPermissions(column As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
        Return column.Value.TemplateXElement
    End Function

    Private Function ReturnColumnCheckConstraints(column As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
        Return column.Value.TemplateXElement
    End Function

    Private Function ReturnColumnForeignKeys(column As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
        Return column.Value.TemplateXElement
    End Function

    Private Function ReturnColumnIndexes(column As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
        Return column.Value.TemplateXElement
    End Function

    Private Function clu(rows As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), queries As SqlDocQueries.QueryList) As XElement
        Return New XElement("table", rows.Select(Function(row) row.Value.TemplateXElement))
    End Function

    Private Function ReferencedBySecondRow(rows As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), queries As SqlDocQueries.QueryList) As XElement
        Return New XElement("table", rows.Select(Function(row) row.Value.TemplateXElement))
    End Function

    ' The link target of one statistics row (TableQueries.IndexAndComputedColumnTables): the row's id.
    Private Function RowLinkTarget(row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), queries As SqlDocQueries.QueryList, source As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
        Return row.Value.ID
    End Function

    ' The column header look-up of the table parts, under its several names:
    ' ProcessColumn(query, column, queries).
    Private Function TablesColumnHeader(query As String, column As String, queries As SqlDocQueries.QueryList) As String
        Return ProcessColumn(query, column, queries)
    End Function

    Private Function GetColumnHeader(query As String, column As String, queries As SqlDocQueries.QueryList) As String
        Return ProcessColumn(query, column, queries)
    End Function

    Private Function ColumnHeading(query As String, column As String, queries As SqlDocQueries.QueryList) As String
        Return ProcessColumn(query, column, queries)
    End Function

    Private Function ReturnSimpleHeader(query As String, column As String, queries As SqlDocQueries.QueryList) As String
        Return ProcessColumn(query, column, queries)
    End Function

    Private Function GetHeaderText(query As String, column As String, queries As SqlDocQueries.QueryList) As String
        Return ProcessColumn(query, column, queries)
    End Function

    ' Element names of the index table (TableQueries.Statistics).
    Private Shared ReadOnly _Table As XName = "table"
    Private Shared ReadOnly _Row As XName = "tr"
    Private Shared ReadOnly _Header As XName = "th"
    Private Shared ReadOnly _Cell As XName = "td"

    ' The link targets of the uses, dependencies and references rows (TableQueries.UsesAndDependencies, TableQueries.RoutinesAndReferences):
    ' the tables page anchor of the row's id, as GetHref links a table.
    Private Function GetElementLink(record As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), table As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
        Return ChapterTitles.USER_VIEW_FUNCTIONS & "#" & record.Value.ID
    End Function

    Private Function GetDependencyLink(record As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), queries As SqlDocQueries.QueryList, table As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
        Return ChapterTitles.USER_VIEW_FUNCTIONS & "#" & record.Value.ID
    End Function

    Private Function ReferenceLink(record As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), queries As SqlDocQueries.QueryList, table As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
        Return ChapterTitles.USER_VIEW_FUNCTIONS & "#" & record.Value.ID
    End Function


    ' Element names, query keys (ObjectSelectorStorage's) and column names of the foreign key and
    ' referencing objects sections (TableQueries.KeyAndReferenceTables).
    Private NotInheritable Class Name
        Public Const ColumnName As String = "column_name"
        Public Const Href As String = "href"
        Public Const IsCascadeDelete As String = "is_cascade_delete"
        Public Const IsCascadeUpdate As String = "is_cascade_update"
        Public Const IsDelete As String = "is_delete"
        Public Const IsInsert As String = "is_insert"
        Public Const IsNullable As String = "is_nullable"
        Public Const IsSelect As String = "is_select"
        Public Const IsSelectAll As String = "is_select_all"
        Public Const IsUpdate As String = "is_update"
        Public Const MaxLength As String = "max_length"
        Public Const MemberName As String = "member_name"
        Public Const MemberType As String = "member_type"
        Public Const NativeDataType As String = "native_data_type"
        Public Const Precision As String = "precision"
        Public Const Scale As String = "scale"
        Public Const TableName As String = "table_name"
        Public Const TypeName As String = "type_name"
        Public Const a As String = "a"
        Public Const constraint As String = "Tables_ForeignKeyOutgoing"
        Public Const ele As String = "p"
        Public Const member As String = "Tables_InDependency"
        Public Const tbl As String = "table"
        Public Const td As String = "td"
        Public Const th As String = "th"
        Public Const tr As String = "tr"
    End Class

    Private NotInheritable Class rsch
        Public Const ForeignKeyPrefix As String = "foreign_key_prefix"
        Public Const Member As String = "member"
    End Class

    Private Const NothingToReport As String = "No foreign keys."
    Private Const NoReferencesToReport As String = "No referencing objects."

    Private Function LinkToKey(row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), table As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
        Return ChapterTitles.USER_VIEW_FUNCTIONS & "#" & row.Value.ID
    End Function

    Private Function LinkTo(row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), queries As SqlDocQueries.QueryList, table As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
        Return ChapterTitles.USER_VIEW_FUNCTIONS & "#" & row.Value.ID
    End Function

    ''' <summary>
    ''' The link of one documented table in the tables section: an anchor into the tables page
    ''' that General writes, for the table's row key; relative links leave out the database folder.
    ''' The link text is the table's name from its Tables_Documentation row, or the key when
    ''' that row cannot be read.
    ''' </summary>
    Public Function GetHref(key As Integer, dbName As String, relative As Boolean) As XElement
        Dim tables As Dictionary(Of Integer, SqlDocQueries.ResultSet) = ProcessQuery(Strings.TABLE_NAME, documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Tables), QueryType.SimpleQuery, dbName, Nothing)
        Dim text As String = CStr(key)
        If tables IsNot Nothing AndAlso tables.ContainsKey(key) Then text = SqlDocQueries.ResultSetColumn.GetValue(tables(key).GetColumnByName(Strings.OBJECT_NAME))
        Return <a href=<%= If(relative, String.Empty, dbName & "/") & ChapterTitles.USER_VIEW_FUNCTIONS & "#" & key %>><%= text %></a>
    End Function

End Class
