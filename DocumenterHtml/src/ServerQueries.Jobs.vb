' Renders the HTML page for one SQL Server Agent job schedule, chooses the version-specific server
' credential and server trigger reports, and holds shared helpers that turn raw agent schedule
' values into readable text. JobScheduleDetails reads each field from a result-set row through
' ProcessColumn, GetHeader and GetValue, builds the page as an XML literal, writes it into the
' documenter's store directory and returns a link path for the calling page. Credentials and
' ServerTriggers branch on the formatted server version held by _Documenter. The private shared
' converters parse dates, times, a weekday bitmask and a subday unit code. When a string fails to
' parse they return an empty string, False or the zero-code text instead of throwing.
Imports System.Globalization
Imports DocumenterTypes
Imports ErrorLibrary
Imports SqlDocQueries
Imports SqlTools

Partial Public Class ServerQueries

#Region " Job Server Agent Scheduels "

        ''' <summary>
        ''' Returns the relative link to the page it wrote: the schedule page on success, an error
        ''' page if building or writing fails, or ReturnMainErrorPage(2) if that also fails, so the
        ''' caller always gets a string to link to. jobId and jobName only feed the back link at the
        ''' bottom of the page.
        ''' </summary>
        Public Function JobScheduleDetails(ByVal row As KeyValuePair(Of Int32, ResultSet), ByVal Queries As QueryList, ByVal jobId As String, ByVal jobName As String) As String

            Try

                ' Most rows pair a column's header with its value. The Frequency row instead shows
                ' a true/false image that is true only when the Frequency value is exactly "One
                ' time". The Occurs, Next Run, Starts and Ends rows pass the raw column strings to
                ' RetrieveFrequency, RetrieveNextRun, RetrieveStartDateTime and
                ' RetrieveEndDateTime to build their text. The back links are relative hrefs to
                ' Job_<jobId>.html and Jobs.html, so they resolve only when those files sit in the
                ' same folder.
                Dim document As XElement = <html>
                                               <head>
                                                   <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                                                   <link rel="stylesheet" href="styles.css" type="text/css"/>
                                                   <title>SQL Server Agent Schedules</title>
                                               </head>
                                               <body>
                                                   <h1>Schedule: <%= ProcessColumn("Name", row).GetValue %></h1>
                                                   <h2>Schedule Details</h2>
                                                   <table>
                                                       <tr>
                                                           <th>Property</th>
                                                           <th>Value</th>
                                                       </tr>
                                                       <tr>
                                                           <td><%= GetHeader(ProcessColumn("Name", row)) %></td>
                                                           <td><%= GetValue(ProcessColumn("Name", row)) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td><%= GetHeader(ProcessColumn("Id", row)) %></td>
                                                           <td><%= GetValue(ProcessColumn("Id", row)) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td><%= GetHeader(ProcessColumn("Schedule Enabled", row)) %></td>
                                                           <td><%= GetValue(ProcessColumn("Schedule Enabled", row)) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td><%= GetHeader(ProcessColumn("Frequency", row)) %></td>
                                                           <td><%= DocumenterHelper.ReturnTrueFalseImage(If(GetValue(ProcessColumn("Frequency", row)) = "One time", "True", "False"), 2) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td>Occurs</td>
                                                           <td><%= RetrieveFrequency(GetValue(ProcessColumn("Frequency Type", row)),
                                                                   GetValue(ProcessColumn("Frequency Interval", row)),
                                                                   GetValue(ProcessColumn("Frequency Subday Type", row)),
                                                                   GetValue(ProcessColumn("Frequency Subday Interval", row)),
                                                                   GetValue(ProcessColumn("Frequency Relative Intervals", row)),
                                                                   GetValue(ProcessColumn("Frequency Recurrence Factor", row)),
                                                                   GetValue(ProcessColumn("Start Time", row)),
                                                                   GetValue(ProcessColumn("End Time", row)),
                                                                   GetValue(ProcessColumn("Start Date", row)),
                                                                   GetValue(ProcessColumn("End Date", row))) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td>Next Run</td>
                                                           <td><%= RetrieveNextRun(GetValue(ProcessColumn("Next Run Date", row)),
                                                                   GetValue(ProcessColumn("Next Run Time", row))) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td>Starts</td>
                                                           <td><%= RetrieveStartDateTime(GetValue(ProcessColumn("Start Date", row)),
                                                                   GetValue(ProcessColumn("Start Time", row))) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td>Ends</td>
                                                           <td><%= RetrieveEndDateTime(GetValue(ProcessColumn("End Date", row)),
                                                                   GetValue(ProcessColumn("End Time", row))) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td><%= GetHeader(ProcessColumn("Date Created", row)) %></td>
                                                           <td><%= GetValue(ProcessColumn("Date Created", row)) %></td>
                                                       </tr>
                                                       <tr>
                                                           <td><%= GetHeader(ProcessColumn("Date Modified", row)) %></td>
                                                           <td><%= GetValue(ProcessColumn("Date Modified", row)) %></td>
                                                       </tr>
                                                   </table>
                                                   <p class="footer">Generated documentation</p>
                                                   <a href=<%= "Job_" & jobId & ".html" %>>Back to job <%= jobName %></a>
                                                   <br/>
                                                   <a href="Jobs.html">Back to jobs</a>
                                               </body>
                                           </html>

                ' The file name comes from the row's "Job Id" and "Id" columns, not from the jobId
                ' parameter. Two schedules of the same job therefore get separate files. A
                ' schedule written again under the same pair goes to the same name.
                DocumenterHelper.PathConcat(String.Empty, document, _Documenter.StoreDirectory.FullName, "Schedule_" & GetValue(ProcessColumn("Job Id", row)) & "_" & GetValue(ProcessColumn("Id", row)) & ".html", True)

                ' The returned path adds a "Schedules/" folder prefix to the same name written
                ' above. The link therefore depends on the store directory being that folder
                ' relative to the linking page.
                Return "Schedules/Schedule_" & GetValue(ProcessColumn("Job Id", row)) & "_" & GetValue(ProcessColumn("Id", row)) & ".html"

            Catch ex As Exception
                ' Setting the shared HasErrors flag lets the rest of the run know that at least
                ' one page failed, even though this method still returns normally.
                DocumenterHtml.HasErrors = True
                ErrorLogger.Log(New SqlDocException("JobScheduleDetails", "Documentation Exception", ex))

                ' A nested Try is needed because the fallback reads the row again and writes a
                ' file, and either step can throw for the same reason the main page did.
                Try
                    Dim errorPage As XElement = DocumenterHelper.ReturnErrorPage("Table-details")
                    ' The error page is written under the same Schedule_<job>_<id>.html name, but
                    ' with the last argument False instead of True. The returned link uses an
                    ' "Errors/" prefix instead of "Schedules/".
                    DocumenterHelper.PathConcat(String.Empty, errorPage, _Documenter.StoreDirectory.FullName, "Schedule_" & GetValue(ProcessColumn("Job Id", row)) & "_" & GetValue(ProcessColumn("Id", row)) & ".html", False)
                    Return "Errors/Schedule_" & GetValue(ProcessColumn("Job Id", row)) & "_" & GetValue(ProcessColumn("Id", row)) & ".html"
                Catch eb As Exception
                    Return DocumenterHelper.ReturnMainErrorPage(2)
                End Try

            End Try

        End Function
