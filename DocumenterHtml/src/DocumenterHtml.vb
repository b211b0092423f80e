' Documents a SQL Server instance as XML files in a chosen folder: Document prepares shared state,
' then writes Index.xml, whose entries point to Databases.xml and to the output of
' CreateDocSchema. Databases.xml is produced by GetDbsList while Document is still building the
' index; it calls DocumentDatabase once per requested database, and that method calls one builder
' per object category. The builders share the current-database name in DbName and report failures
' through the shared HasErrors flag. Document reads that flag and QueryExecutor.HasErrors at the
' end to decide whether to send the error log file.
Imports System.IO
Imports DocumenterTypes
Imports SqlDocQueries
Imports System.Text.RegularExpressions
Imports SqlDocQueries.Query.Executors
Imports SqlTools
Imports ObjectSelectorComponent
Imports SqlDocQueries.Query.ResultFilters
Imports ErrorLibrary

Partial Public Class DocumenterHtml

    ''' <summary>
    ''' Backing field for HasErrors. It is Shared, so one flag serves every instance in the process.
    ''' Document clears it at the start of a run, and the catch blocks in the builders set it.
    ''' </summary>
    Private Shared _hasErrors As Boolean
    Public Property ErrorPage As String

    Public Shared Property HasErrors As Boolean
        Get
            Return _hasErrors
        End Get
        Set(ByVal value As Boolean)
            _hasErrors = value
        End Set
    End Property

    ''' <summary>
    ''' Root output folder, accessed through MainDirInfoGetter and MainDirInfoSetter. Index.xml and
    ''' Databases.xml are both saved directly in it.
    ''' </summary>
    Private mainDirInfo As DirectoryInfo

    Private Function MainDirInfoGetter() As DirectoryInfo
        Return mainDirInfo
    End Function

    Private Sub MainDirInfoSetter(ByVal value As DirectoryInfo)
        mainDirInfo = value
    End Sub

    ''' <summary>
    ''' Assigned inside GetDbsList from the root folder's path. Document then creates this folder
    ''' before saving the index, so the folder is only usable after GetDbsList has run.
    ''' </summary>
    Public Property StoreDirectory As DirectoryInfo
    Public Property QueriesProxy As Hack
    Public Property ServerVersion As String
    Public Property FormattedServerVersion As SqlServerVersion
    ''' <summary>
    ''' Current-database context for the builders. It holds the server-objects name while
    ''' server-level details are gathered, then each database name in turn while that database's
    ''' sections are built.
    ''' </summary>
    Public Property DbName As String
    Public Property Queries As QueryList


    ''' <summary>
    ''' Initializes the object.
    ''' </summary>
    ''' <param name="storedir">The directory that will store the documentation.</param>
    ''' <param name="dblist">The databases that the user requested the documentation of.</param>
    ''' <param name="serverName">The name of the server being queried.</param>
    Public Function Document(storedir As DirectoryInfo, _
                              dblist As IEnumerable(Of String), _
                              serverVersion As String, _
                              ByRef Queries As QueryList, _
                              serverName As String, Optional ByVal sendError As Boolean = True) As Boolean
        ' The ByRef Queries parameter shadows the Queries property, so the assignment below copies
        ' the parameter into the property. All database documentation runs while the index
        ' elements are built, and Index.xml is saved last. The method returns True after the save.
        ' Any exception is logged and gives False. On both paths the error file is sent only when
        ' sendError is set and an error flag is up.
        Try
            Dim ns1 As XNamespace = "http://schemas.microsoft.com/developer/msbuild/2003"
            Dim DatabasesElname As XName = ns1 + "Databases"
            Dim ns2 As XNamespace = ""
            Dim NamespaceAttrName As XName = ns2 + "namespace"
            Dim ItemGroupElname As XName = ns1 + "ItemGroup"
            Dim IncludeElname As XName = ns1 + "RootDir"
            Dim StoreElname As XName = ns1 + "DefaultStorePath"
            Dim KindAttrName As XName = ns2 + "Kind"
            Dim SizeAttrName As XName = ns2 + "Size"
            Dim IgElname As XName = ns1 + "Item"
            Dim DirectoryAttrname As XName = ns2 + "RootDirectory"
            Dim RelativeAttrName As XName = ns2 + "RelativePath"
            ' Clears the shared flag so a failure from an earlier run cannot trigger this run's
            ' report. QueryExecutor.HasErrors is not reset here, so its earlier state still counts
            ' at the end.
            HasErrors = False

            Me.Queries = Queries
            Me.QueriesProxy = New Hack With {.Documenter = Me}
            Me.ServerVersion = serverVersion
            Me.FormattedServerVersion = SqlHelper.GetServerVersionFromString(serverVersion)
            MainDirInfoSetter(storedir)
            ' Queries issued before any database is selected, such as the server details, run
            ' while DbName is the server-objects name, under which the server results are stored.
            ' DocumentDatabase later overwrites it with each database name.
            DbName = SqlHelper.ServerObjectsDatabaseName
            If QueriesProxy Is Nothing Then Throw New Exception("The query proxy was nothing", Nothing)
            ' Resolved against the root folder, so MainDirInfoSetter must have run before this
            ' line.
            ErrorPage = DocumenterHelper.GetErrorPage(MainDirInfoGetter().FullName)
            ' The root element is in the build namespace, and it also carries that namespace's URI
            ' as an attribute named "namespace" with no namespace of its own.
            Dim XmlIndex As New XElement(DatabasesElname)
            XmlIndex.Add(New XAttribute(NamespaceAttrName, "http://schemas.microsoft.com/developer/msbuild/2003"))
            Dim ItemGroupEl As New XElement(ItemGroupElname)

            ItemGroupEl.Add(
                New XElement(IncludeElname, "")
                )
            XmlIndex.Add(ItemGroupEl)

            ' The first group, holding an empty RootDir, is already attached to the index.
            ' Reassigning the variable starts a separate DefaultStorePath element that holds the
            ' two items.
            ItemGroupEl = New XElement(StoreElname)
            ItemGroupEl.Add(New XAttribute(KindAttrName, ""))
            ItemGroupEl.Add(New XAttribute(SizeAttrName, ""))
            ItemGroupEl.Add(
                New XElement(IgElname,
                              New XAttribute(DirectoryAttrname, "Databases"),
                              New XAttribute(RelativeAttrName, GetDbsList(dblist.ToList(), serverName)),
                              String.Empty
                                 )
            )
            ItemGroupEl.Add(
                New XElement(IgElname,
                              New XAttribute(DirectoryAttrname, ""),
                              New XAttribute(RelativeAttrName, CreateDocSchema()),
                              String.Empty
                                 )
            )
            XmlIndex.Add(ItemGroupEl)
            Dim indexdoc As XElement = XmlIndex
            Dim indexname As String = Path.Combine(MainDirInfoGetter().FullName, "Index.xml")
            Directory.CreateDirectory(StoreDirectory.FullName)
            indexdoc.Save(indexname)
            If sendError AndAlso (HasErrors = True Or QueryExecutor.HasErrors) Then ErrorLogger.LogAndSendFile(Nothing)

            Return True
        Catch ex As Exception
            ' Only logs the exception; HasErrors is not set here. The report below is therefore
            ' sent only if a builder or QueryExecutor had already flagged an error.
            ErrorLogger.Log(ex)
        End Try
        If sendError AndAlso (HasErrors = True Or QueryExecutor.HasErrors) Then ErrorLogger.LogAndSendFile(Nothing)
        Return False
    End Function

    ''' <summary>
    ''' Builds Databases.xml. It has a header group of empty Setting, RootDir, Resource and Include
    ''' placeholders. The content group is headed by serverName and lists the server section first,
    ''' then one element per database in list order. Any exception sets HasErrors and is logged; the
    ''' method still returns the fixed file name.
    ''' </summary>
    Private Function GetDbsList(ByRef dbs As List(Of String), serverName As String) As String
        Dim ns As XNamespace = ""
        Dim GroupElname As XName = ns + "Group"
        Dim HeaderElname As XName = ns + "Header"
        Dim EntryElname As XName = ns + "Entry"
        Dim ReferenceAttrName As XName = ns + "Reference"
        Dim CategoryAttrName As XName = ns + "Category"
        Dim DatabasesElname As XName = ns + "Databases"
        Dim ItemGroupElname As XName = ns + "ItemGroup"
        Dim SettingElname As XName = ns + "Setting"
        Dim KeyAttrName As XName = ns + "Key"
        Dim ValueAttrName As XName = ns + "Value"
        Dim RootDirElname As XName = ns + "RootDir"
        Dim ResourceElname As XName = ns + "Resource"
        Dim RelationAttrName As XName = ns + "Relation"
        Dim TypeAttrName As XName = ns + "Type"
        Dim IncludeElname As XName = ns + "Include"
        Dim RelativeAttrName As XName = ns + "RelativePath"
        Dim ContentElname As XName = ns + "Content"
        Dim ItemsElname As XName = ns + "Items"
        Dim StyleAttrName As XName = ns + "Style"
        Try
            ' Must run first in the Try, because Document reads StoreDirectory as soon as this
            ' method returns.
            StoreDirectory = New DirectoryInfo(MainDirInfoGetter().FullName)
            ' Runs before any database is processed, so it still sees the server-objects name that
            ' Document put in DbName.
            Dim serverDetails As XElement = GetServerInstanceElement()
            ' Stays Nothing when GetServerInstanceElement returns Nothing. Adding Nothing to an
            ' XElement is ignored, so the server section is simply left out.
            Dim serverSection As XElement = Nothing
            If serverDetails IsNot Nothing Then
                Dim sectionEl As New XElement(GroupElname)
                Dim headerEl As New XElement(HeaderElname)
                Dim entryEl As New XElement(EntryElname)
                entryEl.Add(New XAttribute(ReferenceAttrName, ""))
                entryEl.Add(New XAttribute(CategoryAttrName, ""))
                entryEl.Add("")
                headerEl.Add(entryEl)
                sectionEl.Add(headerEl)
                sectionEl.Add(serverDetails)
                serverSection = sectionEl
            End If
            Dim pageEl As New XElement(DatabasesElname)
            Dim headEl As New XElement(ItemGroupElname)
            Dim childEl As New XElement(SettingElname)
            childEl.Add(New XAttribute(KeyAttrName, ""))
            childEl.Add(New XAttribute(ValueAttrName, ""))
            headEl.Add(childEl)
            childEl = New XElement(RootDirElname)
            childEl.Add("")
            headEl.Add(childEl)
            childEl = New XElement(ResourceElname)
            childEl.Add(New XAttribute(RelationAttrName, ""))
            childEl.Add(New XAttribute(ReferenceAttrName, ""))
            childEl.Add(New XAttribute(TypeAttrName, ""))
            headEl.Add(childEl)
            childEl = New XElement(ResourceElname)
            childEl.Add(New XAttribute(RelationAttrName, ""))
            childEl.Add(New XAttribute(ReferenceAttrName, ""))
            headEl.Add(childEl)
            childEl = New XElement(IncludeElname)
            childEl.Add(New XAttribute(RelativeAttrName, ""))
            childEl.Add(New XAttribute(TypeAttrName, ""))
            childEl.Add(String.Empty)
            headEl.Add(childEl)
            childEl = New XElement(IncludeElname)
            childEl.Add(New XAttribute(RelativeAttrName, ""))
            childEl.Add(New XAttribute(TypeAttrName, ""))
            childEl.Add(String.Empty)
            headEl.Add(childEl)
            childEl = New XElement(IncludeElname)
            childEl.Add(New XAttribute(RelativeAttrName, ""))
            childEl.Add(New XAttribute(TypeAttrName, ""))
            childEl.Add(String.Empty)
            headEl.Add(childEl)
            childEl = New XElement(IncludeElname)
            childEl.Add(New XAttribute(TypeAttrName, ""))
            childEl.Add("")
            headEl.Add(childEl)
            pageEl.Add(headEl)
            Dim contentEl As New XElement(ContentElname)
            Dim styledEl As New XElement(ItemsElname)
            styledEl.Add(New XAttribute(StyleAttrName, ""))
            Dim listEl As New XElement(GroupElname)
            Dim listHeaderEl As New XElement(HeaderElname)
            Dim serverEl As New XElement(EntryElname)
            serverEl.Add(New XAttribute(ReferenceAttrName, ""))
            serverEl.Add(New XAttribute(CategoryAttrName, ""))
            serverEl.Add(serverName)
            listHeaderEl.Add(serverEl)
            listEl.Add(listHeaderEl)
            listHeaderEl = New XElement(ItemsElname)
            listHeaderEl.Add(serverSection)
            ' Select is lazy, but Add enumerates the sequence at once. DocumentDatabase therefore
            ' runs here for each name in list order, and each call overwrites DbName. With an
            ' empty list, only the server section is added.
            listHeaderEl.Add(dbs.Select(Function(databaseName) DocumentDatabase(databaseName)))
            listEl.Add(listHeaderEl)
            styledEl.Add(listEl)
            contentEl.Add(styledEl)
            pageEl.Add(contentEl)
            Dim databasesDoc As XElement = pageEl
            Dim filePath As String = Path.Combine(MainDirInfoGetter().FullName, "Databases.xml")
            ' Path.GetDirectoryName of the file path is the root folder. Creating it here lets
            ' Save succeed when the root does not exist yet.
            If Not Directory.Exists(Path.GetDirectoryName(filePath)) Then
                Directory.CreateDirectory(Path.GetDirectoryName(filePath))
            End If
            databasesDoc.Save(filePath)
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return "Databases.xml"
    End Function

    ''' <summary>
    ''' Returns a Group whose Header has Style "Entry" and the database name as text. Its Items
    ''' element has one child per object category, in the order of the Add calls below. Builders
    ''' that return Nothing add no child.
    ''' </summary>
    Private Function DocumentDatabase(ByRef databaseName As String) As XElement
        Dim ns As XNamespace = ""
        Dim GroupElname As XName = ns + "Group"
        Dim HeaderElname As XName = ns + "Header"
        Dim StyleAttrName As XName = ns + "Style"
        Dim ItemsElname As XName = ns + "Items"
        ' Set before any builder runs, so every section below is produced under this database's
        ' name. It keeps the last database's name after the loop in GetDbsList ends.
        DbName = databaseName
        Dim dbEl As New XElement(GroupElname)
        Dim childEl As New XElement(HeaderElname)
        childEl.Add(New XAttribute(StyleAttrName, "Entry"))
        childEl.Add(databaseName)
        dbEl.Add(childEl)
        childEl = New XElement(ItemsElname)
        childEl.Add(DocumentDatabaseGeneral())
        childEl.Add(Assembly())
        childEl.Add(AsymmetricKeys())
        childEl.Add(ProcessCrtCert())
        childEl.Add(ServiceBrokerContracts())
        childEl.Add(DocumentDatatypes())
        childEl.Add(Triggers())
        childEl.Add(DocumentDefaults())
        childEl.Add(CreateDocHost_EventNotifications())
        childEl.Add(DatabaseOptionsFullText())
        childEl.Add(DatabaseOptionsStoplists())
        childEl.Add(Functions())
        childEl.Add(CreateDocHost_MessageTypes())
        childEl.Add(PartitionFunctions())
        childEl.Add(PartitionSchemes())
        childEl.Add(Procedures())
        childEl.Add(Queues())
        childEl.Add(CreateDocHost_Services())
        childEl.Add(DatabaseRoles())
        childEl.Add(CreateDocHost_Routes())
        childEl.Add(Rules())
        childEl.Add(XmlSchemas())
        childEl.Add(CreateDocHost_Services_BrokerServices())
        childEl.Add(SymmetricKeys())
        childEl.Add(Synonyms())
        childEl.Add(RenderTables())
        childEl.Add(CreateDocHost_Triggers())
        childEl.Add(ProcessCrtUser())
        childEl.Add(ProcessCrtView())
        childEl.Add(ProcessCrtXmlColl())
        dbEl.Add(childEl)
        Return dbEl
    End Function

    ''' <summary>
    ''' Wraps elements in a new Items element only when results is not Nothing and contains at least
    ''' one pair. Example: two result sets give Items holding the elements; zero or Nothing gives
    ''' Nothing, which a caller's Add then drops, and elements is never enumerated.
    ''' </summary>
    Private Shared Function WrapResults(elements As IEnumerable(Of XElement), results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))) As XElement
        Dim ns As XNamespace = ""
        Dim ItemsElname As XName = ns + "Items"
        If Not results Is Nothing AndAlso results.Count() > 0 Then
            Dim wrapper As New XElement(ItemsElname)
            wrapper.Add(elements)
            Return wrapper
        End If
        Return Nothing
    End Function

    Private Function DocumentDatabaseGeneral() As XElement
        Dim ns As XNamespace = ""
        Dim GroupElname As XName = ns + "Group"
        Dim HeaderElname As XName = ns + "Header"
        Dim EntryElname As XName = ns + "Entry"
        Dim ReferenceAttrName As XName = ns + "Reference"
        Dim CategoryAttrName As XName = ns + "Category"
        Try
            ' A new DatabaseQueries bound to this documenter is created on every call. Its General
            ' result becomes the Reference attribute of the section's single entry.
            Dim dbQueries As New DatabaseQueries(Me)
            Dim general As String = dbQueries.General()
            ' No general result means no section; the database element simply lacks this child.
            If general Is Nothing Then
                Return Nothing
            End If
            Dim sectionEl As New XElement(GroupElname)
            Dim headerEl As New XElement(HeaderElname)
            Dim entryEl As New XElement(EntryElname)
            entryEl.Add(New XAttribute(ReferenceAttrName, general))
            entryEl.Add(New XAttribute(CategoryAttrName, ""))
            entryEl.Add("")
            headerEl.Add(entryEl)
            sectionEl.Add(headerEl)
            Return sectionEl
        Catch ex As Exception
            ' Sets the shared flag so Document sends the error file at the end. Returning Nothing
            ' lets the remaining sections of this database still be built.
            HasErrors = True
            ErrorLogger.Log(ex)
            Return Nothing
        End Try
    End Function

End Class
