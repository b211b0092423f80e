' Builds the HTML "General" storage page that lists server logins for the documented database.
' General picks a renderer from the server version, and General2000 fetches all query results
' through the owning DocumenterHtml's QueriesProxy, keeps only the selected object queries, and
' builds an XElement html tree that DocumenterHelper.PathConcat receives and whose string result
' is returned. ProcessQuery, ProcessColumn and GetColumnAlias catch their own exceptions: each
' sets the shared DocumenterHtml.HasErrors flag, logs a DocumenterException with code "00033" and
' returns Nothing, so one bad column leaves an empty cell rather than stopping the page.
Option Strict On
Option Explicit On
Option Infer On

Imports System.IO
Imports System.Xml

Imports Documenter
Imports Documenter.Views
Imports Documenter.QB
Imports Documenter.DocumenterException
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports SqlDocQueries
Imports SqlDocQueries.Query.Queries
Imports SqlDocQueries.Query

Partial Public Class Views
    ''' <summary>
    ''' Source of DbName, ServerVersion, FormattedServerVersion, QueriesProxy and StoreDirectory for
    ''' every method here; it must be set by the constructor before any method runs.
    ''' </summary>
    Private ViewsDocumenter As DocumenterHtml = Nothing
    Public Sub New(ByRef doc As DocumenterHtml)
        ViewsDocumenter = doc
    End Sub

#Region " Processing Queries "
    Public Function ProcessColumn(ByRef column As String, ByRef rs As KeyValuePair(Of Integer, ResultSet)) As ResultSetColumn
        ' Initialised before the Try so the catch message can still be formatted when the failure
        ' happens before the query name is read.
        Dim queryName As String = [String].Empty
        Try
            '//: Create an alias because the query name is long.
            queryName = rs.Value.QueryName
            '//: The column has already been defined.
            '/*: If "Exists" is used, there may be a situation during the
            '/*  development process that a column is dropped between 
            'versions.
            Dim c = If(rs.Value Is Nothing, Nothing, rs.Value.GetColumnByName(column))
            ' A column absent from the result set is logged but not thrown, so the caller gets
            ' Nothing and the table cell is left empty.
            If c Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("00033",
                 String.Format("The {0} column was not found in the {1} " &
                 "result set in the {2} database on the {3} instance.",
                               column, queryName, ViewsDocumenter.DbName, ViewsDocumenter.ServerVersion), Nothing))
            End If
            Return CType(c, ResultSetColumn)
        Catch ex As Exception
            ' Reached, for example, when rs.Value is Nothing, because reading QueryName throws
            ' before the Nothing check on the next line.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("00033",
                String.Format("The {0} column was not defined in the {1} " &
                    "result set in the {2} database on the {3} instance.",
                              column, queryName, ViewsDocumenter.DbName, ViewsDocumenter.ServerVersion), ex))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the result sets for one named query against DbName, indexed by integer; key is only
    ''' read for complex queries.
    ''' </summary>
    Public Function ProcessQuery(ByRef query As String,
                                 ByRef queries As QueryList,
                                 ByVal qt As QueryType,
                                 ByRef DbName As String,
                                 ByRef key As String) _
     As Dictionary(Of Integer, ResultSet)
        Try
            Dim rs As Dictionary(Of Integer, ResultSet) = Nothing
            ' A simple query's Results(DbName) is already the integer-indexed dictionary.
            If qt = QueryType.SimpleQuery Then
                rs = (queries.QueryDictionary(query).
                      QueryAs(Of SimpleResultQuery).
                      Results(DbName))
            End If
            ' A complex query's Results(DbName) is a further dictionary keyed by string, so it is
            ' cast and indexed by key; a missing key throws and is handled by the catch.
            If qt = QueryType.ComplexQuery Then
                rs = CType(queries.QueryDictionary(query).
                    QueryAs(Of ComplexResultQuery).
                    Results(DbName), Dictionary(Of String, Dictionary(Of Integer, ResultSet)))(key)
            End If
            ' Any QueryType other than the two above leaves rs as Nothing and lands here.
            If rs Is Nothing Then
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New DocumenterException("00033",
                    "There was an error retrieving the result set", Nothing))
            End If
            Return rs
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ' A query name absent from QueryDictionary throws on lookup, which is why this message
            ' blames the query definition.
            ErrorLogger.Log(New DocumenterException("00033",
                String.Format("The {0} query was not defined in the queries.xml " &
                    "file on the {1} instance.", query, ViewsDocumenter.ServerVersion), ex))
            Return Nothing
        End Try
    End Function

    '//: Used to get column aliases. This is used instead of a DataTable
    '/*  variable so that it is dynamic and won't break other queries if
    'the
    '/*  definition for any column changes.
    Private Function GetColumnAlias(ByRef Name As String, ByRef Column As String, ByRef queries As QueryList) As String
        Try
            ' Reads the header from the query's defined result set, not from returned rows, so
            ' headers exist even when no data came back.
            Dim result = (queries.QueryDictionary(Name).
                          QueryDetails.ResultSet.
                          GetColumnByName(Column).Header)
            Return result
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New DocumenterException("00033",
             String.Format("The {0} column was not defined in the {1} " &
             "result set in the {2} database on the {3} instance.",
                           Name, Column, ViewsDocumenter.DbName, ViewsDocumenter.ServerVersion), ex))
            Return Nothing
        End Try
    End Function
