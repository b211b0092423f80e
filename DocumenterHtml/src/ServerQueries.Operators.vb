' Produces the Operators HTML page of the documentation output. Operators loads the operator query
' definitions, runs the documentation query and keeps only rows whose IDs are among the selected
' object ids. It then embeds the resulting table in a page saved as Operators.html.
' PropertiesServerRoleTable builds a two-column creator/operator table, taking its header text
' from the same query list. Any exception in Operators is logged, sets the shared HasErrors flag
' and writes an error page instead.
Imports ErrorLibrary


Partial Public Class ServerQueries

	''' <summary>
	''' Creates Operators table for Default Lists page
	''' </summary>
	''' <param name="resultSet">Dictionary containing the result rows</param>
	''' <returns>Xml.Linq Element containing an html table</returns>
	Private Function PropertiesServerRoleTable(ByVal resultSet As Dictionary(Of Integer, SqlDocQueries.ResultSet), ByVal r As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByVal Queries As SqlDocQueries.QueryList)
		' Only the entry keyed 0 qualifies, and dictionary keys are unique, so at most one data
		' row is produced.
		Dim serverRoles = (From fe In resultSet Where fe.Key = 0 Select fe).ToList
		If serverRoles.Count > 0 Then
			Dim table, trNames As XElement
			Dim creatorHeader, operatorHeader As XElement

			table = New XElement("table")
			trNames = New XElement("tr")
			creatorHeader = New XElement("th", GetHeaderStringFromXML("Operators", "JobCreator", Queries))
			operatorHeader = New XElement("th", GetHeaderStringFromXML("Operators", "JobOperator", Queries))
			trNames.Add(creatorHeader)
			trNames.Add(operatorHeader)
			table.Add(trNames)

			For Each opValue In serverRoles
				Dim trValues = New XElement("tr")
				Dim creatorCell = New XElement("td", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("JobCreator", opValue)))
				Dim operatorCell = New XElement("td", SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("JobOperator", opValue)))
				trValues.Add(creatorCell)
				trValues.Add(operatorCell)
				table.Add(trValues)
			Next

			Return table
		Else
			' With no key-0 entry the caller gets a paragraph instead of a table, so both branches
			' return an XElement.
			Return <p>Unable to retrieve information</p>
		End If

	End Function

	Public Function Operators() As String
		Try

			Dim Queries As SqlDocQueries.QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Operators)
			' Without query definitions no file is written and the caller receives Nothing instead
			' of a path.
			If Queries Is Nothing Then Return Nothing

			Dim selectedOperators As List(Of String)

			selectedOperators = _Documenter.QueriesProxy.GetSelectedObjectIds(ID_NAME)

			Dim result As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) = ProcessQuery("Operators_Documnetation", Queries, QueryType.GeneralInfo, "name", Nothing)

			' The join keeps result rows in their original order; an id listed twice in the
			' selection would emit its row twice.
			result = From fe In result Join so In selectedOperators On fe.Value.ID Equals so Select fe

			Dim FileContent As XElement = <html>
												  <head>
													  <link rel="stylesheet" href="styles.css"/>
													  <script type="text/javascript" src="scripts.js" language="javascript"/>
													  <title>Operators</title>
												  </head>
												  <body>
													  <h1>Operators</h1>
													  <%= OperatorsTable(result, Queries) %>
												  </body>
											  </html>

			Return DocumenterHelper.PathConcat(String.Empty, FileContent, _Documenter.StoreDirectory.FullName, "Operators.html", True)

		Catch e As Exception
			DocumenterHtml.HasErrors = True
			ErrorLogger.Log(New SqlDocException("Operators", "No results", e))
			' The error page goes to the same Operators.html file name as the normal page.
			Dim errorPage As XElement = DocumenterHelper.ReturnErrorPage("Unable to retrieve operators")
			Return DocumenterHelper.PathConcat(String.Empty, errorPage, _Documenter.StoreDirectory.FullName, "Operators.html", True)
		End Try
	End Function

End Class
