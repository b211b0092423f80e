' Builds the HTML statistics section for one database as a list of XElement nodes, and only does
' so when DocumenterSwitches.DocumentStatistics is on. GenerateStatistics scans every database
' entry for ones whose db_name matches the given one. For each match it runs three single-type
' queries, covering temp space, transaction log space and primary data space. Each query's rows
' become a table, with a header row from MakeNameDescriptionLink and cells from
' ResultSetColumn.GetValue, or a "No Data" paragraph when the query returns nothing. An h3 heading
' is put in front only once something has been produced.
Imports System.Xml.Linq
Imports DocumenterTypes
Imports SqlDocQueries

Imports TestSwiches

Partial Public Class Views

	''' <summary>
	''' c supplies the query definitions and header links, dbset holds every database entry, and db
	''' is the one being documented; only db's db_name value is read from it.
	''' </summary>
	Private Function GenerateStatistics(ByVal c As QueryList, ByVal dbset As Dictionary(Of Integer, ResultSet), ByVal db As KeyValuePair(Of Integer, ResultSet)) As List(Of XElement)
		
		' When statistics are switched off the caller gets Nothing rather than an empty list, so
		' callers must check for Nothing before using the result.
		If Not DocumenterSwitches.DocumentStatistics then
			Return Nothing
		End If
		
		Dim el As New List(Of XElement)
		For Each dbx As KeyValuePair(Of Integer, ResultSet) In dbset
			
			' Matching uses the db_name column value, not the dictionary key, so db matches
			' itself, and any other entry with the same name produces a second, repeated set of
			' sections.
			If ResultSetColumn.Equals(ProcessColumn("db_name", db), ProcessColumn("db_name", dbx)) Then 
				
				' The value passed to the queries joins name and source with a pipe, e.g. name
				' Sales and source Prod give "Sales|Prod", so same-named databases from different
				' sources are queried separately.
				Dim DBName As String = ResultSetColumn.GetValue(ProcessColumn("db_name", dbx)) & "|" & ResultSetColumn.GetValue(ProcessColumn("db_source", dbx))
				
				Dim temps As Dictionary(Of Integer, ResultSet) = ProcessQuery("tempdbspace", c, QueryType._single, ViewsDocumenter.DbName, DBName)
				Dim logs As Dictionary(Of Integer, ResultSet) = ProcessQuery("transactionlogspace", c, QueryType._single, ViewsDocumenter.DbName, DBName)
				Dim datas As Dictionary(Of Integer, ResultSet) = ProcessQuery("dataspacerowcalcglobal", c, QueryType._single, ViewsDocumenter.DbName, DBName)

				' Each of the three sections always adds its h4 header plus either a table or a
				' "No Data" paragraph, so one matching entry yields six elements.
				Dim dataHeader As New XElement("h4", "Data Space")
				
				el.Add(dataHeader)
				
				If temps.Count > 0 Then
				
					' The header row has ten cells and every data row below also has ten, which
					' keeps the columns aligned; adding a column means changing both.
					Dim tfData As New XElement("table")
					
					Dim th1 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th2 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th3 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th4 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th5 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th6 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th7 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th8 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th9 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					Dim th10 As New XElement("th", MakeNameDescriptionLink("tempdbspace", "", c))
					
					Dim first As New XElement("tr")
					first.Add(th1)
					first.Add(th2)
					first.Add(th3)
					first.Add(th4)
					first.Add(th5)
					first.Add(th6)
					first.Add(th7)
					first.Add(th8)
					first.Add(th9)
					first.Add(th10)
				
					tfData.Add(first)
				
					' Each key in temps becomes one table row, in the dictionary's enumeration
					' order.
					For Each t As KeyValuePair(Of Integer, ResultSet) In temps
						
						Dim row As New XElement("tr")
						Dim td1 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						Dim td2 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						Dim td3 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						Dim td4 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						Dim td5 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						Dim td6 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						Dim td7 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						' This cell holds an image from DocumenterHelper.ReturnTrueFalseImage
						' instead of text, chosen from the upper-cased column value.
						Dim td8 As New XElement("td", DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn("", t)).ToUpper() = "", "", ""), 3))
						Dim td9 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						Dim td10 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", t)))
						
						row.Add(td1, td2, td3, td4, td5, td6, td7, td8, td9, td10)
						
						tfData.Add(row)

					Next t
					
					el.Add(tfData)
				
				Else
					
					Dim noData As New XElement("p", "No Data")
					el.Add(noData)
			
				End If
				
				Dim logHeader As New XElement("h4", "Log Space")
				
				el.Add(logHeader)
				
				If logs.Count > 0 Then
					
					' Log space uses three cells in the header row and three in each data row;
					' keep the counts equal when editing.
					Dim tfLogs As New XElement("table")
					
					Dim th1 As New XElement("th", MakeNameDescriptionLink("transactionlogspace", "", c))
					Dim th2 As New XElement("th", MakeNameDescriptionLink("transactionlogspace", "", c))
					Dim th3 As New XElement("th", MakeNameDescriptionLink("transactionlogspace", "", c))
					
					Dim firstTr As New XElement("tr")
					firstTr.Add(th1, th2, th3)
					
					tfLogs.Add(firstTr)
					
					For Each l As KeyValuePair(Of Integer, ResultSet) In logs
						
						Dim row As New XElement("tr")
						Dim td1 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", l)))
						Dim td2 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", l)))
						Dim td3 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", l)))
						
						row.Add(td1, td2, td3)
						
						tfLogs.Add(row)
						
					Next l
					
					el.Add(tfLogs)
					
				Else
					
					Dim noData As New XElement("p", "No Data")
					el.Add(noData)
					
				End If
				
				Dim primaryHeader As New XElement("h4", "Primary Data Space")
				
				el.Add(primaryHeader)
				
				If datas.Count > 0 Then
					
					' Primary data space uses five cells in both the header row and each data row.
					Dim tfTotals As New XElement("table")
					
					Dim th1 As New XElement("th", MakeNameDescriptionLink("dataspacerowcalcglobal", "", c))
					Dim th2 As New XElement("th", MakeNameDescriptionLink("dataspacerowcalcglobal", "", c))
					Dim th3 As New XElement("th", MakeNameDescriptionLink("dataspacerowcalcglobal", "", c))
					Dim th4 As New XElement("th", MakeNameDescriptionLink("dataspacerowcalcglobal", "", c))
					Dim th5 As New XElement("th", MakeNameDescriptionLink("dataspacerowcalcglobal", "", c))
					
					Dim firstTr As New XElement("tr")
					firstTr.Add(th1, th2, th3, th4, th5)
					
					tfTotals.Add(firstTr)
					
					For Each d As KeyValuePair(Of Integer, ResultSet) In datas
						
						Dim row As New XElement("tr")
						Dim td1 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", d)))
						Dim td2 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", d)))
						Dim td3 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", d)))
						Dim td4 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", d)))
						Dim td5 As New XElement("td", ResultSetColumn.GetValue(ProcessColumn("", d)))
						
						row.Add(td1, td2, td3, td4, td5)
						
						tfTotals.Add(row)
						
					Next d
					
					el.Add(tfTotals)
					
				Else
					
					Dim noData As New XElement("p", "No Data")
					el.Add(noData)
					
				End If
				
			End If
		
		Next dbx
		
		' With no matching entry the list is still empty and is returned without a heading.
		' Otherwise the h3 is inserted at index 0, so a single match returns seven elements: the
		' h3 followed by the six section elements.
		If el.Count > 0 Then
			Dim el1 As New XElement("h3", "Statitics")
			el.Insert(0, el1)
		End If
		
		
		Return el
	End Function
	
End Class
