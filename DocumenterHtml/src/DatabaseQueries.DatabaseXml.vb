' Builds the Database.xml page by running seven numbered queries from the database-library query
' list and assembling their result sets into one XElement tree, which is passed to
' DocumenterHelper.PathConcat. Queries "1" to "3" run with query type 0, and queries "4" to "7"
' run as SimpleQuery, so query "1" must finish before the others can get the database name they
' need. Query "2" feeds both the Permissions and the Users sections. Query "4" feeds the second
' Properties section and the Backup section. Any other exception switches the output to an error
' page under the same file name and sets DocumenterHtml.HasErrors.
Imports DocumenterTypes
Imports ErrorLibrary
Imports SqlDocQueries


Partial Public Class DatabaseQueries
#Region "  Database.xml  "


    ''' <summary>
    ''' Returns whatever PathConcat returns for the written document, or Nothing when no query list
    ''' is available, in which case nothing is built or stored.
    ''' </summary>
    Private Function buildDatabaseXml() As String
        Dim rsl As Dictionary(Of Integer, ResultSet)
        Dim rslID As Dictionary(Of Integer, ResultSet)
        Dim temp1 As Dictionary(Of Integer, ResultSet)
        Dim temp2 As Dictionary(Of Integer, ResultSet)
        Dim temp3 As Dictionary(Of Integer, ResultSet)
        Dim dbName As String
        Dim db As KeyValuePair(Of Integer, ResultSet)
        Dim list As QueryList

        Dim templist As List(Of KeyValuePair(Of Integer, ResultSet))
        Dim defaultDatabaseCollation As String

        Dim xName_Database As XName
        Dim xName_GeneralProperties As XName
        Dim xName_Property As XName
        Dim xName_Name As XName
        Dim xName_Value As XName
        Dim xName_Properties As XName
        Dim xName_DatabaseSizeProperties As XName
        Dim xName_Permissions As XName
        Dim xName_Permission As XName
        Dim xName_Collation As XName
        Dim xName_FileSize As XName
        Dim xName_Space As XName
        Dim xName_Backup As XName
        Dim xName_Users As XName
        Dim xName_User As XName
        Dim xName_Schemas As XName
        Dim xName_Schema As XName
        Dim xName_Info As XName
        Dim xName_SearchProperties As XName

        ' XNamespace.Get("") is the empty namespace, so every element and attribute name below is
        ' unqualified.
        Dim [nameSpace] As XNamespace = XNamespace.Get("")
        xName_Database = [nameSpace].GetName("Database")
        xName_GeneralProperties = [nameSpace].GetName("GeneralProperties")
        xName_Property = [nameSpace].GetName("Property")
        xName_Name = [nameSpace].GetName("Name")
        xName_Value = [nameSpace].GetName("Value")
        xName_Properties = [nameSpace].GetName("Properties")
        xName_DatabaseSizeProperties = [nameSpace].GetName("DatabaseSizeProperties")
        xName_Permissions = [nameSpace].GetName("Permissions")
        xName_Permission = [nameSpace].GetName("Permission")
        xName_Collation = [nameSpace].GetName("Collation")
        xName_FileSize = [nameSpace].GetName("FileSize")
        xName_Space = [nameSpace].GetName("Space")
        xName_Backup = [nameSpace].GetName("Backup")
        xName_Users = [nameSpace].GetName("Users")
        xName_User = [nameSpace].GetName("User")
        xName_Schemas = [nameSpace].GetName("Schemas")
        xName_Schema = [nameSpace].GetName("Schema")
        xName_Info = [nameSpace].GetName("Info")
        xName_SearchProperties = [nameSpace].GetName("SearchProperties")

        Try

            list = DatabaseQueriesDocumenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.DatabaseLibrary)
            ' This check comes before any query runs, so a missing list gives the caller Nothing
            ' instead of an error page.
            If list Is Nothing Then Return Nothing

            rsl = ProcessQuery("1", list, 0, DatabaseQueriesDocumenter.DbName)
            ' Enumerable.First throws on an empty dictionary, so if query "1" returns no rows the
            ' outer Catch writes the error page.
            db = rsl.First
            ' Queries "4" to "7" take this name read from the result set as their parameter, while
            ' queries "1" to "3" take DatabaseQueriesDocumenter.DbName.
            dbName = ProcessColumn("Database.Name", db, True).Value.ToString()


            rslID = ProcessQuery("2", list, 0, DatabaseQueriesDocumenter.DbName)


            ' The dictionary is turned into a list so its Count can be checked before First is
            ' called; with no rows the collation stays empty instead of throwing.
            templist = ProcessQuery("3", list, 0, DatabaseQueriesDocumenter.DbName).ToList

            defaultDatabaseCollation = String.Empty
            If templist.Count = 0 Then
                defaultDatabaseCollation = String.Empty
            Else
                defaultDatabaseCollation = ResultSetColumn.GetValue(ProcessColumn("Property.Value", templist.First(), True))
            End If


            ' rs1 starts as the default pair, with key 0 and no ResultSet; it keeps that value if
            ' query "4" fails.
            Dim rs1 As New KeyValuePair(Of Integer, ResultSet)


            ' Only query "4" has its own Catch, which logs the error and continues, so the other
            ' sections are still built; failures in queries "5" to "7" reach the outer Catch
            ' instead.
            Try
                rs1 = ProcessQuery("4", list, QueryType.SimpleQuery, dbName).First
            Catch ex As Exception
                ErrorLogger.Log(ex)
            End Try
            temp1 = ProcessQuery("5", list, QueryType.SimpleQuery, dbName)
            temp2 = ProcessQuery("6", list, QueryType.SimpleQuery, dbName)
            temp3 = ProcessQuery("7", list, QueryType.SimpleQuery, dbName)

            Dim xe_Database As New XElement(xName_Database)

            'GeneralProperties
            Dim xeGenProp As New XElement(xName_GeneralProperties)
            ' In this section each Property keeps its name and value as attributes, while the
            ' Backup section further down uses child elements.
            Dim xeProperty = New XElement(xName_Property)
            xeProperty.Add(New XAttribute(xName_Name, "Database"))
            xeProperty.Add(New XAttribute(xName_Value, dbName))
            xeGenProp.Add(xeProperty)
            xeProperty = New XElement(xName_Property)
            xeProperty.Add(New XAttribute(xName_Name, "SearchProperties"))
            xeProperty.Add(New XElement(xName_SearchProperties, "todo"))
            xeGenProp.Add(xeProperty)
            xe_Database.Add(xeGenProp)


            Dim xeProp As New XElement(xName_Properties)


            xeProp.Add(New XElement(xName_Name, ResultSetColumn.GetValue(ProcessColumn("Database.Name", db, True))))
            ' XElement.Add enumerates this deferred query at once, so a ProcessColumn exception on
            ' any row of query "5" surfaces here and reaches the outer Catch. Each row becomes one
            ' Property, and ConvertFileSizesKBToMB is applied only to values that are neither null
            ' nor empty; other values become "".
            xeProp.Add((From rs3 In temp1
                      Let rid = ResultSetColumn.GetValue(ProcessColumn("Property.Value", rs3, True))
                      Select New XElement(xName_Property,
                          New XAttribute(xName_Name, ResultSetColumn.GetValue(ProcessColumn("Property.Name", rs3, True))),
                          New XAttribute(xName_Value, If(Not String.IsNullOrEmpty(rid), CommonHtmlDocumentationHelper.ConvertFileSizesKBToMB(rid), "")))))
            ' Same shape as the block above, but query "6" exposes plain "Name" and "Value"
            ' columns, and those values go through the same KB-to-MB conversion.
            xeProp.Add((From rs3 In temp2
                      Let p = ResultSetColumn.GetValue(ProcessColumn("Name", rs3, True))
                      Let rid = ResultSetColumn.GetValue(ProcessColumn("Value", rs3, True))
                      Select New XElement(xName_Property,
                          New XAttribute(xName_Name, p),
                          New XAttribute(xName_Value, If(Not String.IsNullOrEmpty(rid), CommonHtmlDocumentationHelper.ConvertFileSizesKBToMB(rid), "")))))

            xe_Database.Add(xeProp)

            'DatabaseSizeProperties
            xeProp = New XElement(xName_DatabaseSizeProperties)

            xeProp.Add(New XElement(xName_Name, "todo"))
            xe_Database.Add(xeProp)

            'Permissions
            Dim xePerm As New XElement(xName_Permissions)
            ' One Permission element per row of query "2", holding the row's Access value as text.
            xePerm.Add((From rs3 In rslID
                        Let g = ResultSetColumn.GetValue(ProcessColumn("Grantee", rs3, True))
                        Select New XElement(xName_Permission, ResultSetColumn.GetValue(ProcessColumn("Access", rs3, True)))))
            xe_Database.Add(xePerm)

            'Collation
            xeProp = New XElement(xName_Properties)
            xeProp.Add(New XElement(xName_Collation, defaultDatabaseCollation))
            xeProp.Add(New XElement(xName_FileSize, ResultSetColumn.GetValue(ProcessColumn("DefaultFulltextLanguage", rs1, True))))
            xe_Database.Add(xeProp)


            'Users
            Dim xeUsers As New XElement(xName_Users)
            ' One User element per row of the same query "2" result that the Permissions section
            ' uses, so the two sections always have the same number of children.
            xeUsers.Add((From rs3 In rslID
                        Let t3 = ResultSetColumn.GetValue(ProcessColumn("Name", rs3, True))
                        Select New XElement(xName_User, ResultSetColumn.GetValue(ProcessColumn("Name", rs3, True)))))
            xe_Database.Add(xeUsers)

            'Schemas
            Dim xeSchemas As New XElement(xName_Schemas)
            ' One Schema element per row of query "7", in the dictionary's enumeration order.
            xeSchemas.Add((From rs3 In temp3
                        Let g = ResultSetColumn.GetValue(ProcessColumn("Name", rs3, True))
                        Select New XElement(xName_Schema, ResultSetColumn.GetValue(ProcessColumn("Name", rs3, True)))))
            xe_Database.Add(xeSchemas)


            'BackupInfo
            Dim xeBackupInfo As New XElement(xName_Info)
            ' The Backup element sits inside Info. Each Property below takes both its Name and its
            ' Value from columns of the single query "4" row.
            xeProp = New XElement(xName_Backup)
            xeProp.Add(New XElement(xName_Property,
                                  New XElement(xName_Name, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.LastBackup", rs1, True))),
                                  New XElement(xName_Value, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.LastBackup", rs1, True)))
            ))
            xeProp.Add(New XElement(xName_Property,
                                  New XElement(xName_Name, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.LastOtherDiff", rs1, True))),
                                  New XElement(xName_Value, ResultSetColumn.GetValue(ProcessColumn("LastOtherDiff", rs1, True)))
            ))
            xeProp.Add(New XElement(xName_Property,
                                  New XElement(xName_Name, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.LastTran", rs1, True))),
                                  New XElement(xName_Value, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.LastTran", rs1, True)))
            ))
            xeProp.Add(New XElement(xName_Property,
                                  New XElement(xName_Name, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.FileGroupBackup", rs1, True))),
                                  New XElement(xName_Value, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.FileGroupBackup", rs1, True)))
            ))
            xeProp.Add(New XElement(xName_Property,
                                  New XElement(xName_Name, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.FullTextCatlog", rs1, True))),
                                  New XElement(xName_Value, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.FullTextCatlog", rs1, True)))
            ))
            xeProp.Add(New XElement(xName_Property,
                                  New XElement(xName_Name, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.TakeOffline", rs1, True))),
                                  New XElement(xName_Value, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.TakeOffline", rs1, True)))
            ))
            xeProp.Add(New XElement(xName_Property,
                                  New XElement(xName_Name, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.RecoverUnCommited", rs1, True))),
                                  New XElement(xName_Value, ResultSetColumn.GetValue(ProcessColumn("LastInCreDiff.RecoverUnCommited", rs1, True)))
            ))
            xeBackupInfo.Add(xeProp)

            ' The order of the Add calls sets the child order in the output: GeneralProperties,
            ' Properties, DatabaseSizeProperties, Permissions, Properties, Users, Schemas, then
            ' Info.
            xe_Database.Add(xeBackupInfo)

            ' The document is stored under DatabaseQueriesDocumenter.DbName in the store directory, and the result of
            ' PathConcat is returned.
            Return DocumenterHelper.PathConcat(DatabaseQueriesDocumenter.DbName, xe_Database, DatabaseQueriesDocumenter.StoreDirectory.FullName, "Database.xml")

        Catch ex As Exception
            ' The flag is set before logging, so the run is marked as failed even though a page is
            ' still produced below.
            DocumenterHtml.HasErrors = True
            ' The original exception is wrapped in a SqlDocException, so the log keeps the inner
            ' stack trace.
            ErrorLogger.Log(New SqlDocException("todo:what data was being accessed when the error happened", "todo: issue searching for the recent data to build the Table.xml page.", ex))
            ' An error page is still stored as Database.xml under the same name and directory, so
            ' the output contains the file and the caller gets a path either way.
            Return DocumenterHelper.PathConcat(DatabaseQueriesDocumenter.DbName, DocumenterHelper.ReturnErrorPage("Database.xml"), DatabaseQueriesDocumenter.StoreDirectory.FullName, "Database.xml")

        End Try


    End Function

#End Region

End Class