#End Region

#Region " General Storage Page "
    ''' <summary>
    ''' Versions other than 2000, and 2005 or later, return Nothing, so callers must handle a page
    ''' that was not produced.
    ''' </summary>
    Public Function General() As String
        '/*: Exports xml for any SQL Server version. Adding a new formatting
        '  style - just create a new function named General, add prefix 
        '  of that version number, set the new FormattedServerVerion option 
        '  in the DocumenterHtml class, and add a margin to SqlTools.FindVersion.
        Select Case ViewsDocumenter.FormattedServerVersion
            ' Every version from v2005 up shares the 2000 layout; only values below v2005 other
            ' than v2000 itself fall through to Nothing.
            Case Is >= SqlTools.SqlServerVersion.v2005
                Return General2000()
            Case SqlTools.SqlServerVersion.v2000
                Return General2000()
            Case Else
                Return Nothing
        End Select
    End Function

    Private Function General2000() As String
        Try
            ' Nothing here means the queries could not be loaded, and the method returns Nothing
            ' instead of a page.
            Dim maxGeneralQueries = ViewsDocumenter.QueriesProxy.GetQueries(DocumentedTypes.All_Queries)
            '//: General.Setup.Error
            '/*: A fatal error two files were not found and the program
            '// cannot continue.
            If maxGeneralQueries Is Nothing Then
                '//: The program will crash if the GUI tries to use data
                '//  that was not retrieved.
                Return Nothing
            End If

            '//: ServerLogin
            Dim objectQueryKeys = ViewsDocumenter.QueriesProxy.GetSelectedObjectIds("ObjectQueryNames")
            ' key is Nothing because simple queries do not use it. If this returns Nothing, the
            ' join below throws on enumeration and the catch returns the error page.
            Dim log = ProcessQuery("ServerLogin",
                               maxGeneralQueries,
                               QueryType.SimpleQuery,
                               ViewsDocumenter.DbName,
                               Nothing)

            ' Keeps a login entry only when its result set's QueryName is one of the selected ids;
            ' an id listed twice yields the matching entry twice. The query is deferred, so it is
            ' evaluated once by Count and again when the table rows are built.
            Dim logins = (From login In log
                          Join objectKey In objectQueryKeys
                          On login.Value.QueryName Equals objectKey
                          Select login).AsEnumerable()

            Dim xDoc As XElement
            ' Chooses between the login table and the "no logins" page; an empty selection gives
            ' the same result as an empty result set.
            If logins.Count() > 0 Then
                ' The first, blank header cell sits above the td that holds each entry's integer
                ' key, so headers and cells line up for all seven columns.
                xDoc = New XElement("html",
                    New XElement("head",
                        New XElement("link",
                            New XAttribute("rel", "stylesheet"),
                            New XAttribute("href", "Styles.css")),
                        New XElement("meta",
                            New XAttribute("http-equiv", "Content-Type"),
                            New XAttribute("content", "text/html"),
                            New XAttribute("charset", "utf-8")),
                        New XElement("title", "00006")),
                    New XElement("body",
                        New XElement("h1", "Server Logins"),
                        New XElement("table",
                            New XAttribute("id", "ServerLogin"),
                            New XElement("tr",
                                New XElement("th", String.Empty),
                                New XElement("th", GetColumnAlias("ServerLogin", "Column1", maxGeneralQueries)),
                                New XElement("th", GetColumnAlias("ServerLogin", "Column2", maxGeneralQueries)),
                                New XElement("th", GetColumnAlias("ServerLogin", "Column3", maxGeneralQueries)),
                                New XElement("th", GetColumnAlias("ServerLogin", "Column4", maxGeneralQueries)),
                                New XElement("th", GetColumnAlias("ServerLogin", "Column5", maxGeneralQueries)),
                                New XElement("th", GetColumnAlias("ServerLogin", "Column6", maxGeneralQueries)),
                                New XElement("th", GetColumnAlias("ServerLogin", "Column7", maxGeneralQueries))),
                            From login In logins
                            Select New XElement("tr",
                                New XElement("td", login.Key),
                                New XElement("td", ProcessColumn("Column1", login)),
                                New XElement("td", ProcessColumn("Column2", login)),
                                New XElement("td", ProcessColumn("Column3", login)),
                                New XElement("td", ProcessColumn("Column4", login)),
                                New XElement("td", ProcessColumn("Column5", login)),
                                New XElement("td", ProcessColumn("Column6", login)),
                                New XElement("td", ProcessColumn("Column7", login))))))
                ' Both branches pass the same DbName, store directory and "General" name, so the
                ' table page and the empty page are handled alike.
                Return DocumenterHelper.PathConcat(ViewsDocumenter.DbName, xDoc, ViewsDocumenter.StoreDirectory.FullName, "General", False)
            End If

            ' Same head as the table page; the body holds a plain message in place of the table.
            xDoc = New XElement("html",
                New XElement("head",
                    New XElement("link",
                        New XAttribute("rel", "stylesheet"),
                        New XAttribute("href", "Styles.css")),
                    New XElement("meta",
                        New XAttribute("http-equiv", "Content-Type"),
                        New XAttribute("content", "text/html"),
                        New XAttribute("charset", "utf-8")),
                    New XElement("title", "00006")),
                New XElement("body",
                    New XElement("h1", "Server Logins"),
                    "No server logins were found."))
            Return DocumenterHelper.PathConcat(ViewsDocumenter.DbName, xDoc, ViewsDocumenter.StoreDirectory.FullName, "General", False)
            ' set Global HasError variable to True
        Catch ex As Exception
            ' Any exception above, including one from enumerating a Nothing result, ends here; an
            ' error page for code "00006" is still passed through PathConcat so the caller gets a
            ' General page.
            DocumenterHtml.HasErrors = True

            '//: The following exception cannot be passed to 
            '/*  GuiLogger.Log because that log writes to a
            ErrorLogger.Log(New SqlDocException("00006", "There was a problem creating the storage page.", ex))

            '/*: Return an error page stating that the page was
            'not created.
            Return DocumenterHelper.PathConcat(ViewsDocumenter.DbName,
                              DocumenterHelper.ReturnErrorPage("00006"),
                              ViewsDocumenter.StoreDirectory.FullName,
                              "General",
                              False)
        End Try
    End Function
#End Region
End Class
