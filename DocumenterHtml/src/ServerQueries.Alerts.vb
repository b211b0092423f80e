' Builds an XML description of selected alerts and hands it to DocumenterHelper.PathConcat,
' returning whatever that call returns. The query list for the subsystem type is run through
' ProcessQuery, and the rows are narrowed to the IDs picked in the object selector. The rows then
' feed AlertsTable, which fills the data section. On any exception, the shared error flag is set,
' the failure is logged, and an error page goes through the same PathConcat call with the same
' name.
Imports System.Xml.Linq
Imports SqlDocQueries
Imports ErrorLibrary
Imports ObjectSelectorComponent
Imports SqlTools
Imports DocumenterTypes
Partial Public Class ServerQueries
#Region "Alerts"
   Public Function Alerts() As String
      ' All names are built in the empty namespace, so every element and attribute below is
      ' unqualified.
      Dim ns As XNamespace = XNamespace.Get(String.Empty)
      Dim xe As XName = ns.GetName(n.nk(-421642040))
      Dim xeffected As XName = ns.GetName(n.nk(-421641987))
      Dim xechild As XName = ns.GetName(n.nk(-421641994))
      Dim xeattr1 As XName = ns.GetName(n.nk(-421642005))
      Dim xeattr2 As XName = ns.GetName(n.nk(-421642086))
      Dim xeattr3 As XName = ns.GetName(n.nk(-421642104))
      Dim xealerter As XName = ns.GetName(n.nk(-421642051))
      Dim xeoperator As XName = ns.GetName(n.nk(-421642057))
      Dim xevalue As XName = ns.GetName(n.nk(-421642072))
      Dim xejobtitle As XName = ns.GetName(n.nk(-421642147))
      Dim xefailsafeoperator As XName = ns.GetName(n.nk(-421642159))
      Dim xeoperatorsemail As XName = ns.GetName(n.nk(-421642166))
      Try
         Dim qlist As QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.SubSystem)
         ' When no query list comes back, Nothing is returned instead of a path, so callers must
         ' handle a null result.
         If qlist Is Nothing Then
            Return Nothing
         End If
         Dim _selectedIDList As List(Of String) = _Documenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421649764))
         ' ResultSets are keyed by Integer, but selected IDs are strings, so the join below
         ' compares CStr(p.Key) against each ID. A repeated ID in the selection yields that result
         ' set twice.
         Dim alertsRuleData As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = ProcessQuery(n.nk(-421649776), qlist, QueryType.Select, n.nk(-421657358), Nothing)
         '
         'keep only the selected alerts
         '
         alertsRuleData = From p In alertsRuleData Join c In _selectedIDList On CStr(p.Key) Equals c
          Select p
         ' The first child holds fixed header content, and the second holds the AlertsTable rows.
         Dim xml As New XElement(xe)
         With xml
            .Add(New XElement(xeffected, _
                              New XElement(xechild, _
                                           New XAttribute(xeattr1, n.nk(-421641261)), _
                                           New XAttribute(xeattr2, n.nk(-421641223))), _
                              New XElement(xeattr3, _
                                           New XAttribute(xealerter, n.nk(-421641230)), _
                                           New XAttribute(xeoperator, n.nk(-421598070)), _
                                           New XAttribute(xevalue, n.nk(-421641340))), _
                              New XElement(xejobtitle, _
                                           n.nk(-421649687))))
            'add the data
            .Add(New XElement(xefailsafeoperator, _
                              New XElement(xeoperatorsemail, _
                                           n.nk(-421593266)), _
                              AlertsTable(alertsRuleData, qlist)))
         End With
         Return DocumenterHelper.PathConcat(String.Empty, xml, _Documenter.StoreDirectory.FullName, n.nk(-421593227), True)
      Catch ex As Exception
         DocumenterHtml.HasErrors = True
         ErrorLogger.Log(New SqlDocException( _
                         n.nk(-421598153), _
                         n.nk(-421593323), ex))
         ' The error page is written under the same name as the normal output, so callers get a
         ' path in both cases.
         Return DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(n.nk(-421597292)), _Documenter.StoreDirectory.FullName, n.nk(-421593227), True)
      End Try

   End Function

#End Region

End Class
