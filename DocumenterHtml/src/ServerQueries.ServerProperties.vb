' Builds a server-properties document as an XML tree and passes it to PathConcat with the
' documenter's store directory, returning the result. ServerProperties gets the information query
' list and runs thirteen separate info queries through ProcessQuery. From the first result of each
' query, ProcessColumn lifts out one or two columns. Each query has its own Try, so a failure sets
' DocumenterHtml.HasErrors, logs the error, leaves that column Nothing and lets the rest continue.
' The columns collected are then laid out as header/value rows next to a head section and fixed
' elements. An exception outside those blocks produces an error page under the same file name.
Imports System.Data.SqlClient

Imports DocumenterHtml.DocumenterHelper
Imports SqlTools.ConnectionInfo
Imports SqlDocQueries
Imports ObjectSelectorComponent
Imports ObjectSelectorComponent.OSEnums
Imports ErrorLibrary
Imports DocumenterTypes.DocumentationType
Imports System.Xml.Linq
Imports n = DocumenterHtml.Natives

Partial Public Class ServerQueries
#Region "Fields"
#End Region

#Region "Methods"

#Region "Server Properties"
    ''' <summary>
    ''' Returns Nothing when no information queries exist. Otherwise it returns whatever PathConcat
    ''' gives for the built page, or for the error page when building fails.
    ''' </summary>
    Public Function ServerProperties() As String
        Try

            ' Without the information query list there is nothing to run, so the method returns
            ' Nothing before any page or error page is made.
            Dim qds As QueryList = _Documenter.QueriesProxy.GetQueries(DocumentedTypes.psInformation)
            If qds Is Nothing Then
                Return Nothing
            End If
            ' The ipList query list is only checked for presence. Its queries are not run here,
            ' and it only decides whether the fixed element below is parsed.
            Dim ipList As QueryList = _Documenter.QueriesProxy.GetQueries(DocumentedTypes.ipList)
            Dim ipRSX As XElement = Nothing
            If ipList IsNot Nothing Then
                ' ipRSX stays Nothing when ipList is absent. Adding Nothing to an XElement is
                ' ignored by LINQ to XML, so the later instance.Add(ipRSX) then adds nothing.
                ipRSX = XElement.Parse(n.nk(-421598504))
            End If
            ' Every column starts as Nothing and keeps that value if its query block below throws.
            ' The row builder later passes such Nothing columns straight to
            ' ResultSetColumn.GetHeader and GetValue.
            Dim edition As ResultSetColumn = Nothing
            Dim language As ResultSetColumn = Nothing
            Dim ipPlatform As ResultSetColumn = Nothing
            Dim ipArchitecture As ResultSetColumn = Nothing
            Dim osVersion As ResultSetColumn = Nothing
            Dim authentication As ResultSetColumn = Nothing
            Dim isClustered As ResultSetColumn = Nothing
            Dim clusteredNodes As ResultSetColumn = Nothing
            Dim isSingleUser As ResultSetColumn = Nothing
            Dim isFullTextInstalled As ResultSetColumn = Nothing
            Dim synonymResolutionCounts As ResultSetColumn = Nothing
            Dim totalQueryPlans As ResultSetColumn = Nothing
            Dim sqlServiceStartTime As ResultSetColumn = Nothing
            Dim connectionCount As ResultSetColumn = Nothing
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421598562), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                edition = ProcessColumn(n.nk(-421598582), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                ' This one query result supplies two columns, language and ipPlatform. A failure
                ' in either ProcessColumn call leaves the columns after it in this block as
                ' Nothing.
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421598539), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                language = ProcessColumn(n.nk(-421598627), psiRsd)
                ipPlatform = ProcessColumn(n.nk(-421598648), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421598602), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                ipArchitecture = ProcessColumn(n.nk(-421648322), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421598689), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                osVersion = ProcessColumn(n.nk(-421598715), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421598666), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                authentication = ProcessColumn(n.nk(-421597735), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421597753), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                isClustered = ProcessColumn(n.nk(-421597710), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421597796), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                clusteredNodes = ProcessColumn(n.nk(-421597813), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421597771), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                isFullTextInstalled = ProcessColumn(n.nk(-421597790), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421597870), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                isSingleUser = ProcessColumn(n.nk(-421597837), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421597925), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                synonymResolutionCounts = ProcessColumn(n.nk(-421597893), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421597992), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                totalQueryPlans = ProcessColumn(n.nk(-421598006), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421597992), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                sqlServiceStartTime = ProcessColumn(n.nk(-421597957), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            Try
                Dim psiRsd As KeyValuePair(Of Integer, ResultSet) = ProcessQuery(n.nk(-421597979), qds, QueryType.Info, n.nk(-421657358), Nothing).First
                connectionCount = ProcessColumn(n.nk(-421598060), psiRsd)
            Catch ex As Exception
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(ex)
            End Try
            ' docInfo and instanceInfo are the same element as doc, not copies. Adding to either
            ' one therefore adds directly under doc: first the head section, then the instance
            ' element.
            Dim doc As New XElement(n.nk(-421642040))
            Dim docInfo = doc
            Dim instanceInfo = doc
            ' The head section has a head element with two attributes, a sibling element with
            ' three attributes and a text element. All of its names and values come from fixed
            ' keys, so it does not depend on any query result.
            Dim xml As New XElement(n.nk(-421641987))
            Dim headElement As XElement
            headElement = New XElement(n.nk(-421641994))
            headElement.Add(New XAttribute(n.nk(-421642005), n.nk(-421641261)))
            headElement.Add(New XAttribute(n.nk(-421642086), n.nk(-421641223)))
            xml.Add(headElement)
            xml.Add(New XElement(n.nk(-421642104), New XAttribute(n.nk(-421642051), n.nk(-421641230)), New XAttribute(n.nk(-421642057), n.nk(-421598070)), New XAttribute(n.nk(-421642072), n.nk(-421641340))))
            xml.Add(New XElement(n.nk(-421642147), n.nk(-421598032)))
            docInfo.Add(xml)
            ' The instance element collects, in order: the edition line, a fixed element, the
            ' properties table, another fixed element with an attribute, and ipRSX when one was
            ' parsed.
            Dim instance As New XElement(n.nk(-421642159))
            ' The element text is a fixed key followed by the edition value, so the edition
            ' appears here as well as in its own row below.
            instance.Add(New XElement(n.nk(-421642166), n.nk(-421598126), ResultSetColumn.GetValue(edition)))

            instance.Add(New XElement(n.nk(-421641540), n.nk(-421640334)))
            ' properties holds one group per row. props is reassigned to properties before each
            ' row, so every row lands in the same element. That gives one heading row and thirteen
            ' data rows.
            Dim properties As New XElement(n.nk(-421642115))
            Dim props = properties
            Dim propertyNVG As XElement
            Dim propertyName As XElement
            ' The heading row uses a different child element name from the data rows, and both of
            ' its cells are fixed text instead of query results.
            propertyNVG = New XElement(n.nk(-421642136))
            propertyName = New XElement(n.nk(-421642141), n.nk(-421640419))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642141), n.nk(-421638418))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            ' Each data row has two cells with the same element name: the column header first and
            ' the column value second. Readers of the output rely on that order.
            propertyNVG = New XElement(n.nk(-421642136))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(edition))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(edition))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            ' The platform and architecture rows use a fixed label instead of
            ' ResultSetColumn.GetHeader, so their first cell is present even if the column is
            ' Nothing.
            propertyName = New XElement(n.nk(-421642214), n.nk(-421598141))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ipPlatform))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyName = New XElement(n.nk(-421642214), n.nk(-421598103))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(ipArchitecture))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421598689)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(osVersion))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(osVersion))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421598666)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(authentication))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(authentication))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421597753)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(isClustered))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(isClustered))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421597796)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(clusteredNodes))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(clusteredNodes))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421597771)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(isFullTextInstalled))
            propertyNVG.Add(propertyName)
            ' The full-text, single-user and synonym rows pass the raw value through
            ' DocumenterHelper.ReturnTrueFalseImage with 1. Their second cell therefore holds that
            ' helper's result instead of the value itself.
            propertyName = New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(isFullTextInstalled), 1))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)


            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421597870)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(isSingleUser))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(isSingleUser), 1))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421597925)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(synonymResolutionCounts))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(synonymResolutionCounts), 1))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421597992)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(totalQueryPlans))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(totalQueryPlans))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421597992)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(sqlServiceStartTime))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(sqlServiceStartTime))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            props = properties
            propertyNVG = New XElement(n.nk(-421642136))
            propertyNVG.Add(New XAttribute(n.nk(-421642127), n.nk(-421597979)))
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetHeader(connectionCount))
            propertyNVG.Add(propertyName)
            propertyName = New XElement(n.nk(-421642214), ResultSetColumn.GetValue(connectionCount))
            propertyNVG.Add(propertyName)
            props.Add(propertyNVG)
            ' The table is attached only after all rows are built. Rows added to properties after
            ' this point would still appear in the output, because the element is attached, not
            ' copied.
            instance.Add(properties)
            ' The element after the table is built from fixed keys only: one attribute and one
            ' text value.
            instance.Add(New XElement(n.nk(-421641545), New XAttribute(n.nk(-421641554), n.nk(-421639736)), n.nk(-421639682)))
            instance.Add(ipRSX)
            instanceInfo.Add(instance)
            ' The first argument is String.Empty, and the file name key matches the one used in
            ' the error path. A failed build therefore gives its error page under the same name in
            ' the same store directory.
            Dim docTitle = PathConcat(String.Empty, doc, _Documenter.StoreDirectory.FullName, n.nk(-421598188), True)
            Return docTitle
        Catch ex As Exception
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421598153), n.nk(-421597227), ex))
            ' A ReturnErrorPage result replaces the built document, so the caller still gets a
            ' PathConcat result instead of an exception. If PathConcat itself throws here, the
            ' exception leaves the method, because this call is outside the Try.
            Return PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(n.nk(-421597292)), _Documenter.StoreDirectory.FullName, n.nk(-421598188), True)
        End Try
    End Function

#End Region

#End Region

End Class