#End Region

#Region " Server Level Credentials "

        ''' <summary>
        ''' Only 2005 and later, and 2000, have a report. Any other version returns Nothing, so
        ''' callers must handle Nothing.
        ''' </summary>
        Public Function Credentials() As String

            ' Any version value at or above SqlServer2005 gets the 2005 query. Only an exact
            ' SqlServer2000 match reaches the 2000 query, so every other lower value falls through
            ' to Nothing.
            If _Documenter.FormattedServerVersion >= SqlServerVersion.SqlServer2005 Then
                Return CredentialsSql2005()
            ElseIf _Documenter.FormattedServerVersion = SqlServerVersion.SqlServer2000 Then
                Return CredentialsSql2000()
            Else
                Return Nothing
            End If

        End Function

#End Region

#Region " Server Level Triggers "

        ''' <summary>
        ''' As with Credentials, any version other than 2005 and later or 2000 gives Nothing.
        ''' </summary>
        Public Function ServerTriggers() As String

            ' Uses the same version split as Credentials. Callers must handle a Nothing return for
            ' versions that match neither branch.
            If _Documenter.FormattedServerVersion >= SqlServerVersion.SqlServer2005 Then
                Return ServerTriggersSql2005()
            ElseIf _Documenter.FormattedServerVersion = SqlServerVersion.SqlServer2000 Then
                Return ServerTriggersSql2000()
            Else
                Return Nothing
            End If

        End Function

#End Region

#Region "Convert Jobs Step Functions"
    ''' <summary>
    ''' Turns an eight-digit year-month-day string into a long date with the month name. The literal
    ''' text "NULL" returns an empty string before any parsing. Input is parsed with the invariant
    ''' culture, but ToString has no culture argument, so the month name follows the current thread
    ''' culture.
    ''' </summary>
    Private Shared Function ConvertToDate(ByRef from As String) As String
        Dim returnString As String = String.Empty
        Dim MyCultureInfo As CultureInfo = CultureInfo.InvariantCulture
        Dim result As Date

        Dim mydate As String
        If Not from = "NULL" Then
            mydate = from
        Else
            Return returnString
        End If

        Try
            ' ParseExact accepts only exactly yyyyMMdd. Any other length or a Nothing value
            ' throws, and the Catch turns that into an empty string.
            result = Date.ParseExact(mydate, "yyyyMMdd", MyCultureInfo)
            returnString = result.ToString("MMMM dd, yyyy")
        Catch ex As Exception
            Return String.Empty
        End Try

        Return returnString
    End Function

    ''' <summary>
    ''' Turns an agent time number into a 12-hour clock string in en-US form. For example, "93000"
    ''' is padded to "093000" and parsed as 09:30:00, which gives "9:30:00 AM".
    ''' </summary>
    Private Shared Function ConvertToTime(ByRef from As String) As String
        Dim returnString As String = String.Empty
        Dim MyCultureInfo As CultureInfo = CultureInfo.InvariantCulture
        Dim result As Date

        ' Padding to six digits lets values stored without leading zeros, such as midnight "0",
        ' parse as HHmmss. Because the parameter is ByRef, the padded string is also written back
        ' to the caller's variable. The padding runs before the Try, so only parse failures are
        ' caught.
        from = from.PadLeft(6, CChar("0"))

        Try
            result = Date.ParseExact(from, "HHmmss", MyCultureInfo)
            returnString = result.ToString("h:mm:ss tt", New CultureInfo("en-US"))
        Catch ex As Exception
            Return String.Empty
        End Try

        Return returnString
    End Function

    ''' <summary>
    ''' Decodes a weekday bitmask where 1 is Sunday, doubling up to 64 for Saturday, into a
    ''' comma-separated list. For example, 42 = 2 + 8 + 32 gives "Monday, Wednesday, Friday".
    ''' Unparseable input leaves the value at 0 and returns an empty string. Bits above 64 are
    ''' ignored.
    ''' </summary>
    Private Shared Function RetrieveFrequencyType(ByRef from As String) As String

        Dim returnString As String = String.Empty
        Dim wantedvalue As Integer = 0

        Integer.TryParse(from, wantedvalue)

        If (wantedvalue And 1) = 1 Then
            returnString = returnString & "Sunday" & ", "
        End If

        If (wantedvalue And 2) = 2 Then
            returnString = returnString & "Monday" & ", "
        End If

        If (wantedvalue And 4) = 4 Then
            returnString = returnString & "Tuesday" & ", "
        End If

        If (wantedvalue And 8) = 8 Then
            returnString = returnString & "Wednesday" & ", "
        End If

        If (wantedvalue And 16) = 16 Then
            returnString = returnString & "Thursday" & ", "
        End If

        If (wantedvalue And 32) = 32 Then
            returnString = returnString & "Friday" & ", "
        End If

        If (wantedvalue And 64) = 64 Then
            returnString = returnString & "Saturday" & ", "
        End If

        ' Each matched day appends ", ", so the last two characters are cut off. The check skips
        ' the cut when no bit matched, because Substring with a negative length would throw.
        If Not returnString = String.Empty Then
            returnString = returnString.Substring(0, returnString.Length - 2)
        End If

        Return returnString

    End Function

    ''' <summary>
    ''' Tests a single weekday name against the same bitmask layout as RetrieveFrequencyType. A day
    ''' name outside the seven cases falls out of the Select, so the function returns the Boolean
    ''' default, False. An unparseable mask counts as 0, which makes every day False.
    ''' </summary>
    Private Shared Function RetrieveWeeklyQuartzTypes(ByRef from As Object, ByRef what As Object) As Boolean

        Dim wantedvalue As Integer

        Integer.TryParse(CStr(from), wantedvalue)

        ' Both arguments are Object, so each Case compares what against the day name as a string.
        ' Only the exact capitalized English names match.
        Select Case what

            Case "Sunday"
                If (wantedvalue And 1) = 1 Then
                    Return True
                Else
                    Return False
                End If

            Case "Monday"
                If (wantedvalue And 2) = 2 Then
                    Return True
                Else
                    Return False
                End If
            Case "Tuesday"
                If (wantedvalue And 4) = 4 Then
                    Return True
                Else
                    Return False
                End If
            Case "Wednesday"
                If (wantedvalue And 8) = 8 Then
                    Return True
                Else
                    Return False
                End If
            Case "Thursday"
                If (wantedvalue And 16) = 16 Then
                    Return True
                Else
                    Return False
                End If
            Case "Friday"
                If (wantedvalue And 32) = 32 Then
                    Return True
                Else
                    Return False
                End If
            Case "Saturday"
                If (wantedvalue And 64) = 64 Then
                    Return True
                Else
                    Return False
                End If
        End Select

    End Function

    ''' <summary>
    ''' Maps the subday unit code to text: 0 gives the fixed midnight sentence, 1 gives Minutes, 2
    ''' Hours and 3 Seconds. Any other number returns an empty string. Unparseable input becomes 0
    ''' through TryParse, so it produces the midnight sentence instead of an empty string.
    ''' </summary>
    Private Shared Function RetrieveSubDayType(ByRef from As String) As String

        Dim returnString As String = String.Empty
        Dim wantedvalue As Integer = 0

        Integer.TryParse(from, wantedvalue)

        ' Zero is checked separately because no unit test below matches 0.
        If wantedvalue = 0 Then
            returnString = returnString & "On the specified date at 12:00 AM" & ", "
        End If

        If wantedvalue = 1 Then
            returnString = returnString & "Minutes" & ", "
        End If

        If wantedvalue = 2 Then
            returnString = returnString & "Hours" & ", "
        End If

        If wantedvalue = 3 Then
            returnString = returnString & "Seconds" & ", "
        End If

        ' At most one branch can match, so this only strips the single trailing ", " added by that
        ' branch.
        If Not returnString = String.Empty Then
            returnString = returnString.Substring(0, returnString.Length - 2)
        End If

        Return returnString

    End Function

    ''' <summary>
    ''' Same code mapping as RetrieveSubDayType. Only the zero-code text differs, worded for a daily
    ''' schedule.
    ''' </summary>
    Private Shared Function RetrieveSubDayTypeDaily(ByRef from As String) As String

        Dim returnString As String = String.Empty
        Dim wantedvalue As Integer = 0

        Integer.TryParse(from, wantedvalue)

        If wantedvalue = 0 Then
            returnString = returnString & "Every day at 12:00 AM" & ", "
        End If

        If wantedvalue = 1 Then
            returnString = returnString & "Minutes" & ", "
        End If

        If wantedvalue = 2 Then
            returnString = returnString & "Hours" & ", "
        End If

        If wantedvalue = 3 Then
            returnString = returnString & "Seconds" & ", "
        End If

        If Not returnString = String.Empty Then
            returnString = returnString.Substring(0, returnString.Length - 2)
        End If

        Return returnString

    End Function

    ''' <summary>
    ''' Same code mapping as RetrieveSubDayType, with zero-code text worded for a weekly schedule.
    ''' Unparseable input also yields that text.
    ''' </summary>
    Private Shared Function RetrieveSubDayTypeWeekly(ByRef from As String) As String

        Dim returnString As String = String.Empty
        Dim wantedvalue As Integer = 0

        Integer.TryParse(from, wantedvalue)

        If wantedvalue = 0 Then
            returnString = returnString & "On the selected week days at 12:00 AM" & ", "
        End If

        If wantedvalue = 1 Then
            returnString = returnString & "Minutes" & ", "
        End If

        If wantedvalue = 2 Then
            returnString = returnString & "Hours" & ", "
        End If

        If wantedvalue = 3 Then
            returnString = returnString & "Seconds" & ", "
        End If

        If Not returnString = String.Empty Then
            returnString = returnString.Substring(0, returnString.Length - 2)
        End If

        Return returnString

    End Function

    ''' <summary>
    ''' Same code mapping as RetrieveSubDayType, with zero-code text worded for a schedule on a
    ''' chosen day of the month.
    ''' </summary>
    Private Shared Function RetrieveSubDayTypeMonthly(ByRef from As String) As String

        Dim returnString As String = String.Empty
        Dim wantedvalue As Integer = 0

        Integer.TryParse(from, wantedvalue)

        If wantedvalue = 0 Then
            returnString = returnString & "On the selected day of the month at 12:00 AM" & ", "
        End If

        If wantedvalue = 1 Then
            returnString = returnString & "Minutes" & ", "
        End If

        If wantedvalue = 2 Then
            returnString = returnString & "Hours" & ", "
        End If

        If wantedvalue = 3 Then
            returnString = returnString & "Seconds" & ", "
        End If

        If Not returnString = String.Empty Then
            returnString = returnString.Substring(0, returnString.Length - 2)
        End If

        Return returnString

    End Function

    ''' <summary>
    ''' Same code mapping as RetrieveSubDayType, with zero-code text worded for a schedule on a
    ''' relative weekday within the month. Codes outside 0 to 3 return an empty string.
    ''' </summary>
    Private Shared Function RetrieveSubDayTypeMonthlyRelative(ByRef from As String) As String

        Dim returnString As String = String.Empty
        Dim wantedvalue As Integer = 0

        Integer.TryParse(from, wantedvalue)

        If wantedvalue = 0 Then
            returnString = returnString & "On the selected week day of the month at 12:00 AM" & ", "
        End If

        If wantedvalue = 1 Then
            returnString = returnString & "Minutes" & ", "
        End If

        If wantedvalue = 2 Then
            returnString = returnString & "Hours" & ", "
        End If

        If wantedvalue = 3 Then
            returnString = returnString & "Seconds" & ", "
        End If

        If Not returnString = String.Empty Then
            returnString = returnString.Substring(0, returnString.Length - 2)
        End If

        Return returnString

    End Function
#End Region

End Class
