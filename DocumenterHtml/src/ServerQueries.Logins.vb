' Builds an XML description of the selected server logins and hands it, with the store directory
' and the name Logins.xml, to PathConcat, returning that call's result. It loads the server-level
' query list, runs the Logins_Documentation root query and keeps only the result sets of the
' selected logins. A LoginList header of fixed literal values and a LoginProperties section are
' then assembled; OutputEachLogin adds the per-login content to the latter. Any exception is
' logged and replaced by an error page under the same file name.
Imports DocumenterTypes
Imports SqlDocQueries

Imports ObjectSelectorComponent
Partial Public Class ServerQueries
    Public Function Logins() As String

        Dim errorPageObj As XElement

        ' An empty namespace leaves every element and attribute name below unqualified.
        Dim xns As XNamespace = ""

        Dim lname As XName = xns.GetName("Logins")
        Dim lsetname As XName = xns.GetName("LoginList")
        Dim lset As XName = xns.GetName("LoginSet")
        Dim lp As XName = xns.GetName("LP")
        Dim lv As XName = xns.GetName("LV")
        Dim ldef As XName = xns.GetName("LoginDefinition")
        Dim ldefAttr1 As XName = xns.GetName("A1")
        Dim ldefAttr2 As XName = xns.GetName("A2")
        Dim ldefAttr3 As XName = xns.GetName("A3")
        Dim lname1 As XName = xns.GetName("Name")
        Dim logInProps As XName = xns.GetName("LoginProperties")
        Dim p As XName = xns.GetName("P")

        Dim loginSprocs As QueryList = Nothing
        Dim loginLprops As List(Of String)
        Dim qrySet As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))
        Dim loginNode As XElement
        Dim lsetnode As XElement
        Dim newNode As XElement

        Try

            loginSprocs = _Documenter.QueriesProxy.GetQueries(DocumentedTypes.ServerLevelObjects)
            ' Without a query list the function returns Nothing before any XML is built, so the
            ' caller gets no Logins.xml result at all.
            If loginSprocs Is Nothing Then
                Return Nothing
            End If
            loginLprops = _Documenter.QueriesProxy.GetSelectedObjectIds("[Logins]")
            qrySet = ProcessQuery("Logins_Documentation", loginSprocs, QueryType.Root, "LoginList", Nothing)
            ' The join keeps only result sets whose ID matches a selected login id. With no
            ' selection, the file is still written but lists no logins, and an id listed twice
            ' yields that login twice.
            qrySet = From q In qrySet
                     Join s In loginLprops On q.Value.ID Equals s
                     Select q

            ' The LoginList header holds only fixed strings and does not depend on the query
            ' results.
            loginNode = New XElement(lname)
            With loginNode
                lsetnode = New XElement(lsetname)
                With lsetnode
                    newNode = New XElement(lset)
                    newNode.Add(New XAttribute(lp, "Name"))
                    newNode.Add(New XAttribute(lv, ""))
                    .Add(newNode)
                End With
                With lsetnode
                    newNode = New XElement(ldef)
                    newNode.Add(New XAttribute(ldefAttr1, "Value1"))
                    newNode.Add(New XAttribute(ldefAttr2, "Value2"))
                    newNode.Add(New XAttribute(ldefAttr3, "Value3"))
                    .Add(newNode)
                End With
                With lsetnode
                    newNode = New XElement(lname1)
                    newNode.Add("Name")
                    .Add(newNode)
                End With
                .Add(lsetnode)
            End With
            With loginNode
                ' The P header element is added first, so it precedes the per-login nodes inside
                ' LoginProperties.
                lsetnode = New XElement(logInProps)
                With lsetnode
                    newNode = New XElement(p)
                    newNode.Add("Properties")
                    .Add(newNode)
                End With
                ' OutputEachLogin gets the filtered sets plus the same query list that produced
                ' them.
                lsetnode.Add(OutputEachLogin(qrySet, loginSprocs))
                .Add(lsetnode)
            End With

            Return DocumenterHelper.PathConcat(String.Empty, loginNode, _Documenter.StoreDirectory.FullName, "Logins.xml", True)
        Catch ex As Exception

            ' The shared HasErrors flag records the failure. The error page is still passed on as
            ' Logins.xml, so callers get a result in both cases.
            DocumenterHtml.HasErrors = True
            ErrorLibrary.ErrorLogger.Log(New ErrorLibrary.SqlDocException("ServerQueries", "Logins", ex))
            errorPageObj = DocumenterHelper.ReturnErrorPage(" logins")
            Return DocumenterHelper.PathConcat(String.Empty, errorPageObj, _Documenter.StoreDirectory.FullName, "Logins.xml", True)

        End Try

    End Function
End Class
