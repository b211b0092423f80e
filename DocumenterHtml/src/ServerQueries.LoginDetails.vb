' Builds the HTML documentation page for one server login, writes it to the documenter's store
' directory and returns a relative link to it. WriteLoginPage runs five server-level queries
' through ProcessQuery, then narrows their rows to this login by comparing each row's name or
' grantee value with the login's name column. Permission rows are sorted into 28 per-permission
' dictionaries of display rows. These are collected in a fixed order into resultsbynum and handed,
' with a row count, to DocumenterHelper.ReturnLoginServerPermissions. The page is an XML literal
' whose embedded expressions also call LoginServerRolesTable, LoginCredentialsTable and
' LoginDatabaseMappingsTable. On any exception an error page is written under the same file name,
' or, if that also fails, the main error page link is returned.
Imports System.Xml.Linq
Imports ErrorLibrary
Imports System.Text.RegularExpressions
Imports System.Reflection
Imports DocumenterTypes
Imports SqlDocQueries

Partial Public Class ServerQueries

    ''' <summary>
    ''' Takes one row of the logins result set, as a key/value pair, and the query list used to run
    ''' further queries. The row's name column identifies the login in every filter and heading, and
    ''' its key column names the output file, so both must be readable for the normal path to
    ''' finish. Each branch that completes returns a relative link string: the login page, its error
    ''' page, or the link from ReturnMainErrorPage(2).
    ''' </summary>
    Private Function WriteLoginPage(ByVal login As KeyValuePair(Of Integer, SqlDocQueries.ResultSet), ByVal queryList As SqlDocQueries.QueryList) As String

        ' Holds the finished page element. It is assigned only after every embedded expression of
        ' the literal has been evaluated, and is reassigned to the error page in the Catch path.
        Dim el As XElement
        ' Each of these 28 dictionaries maps a running row index to one display row for a single
        ' server permission. Every inner dictionary gets the same five keys, Permission, Grantor,
        ' Grant, With Grant and Deny, added in that order in both branches.
        Dim bulkopsdict, alteravailgroupdict, alterconnectiondict, altercredentialdict, alterdatabasedict As Dictionary(Of Integer, Dictionary(Of String, String))
        Dim alterendpointdict, altereventnotificationdict, altereventsessiondict, alterlinkedserverdict, alterlogindict As Dictionary(Of Integer, Dictionary(Of String, String))
        Dim alterserverauditdict, alterserverroledict, alterresourcesdict, alterserverstatedict, altersettingsdict As Dictionary(Of Integer, Dictionary(Of String, String))
        Dim altertracedict, authenticateserverdict, connectsqldict, controlserverdict, createdatabasedict As Dictionary(Of Integer, Dictionary(Of String, String))
        Dim createavailgroupdict, createddleventdict, createendpointdict, createserverroledict, createtraceeventdict As Dictionary(Of Integer, Dictionary(Of String, String))
        Dim externalaccessdict, shutdowndict, viewserverstatedict As Dictionary(Of Integer, Dictionary(Of String, String))
        ' Raw query results keyed by row number. Each pair is handed to ProcessColumn with a
        ' column name, and ResultSetColumn.GetValue or GetHeader reads the cell from what comes
        ' back.
        Dim logindetails, serverroleresults, permissionresults, credentialresults, mappingresults As Dictionary(Of Integer, SqlDocQueries.ResultSet)
        ' Text passed to DocumenterHelper.ReturnSql at the foot of the page. It starts empty, so a
        ' login with no matching row in logindetails passes an empty string rather than Nothing.
        Dim loginfoauditlevel As String
        ' Number of permission rows whose grantee is this login, under any permission name,
        ' including names that have no dictionary below.
        Dim auditfailincount As Integer
        ' Ordered list of the 28 permission dictionaries. Reordering the Add calls near the end
        ' changes which dictionary sits at each position passed to ReturnLoginServerPermissions.
        Dim resultsbynum As List(Of Dictionary(Of Integer, Dictionary(Of String, String)))
        ' Permission name written into each row's Permission cell. It is reassigned in every block
        ' and must hold the same literal as that block's filter, so that the label matches the
        ' rows selected.
        Dim query As String
        ' Shared by all 28 blocks. Each block overwrites it with a fresh list before reading it,
        ' so no rows carry over from one permission to the next.
        Dim customresults As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))
        Dim results As List(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))
        ' Used only when the first audit row's log_info contains the marker text: n finds a
        ' bracketed name and mg holds its captured group.
        Dim n As Regex
        Dim mg As Group

        ' Everything up to the returned link runs inside one Try. A failure in any query, filter
        ' or embedded page expression abandons the whole page, and the normal file write is
        ' skipped when the failure comes before it.
        Try
            ' All five queries use QueryType.Standard with scope "Server" and Nothing as the last
            ' argument, and they run on every call before any filtering. Each variable holds the
            ' script named on its line: logindetails holds GetServerAudits.sql, credentialresults
            ' GetServerAuditSpecification.sql, mappingresults
            ' GetServerAuditSpecificationDetail.sql, permissionresults GetCredentials.sql and
            ' serverroleresults GetAuthProviders.sql.
            logindetails = ProcessQuery("GetServerAudits.sql", queryList, QueryType.Standard, "Server", Nothing)
            credentialresults = ProcessQuery("GetServerAuditSpecification.sql", queryList, QueryType.Standard, "Server", Nothing)
            mappingresults = ProcessQuery("GetServerAuditSpecificationDetail.sql", queryList, QueryType.Standard, "Server", Nothing)
            permissionresults = ProcessQuery("GetCredentials.sql", queryList, QueryType.Standard, "Server", Nothing)
            serverroleresults = ProcessQuery("GetAuthProviders.sql", queryList, QueryType.Standard, "Server", Nothing)
            ' Keeps the logindetails rows whose name equals this login's name. VB string equality
            ' treats Nothing and an empty string as equal, so a row with no name would match a
            ' login whose name is also empty or Nothing. The page table later runs the same filter
            ' again to list each match's default_database_name.
            results = (From res In logindetails Where ResultSetColumn.GetValue(ProcessColumn("name", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) Select res).ToList
            loginfoauditlevel = String.Empty
            ' With no matching row, loginfoauditlevel keeps the empty string and the log_info
            ' handling is skipped entirely.
            If results.Count > 0 Then
                ' Only the first matching row is consulted, in the order the filter produced them.
                ' The log_info values of later matches are never shown.
                loginfoauditlevel = ResultSetColumn.GetValue(ProcessColumn("log_info", results.First))
                ' The IsNot Nothing check guards Contains, which would throw on a null string.
                ' Contains is an ordinal, case-sensitive test, so the marker must appear with
                ' exactly this capitalisation for the bracketed name to be rewritten.
                If loginfoauditlevel IsNot Nothing AndAlso loginfoauditlevel.Contains("Sqlsentry connection") = True Then
                    ' The pattern is a literal '[', then one or more characters other than ']'
                    ' captured as the group 'name', then ']'. Singleline only changes how '.'
                    ' behaves, and the pattern has no '.', so it does not alter matching here.
                    n = New Regex("\[(?<name>[^]]+)\]", RegexOptions.Singleline)
                    'this is fine for replace because done by column value not the unique key
                    If n.IsMatch(loginfoauditlevel) = True Then
                        ' Match returns only the leftmost bracket pair. For a log_info value
                        ' containing the marker plus '[Srv1] then [Srv2]', the group value is
                        ' 'Srv1' and 'Srv2' is left as it is.
                        mg = n.Match(loginfoauditlevel).Groups("name")
                        ' String.Replace substitutes every occurrence of the captured text
                        ' anywhere in the string, not just inside the brackets. With name 'Srv1'
                        ' and text 'x [Srv1] y Srv1', both Srv1 become the fixed replacement text.
                        ' The pattern requires at least one character, so Replace never receives
                        ' an empty search string, which it would reject.
                        loginfoauditlevel = loginfoauditlevel.Replace(mg.Value, "standardised SQL diagnostic cache")
                    End If
                End If
            End If
            ' Counts the permissionresults rows whose grantee equals the login name, across every
            ' permission name and state. Example: rows CONNECT SQL GRANT, VIEW ANY DATABASE GRANT
            ' and SHUTDOWN DENY for this grantee give 3, even though VIEW ANY DATABASE has no
            ' dictionary of its own.
            auditfailincount = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login))).Count
            ' Filled only after all 28 dictionaries are built, in the order of the Add calls.
            resultsbynum = New List(Of Dictionary(Of Integer, Dictionary(Of String, String)))

            ' Block for position 0 of resultsbynum. Each of the 28 blocks repeats one pattern:
            ' select the permission rows whose grantee equals the login name and whose
            ' permission_name equals the block's literal exactly, then turn them into display
            ' rows. Because the literals are distinct, a row counted above appears in at most one
            ' block, and in none if its name is not among them.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ADMINISTER BULK OPERATIONS" Select res).ToList
            ' Becomes the Permission cell of every row in this block, including the placeholder
            ' row.
            query = "ADMINISTER BULK OPERATIONS"
            ' Each block needs its own instance, because resultsbynum later keeps references to
            ' all 28 dictionaries.
            bulkopsdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            ' When the login has no row for this permission, one placeholder row is added at key 0
            ' with the permission name and four empty cells. Every dictionary passed on therefore
            ' has at least one entry, and the permission is still listed.
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                bulkopsdict.Add(0, d)
            Else
                ' Keys run 0, 1, 2 and so on in the order the matching rows were selected, which
                ' keeps Dictionary.Add from ever seeing a duplicate key.
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    ' state_desc decides which, if any, of the three flag cells reads Yes.
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    ' Each check compares the whole state text, and a string can equal at most one
                    ' of the three literals, so at most one flag is Yes. A GRANT_WITH_GRANT_OPTION
                    ' row sets only With Grant and leaves Grant empty. Any other state value, or
                    ' Nothing, leaves all three flags empty, but the row is still added.
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    ' Uses the same five keys as the placeholder row, so rows can be read with
                    ' identical keys whichever branch produced them.
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    ' Grantor comes from the row itself; only the placeholder leaves it empty.
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    bulkopsdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 1 of resultsbynum. Example: two matching rows, a GRANT from grantorA and a
            ' DENY from grantorB, yield keys 0 and 1, with Grant set to Yes on the first and Deny
            ' set to Yes on the second.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY AVAILABILITY GROUP" Select res).ToList
            query = "ALTER ANY AVAILABILITY GROUP"
            alteravailgroupdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alteravailgroupdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alteravailgroupdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 2. The permission_name test is whole-string equality, so a value with
            ' trailing spaces or different wording does not match, and the placeholder row is
            ' produced instead.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY CONNECTION" Select res).ToList
            query = "ALTER ANY CONNECTION"
            alterconnectiondict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterconnectiondict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterconnectiondict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 3. The grantee test compares against the login's name column, not its key
            ' column, so permission rows are tied to the login by name.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY CREDENTIAL" Select res).ToList
            query = "ALTER ANY CREDENTIAL"
            altercredentialdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                altercredentialdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    altercredentialdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 4. One matching row whose state is none of the three literals gives one row
            ' at key 0 with the grantor filled in and all three flags empty. The placeholder
            ' differs only in that its grantor is empty too.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY DATABASE" Select res).ToList
            query = "ALTER ANY DATABASE"
            alterdatabasedict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterdatabasedict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterdatabasedict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 5. The dictionary ends with as many entries as there are matching rows, or
            ' 1 when there are none; three matching rows give keys 0 to 2.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY ENDPOINT" Select res).ToList
            query = "ALTER ANY ENDPOINT"
            alterendpointdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterendpointdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterendpointdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 6. Rows are not de-duplicated: two identical matching rows are both kept,
            ' under keys 0 and 1.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY EVENT NOTIFICATION" Select res).ToList
            query = "ALTER ANY EVENT NOTIFICATION"
            altereventnotificationdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                altereventnotificationdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    altereventnotificationdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 7. customresults is materialised with ToList before Count and the loop read
            ' it, so the query over permissionresults runs once per block.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY EVENT SESSION" Select res).ToList
            query = "ALTER ANY EVENT SESSION"
            altereventsessiondict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                altereventsessiondict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    altereventsessiondict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 8. If the login's name is Nothing or empty, VB equality lets rows with a
            ' Nothing or empty grantee match here as well.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY LINKED SERVER" Select res).ToList
            query = "ALTER ANY LINKED SERVER"
            alterlinkedserverdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterlinkedserverdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterlinkedserverdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 9. A GRANT_WITH_GRANT_OPTION row from grantorX shows Yes under With Grant
            ' and an empty Grant cell, not both.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY LOGIN" Select res).ToList
            query = "ALTER ANY LOGIN"
            alterlogindict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterlogindict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterlogindict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 10. Rows within one permission keep the order in which they come out of
            ' permissionresults; nothing here sorts them by grantor or state.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY SERVER AUDIT" Select res).ToList
            query = "ALTER ANY SERVER AUDIT"
            alterserverauditdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterserverauditdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterserverauditdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 11. The literal is looked up only in permissionresults; serverroleresults
            ' is read separately by LoginServerRolesTable when the page is built.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER ANY SERVER ROLE" Select res).ToList
            query = "ALTER ANY SERVER ROLE"
            alterserverroledict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterserverroledict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterserverroledict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 12. Moving or renaming this block does not change its position; only the
            ' order of the Add calls near the end does.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER RESOURCES" Select res).ToList
            query = "ALTER RESOURCES"
            alterresourcesdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterresourcesdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterresourcesdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 13. Example: one GRANT row with grantor sa gives, at key 0, Permission
            ' ALTER SERVER STATE, Grantor sa, Grant Yes, and empty With Grant and Deny cells.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER SERVER STATE" Select res).ToList
            query = "ALTER SERVER STATE"
            alterserverstatedict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                alterserverstatedict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    alterserverstatedict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 14. The login's name is read again through ProcessColumn for every row the
            ' filter tests; it is the same value each time, so every comparison is against one
            ' name.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER SETTINGS" Select res).ToList
            query = "ALTER SETTINGS"
            altersettingsdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                altersettingsdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    altersettingsdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 15. A DENY row and a GRANT row from different grantors for the same
            ' permission produce two separate display rows rather than one combined row.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "ALTER TRACE" Select res).ToList
            query = "ALTER TRACE"
            altertracedict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                altertracedict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    altertracedict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 16. The Grant, With Grant and Deny cells hold either Yes or an empty
            ' string, never No.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "AUTHENTICATE SERVER" Select res).ToList
            query = "AUTHENTICATE SERVER"
            authenticateserverdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                authenticateserverdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    authenticateserverdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 17. When the login has no row here, the placeholder still lists the
            ' permission with all flags empty. An empty row therefore means no matching row in
            ' permissionresults, not a recorded denial.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "CONNECT SQL" Select res).ToList
            query = "CONNECT SQL"
            connectsqldict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                connectsqldict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    connectsqldict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 18. Adding a permission takes a new block like this one, with matching
            ' filter and query literals, a new dictionary variable and a new Add call at the
            ' chosen position. The count passed alongside already includes rows of any permission
            ' name.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "CONTROL SERVER" Select res).ToList
            query = "CONTROL SERVER"
            controlserverdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                controlserverdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    controlserverdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 19. index restarts at 0 in each block, so keys are unique only within one
            ' dictionary, not across resultsbynum.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "CREATE ANY DATABASE" Select res).ToList
            query = "CREATE ANY DATABASE"
            createdatabasedict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                createdatabasedict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    createdatabasedict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 20. With four matching rows the keys are 0 to 3 and the placeholder branch
            ' is skipped; the Count test is the only switch between the two shapes.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "CREATE AVAILABILITY GROUP" Select res).ToList
            query = "CREATE AVAILABILITY GROUP"
            createavailgroupdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                createavailgroupdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    createavailgroupdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 21. The grantor is stored exactly as GetValue returns it, so a Nothing
            ' grantor becomes a Nothing value in the Grantor cell, which Dictionary accepts as a
            ' value.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "CREATE DDL EVENT NOTIFICATION" Select res).ToList
            query = "CREATE DDL EVENT NOTIFICATION"
            createddleventdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                createddleventdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    createddleventdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 22. No block reads another block's results, so the blocks are independent
            ' of each other; only the order of the Add calls fixes their positions.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "CREATE ENDPOINT" Select res).ToList
            query = "CREATE ENDPOINT"
            createendpointdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                createendpointdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    createendpointdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 23. state_desc is read once per selected row and compared three times. The
            ' comparisons are separate If statements rather than an ElseIf chain, which gives the
            ' same result because the three literals are distinct.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "CREATE SERVER ROLE" Select res).ToList
            query = "CREATE SERVER ROLE"
            createserverroledict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                createserverroledict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    createserverroledict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 24. Example: with no matching rows the dictionary has one entry, key 0,
            ' holding Permission CREATE TRACE EVENT NOTIFICATION and four empty strings.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "CREATE TRACE EVENT NOTIFICATION" Select res).ToList
            query = "CREATE TRACE EVENT NOTIFICATION"
            createtraceeventdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                createtraceeventdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    createtraceeventdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 25. The literal must match the text the query returns character for
            ' character, including the spaces between words, or only the placeholder is shown.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "EXTERNAL ACCESS ASSEMBLY" Select res).ToList
            query = "EXTERNAL ACCESS ASSEMBLY"
            externalaccessdict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                externalaccessdict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    externalaccessdict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 26. A matching DENY row sets the Deny cell to Yes while Grant stays empty,
            ' so a denial shows in its own column rather than by clearing Grant.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "SHUTDOWN" Select res).ToList
            query = "SHUTDOWN"
            shutdowndict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                shutdowndict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    shutdowndict.Add(index, d)
                    index += 1
                Next
            End If

            ' Position 27, the last entry, so resultsbynum.Count is 28 when it is passed on.
            customresults = (From res In permissionresults Where ResultSetColumn.GetValue(ProcessColumn("grantee", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) AndAlso ResultSetColumn.GetValue(ProcessColumn("permission_name", res)) = "VIEW SERVER STATE" Select res).ToList
            query = "VIEW SERVER STATE"
            viewserverstatedict = New Dictionary(Of Integer, Dictionary(Of String, String))
            If customresults.Count = 0 Then
                Dim d As New Dictionary(Of String, String)
                d.Add("Permission", query)
                d.Add("Grantor", String.Empty)
                d.Add("Grant", String.Empty)
                d.Add("With Grant", String.Empty)
                d.Add("Deny", String.Empty)
                viewserverstatedict.Add(0, d)
            Else
                Dim index As Integer = 0
                For Each rs As KeyValuePair(Of Integer, SqlDocQueries.ResultSet) In customresults
                    Dim state As String = ResultSetColumn.GetValue(ProcessColumn("state_desc", rs))
                    Dim grant As String = String.Empty
                    Dim withgrant As String = String.Empty
                    Dim deny As String = String.Empty
                    If state = "GRANT" Then
                        grant = "Yes"
                    End If
                    If state = "GRANT_WITH_GRANT_OPTION" Then
                        withgrant = "Yes"
                    End If
                    If state = "DENY" Then
                        deny = "Yes"
                    End If
                    Dim d As New Dictionary(Of String, String)
                    d.Add("Permission", query)
                    d.Add("Grantor", ResultSetColumn.GetValue(ProcessColumn("grantor", rs)))
                    d.Add("Grant", grant)
                    d.Add("With Grant", withgrant)
                    d.Add("Deny", deny)
                    viewserverstatedict.Add(index, d)
                    index += 1
                Next
            End If

            ' Assembles the dictionaries in a fixed order, from position 0 (ADMINISTER BULK
            ' OPERATIONS) to position 27 (VIEW SERVER STATE). ReturnLoginServerPermissions
            ' receives only this list and the count, so position is what places each dictionary in
            ' the output, although every row also carries its Permission name.
            resultsbynum.Add(bulkopsdict)
            resultsbynum.Add(alteravailgroupdict)
            resultsbynum.Add(alterconnectiondict)
            resultsbynum.Add(altercredentialdict)
            resultsbynum.Add(alterdatabasedict)
            resultsbynum.Add(alterendpointdict)
            resultsbynum.Add(altereventnotificationdict)
            resultsbynum.Add(altereventsessiondict)
            resultsbynum.Add(alterlinkedserverdict)
            resultsbynum.Add(alterlogindict)
            resultsbynum.Add(alterserverauditdict)
            resultsbynum.Add(alterserverroledict)
            resultsbynum.Add(alterresourcesdict)
            resultsbynum.Add(alterserverstatedict)
            resultsbynum.Add(altersettingsdict)
            resultsbynum.Add(altertracedict)
            resultsbynum.Add(authenticateserverdict)
            resultsbynum.Add(connectsqldict)
            resultsbynum.Add(controlserverdict)
            resultsbynum.Add(createdatabasedict)
            resultsbynum.Add(createavailgroupdict)
            resultsbynum.Add(createddleventdict)
            resultsbynum.Add(createendpointdict)
            resultsbynum.Add(createserverroledict)
            resultsbynum.Add(createtraceeventdict)
            resultsbynum.Add(externalaccessdict)
            resultsbynum.Add(shutdowndict)
            resultsbynum.Add(viewserverstatedict)

            ' The embedded expressions run as el is assigned. The General table shows name, key,
            ' type_desc with underscores turned into spaces (SQL_LOGIN becomes SQL LOGIN) and
            ' is_disabled, which is Yes only when the value is exactly the text True. Each
            ' logindetails row matching the login's name adds one full-width row with its
            ' default_database_name, so no match adds no row. Server roles are looked up by the
            ' login's key, credentials by its name, and mappings by the whole login row. A Nothing
            ' type_desc makes Replace throw, which goes to the Catch.
            el = <html>
                         <head>
                             <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                             <link rel="stylesheet" type="text/css" href="../Styles.css"/>
                             <title>Default</title>
                         </head>
                         <body>
                             <h1><img src="../Images/Login.png" alt="Login"/>Login: <%= ResultSetColumn.GetValue(ProcessColumn("name", login)) %></h1>
                             <h2>General</h2>
                             <table class="GetServerAudits.sql">
                                 <tr>
                                     <th>Property</th>
                                     <th>Value</th>
                                 </tr>
                                 <tr>
                                     <td><%= ResultSetColumn.GetHeader(ProcessColumn("name", login)) %></td>
                                     <td><%= ResultSetColumn.GetValue(ProcessColumn("name", login)) %></td>
                                 </tr>
                                 <tr>
                                     <td><%= ResultSetColumn.GetHeader(ProcessColumn("key", login)) %></td>
                                     <td><%= ResultSetColumn.GetValue(ProcessColumn("key", login)) %></td>
                                 </tr>
                                 <tr>
                                     <td><%= ResultSetColumn.GetHeader(ProcessColumn("type_desc", login)) %></td>
                                     <td><%= ResultSetColumn.GetValue(ProcessColumn("type_desc", login)).Replace("_"c, " "c) %></td>
                                 </tr>
                                 <tr>
                                     <td><%= ResultSetColumn.GetHeader(ProcessColumn("is_disabled", login)) %></td>
                                     <td><%= DocumenterHelper.ReturnTrueFalseImage(If(ResultSetColumn.GetValue(ProcessColumn("is_disabled", login)) = "True", "Yes", "No"), 2) %></td>
                                 </tr>
                                 <%= From res In logindetails Where ResultSetColumn.GetValue(ProcessColumn("name", res)) = ResultSetColumn.GetValue(ProcessColumn("name", login)) Select <tr><td colspan="2"><%= ResultSetColumn.GetValue(ProcessColumn("default_database_name", res)) %></td></tr> %>
                             </table>
                             <h2>Server Roles</h2>
                             <%= LoginServerRolesTable(serverroleresults, ResultSetColumn.GetValue(ProcessColumn("key", login))) %>
                             <h2>Credentials</h2>
                             <%= LoginCredentialsTable(credentialresults, ResultSetColumn.GetValue(ProcessColumn("name", login))) %>
                             <h2>Database Mappings</h2>
                             <%= LoginDatabaseMappingsTable(mappingresults, login) %>
                             <h2>Server Permissions</h2>
                             <%= DocumenterHelper.ReturnLoginServerPermissions(auditfailincount, resultsbynum) %>
                             <%= DocumenterHelper.ReturnSql(loginfoauditlevel) %>
                             <a href="#top">Top</a>
                             <script type="text/javascript">PageLoaded();</script>
                         </body>
                     </html>
            ' The file name is StoreErrors followed by the login's key and .htm, in the store
            ' directory. Since & treats Nothing as an empty string, a Nothing key here gives
            ' StoreErrors.htm, so logins need distinct keys to get distinct file names.
            DocumenterHelper.PathConcat(String.Empty, el, _Documenter.StoreDirectory.FullName, "StoreErrors" & ResultSetColumn.GetValue(ProcessColumn("key", login)) & ".htm", True)
            ' The link goes one directory up from the page that uses it; for key 12 it is
            ' ..\StoreErrors12.htm, matching the file name written above.
            WriteLoginPage = "..\" & "StoreErrors" & ResultSetColumn.GetValue(ProcessColumn("key", login)) & ".htm"
        Catch ex As Exception
            ' Sets the shared HasErrors flag first, before anything else in the handler can fail.
            DocumenterHtml.HasErrors = True
            ' Logs the failure under the current method's name, obtained by reflection, with the
            ' original exception attached.
            ErrorLogger.Log(New ErrorLibrary.SqlDocException(MethodInfo.GetCurrentMethod.Name, "Sub Sql: see Sql error", ex))
            Try
                ' ReturnErrorPage is given 'Default', the same text the normal page uses as its
                ' title.
                el = DocumenterHelper.ReturnErrorPage("Default")
                ' This writes with False, where the normal path uses True. If reading the key caused the first failure, this line throws
                ' again and control passes to the inner Catch.
                DocumenterHelper.PathConcat(String.Empty, el, _Documenter.StoreDirectory.FullName, "StoreErrors" & ResultSetColumn.GetValue(ProcessColumn("key", login)).ToString & ".htm", False)
                ' Uses the same relative link as the normal path, so the caller's link leads to
                ' the error page in place of the login page.
                WriteLoginPage = "..\" & "StoreErrors" & ResultSetColumn.GetValue(ProcessColumn("key", login)).ToString & ".htm"
            Catch ex1 As Exception
                ' Last resort when the error page cannot be built or written, or the key cannot be
                ' read. The link comes from ReturnMainErrorPage(2), and no per-login file is
                ' involved.
                WriteLoginPage = DocumenterHelper.ReturnMainErrorPage(2)
            End Try
        End Try
    End Function

End Class
