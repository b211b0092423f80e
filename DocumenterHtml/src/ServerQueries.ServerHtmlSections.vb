' Renders server-level sections of the documentation as XElement fragments: parent servers,
' service brokers, linked servers, database mail status, a catalog section, mail accounts, mail
' profiles and backups. Each method takes query result sets keyed by integer and returns one
' element, or a fixed "none" fragment when there is nothing to show. The parent-server section
' builds an HTML table as a string, escapes the values by hand, and parses the string at the end.
' The other sections build their output directly with LINQ to XML: a div with a class, a header
' div of span titles, then one row div per result. Column values are read through ProcessColumn
' and ResultSetColumn.GetValue, and most header titles come from GetColumnHeader with the passed
' QueryList.
Imports SqlDocQueries

Partial Public Class ServerQueries


  ''' <summary>
  ''' Get a result set of parent server information.
  ''' </summary>
  Private Function GetParentServersHtml(ByRef results As Dictionary(Of Integer, SqlDocQueries.ResultSet), ByVal title As String) As XElement
    ' Elements and attributes are created in the empty namespace, so the anchor serializes as a
    ' plain a element with an href and no xmlns declaration when it is turned into a string below.
    Dim nspace As XNamespace = XNamespace.Get(String.Empty)
    Dim anchorName = nspace.GetName("a")
    Dim attributeName = nspace.GetName("href")
    Dim html As String
    Dim name, linkObject As String
    Dim count As Integer
    Dim isObject As Boolean

    'check to see if we had no results
    html = String.Empty
    ' Keeps dictionary entries whose result set has at least one row or at least one column.
    ' Entries with neither are dropped before rendering, so a dictionary that holds only empty
    ' sets falls to the "No Parents" branch.
    Dim resultSets = (From results1 In results Where results1.Value.Count > 0 Or results1.Value.ResultSetColumns.Count <> 0 Select results1)

    ' An empty filtered sequence yields a single div, which is still one root element for the
    ' parse at the end.
    If resultSets Is Nothing Or resultSets.Count = 0 Then
      html = "<div>No Parents</div>"
    Else

      ' Header cells carry DataTables-style sorting attributes. The table is assembled as a plain
      ' string and is only parsed after the closing tag is appended.
      html &= "<table class='dataTable' >"
      html &= "<tr>"
      html &= "<th class='sorting' tabindex='0' aria-controls='DataTables_Table_0' rowspan='1' colspan='1' aria-label='parentName: activate to sort column ascending' style='width:50%; text-align:left;' >Parent Name</th>"
      html &= "<th class='sorting' tabindex='0' aria-controls='DataTables_Table_0' rowspan='1' colspan='1' aria-label='parentId: activate to sort column ascending' style='width:25%; text-align:center;' >Parent Database</th>"
      html &= "<th class='sorting' tabindex='0' aria-controls='DataTables_Table_0' rowspan='1' colspan='1' aria-label='parentType: activate to sort column ascending' style='width:50%; text-align:center;' >Parent Type</th>"
      html &= "</tr>"

      ' Each kept key/value pair from the dictionary renders as one table row.
      For Each result In resultSets
        name = String.Empty
        ' Both name and linkObject start from parentName. name keeps the raw text for the second
        ' column, while linkObject is replaced by either anchor markup or escaped text for the
        ' first column.
        name = ResultSetColumn.GetValue(ProcessColumn("parentName", result))
        linkObject = ResultSetColumn.GetValue(ProcessColumn("parentName", result))
        ' The object selector decides whether the parent name links to a documented object. The
        ' count lookup uses the Server type and the parentId value, and its result decides the
        ' layout of the second cell.
        isObject = _Documenter.QueriesProxy.ObjectSelector.CheckIfDocumentObject(linkObject, 0, String.Empty)
        count = _Documenter.QueriesProxy.ObjectSelector.GetObjectIdCount(linkObject, ObjectSelectorComponent.DocumentedTypes.Server,
                                                                         ResultSetColumn.GetValue(ProcessColumn("parentId", result)))
        ' Only a non-empty name that the selector reports as a document object becomes an in-page
        ' link with the target "#s-" plus the name, so a parent named "Srv1" links to "#s-Srv1".
        If isObject And Not linkObject.Equals(String.Empty) Then
          Dim node1 = New XElement(anchorName)
          node1.Add(New XAttribute(attributeName, String.Format("#s-{0}", linkObject)))
          node1.Add(linkObject)

          Dim out = node1
          ' Serializing the anchor through XElement escapes both the href value and the text, so
          ' the resulting markup can be concatenated without further escaping.
          linkObject = out.ToString
        Else
          ' Names that are not linked are escaped by hand, because they go straight into the
          ' string that is parsed later.
          linkObject = System.Security.SecurityElement.Escape(linkObject)
        End If

        html &= "<tr>"
        ' The first cell holds the link or the escaped name prepared above.
        html = html & "<td style='text-align:center; vertical-align:middle;' >" & linkObject & "</td>"
        ' A positive count shows name, id and database together. For example, parentName "Srv1",
        ' parentId "5" and parentDatabase "master" give "Srv1 (5) master", while a count of zero
        ' shows just "master".
        If count > 0 Then
          html = html & "<td style='text-align:center; vertical-align:middle;' >" & System.Security.SecurityElement.Escape(name) & " (" & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn("parentId", result))) & ") " & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn("parentDatabase", result))) & "</td>"
        Else
          html = html & "<td style='text-align:center; vertical-align:middle;' >" & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn("parentDatabase", result))) & "</td>"
        End If
        ' Underscores in the parent type are turned into spaces before escaping, so
        ' "LINKED_SERVER" renders as "LINKED SERVER".
        html = html & "<td style='text-align:center; vertical-align:middle;' >" & System.Security.SecurityElement.Escape(ResultSetColumn.GetValue(ProcessColumn("parentType", result)).Replace("_", " ")) & "</td>"
        html &= "</tr>"
      Next

      ' Closing the table completes the single root element that the parse needs.
      html &= "</table>"
    End If
    ' html must hold exactly one well-formed root element here, either the table or the no-parents
    ' div, or XElement.Parse throws. Column values are therefore escaped before they are
    ' concatenated, so markup characters such as "<" or "&" do not break the parse.
    Dim doc = XElement.Parse(html)

    ' Any unescaped markup in html would already have thrown at the parse above, so a returned
    ' element is always well formed.
    Return doc
  End Function

  ''' <summary>
  ''' Get server broker connection info
  ''' </summary>
  Private Function GetServerAvailableBrokersHtml(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)),
                                                 ByVal queries As SqlDocQueries.QueryList) As XElement
    ' Names are built in the empty namespace, so the generated divs and spans carry no namespace
    ' when they are serialized.
    Dim nspace As XNamespace = XNamespace.Get(String.Empty)
    Dim divName = nspace.GetName("div")
    Dim classAttributeName = nspace.GetName("class")
    Dim formName = nspace.GetName("span")
    Dim anchorName = nspace.GetName("a")
    Dim attributeName = nspace.GetName("href")

    'check to see if we had results
    If results.Count > 0 Then
      ' The outer div is tagged "brokerTable". Its first child is the header, and every later
      ' child is one broker row.
      Dim html As New XElement(divName)
      html.Add(New XAttribute(classAttributeName, "brokerTable"))

      ' Header titles here are fixed strings, led by an empty span that takes the first header
      ' position.
      Dim header = New XElement(divName)
      Dim title0 = New XElement(formName)
      title0.Add(String.Empty)
      header.Add(title0)

      Dim title1 = New XElement(formName)
      title1.Add("Broker Name")
      header.Add(title1)

      Dim title2 = New XElement(formName)
      title2.Add("Is Broker Enabled")
      header.Add(title2)

      Dim title3 = New XElement(formName)
      title3.Add("Broker Id")
      header.Add(title3)
      html.Add(header)

      ' XElement.Add iterates the projected sequence right away and turns each result into a row
      ' div, in source order. Text added to elements is escaped by LINQ to XML, so these values
      ' need no manual escaping.
      html.Add(results.Select(Function(result)
                                Dim name = ResultSetColumn.GetValue(ProcessColumn("BrokerName", result))

                                ' An empty broker name is shown as "Not Available" instead of as
                                ' an empty cell.
                                If name.Equals(String.Empty) Then
                                  name = "Not Available"
                                End If
                                Dim row = New XElement(divName)

                                Dim brokerName = New XElement(divName)
                                brokerName.Add(name)
                                row.Add(brokerName)

                                ' The enabled flag is written exactly as returned, without the
                                ' value mapping used for linked servers.
                                Dim isBrokerEnabled = ResultSetColumn.GetValue(ProcessColumn("BrokerIsEnabled", result))
                                Dim link = New XElement(divName)
                                link.Add(isBrokerEnabled)
                                row.Add(link)

                                Return row
                              End Function))

      Return html
    End If

    ' With no results, a single table row is returned, parsed from a literal string, with one cell
    ' spanning two columns.
    Return XElement.Parse("<tr><td colspan='2' style='vertical-align:middle; text-align:center;'>No Service Brokers have been configured</td></tr>")
  End Function

  ''' <summary>
  ''' Get server linked servers connection info
  ''' </summary>
  Private Function GetServerLinkedServersHtml(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)),
                                              ByVal queries As SqlDocQueries.QueryList) As XElement
    Dim nspace As XNamespace = XNamespace.Get(String.Empty)
    Dim divName = nspace.GetName("div")
    Dim classAttributeName = nspace.GetName("class")
    Dim formName = nspace.GetName("span")
    Dim anchorName = nspace.GetName("a")
    Dim attributeName = nspace.GetName("href")

    'check to see if we had results
    If results.Count > 0 Then
      ' Maps raw flag values and missing values to display text. Keys are matched exactly: "1"
      ' becomes "Yes", "0" becomes "No", "NULL" and "" become "Not Available", and any other text,
      ' such as a real database name, passes through unchanged.
      Dim valueNames As New Dictionary(Of String, String)
      valueNames.Add("1", "Yes")
      valueNames.Add("0", "No")
      valueNames.Add("", "Not Available")
      valueNames.Add("NULL", "Not Available")

      Dim html As New XElement(divName)
      html.Add(New XAttribute(classAttributeName, "linkedServersTable"))

      ' Header titles come from GetColumnHeader, keyed by the "linkedServersTable" section name
      ' and a column name, using the passed QueryList.
      Dim header = New XElement(divName)
      Dim title0 = New XElement(formName)
      title0.Add(String.Empty)
      header.Add(title0)

      Dim title1 = New XElement(formName)
      title1.Add(GetColumnHeader("linkedServersTable", "name", queries))
      header.Add(title1)

      Dim title2 = New XElement(formName)
      title2.Add(GetColumnHeader("linkedServersTable", "LinkedDatabaseName", queries))
      header.Add(title2)

      Dim title3 = New XElement(formName)
      title3.Add(GetColumnHeader("linkedServersTable", "description", queries))
      header.Add(title3)

      Dim title4 = New XElement(formName)
      title4.Add(GetColumnHeader("linkedServersTable", "provider", queries))
      header.Add(title4)
      html.Add(header)

      html.Add(results.Select(Function(result)
                                ' Each row starts with an anchor whose href is "#l-" plus the
                                ' linked server name, for example "#l-REMOTE1". XAttribute escapes
                                ' the value, so names with markup characters do not break the
                                ' output.
                                Dim linkedServerName = ResultSetColumn.GetValue(ProcessColumn("LinkedServerName", result))
                                Dim node1 = New XElement(anchorName)
                                node1.Add(New XAttribute(attributeName, "#l-" & linkedServerName))
                                node1.Add(linkedServerName)

                                Dim row = New XElement(divName)
                                Dim linkedServerName1 = New XElement(divName)
                                linkedServerName1.Add(node1)
                                row.Add(linkedServerName1)

                                Dim linkedDatabaseName = ResultSetColumn.GetValue(ProcessColumn("LinkedDatabaseName", result))
                                ' ContainsKey guards the lookup, because indexing a Dictionary
                                ' with a missing key throws.
                                If valueNames.ContainsKey(linkedDatabaseName) Then
                                  linkedDatabaseName = valueNames(linkedDatabaseName)
                                End If
                                Dim link = New XElement(divName)
                                link.Add(linkedDatabaseName)
                                row.Add(link)

                                Return row
                              End Function))

      Return html
    End If

    ' With no results, a single table row is returned, with one cell spanning two columns, stating
    ' that no linked servers are configured.
    Return XElement.Parse("<tr><td colspan='2' style='vertical-align:middle; text-align:center;'>No Linked Servers have been configured</td></tr>")
  End Function

  ''' <summary>
  ''' Check if database mail is enabled on the server
  ''' </summary>
  Private Function GetServerCheckDatabaseMailHtml(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)),
                                                  ByVal queries As SqlDocQueries.QueryList) As XElement
    Dim nspace As XNamespace = XNamespace.Get(String.Empty)
    Dim divName = nspace.GetName("div")
    Dim classAttributeName = nspace.GetName("class")
    Dim formName = nspace.GetName("span")
    Dim anchorName = nspace.GetName("a")
    Dim attributeName = nspace.GetName("href")

    'check to see if we had results
    If results.Count > 0 Then
      ' The outer div is tagged "checkMailTable", and its header titles are looked up under that
      ' same section name.
      Dim html As New XElement(divName)
      html.Add(New XAttribute(classAttributeName, "checkMailTable"))

      Dim header = New XElement(divName)
      Dim title0 = New XElement(formName)
      title0.Add(String.Empty)
      header.Add(title0)

      Dim title1 = New XElement(formName)
      title1.Add(GetColumnHeader("checkMailTable", "name", queries))
      header.Add(title1)

      Dim title2 = New XElement(formName)
      title2.Add(GetColumnHeader("checkMailTable", "value", queries))
      header.Add(title2)

      Dim title3 = New XElement(formName)
      title3.Add(GetColumnHeader("checkMailTable", "DatabaseMailEnabled", queries))
      header.Add(title3)
      html.Add(header)

      html.Add(results.Select(Function(result)
                                ' Each row holds a single div with the DatabaseMailEnabled value;
                                ' an empty value becomes "Not Available".
                                Dim dataBaseMailEnabled = ResultSetColumn.GetValue(ProcessColumn("DatabaseMailEnabled", result))

                                If dataBaseMailEnabled.Equals(String.Empty) Then
                                  dataBaseMailEnabled = "Not Available"
                                End If
                                Dim row = New XElement(divName)

                                Dim link = New XElement(divName)
                                link.Add(dataBaseMailEnabled)
                                row.Add(link)

                                Return row
                              End Function))

      Return html
    End If

    ' With no results, a fixed table row reading "No Database Mail" is returned instead of the
    ' div.
    Return XElement.Parse("<tr><td colspan='2' style='vertical-align:middle; text-align:center;'>No Database Mail</td></tr>")
  End Function

  ''' <summary>
  ''' Get server reporting services catalog info
  ''' </summary>
  Private Function GetServerCatalogHtml(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)),
                                        ByVal queries As SqlDocQueries.QueryList,
                                        ByVal queries1 As SqlDocQueries.QueryList) As XElement
    Dim nspace As XNamespace = XNamespace.Get(String.Empty)
    Dim divName = nspace.GetName("div")
    Dim classAttributeName = nspace.GetName("class")
    Dim formName = nspace.GetName("span")
    Dim anchorName = nspace.GetName("a")
    Dim attributeName = nspace.GetName("href")

    'check to see if we had results
    If results.Count > 0 Then
      ' The outer div uses the class "mailProfileTable", while the header titles are looked up
      ' under the "catalogTable" section name with the first QueryList.
      Dim html As New XElement(divName)
      html.Add(New XAttribute(classAttributeName, "mailProfileTable"))

      Dim header = New XElement(divName)
      Dim title0 = New XElement(formName)
      title0.Add(String.Empty)
      header.Add(title0)

      Dim title1 = New XElement(formName)
      title1.Add(GetColumnHeader("catalogTable", "name", queries))
      header.Add(title1)

      Dim title2 = New XElement(formName)
      title2.Add(GetColumnHeader("catalogTable", "fileSpec", queries))
      header.Add(title2)

      Dim title3 = New XElement(formName)
      title3.Add(GetColumnHeader("catalogTable", "description", queries))
      header.Add(title3)
      html.Add(header)

      html.Add(results.Select(Function(result)
                                ' Each row holds the name and fileSpec values, in that order.
                                Dim folderName1 = ResultSetColumn.GetValue(ProcessColumn("name", result))
                                Dim fileSpec1 = ResultSetColumn.GetValue(ProcessColumn("fileSpec", result))

                                Dim row = New XElement(divName)
                                Dim folderName2 = New XElement(divName)
                                folderName2.Add(folderName1)
                                row.Add(folderName2)

                                Dim link = New XElement(divName)
                                link.Add(fileSpec1)
                                row.Add(link)

                                Return row
                              End Function))

      Return html
    End If

    ' With no results, a fixed table row with one cell spanning two columns is returned.
    Return XElement.Parse("<tr><td colspan='2' style='vertical-align:middle; text-align:center;'>No Reporting Services Catalog components have been configured</td></tr>")
  End Function

  ''' <summary>
  ''' Get server mail account info
  ''' </summary>
  Private Function GetServerMailAccountHtml(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)),
                                            ByVal queries As SqlDocQueries.QueryList) As XElement
    Dim nspace As XNamespace = XNamespace.Get(String.Empty)
    Dim divName = nspace.GetName("div")
    Dim classAttributeName = nspace.GetName("class")
    Dim formName = nspace.GetName("span")
    Dim anchorName = nspace.GetName("a")
    Dim attributeName = nspace.GetName("href")

    'check to see if we had results
    If results.Count > 0 Then
      ' The outer div is tagged "mailAccountTable", and its header titles are looked up under that
      ' same section name.
      Dim html As New XElement(divName)
      html.Add(New XAttribute(classAttributeName, "mailAccountTable"))

      Dim header = New XElement(divName)
      Dim title0 = New XElement(formName)
      title0.Add(String.Empty)
      header.Add(title0)

      Dim title1 = New XElement(formName)
      title1.Add(GetColumnHeader("mailAccountTable", "name", queries))
      header.Add(title1)

      Dim title2 = New XElement(formName)
      title2.Add(GetColumnHeader("mailAccountTable", "mailserver_name", queries))
      header.Add(title2)

      Dim title3 = New XElement(formName)
      title3.Add(GetColumnHeader("mailAccountTable", "mailserver_type", queries))
      header.Add(title3)

      Dim title4 = New XElement(formName)
      title4.Add(GetColumnHeader("mailAccountTable", "account_id", queries))
      header.Add(title4)
      html.Add(header)

      ' Each row holds three divs: account name, mail server name and mail server type. They line
      ' up with the first three titles after the empty span.
      html.Add(results.Select(Function(result)
                                Dim mailAccountName1 = ResultSetColumn.GetValue(ProcessColumn("name", result))
                                Dim mailServerName1 = ResultSetColumn.GetValue(ProcessColumn("mailserver_name", result))
                                Dim mailServerType1 = ResultSetColumn.GetValue(ProcessColumn("mailserver_type", result))

                                Dim row = New XElement(divName)
                                Dim mailAccountName2 = New XElement(divName)
                                mailAccountName2.Add(mailAccountName1)
                                row.Add(mailAccountName2)

                                Dim link = New XElement(divName)
                                link.Add(mailServerName1)
                                row.Add(link)

                                ' A new XElement is assigned to link before the value is added, so
                                ' the mail server name div already in row stays unchanged.
                                link = New XElement(divName)
                                link.Add(mailServerType1)
                                row.Add(link)

                                Return row
                              End Function))

      Return html
    End If

    ' With no results, a fixed table row reporting that no mail accounts are configured is
    ' returned.
    Return XElement.Parse("<tr><td colspan='2' style='vertical-align:middle; text-align:center;'>No Data Base Mail Accounts have been configured</td></tr>")
  End Function

  ''' <summary>
  ''' Get server mail profile info
  ''' </summary>
  Private Function GetServerMailProfileHtml(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)),
                                            ByVal queries As SqlDocQueries.QueryList) As XElement
    Dim nspace As XNamespace = XNamespace.Get(String.Empty)
    Dim divName = nspace.GetName("div")
    Dim classAttributeName = nspace.GetName("class")
    Dim formName = nspace.GetName("span")
    Dim anchorName = nspace.GetName("a")
    Dim attributeName = nspace.GetName("href")

    'check to see if we had results
    If results.Count > 0 Then
      ' The outer div is tagged "mailProfileTable", and its header titles are looked up under that
      ' same section name.
      Dim html As New XElement(divName)
      html.Add(New XAttribute(classAttributeName, "mailProfileTable"))

      Dim header = New XElement(divName)
      Dim title0 = New XElement(formName)
      title0.Add(String.Empty)
      header.Add(title0)

      Dim title1 = New XElement(formName)
      title1.Add(GetColumnHeader("mailProfileTable", "name", queries))
      header.Add(title1)

      Dim title2 = New XElement(formName)
      title2.Add(GetColumnHeader("mailProfileTable", "description", queries))
      header.Add(title2)

      Dim title3 = New XElement(formName)
      title3.Add(GetColumnHeader("mailProfileTable", "sequence_number", queries))
      header.Add(title3)
      html.Add(header)

      html.Add(results.Select(Function(result)
                                ' The profile name is read from the "profile_name" column, while
                                ' the header title is looked up for "name".
                                Dim profileName = ResultSetColumn.GetValue(ProcessColumn("profile_name", result))
                                Dim profileDescription = ResultSetColumn.GetValue(ProcessColumn("description", result))
                                Dim sequenceID = ResultSetColumn.GetValue(ProcessColumn("sequence_number", result))

                                Dim row = New XElement(divName)
                                Dim profileName1 = New XElement(divName)
                                profileName1.Add(profileName)
                                row.Add(profileName1)

                                Dim link = New XElement(divName)
                                link.Add(profileDescription)
                                row.Add(link)

                                ' link is pointed at a fresh element for the third cell, so the
                                ' description div already added to row is not overwritten.
                                link = New XElement(divName)
                                link.Add(sequenceID)
                                row.Add(link)

                                Return row
                              End Function))

      Return html
    End If

    ' With no results, a fixed table row reporting that no mail profiles are configured is
    ' returned.
    Return XElement.Parse("<tr><td colspan='2' style='vertical-align:middle; text-align:center;'>No Data Base Mail Profiles have been configured</td></tr>")
  End Function

  ''' <summary>
  ''' Get server backup info
  ''' </summary>
  Private Function GetServerBackupHtml(ByRef results As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)),
                                       ByVal queries As SqlDocQueries.QueryList,
                                       ByVal backupResults As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))) As XElement
    Dim nspace As XNamespace = XNamespace.Get(String.Empty)
    Dim divName = nspace.GetName("div")
    Dim classAttributeName = nspace.GetName("class")
    Dim formName = nspace.GetName("span")
    Dim anchorName = nspace.GetName("a")
    Dim attributeName = nspace.GetName("href")

    'check to see if we had results
    If results.Count > 0 Then
      ' The outer div is tagged "BackupTable". The header titles are the raw column names diflog
      ' and logdaytype, not GetColumnHeader results.
      Dim html As New XElement(divName)
      html.Add(New XAttribute(classAttributeName, "BackupTable"))

      Dim header = New XElement(divName)
      Dim title0 = New XElement(formName)
      title0.Add(String.Empty)
      header.Add(title0)

      Dim title1 = New XElement(formName)
      title1.Add("diflog")
      header.Add(title1)

      Dim title2 = New XElement(formName)
      title2.Add("logdaytype")
      header.Add(title2)
      html.Add(header)

      ' Each row holds the diflog and logdaytype values, in that order, each in its own div.
      html.Add(results.Select(Function(result)
                                Dim difName = ResultSetColumn.GetValue(ProcessColumn("diflog", result))
                                Dim logdaytypeName = ResultSetColumn.GetValue(ProcessColumn("logdaytype", result))

                                Dim row = New XElement(divName)
                                Dim fullDayName = New XElement(divName)
                                fullDayName.Add(difName)
                                row.Add(fullDayName)

                                Dim link = New XElement(divName)
                                link.Add(logdaytypeName)
                                row.Add(link)

                                Return row
                              End Function))

      Return html
    End If

    ' With no results, a fixed table row reading "No Backups Exist" is returned.
    Return XElement.Parse("<tr><td colspan='2' style='vertical-align:middle; text-align:center;'>No Backups Exist</td></tr>")
  End Function


End Class
