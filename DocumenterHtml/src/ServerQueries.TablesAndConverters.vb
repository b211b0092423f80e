' Turns SQL Server metadata rows (alerts, alerts tied to jobs, server role members and credential
' mappings) into XML tables, and maps raw code values to display text. Each table builder
' concatenates a string whose root holds a header TriggerQuery, whose child element names label
' the columns, followed by one TriggerQuery per row with Value cells in the same order. The string
' is then turned into elements with XElement.Parse. Cells are read through ProcessColumn and
' ResultSetColumn.GetValue, and _Documenter.QueriesProxy decides whether a cell becomes a Link to
' another documented object or stays plain text. When there are no rows, the builders return an
' empty placeholder element or Nothing instead of a table.
Imports SqlTools
Imports SqlDocQueries
Imports DocumenterTypes
Imports ObjectSelectorComponent

Partial Public Class ServerQueries

	''' <summary>
	''' Returns a two-item list: first a bare DatabaseTriggers element carrying alertString as its
	''' instance attribute, then the full alert table. With no rows both items are Nothing, so
	''' callers must test each item before use.
	''' </summary>
	Private Overloads Function GetTableAlerts(ByRef alertsResult As List(Of KeyValuePair(Of Integer, ResultSet)), ByVal alertString As String, ByVal instance As String) As List(Of XElement)

		Dim result As String = String.Empty

		Dim alertsContentXml As XElement
		Dim alertsXML As New List(Of XElement)
		If alertsResult.Count = 0 Then
			alertsXML.Add(Nothing)
			alertsXML.Add(Nothing)
			Return alertsXML
		End If
		' Data rows are collected into result before the header exists; the header is prepended
		' afterwards.
		For Each row As KeyValuePair(Of Integer, ResultSet) In alertsResult
			result &= "    <TriggerQuery>"
			' The Link name comes from GetAlertName for this instance, while its text is the
			' LastResponseTime value. Name, PerfSource and ErrorContains go through
			' SecurityElement.Escape so that characters such as & or < cannot break the final
			' XElement.Parse; the other cells are inserted as read.
			result &= "         <Value><Link name=""" & GetAlertName(row, instance) & """ type=""Alert"">" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("LastResponseTime", row)) & "</Link></Value>"
			result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", row))) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("LastOccurrence", row)) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("HighestSeverity", row)) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("NotificationSendErrors", row)) & "</Value>"
			' NotifyType here, and DelayBetweenResponses below, are passed through converters
			' before insertion, so the cell holds converted text rather than the raw column value.
			result &= "         <Value>" & ConvertNotifyType(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("NotifyType", row))) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("LastErrorID", row)) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("OccurrenceCount", row)) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("CountResetTime", row)) & "</Value>"
			result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("PerfSource", row))) & "</Value>"
			result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("ErrorContains", row))) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("IsDisabled", row)) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("HasNotification", row)) & "</Value>"
			result &= "         <Value>" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("IncludeEventDescription", row)) & "</Value>"
			result &= "         <Value>" & ConvertResponseDelay(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("DelayBetweenResponses", row))) & "</Value>"
			result &= "     </TriggerQuery>"
		Next
		' The header lists fifteen element names that match the fifteen Value cells above,
		' position by position. Adding or removing a column means editing both lists in step.
		Dim alertsRoot As String = String.Empty
		Dim alertsEnd As String = "</DatabaseTriggers>"
		alertsRoot &= "<DatabaseTriggers>"
		alertsRoot &= "    <TriggerQuery>"
		alertsRoot &= "         <LastResponseTime>Alert</LastResponseTime>"
		alertsRoot &= "         <AlertName>Alert</AlertName>"
		alertsRoot &= "         <LastOccurrence>Alert</LastOccurrence>"
		alertsRoot &= "         <HighestSeverity>Alert</HighestSeverity>"
		alertsRoot &= "         <NotificationSendErrors>Alert</NotificationSendErrors>"
		alertsRoot &= "         <NotifyType>Alert</NotifyType>"
		alertsRoot &= "         <LastErrorID>Alert</LastErrorID>"
		alertsRoot &= "         <OccurrenceCount>Alert</OccurrenceCount>"
		alertsRoot &= "         <CountResetTime>Alert</CountResetTime>"
		alertsRoot &= "         <PerfSource>Alert</PerfSource>"
		alertsRoot &= "         <ErrorContains>Alert</ErrorContains>"
		alertsRoot &= "         <IsDisabled>Alert</IsDisabled>"
		alertsRoot &= "         <HasNotification>Alert</HasNotification>"
		alertsRoot &= "         <IncludeEventDescription>Alert</IncludeEventDescription>"
		alertsRoot &= "         <DelayBetweenRepsonses>Alert</DelayBetweenRepsonses>"
		alertsRoot &= "     </TriggerQuery>"
		result = alertsRoot & result & alertsEnd
		alertsXML.Add(XElement.Parse("<DatabaseTriggers instance=""" & alertString & """ />"))
		alertsContentXml = XElement.Parse(result)
		alertsXML.Add(alertsContentXml)
		Return alertsXML
	End Function


	''' <summary>
	''' Maps execution status codes "0" to "4" to words. Any other value, including an empty string,
	''' returns an empty string. The ByRef argument is only read.
	''' </summary>
	Public Shared Function ConvertJobExecutionStatus(ByRef status As String) As String
		Dim result As String = String.Empty

		Select Case status
			Case "1"
				result = "Succeeded"
			Case "2"
				result = "Retrying"
			Case "4"
				result = "In Progress"
			Case "0"
				result = "Failed"
			Case "3"
				result = "Cancelled"
		End Select
		Return result
	End Function


	''' <summary>
	''' Builds a three-column table: the alert name, a true/false image for whether NotifyType is
	''' "4", and a notification description. A Nothing or empty input yields an empty
	''' AlertsAssocaitedWithJobs element instead.
	''' </summary>
	Public Function ReturnTableAlertsAssociatedWithJob(ByRef queryResult As List(Of KeyValuePair(Of Integer, ResultSet))) As XElement

		Dim result As String = String.Empty
		' Codes "0" and "3" share the same text. A code with no entry, such as "2", leaves the
		' description cell empty.
		Dim notifyLookup As New Dictionary(Of String, String)
		notifyLookup.Add("4", "Notify if Job Completes")
		notifyLookup.Add("1", "Notify on Failure")
		notifyLookup.Add("0", "Send Notifications when job succeeds")
		notifyLookup.Add("3", "Send Notifications when job succeeds")
		If queryResult Is Nothing OrElse queryResult.Count = 0 Then
			result = "<AlertsAssocaitedWithJobs />"
		Else
			result &= "<DatabaseTriggers>"
			result &= "    <TriggerQuery>"
			result &= "         <AlertName>Alert</AlertName>"
			result &= "         <NotifyType>Alert</NotifyType>"
			result &= "         <NotifyDescription>Alert</NotifyDescription>"
			result &= "     </TriggerQuery>"
			For Each row As KeyValuePair(Of Integer, ResultSet) In queryResult
				result &= "    <TriggerQuery>"
				' The name is written as a Link only when the TableOnly query list exists; for
				' AlertID 7 the link name is "Alert-7". Otherwise the escaped name is written as
				' plain text.
				If _Documenter.QueriesProxy.GetQueries(DocumentedTypes.TableOnly) IsNot Nothing Then
					result &= "         <Value><Link name=""Alert-" & SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("AlertID", row)) & """>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", row))) & "</Link></Value>"
				Else
					result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", row))) & "</Value>"

				End If
				' Only NotifyType "4" passes "True" to ReturnTrueFalseImage; for example, "1"
				' produces the False image.
				result &= "         <Value>" & DocumenterHelper.ReturnTrueFalseImage(If(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("NotifyType", row)) = "4", "True", "False"), 2).ToString() & "</Value>"
				result &= "         <Value>" & If(notifyLookup.ContainsKey(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("NotifyType", row))), notifyLookup.Item(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("NotifyType", row))), String.Empty) & "</Value>"
				result &= "     </TriggerQuery>"

			Next
			result &= "</DatabaseTriggers>"
		End If
		Return XElement.Parse(result)
	End Function


	''' <summary>
	''' Any useRemote value other than "1", such as "0" or empty, falls through to the collation
	''' checks.
	''' </summary>
	Public Shared Function ConvertLinkedServerRemoteCollation(ByVal useRemote As String, ByVal collationName As String) As String
		Dim result As String = String.Empty

		' The useRemote test runs first, so "1" yields "Use Remote" even when a collation name is
		' set.
		If useRemote = "1" Then
			result = "Use Remote"
		ElseIf collationName = String.Empty Then
			result = "Use Local Settings"
		Else
			result = collationName
		End If
		Return result
	End Function

	''' <summary>
	''' Only codes "2" and "4" are mapped; every other value returns an empty string.
	''' </summary>
	Public Shared Function ConvertLinkedServerType(ByVal linkedServerType As String) As String
		Dim result As String = String.Empty

		If linkedServerType = "2" Then
			result = "Another SQL Server"
		ElseIf linkedServerType = "4" Then
			result = "Other - OLE DB Provider"
		End If
		Return result
	End Function


	''' <summary>
	''' Returns the Description of the first row whose RoleName equals roleName. DefaultIfEmpty
	''' makes First return Nothing, rather than throw, when no row matches.
	''' </summary>
	Public Function GetServerRoleDescription(ByRef roleDescriptionResult As Dictionary(Of Integer, ResultSet), ByVal roleName As String) As String

		Return roleDescriptionResult.Where(Function(row) (SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("RoleName", row)) = roleName)).Select(Function(row) (SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Description", row)))).DefaultIfEmpty().First()
	End Function


	''' <summary>
	''' Lists the members of roleName sorted by UserName, showing the login name (linked when
	''' possible) and the user name. A role with no members yields an empty ServerUsers element.
	''' </summary>
	Public Function GetServerRoleMembers(ByRef roleMembersResult As Dictionary(Of Integer, ResultSet), ByVal roleName As String) As XElement

		Dim result As String = String.Empty

		' Logins_ServerRolesUsers runs once, before the loop, and only when the ServerUsers query
		' list exists. Otherwise membersServerObject stays Nothing, which is why the loop checks
		' both the flag and the object.
		Dim ProcessServerXML As Boolean = False
		Dim membersServerObject As Query.SimpleResult
		Dim serverQueryList As QueryList
		serverQueryList = _Documenter.QueriesProxy.GetQueries(DocumentedTypes.ServerUsers)
		If serverQueryList IsNot Nothing Then
			ProcessServerXML = True
			membersServerObject = CType(ProcessQuery("Logins_ServerRolesUsers", serverQueryList, QueryType.NormalQuery_SimpleResult, String.Empty, Nothing), Query.SimpleResult)
		End If
		' orderedResult is a deferred query, so the Count below and the For Each loop each filter
		' and sort the rows again.
		Dim orderedResult = roleMembersResult.Where(Function(row) (SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("RoleName", row)) = roleName)).Select(Function(row) (row)).OrderBy(Function(results) (SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("UserName", results))))

		If orderedResult.Count = 0 Then
			result = "<ServerUsers />"
		Else
			result &= "<DatabaseTriggers>"
			result &= "    <TriggerQuery>"
			result &= "         <Icon>Server</Icon>"
			result &= "         <PermissionDetail>Server</PermissionDetail>"
			result &= "         <UserName>Server</UserName>"
			result &= "     </TriggerQuery>"
			For Each row In orderedResult
				Dim memberName As String = String.Empty
				memberName = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("UserName", row))
				result &= "    <TriggerQuery>"
				result &= "         <Icon>ServerUser</Icon>"

				If ProcessServerXML = True AndAlso membersServerObject IsNot Nothing Then
					' The first permission row whose MemberName matches this member supplies the
					' database name used as the link instance.
					Dim filterServerPermission = membersServerObject.Where(Function(permission) (SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("MemberName", permission)) = memberName))
					Dim db As String = String.Empty
					If filterServerPermission.Any() Then
						db = SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("DatabaseName", filterServerPermission.First()))
					End If

					' The login becomes a Link only when a database name was found and
					' GetObjectIdCount returns a nonzero count for it. A member with no permission
					' row leaves db empty and is written as plain text.
					Dim dbObjectID As Integer = _Documenter.QueriesProxy.ObjectSelector.GetObjectIdCount(String.Empty, DocumentedTypes.ServerUsers, db)
					If db = String.Empty OrElse dbObjectID = 0 Then
						result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("LoginName", row))) & "</Value>"
					Else
						result &= "         <Value><Link instance=""" & db & """>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("LoginName", row))) & "</Link></Value>"
					End If
				Else
					result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("LoginName", row))) & "</Value>"
				End If
				' Each row holds the ServerUser icon, then the login name and the user name, in
				' the order of the three header columns.
				result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("UserName", row))) & "</Value>"
				result &= "     </TriggerQuery>"
			Next

			result &= "</DatabaseTriggers>"
		End If
		Return XElement.Parse(result)
	End Function


	''' <summary>
	''' Lists the rows mapped to credentialName, showing each Name (linked to its mapped login when
	''' that login is documented) and its Identity. When nothing matches, an empty
	''' CredentialMappings element is returned.
	''' </summary>
	Private Overloads Function GetCredentialMappings(ByRef credentialsMappingResult As Dictionary(Of Integer, ResultSet), ByVal credentialName As String) As XElement

		Dim credentialMappings As IEnumerable(Of KeyValuePair(Of Integer, ResultSet))
		Dim result As String = String.Empty
		' The filtered sequence is deferred, so the Count check and the loop each filter the
		' dictionary again.
		credentialMappings = credentialsMappingResult.Where(Function(row) (SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("CredentialName", row)) = credentialName)).Select(Function(row) (row))

		Dim objectCount As Integer
		If credentialMappings Is Nothing Or credentialMappings.Count = 0 Then
			result = "<CredentialMappings />"
		Else
			result &= "<DatabaseTriggers>"
			result &= "    <TriggerQuery>"
			result &= "         <Icon>Server</Icon>"
			result &= "         <LoginName>Server</LoginName>"
			result &= "         <MappedType>Server</MappedType>"
			result &= "     </TriggerQuery>"
			For Each credentialMappingRow As KeyValuePair(Of Integer, ResultSet) In credentialMappings
				result &= "    <TriggerQuery>"
				result &= "         <Icon>Credential</Icon>"
				' A positive object count for MappedLogin turns the name into a Link whose login
				' attribute is the escaped MappedLogin value. A count of zero leaves the name as
				' plain text.
				objectCount = _Documenter.QueriesProxy.ObjectSelector.GetObjectIdCount(String.Empty, DocumentedTypes.ServerLogins, SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("MappedLogin", credentialMappingRow)))
				If objectCount > 0 Then
					result &= "         <Value><Link login=""" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("MappedLogin", credentialMappingRow))) & """>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", credentialMappingRow))) & "</Link></Value>"
				Else
					result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Name", credentialMappingRow))) & "</Value>"
				End If
				result &= "         <Value>" & System.Security.SecurityElement.Escape(SqlDocQueries.ResultSetColumn.GetValue(ProcessColumn("Identity", credentialMappingRow))) & "</Value>"
				result &= "     </TriggerQuery>"
			Next
			result &= "</DatabaseTriggers>"
		End If
		Return XElement.Parse(result)

	End Function

End Class
