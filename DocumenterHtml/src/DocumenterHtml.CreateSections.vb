' Builds the creation sections of the document for users, XML collections, views and certificates,
' each in one function of the same shape. Each function gets the query set for its object kind,
' runs the main query against DbName through a helper built with this documenter, and keeps only
' the results whose ReferenceObject is among the ids chosen for that kind. The kept results go
' into a crt element that holds a dsc/blk block with a title and the matching documentation text,
' followed by the output of ProcessItems. A missing query set or missing General title returns
' Nothing. Any exception sets HasErrors, is logged and also returns Nothing.
Imports System.Xml.Linq
Imports ErrorLibrary
Imports SqlDocQueries
Imports ObjectSelectorComponent

Partial Public Class DocumenterHtml
#Region " Functions "
    ''' <summary>
    ''' The users section differs from the others by matching results against five selection
    ''' categories instead of one.
    ''' </summary>
    Private Function ProcessCrtUser() As XElement 'Users
        Dim users As Users
        Try
            users = New Users(Me)
            Dim docQueries = QueriesProxy.GetQueries(DocumentedTypes.CreateObject)
            ' With no query set for this kind the section is left out, and the caller gets Nothing
            ' instead of an empty crt element.
            If docQueries Is Nothing Then Return Nothing
            Dim getStr = users.General
            If getStr Is Nothing Then Return Nothing
            'get lists of users from custom collection
            Dim selectedDbUsers = QueriesProxy.GetSelectedObjectIds(EnvironmentConstants.DbUserCode)
            Dim selectedLogins = QueriesProxy.GetSelectedObjectIds(EnvironmentConstants.LoginNameCode)
            Dim selectedWindowsUsers = QueriesProxy.GetSelectedObjectIds(EnvironmentConstants.DbWindowsUserCode)
            Dim selectedWindowsGroups = QueriesProxy.GetSelectedObjectIds(EnvironmentConstants.DbWindowsGroupCode)
            Dim selectedRoles = QueriesProxy.GetSelectedObjectIds(EnvironmentConstants.DbRoleCode)
            ' Union drops repeated ids, so an id selected under two categories is matched only
            ' once; for example logins {A, B} and roles {B, C} give {A, B, C}.
            Dim selectedIds = selectedDbUsers.Union(selectedLogins).Union(selectedWindowsUsers).Union(selectedWindowsGroups).Union(selectedRoles)

            'Get the items
            Dim userItems = users.ProcessQuery(
                EnvironmentConstants.UserCode,
                docQueries,
                QueryType.Main,
                DbName)

            ' The inner join drops every result whose ReferenceObject was not selected, so an
            ' empty selection yields an empty section body. The query is deferred and runs again
            ' each time it is enumerated.
            Dim dbusers = From res In userItems Join item In selectedIds On res.Value.ReferenceObject Equals item Select res

            Dim output As New XElement(crt)
            Dim description As New XElement(dsc)
            Dim documentation As New XElement(blk)
            ' The blk element gets the title, the xl_id attribute set to xv_md, and the users
            ' documentation text, in that order.
            documentation.Add(
                New XElement(ttl, getStr),
                New XAttribute(xl_id, xv_md),
                CustomDocumentation)

            description.Add(documentation)
            output.Add(description)
            ' ProcessItems receives both the AddResultSet projection of each kept result and the
            ' kept results themselves; the join is evaluated separately for each.
            output.Add(ProcessItems(dbusers.Select(AddressOf AddResultSet), dbusers))
            Return output

        Catch ex As Exception
            ' The flag is set before logging, so the error is recorded even if the logger itself
            ' throws.
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function
    Private Function ProcessCrtXmlColl() As XElement 'Xml collection
        Dim collections As XmlCollections
        Try
            collections = New XmlCollections(Me)
            Dim docQueries = QueriesProxy.GetQueries(DocumentedTypes.CreateXmlCollection)
            If docQueries Is Nothing Then Return Nothing
            Dim getStr = collections.General
            If getStr Is Nothing Then Return Nothing

            'Get Server Collections
            Dim selectedIds = QueriesProxy.GetSelectedObjectIds(EnvironmentConstants.DbXmlCollectionCode)
            ' Unlike the users and certificates calls, this call passes a fifth argument of
            ' Nothing.
            Dim items = collections.ProcessQuery(
                EnvironmentConstants.XmlCollectionCode,
                docQueries,
                QueryType.Main,
                DbName,
                Nothing)

            ' As with users, only results whose ReferenceObject is in the selected collection ids
            ' are kept.
            Dim dbitems = From res In items Join item In selectedIds On res.Value.ReferenceObject Equals item Select res
            Dim output As New XElement(crt)
            Dim description As New XElement(dsc)
            Dim documentation As New XElement(blk)
            documentation.Add(
                New XElement(ttl, getStr),
                New XAttribute(xl_id, xv_md),
                XmlCollectionDocumentation)
            description.Add(documentation)
            output.Add(description)
            output.Add(ProcessItems(dbitems.Select(AddressOf AddResultSet), dbitems))
            Return output

        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function
    Private Function ProcessCrtView() As XElement 'Views
        Dim views As Views
        Try
            views = New Views(Me)
            Dim docQueries = QueriesProxy.GetQueries(DocumentedTypes.CreateView)
            If docQueries Is Nothing Then Return Nothing
            Dim getStr = views.General

            If getStr Is Nothing Then Return Nothing
            ' Views are filtered by the single DbViewCode selection.
            Dim selectedIds = QueriesProxy.GetSelectedObjectIds(EnvironmentConstants.DbViewCode)
            Dim items = views.ProcessQuery(
                EnvironmentConstants.ViewCode,
                docQueries,
                QueryType.Main,
                DbName,
                Nothing)
            Dim dbitems = From res In items Join item In selectedIds On res.Value.ReferenceObject Equals item Select res
            Dim output As New XElement(crt)
            Dim description As New XElement(dsc)
            Dim documentation As New XElement(blk)
            documentation.Add(
                New XElement(ttl, getStr),
                New XAttribute(xl_id, xv_md),
                ViewDocumentation)
            description.Add(documentation)
            output.Add(description)
            ' Each view becomes an entry with its key as headline, nested with the ProcessItems
            ' output of that view's own detail results. ProcessItem is called twice per view: once
            ' for the AddResultSet projection and once for the raw results.
            output.Add(
                    ProcessItems(dbitems.Select(
                    Function(x) New XElement(entry,
                    New XElement(headline, x.Key),
                    ProcessItems(views.ProcessItem(x.Value, docQueries).Select(AddressOf AddResultSet), views.ProcessItem(x.Value, docQueries)))), dbitems))
            Return output

        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Certificates follow the users pattern but match against the DbCertificateCode selection
    ''' only.
    ''' </summary>
    Private Function ProcessCrtCert() As XElement 'Certificates
        Dim certs As Certificates
        Try
            certs = New Certificates(Me)
            Dim docQueries = QueriesProxy.GetQueries(DocumentedTypes.CreateCertificate)
            If docQueries Is Nothing Then Return Nothing
            Dim getStr = certs.General
            If getStr Is Nothing Then Return Nothing

            Dim selectedIds = QueriesProxy.GetSelectedObjectIds(EnvironmentConstants.DbCertificateCode)
            Dim items = certs.ProcessQuery(
                EnvironmentConstants.CertificateCode,
                docQueries,
                QueryType.Main,
                DbName)
            ' A certificate whose ReferenceObject matches no selected id does not appear in the
            ' section.
            Dim dbitems = From res In items Join item In selectedIds On res.Value.ReferenceObject Equals item Select res
            Dim output As New XElement(crt)
            Dim description As New XElement(dsc)
            Dim documentation As New XElement(blk)
            documentation.Add(
                New XElement(ttl, getStr),
                New XAttribute(xl_id, xv_md),
                CertificateDocumentation)
            description.Add(documentation)
            output.Add(description)
            output.Add(ProcessItems(dbitems.Select(AddressOf AddResultSet), dbitems))
            Return output

        Catch ex As Exception
            ' A failure here sets HasErrors, and the method returns Nothing for this section.
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function

#End Region 'Functions
End Class
