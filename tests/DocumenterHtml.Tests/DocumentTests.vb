Imports System.IO
Imports System.Xml.Linq
Imports ObjectSelectorComponent
Imports SqlDocQueries
Imports SqlDocQueries.Query
Imports SqlDocQueries.Query.Queries
Imports SqlTools
Imports Xunit

''' <summary>
''' DocumenterHtml.Document over query results filled in code (as QueryExecutor leaves them), with
''' the selection loaded from a project file; no server is needed.
''' </summary>
Public Class DocumentTests

    Private Const Db As String = "SampleDb"
    Private Const CatalogKey As String = "FullTextCatalogs_DocumentationAndGeneral"

    ''' <summary>The six full-text catalog queries the selector hands the full-text writer.</summary>
    Private Shared Function CatalogQueries(catalogRows As IEnumerable(Of String())) As QueryList
        Dim list As New QueryList()
        For Each key In {"FullTextCatalogs_DocumentationAndGeneral", "FullTextCatalogs_PopulationSchedules", "FullTextCatalogs_AssosicatedTables",
                         "FullTextCatalogs_Indexes", "FullTextCatalogs_DependentObjects", "FullTextCatalogs_Permissions"}
            list.QueryDictionary.Add(key, NewQuery(key, {}, {}))
        Next
        list.QueryDictionary(CatalogKey) = NewQuery(CatalogKey, {"table", "full_text_catalog", "object_report_text", "object_report_size", "description"}, catalogRows)
        Return list
    End Function

    Private Shared Function NewQuery(key As String, columns As String(), rows As IEnumerable(Of String())) As SimpleResultQuery
        Dim definition As New ResultSet()
        definition.ResultSetColumns.AddRange(columns.Select(Function(c) New ResultSetColumn With {.Name = c, .Header = "Header of " & c}))
        Dim details As New QueryDetails With {.ResultSet = definition}
        Dim query As New SimpleResultQuery With {.Key = key, .Name = key, .IsServerQuery = False, .Sql2005Query = details, .Sql2008Query = details}
        Dim result As New SimpleResult()
        For Each row In rows
            Dim rs As New ResultSet With {.QueryName = key}
            rs.ResultSetColumns.AddRange(columns.Select(Function(c, i) New ResultSetColumn With {.Name = c, .Header = "Header of " & c, .Value = row(i)}))
            result.Add(result.Count, rs)
        Next
        query.Results(Db) = result
        Return query
    End Function

    ''' <summary>Ticks the given full-text catalog ids of the sample database.</summary>
    Private Shared Sub SelectCatalogs(ParamArray ids As String())
        SelectObjects("[FullText Catalogs]", ids)
    End Sub

    ''' <summary>Ticks the given ids of one object type of the sample database.</summary>
    Private Shared Sub SelectObjects(type As String, ParamArray ids As String())
        Dim projectFile As String = Path.GetTempFileName()
        Dim project As New XElement("Project", New XAttribute("Name", "SampleServer"),
                                    New XElement("Database", New XAttribute("Name", Db),
                                                 New XElement("Type", New XAttribute("Name", type),
                                                              ids.Select(Function(id) New XElement("ObjectId", id)))))
        project.Save(projectFile)
        ObjectSelectorStorage.Instance.LoadProjectConsole(projectFile)
        File.Delete(projectFile)
    End Sub

    Private Shared Function NewFolder() As DirectoryInfo
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "DocumenterHtmlTests", Guid.NewGuid().ToString("N")))
    End Function

    Private Shared Function Document(folder As DirectoryInfo, queries As QueryList) As Boolean
        SqlConnectionInformation.Instance.ServerVersion = SqlServerVersion.Sql2005
        Return New Global.DocumenterHtml.DocumenterHtml().Document(folder, New List(Of String) From {Db}, "9.00.5000.00", queries, "SampleServer", False)
    End Function

    <Fact>
    Public Sub DocumentWritesTheIndexAndTheSectionAndDetailPagesOfTheSelectedCatalogOnly()
        SelectCatalogs("5")
        Dim queries = CatalogQueries({New String() {"5", "SalesCatalog", "1", "0", "Orders & customers"}, New String() {"6", "UnselectedCatalog", "0", "1", ""}})
        Dim folder = NewFolder()

        Assert.True(Document(folder, queries))

        Assert.True(File.Exists(Path.Combine(folder.FullName, "Error.htm")))
        Assert.True(File.Exists(Path.Combine(folder.FullName, "Index.xml")))
        Dim databases = XElement.Load(Path.Combine(folder.FullName, "Databases.xml"))
        Assert.Contains(databases.Descendants("Header"), Function(h) h.Value = Db)
        Dim page = File.ReadAllText(Path.Combine(folder.FullName, Db, "FullTextCatalogs.html"))
        Assert.Contains("SalesCatalog", page)
        Assert.DoesNotContain("UnselectedCatalog", page)
        Assert.Contains("Header of full_text_catalog", page)
        Assert.Contains("<td>Orders &amp; customers</td>", File.ReadAllText(Path.Combine(folder.FullName, Db, "FullTextCatalog_5.html")))
    End Sub

    <Fact>
    Public Sub AResultLackingAColumnTheWriterReadsSetsHasErrorsAndThePagesAreStillWritten()
        SelectCatalogs("5")
        Dim queries = CatalogQueries({New String() {"5", "SalesCatalog", "1", "0", ""}})
        queries.QueryDictionary(CatalogKey).QueryAs(Of SimpleResultQuery)().Results(Db)(0).ResultSetColumns.RemoveAll(Function(c) c.Name = "object_report_size")
        Dim folder = NewFolder()

        Assert.True(Document(folder, queries))

        Assert.True(Global.DocumenterHtml.DocumenterHtml.HasErrors)
        Assert.True(File.Exists(Path.Combine(folder.FullName, "Index.xml")))
        Assert.Contains("SalesCatalog", File.ReadAllText(Path.Combine(folder.FullName, Db, "FullTextCatalogs.html")))
    End Sub

    <Fact>
    Public Sub AsymmetricKeyListLinksToTheDetailPageItWrites()
        SelectObjects("[Asymmetric Keys]", "5")
        Dim queries As New QueryList()
        queries.QueryDictionary.Add("AsymmetricKeys_Documentation", NewQuery("AsymmetricKeys_Documentation", {"Asymmetric_Key_Id", "Name", "Owner", "Algorithm", "Key_Length"}, {New String() {"5", "SalesKey", "dbo", "RSA_2048", "2048"}}))
        queries.QueryDictionary.Add("AsymmetricKeys_DependentObjects", NewQuery("AsymmetricKeys_DependentObjects", {}, {}))
        Dim folder = NewFolder()

        Document(folder, queries)

        Dim list = XElement.Load(Path.Combine(folder.FullName, Db, "Asymmetric_Keys_Asymmetric_Keys_Query.xml"))
        Dim link = list.Descendants("link").Single()
        Assert.Equal("SalesKey", link.Value)
        Assert.True(File.Exists(Path.Combine(folder.FullName, Db, link.Attribute("external_anchor").Value)))
    End Sub

End Class
