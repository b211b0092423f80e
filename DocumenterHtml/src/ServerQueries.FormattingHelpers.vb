' Converts raw text values from query results into display strings and small XML fragments. Date
' helpers parse with Date.ParseExact under the invariant culture and turn any parse failure into
' an empty string instead of letting it escape. BackupInformation builds one description in three
' passes, each appending to the text from the pass before. The CreateXML helpers and the two
' Extract functions build markup by concatenating strings, then parse it with XElement.Parse, so
' the values they insert become part of the markup verbatim. They return Nothing when there is
' nothing to show, and the Extract functions return a two-entry list that callers read by
' position.
Imports System.Xml.Linq
Imports DocumenterTypes.SqlDoc
Imports ObjectSelectorComponent
Imports DocumenterTypes
Imports DocumenterTypes.SqlServerExtendedProperty
Imports SqlDocQueries

Partial Public Class ServerQueries

    'The following procedures format dates and times for output
    Private Shared Function ReturnTime(ByRef reportDate As String, ByRef reportTime As String) As String

        ' Builds a date-and-time display string in two stages: the date part is parsed and
        ' reformatted first, then the time is appended after a separator. A parse failure at
        ' either stage discards everything and yields an empty string.
        Dim returnDate As String = String.Empty
        Dim d As Date
        Dim culture As System.Globalization.CultureInfo

        culture = Globalization.CultureInfo.InvariantCulture
        ' Input equal to the value from n.nk(-421636114) short-circuits to fixed replacement text
        ' before any parsing, so that value never reaches ParseExact.
        If reportDate = n.nk(-421636114) Then
            Return n.nk(-421621409)
        End If

        Try
            ' ParseExact under the invariant culture throws unless the text matches the format
            ' exactly; the exception becomes an empty result rather than a partial date.
            d = Date.ParseExact(reportDate, n.nk(-421621791), culture)
            returnDate = d.ToString(n.nk(-421621866))
        Catch ex As Exception
            Return String.Empty
        End Try

        ' Left-pads the time to six characters so a time stored with fewer digits still has the
        ' fixed width the exact parse expects, e.g. "93015" becomes "093015" and "0" becomes
        ' "000000". Because the parameter is ByRef, the padded text is written back to the
        ' caller's variable.
        reportTime = reportTime.PadLeft(6, "0")
        Try
            d = Date.ParseExact(reportTime, n.nk(-421656806), culture)
            ' The time is appended only after the date part succeeded; a time failure returns
            ' empty, not the date alone.
            returnDate = returnDate & n.nk(-421621435) & d.ToString(n.nk(-421656823))
        Catch ex As Exception
            Return String.Empty
        End Try

        Return returnDate
    End Function
    ''' <summary>
    ''' Same parsing and formatting as ReturnTime; only the text returned for the n.nk(-421636114)
    ''' input differs.
    ''' </summary>
    Private Shared Function ReturnTime2(ByRef reportDate As String, ByRef reportTime As String) As String

        Dim returnDate As String = String.Empty
        Dim d As Date
        Dim culture As System.Globalization.CultureInfo

        culture = Globalization.CultureInfo.InvariantCulture
        If reportDate = n.nk(-421636114) Then
            Return n.nk(-421621379)
        End If

        Try
            d = Date.ParseExact(reportDate, n.nk(-421621791), culture)
            returnDate = d.ToString(n.nk(-421621866))
        Catch ex As Exception
            Return String.Empty
        End Try

        reportTime = reportTime.PadLeft(6, "0")
        Try
            d = Date.ParseExact(reportTime, n.nk(-421656806), culture)
            returnDate = returnDate & n.nk(-421621435) & d.ToString(n.nk(-421656823))
        Catch ex As Exception
            Return String.Empty
        End Try

        Return returnDate
    End Function
    ''' <summary>
    ''' Same parsing and formatting as ReturnTime; only the text returned for the n.nk(-421636114)
    ''' input differs.
    ''' </summary>
    Private Shared Function ReturnTime3(ByRef reportDate As String, ByRef reportTime As String) As String

        Dim returnDate As String = String.Empty
        Dim d As Date
        Dim culture As System.Globalization.CultureInfo

        culture = Globalization.CultureInfo.InvariantCulture
        If reportDate = n.nk(-421636114) Then
            Return n.nk(-421621399)
        End If

        Try
            d = Date.ParseExact(reportDate, n.nk(-421621791), culture)
            returnDate = d.ToString(n.nk(-421621866))
        Catch ex As Exception
            Return String.Empty
        End Try

        reportTime = reportTime.PadLeft(6, "0")
        Try
            d = Date.ParseExact(reportTime, n.nk(-421656806), culture)
            returnDate = returnDate & n.nk(-421621435) & d.ToString(n.nk(-421656823))
        Catch ex As Exception
            Return String.Empty
        End Try

        Return returnDate
    End Function
    ''' <summary>
    ''' Same as ReturnTime except that the text for the n.nk(-421636114) input comes from the caller
    ''' through backupNotPerformed, so each call site picks its own placeholder.
    ''' </summary>
    Private Shared Function ReturnDateTime(ByRef reportDate As String, ByRef reportTime As String, ByRef backupNotPerformed As String) As String

        Dim returnDate As String = String.Empty
        Dim d As Date
        Dim culture As System.Globalization.CultureInfo

        culture = Globalization.CultureInfo.InvariantCulture
        If reportDate = n.nk(-421636114) Then
            Return backupNotPerformed
        End If

        Try
            d = Date.ParseExact(reportDate, n.nk(-421621791), culture)
            returnDate = d.ToString(n.nk(-421621866))
        Catch ex As Exception
            Return String.Empty
        End Try

        reportTime = reportTime.PadLeft(6, "0")
        Try
            d = Date.ParseExact(reportTime, n.nk(-421656806), culture)
            returnDate = returnDate & n.nk(-421621435) & d.ToString(n.nk(-421656823))
        Catch ex As Exception
            Return String.Empty
        End Try

        Return returnDate
    End Function
    ''' <summary>
    ''' Returns ReturnFileName(fileName) only when IsFileNameRequired accepts the two values and an
    ''' empty string otherwise, so callers can concatenate the result unconditionally.
    ''' </summary>
    Private Function ReturnFileNameIfRequired(ByRef fileName As String, ByRef firstValue As String, ByRef secondValue As String) As String

        If IsFileNameRequired(firstValue, secondValue) Then
            Return ReturnFileName(fileName)
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Assembles one description in three independent passes: a part chosen by backupType, a part
    ''' chosen by backupDeviceCount, and a trailing part only when backupType parses as 4, 8, 16 or
    ''' 32. Later passes run even when an earlier pass matched nothing.
    ''' </summary>
    Private Function BackupInformation(ByRef backupType As String, ByRef backupDevice As String, ByRef fileCount As String, ByRef backupOption As String, ByRef backupDeviceCount As String, ByRef mediaCount As String, ByRef backupPathAndName As String, ByRef lastBackupPathAndName As String, ByRef numberOfHoursSinceLastbackup As String, ByRef isLastBackupCopyOnlyBackup As String) As String

        Dim returnvalue As String = String.Empty
        Dim lDevice As Integer

        If backupType = n.nk(-421656754) Then
            returnvalue = n.nk(-421621477)
        ElseIf backupType = n.nk(-421636169) Then
            returnvalue = n.nk(-421621492) & backupDevice & n.nk(-421621447)
        ElseIf backupType = n.nk(-421636241) Then
            Dim numberOfFiles As Integer
            ' TryParse leaves numberOfFiles at 0 when fileCount is not a number, so neither count
            ' branch fires and only the file location is added.
            Integer.TryParse(fileCount, numberOfFiles)
            If numberOfFiles = 1 Then
                returnvalue = n.nk(-421621459)
            ElseIf numberOfFiles > 1 Then
                ' For more than one file the parsed count is embedded between two fixed strings,
                ' e.g. fileCount "3" inserts 3.
                returnvalue = n.nk(-421621540) & numberOfFiles & n.nk(-421621549)
            End If
            returnvalue = returnvalue & ReturnFileLocation(backupDevice)
        ElseIf backupType = n.nk(-421635744) Then
            Dim lNumberOfFiles As Integer
            Integer.TryParse(fileCount, lNumberOfFiles)
            If lNumberOfFiles = 1 Then
                returnvalue = n.nk(-421621566)
            ElseIf lNumberOfFiles > 1 Then
                returnvalue = n.nk(-421621540) & lNumberOfFiles & n.nk(-421621525)
            End If
            returnvalue = returnvalue & backupDevice
            ' Conditions below are tested top to bottom and the first match wins; any device value
            ' not listed falls through to n.nk(-421642141).
            Dim pos As String = String.Empty

            If backupDevice = n.nk(-421656754) Or backupDevice = n.nk(-421621615) Or backupDevice = n.nk(-421621624) Then
                pos = n.nk(-421621629)
            ElseIf backupDevice = n.nk(-421656754) Or backupDevice = n.nk(-421621615) Then
                pos = n.nk(-421621574)
            ElseIf backupDevice = n.nk(-421636158) Or backupDevice = n.nk(-421654691) Then
                pos = n.nk(-421621574)
            Else
                pos = n.nk(-421642141)
            End If

            returnvalue = returnvalue & pos
        ElseIf backupType = n.nk(-421621587) Then
            lDevice = 0
            ' An unparsable or zero fileCount leaves lDevice at 0, so no count prefix is written.
            Integer.TryParse(fileCount, lDevice)
            If lDevice = 1 Then
                returnvalue = n.nk(-421621596)
            ElseIf lDevice > 1 Then
                ' Here the raw fileCount text is inserted, not the parsed number, so it appears as
                ' stored: "02" stays "02".
                returnvalue = n.nk(-421621540) & fileCount & n.nk(-421621525)
            End If

            Dim pos As Integer
            pos = 0
            ' backupOption is matched only against the single values 1, 2, 4, 8 and 16. A
            ' combination such as 3 or 12, or non-numeric text (which parses to 0), adds nothing.
            Integer.TryParse(backupOption, pos)
            Select Case pos
                Case 1
                    returnvalue = returnvalue & n.nk(-421621678)
                Case 2
                    returnvalue = returnvalue & n.nk(-421621695)
                Case 4
                    returnvalue = returnvalue & n.nk(-421621641)
                Case 8
                    returnvalue = returnvalue & n.nk(-421621654)
                Case 16
                    returnvalue = returnvalue & n.nk(-421621736)
            End Select

            ' Appends a device-specific suffix; device values not listed leave the string
            ' unchanged.
            Select Case backupDevice
                Case n.nk(-421656754)
                    returnvalue = returnvalue & n.nk(-421623931)
                Case n.nk(-421636214)
                    returnvalue = returnvalue & n.nk(-421624662)
                Case n.nk(-421636158)
                    returnvalue = returnvalue & n.nk(-421624820)
                Case n.nk(-421636169)
                    returnvalue = returnvalue & n.nk(-421624830)
                Case n.nk(-421654634)
                    returnvalue = returnvalue & n.nk(-421624782)
                Case n.nk(-421636268)
                    returnvalue = returnvalue & n.nk(-421624797)
                Case n.nk(-421636286)
                    returnvalue = returnvalue & n.nk(-421623850)
                Case n.nk(-421636241)
                    returnvalue = returnvalue & n.nk(-421621748)
                Case n.nk(-421621754)
                    returnvalue = returnvalue & n.nk(-421621698)
                Case n.nk(-421654642)
                    returnvalue = returnvalue & n.nk(-421621713)
            End Select
        ElseIf backupType = n.nk(-421620775) Then
            returnvalue = n.nk(-421620784)
        ElseIf backupType = n.nk(-421620761) Then
            returnvalue = n.nk(-421620839)
        End If

        ' Second pass: the device count decides whether a single file name or a media-count
        ' description is appended. It runs for every backupType, including one that matched no
        ' branch above.
        Dim numberOfBackupDevices As Integer
        numberOfBackupDevices = 0
        Integer.TryParse(backupDeviceCount, numberOfBackupDevices)
        ' A count of 1, or backupType equal to n.nk(-421656754), appends just the file name from
        ' backupPathAndName.
        If numberOfBackupDevices = 1 Or backupType = n.nk(-421656754) Then
            returnvalue = returnvalue & n.nk(-421620812) & ReturnFileName(backupPathAndName)
        ElseIf numberOfBackupDevices = 2 Or numberOfBackupDevices = 4 Or numberOfBackupDevices = 8 Then

            ' Only counts of exactly 2, 4 or 8 reach here; a count such as 3, or an unparsable
            ' count read as 0, adds nothing in this pass.
            returnvalue = returnvalue & n.nk(-421620823) & mediaCount

            Select Case numberOfBackupDevices
                Case 2
                    returnvalue = returnvalue & n.nk(-421620905)
                Case 4
                    returnvalue = returnvalue & n.nk(-421620923)
                Case 8
                    returnvalue = returnvalue & n.nk(-421620869)
            End Select

            Dim x As Integer = 0
            ' An extra fixed string is added when mediaCount parses above 1; non-numeric
            ' mediaCount parses to 0 and skips it.
            Integer.TryParse(mediaCount, x)
            If x > 1 Then returnvalue = returnvalue & n.nk(-421620881)

            ' Both the current and the last path pass through ReturnFileName and are joined
            ' between fixed strings.
            returnvalue = returnvalue & n.nk(-421620889) & ReturnFileName(backupPathAndName) & n.nk(-421620969) & ReturnFileName(lastBackupPathAndName)
        End If

        Dim i As Integer = 0
        ' Third pass: backupType is parsed as an integer here, independently of the text
        ' comparisons in the first pass. Non-numeric types parse to 0 and skip this block.
        Integer.TryParse(backupType, i)
        If i = 4 Or i = 8 Or i = 16 Or i = 32 Then
            returnvalue = returnvalue & n.nk(-421620981)
            ' When isLastBackupCopyOnlyBackup is Nothing or equals n.nk(-421620952), the output
            ' has one ReturnTrueFalseImage entry. Otherwise two entries are joined, the second
            ' built from the copy-only value.
            If isLastBackupCopyOnlyBackup Is Nothing Or isLastBackupCopyOnlyBackup = n.nk(-421620952) Then
                returnvalue = returnvalue & n.nk(-421621031) & ReturnTrueFalseImage(numberOfHoursSinceLastbackup)
            Else
                returnvalue = returnvalue & n.nk(-421620889) & ReturnTrueFalseImage(numberOfHoursSinceLastbackup) & n.nk(-421620969) & ReturnTrueFalseImage(isLastBackupCopyOnlyBackup)
            End If
            ' The closing string is appended after either branch, so it pairs with the opening
            ' string added before the If.
            returnvalue = returnvalue & n.nk(-421626483)
        End If
        Return returnvalue
    End Function

    ''' <summary>
    ''' Maps deviceType to a description; only the last listed type appends deviceName, and unlisted
    ''' types return an empty string.
    ''' </summary>
    Private Shared Function ReturnBackupDevice(ByRef deviceType As String, ByRef deviceName As String) As String

        Dim deviceDescription = String.Empty

        Select Case deviceType
            Case n.nk(-421656754)
                deviceDescription = n.nk(-421621048)
            Case n.nk(-421636214)
                deviceDescription = n.nk(-421621017)
            Case n.nk(-421636158)
                deviceDescription = n.nk(-421621118)
            Case n.nk(-421636169)
                deviceDescription = n.nk(-421621080) & deviceName

        End Select
        Return deviceDescription
    End Function
    ''' <summary>
    ''' Date and padded time are joined and parsed in one ParseExact call, so a bad value in either
    ''' half empties the whole result. The n.nk(-421636114) date returns empty without parsing.
    ''' </summary>
    Private Shared Function ReturnDate(ByRef reportDate As String, ByRef reportTime As String) As String

        Dim formattedDate As String = String.Empty
        Dim d As Date
        Dim culture As System.Globalization.CultureInfo

        culture = Globalization.CultureInfo.InvariantCulture
        If reportDate = n.nk(-421636114) Then
            Return String.Empty
        End If

        ' Padding happens after the early exit, so for that date the caller's ByRef reportTime is
        ' left unchanged.
        reportTime = reportTime.PadLeft(6, "0")
        Try
            d = Date.ParseExact(reportDate & reportTime, n.nk(-421621158), culture)
            formattedDate = d.ToString(n.nk(-421621183))
        Catch ex As Exception
            Return String.Empty
        End Try
        Return formattedDate
    End Function
    ''' <summary>
    ''' Wraps value between two fixed strings unless it equals n.nk(-421636114), in which case an
    ''' empty string is returned.
    ''' </summary>
    Private Shared Function ReturnOptionalValue(ByRef value As String) As String

        Dim result As String = String.Empty
        If value <> n.nk(-421636114) Then
            result = n.nk(-421621540) & value & n.nk(-421621141)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Maps five listed state values to text; any other value returns an empty string.
    ''' </summary>
    Private Shared Function ReturnStateDescription(ByRef state As String) As String

        Select Case state
            Case n.nk(-421636114)
                Return n.nk(-421621222)
            Case n.nk(-421656754)
                Return n.nk(-421621239)
            Case n.nk(-421636214)
                Return n.nk(-421621191)
            Case n.nk(-421636158)
                Return n.nk(-421621203)
            Case n.nk(-421654634)
                Return n.nk(-421635637)
        End Select
        Return String.Empty
    End Function
    ''' <summary>
    ''' Same single-parse approach as ReturnDate, but the early exit tests for an empty date rather
    ''' than the n.nk(-421636114) value.
    ''' </summary>
    Private Shared Function ReturnDate3(ByRef reportDate As String, ByRef reportTime As String) As String

        Dim returnDate As String = String.Empty
        Dim d As Date
        Dim culture As System.Globalization.CultureInfo

        culture = Globalization.CultureInfo.InvariantCulture
        If reportDate = String.Empty Then
            Return String.Empty
        End If

        reportTime = reportTime.PadLeft(6, "0")
        Try
            d = Date.ParseExact(reportDate & reportTime, n.nk(-421621158), culture)
            returnDate = d.ToString(n.nk(-421621183))
        Catch ex As Exception
            Return String.Empty
        End Try
        Return returnDate
    End Function
    ''' <summary>
    ''' reportTime is ByVal here, so unlike ReturnDate and ReturnDate3 the padding does not reach
    ''' the caller. The early exit compares against n.nk(-421620952), not the value the other date
    ''' helpers test.
    ''' </summary>
    Private Shared Function ReturnDate2(ByRef reportDate As String, ByVal reportTime As String) As String

        Dim returnDate As String = String.Empty
        Dim d As Date
        Dim culture As System.Globalization.CultureInfo

        culture = Globalization.CultureInfo.InvariantCulture
        If reportDate = n.nk(-421620952) Then
            Return n.nk(-421621214)
        End If

        reportTime = reportTime.PadLeft(6, "0")
        Try
            d = Date.ParseExact(reportDate & reportTime, n.nk(-421621158), culture)
            returnDate = d.ToString(n.nk(-421621183))
        Catch ex As Exception
            Return String.Empty
        End Try
        Return returnDate
    End Function
    ''' <summary>
    ''' Padding runs before the early-exit check, but reportTime is ByVal, so the caller never sees
    ''' it. For the n.nk(-421636114) date this returns n.nk(-421620276) rather than an empty string.
    ''' </summary>
    Private Shared Function ReturnDate4(ByRef reportDate As String, ByVal reportTime As String) As String

        Dim returnDate As String = String.Empty
        Dim d As Date
        Dim culture As System.Globalization.CultureInfo

        culture = Globalization.CultureInfo.InvariantCulture
        reportTime = reportTime.PadLeft(6, "0")
        If reportDate = n.nk(-421636114) Then
            Return n.nk(-421620276)
        End If

        Try
            d = Date.ParseExact(reportDate & reportTime, n.nk(-421621158), culture)
            returnDate = d.ToString(n.nk(-421621183))
        Catch ex As Exception
            Return String.Empty
        End Try
        Return returnDate
    End Function
    ''' <summary>
    ''' Translates seven specific input values to display text; any other input yields an empty
    ''' string rather than echoing the input.
    ''' </summary>
    Private Shared Function ReturnData(ByRef data As String) As String

        Dim result As String = String.Empty

        Select Case data
            Case n.nk(-421627394)
                result = n.nk(-421630656)
            Case n.nk(-421620232)
                result = n.nk(-421620240)
            Case n.nk(-421620332)
                result = n.nk(-421620340)
            Case n.nk(-421625968)
                result = n.nk(-421620346)
            Case n.nk(-421657577)
                result = n.nk(-421620306)
            Case n.nk(-421626216)
                result = n.nk(-421620394)
            Case n.nk(-421658527)
                result = n.nk(-421620412)
        End Select

        Return result
    End Function
    ''' <summary>
    ''' The parsed integer is divided by 1024 twice, rounded to whole units and given a fixed
    ''' suffix. For example, 5242880 gives 5, and Math.Round's default to-even rounding turns
    ''' 1572864 (1.5) into 2 and 2621440 (2.5) into 2. Text outside the Integer range fails TryParse
    ''' and returns empty.
    ''' </summary>
    Private Shared Function ReturnNumDataFilesAndMB(ByRef data As String) As String

        If data = String.Empty Then
            Return String.Empty
        End If
        Dim numFiles As Integer
        If Integer.TryParse(data, numFiles) Then
            Return Math.Round(numFiles / 1024 / 1024, 0).ToString & n.nk(-421635243)
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Empty input stays empty, the n.nk(-421636114) value becomes fixed text, and every other
    ''' value passes through unchanged.
    ''' </summary>
    Private Shared Function ReturnData2(ByRef data As String) As String
        If data = String.Empty Then
            Return String.Empty
        End If

        If data = n.nk(-421636114) Then
            Return n.nk(-421620375)
        End If
        Return data
    End Function
    'The following procedures generate sections of XML for the summary pages
    Private Shared Function CreateXMLwithData(ByRef newElementName As String, ByRef newElementValue As String) As XElement

        ' Returns Nothing for an empty value, which LINQ to XML ignores when added as content, so
        ' no row appears. Otherwise the name and value are placed verbatim between fixed pieces
        ' and parsed, so text that breaks the markup makes XElement.Parse throw.
        If newElementValue = String.Empty Then
            Return Nothing
        End If
        Dim myXML = String.Empty
        myXML = n.nk(-421637103)
        myXML = myXML & n.nk(-421637084) & newElementName & n.nk(-421636135)
        myXML = myXML & n.nk(-421637084) & newElementValue & n.nk(-421636135)
        myXML = myXML & n.nk(-421637072)
        Dim newXML As XElement
        newXML = XElement.Parse(myXML)
        Return newXML
    End Function
    ''' <summary>
    ''' Same shape as CreateXMLwithData, but the value cell holds the string form of
    ''' DocumenterHelper.ReturnTrueFalseImage(value, 2). The empty check applies to the raw value
    ''' before conversion.
    ''' </summary>
    Private Shared Function CreateXMLwithImage(ByRef newElementName As String, ByRef newElementValue As String) As XElement

        If newElementValue = String.Empty Then
            Return Nothing
        End If
        Dim myXML = String.Empty
        myXML = n.nk(-421637103)
        myXML = myXML & n.nk(-421637084) & newElementName & n.nk(-421636135)
        myXML = myXML & n.nk(-421637084) & DocumenterHelper.ReturnTrueFalseImage(newElementValue, 2).ToString() & n.nk(-421636135)
        myXML = myXML & n.nk(-421637072)
        Dim newXML As XElement
        newXML = XElement.Parse(myXML)
        Return newXML
    End Function
    Private Shared Function CreateXMLwithDataOmitNull(ByRef newElementName As String, ByRef newElementValue As String) As XElement

        ' Also returns Nothing when the value equals n.nk(-421636114), not only when it is empty.
        If newElementValue = String.Empty Or newElementValue = n.nk(-421636114) Then
            Return Nothing
        End If
        Dim myXML = String.Empty
        myXML = n.nk(-421637103)
        myXML = myXML & n.nk(-421637084) & newElementName & n.nk(-421636135)
        myXML = myXML & n.nk(-421637084) & newElementValue & n.nk(-421636135)
        myXML = myXML & n.nk(-421637072)
        Dim newXML As XElement
        newXML = XElement.Parse(myXML)
        Return newXML
    End Function
    Private Function CreateXMLwithDataQuery(ByRef newElementName As String, ByRef newElementValue As String, ByRef newQuery As String) As XElement

        If newElementValue = String.Empty Then
            Return Nothing
        End If
        Dim myXML = String.Empty
        myXML = n.nk(-421637103)
        myXML = myXML & n.nk(-421637084) & newElementName & n.nk(-421636135)

        ' With a non-empty newQuery, the value cell uses different fixed pieces that embed
        ' newQuery next to the value. That happens only when _Documenter.QueriesProxy returns a
        ' result-set query list; otherwise it falls back to the plain cell, matching
        ' CreateXMLwithData.
        If newQuery = String.Empty Then
            myXML = myXML & n.nk(-421637084) & newElementValue & n.nk(-421636135)
        Else
            Dim q As QueryList = _Documenter.QueriesProxy.GetQueries(DocumentedTypes.ResultSets)
            If q IsNot Nothing Then
                myXML = myXML & n.nk(-421620382) & newQuery & n.nk(-421656613) & newElementValue & n.nk(-421600887)
            Else
                myXML = myXML & n.nk(-421637084) & newElementValue & n.nk(-421636135)
            End If
        End If
        myXML = myXML & n.nk(-421637072)
        Dim newXML As XElement
        newXML = XElement.Parse(myXML)
        Return newXML
    End Function
    'Retrieve the resultset column headers
    'Retrieve the resultset rows and columns
    'Output a table
    Private Function ExtractData(ByRef rs As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef columns As List(Of String), ByVal noDataMessage As String) As List(Of XElement)

        ' Builds one table from every requested column of every result-set pair and returns two
        ' entries: first an element built around noDataMessage, then the table. With no result
        ' sets both entries are Nothing, so callers must check each position.
        Dim myXML = String.Empty
        Dim returnValue As New List(Of XElement)
        If rs.Count = 0 Then
            returnValue.Add(Nothing)
            returnValue.Add(Nothing)
            Return returnValue
        End If

        For Each pair As KeyValuePair(Of Integer, ResultSet) In rs
            For Each col As String In columns

                ' Each column of each pair becomes one header-and-value row; myXML accumulates all
                ' rows before a single wrapper is added and the whole string is parsed once.
                myXML = myXML & n.nk(-421637103)

                Dim ext As String = String.Empty
                ext = ResultSetColumn.GetHeader(ProcessColumn(col, pair))

                myXML = myXML & n.nk(-421637084) & ext & n.nk(-421636135)
                ' Columns whose header equals either of two fixed values show ReturnTrueFalseImage
                ' output instead of the raw value.
                If ext = n.nk(-421620478) Or ext = n.nk(-421620442) Then
                    myXML = myXML & n.nk(-421637084) & DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(col, pair)), 2).ToString() & n.nk(-421636135)

                Else
                    myXML = myXML & n.nk(-421637084) & ResultSetColumn.GetValue(ProcessColumn(col, pair)) & n.nk(-421636135)
                End If

                myXML = myXML & n.nk(-421637072)
            Next
        Next

        Dim newXML As XElement
        myXML = n.nk(-421620526) & myXML & n.nk(-421636147)
        ' The message element is produced whenever result sets exist; with an empty columns list
        ' the wrapper is parsed around no rows.
        returnValue.Add(XElement.Parse(n.nk(-421620584) & noDataMessage & n.nk(-421620595)))

        newXML = XElement.Parse(myXML)

        returnValue.Add(newXML)
        Return returnValue
    End Function
    ''' <summary>
    ''' Like ExtractData, but a column whose value is empty is skipped and no true/false image is
    ''' used. If every value is empty, both returned entries are Nothing, just as for no result
    ''' sets.
    ''' </summary>
    Private Function ExtractDataOmitNullData(ByRef rs As List(Of KeyValuePair(Of Integer, ResultSet)), ByRef columns As List(Of String), ByVal noDataMessage As String) As List(Of XElement)

        Dim myXML = String.Empty
        Dim returnValue As New List(Of XElement)
        Dim hasData As Boolean
        hasData = False
        If rs.Count = 0 Then
            returnValue.Add(Nothing)
            returnValue.Add(Nothing)
            Return returnValue
        End If

        For Each pair As KeyValuePair(Of Integer, ResultSet) In rs
            For Each col As String In columns
                Dim ext As String = String.Empty
                ext = ResultSetColumn.GetValue(ProcessColumn(col, pair))
                ' hasData turns on at the first non-empty value and stays set; it decides whether
                ' the message and table are produced at all.
                If ext <> String.Empty Then
                    hasData = True
                    myXML = myXML & n.nk(-421637103)
                    myXML = myXML & n.nk(-421637084) & ResultSetColumn.GetHeader(ProcessColumn(col, pair)) & n.nk(-421636135)
                    myXML = myXML & n.nk(-421637084) & ext & n.nk(-421636135)
                    myXML = myXML & n.nk(-421637072)
                End If
            Next
        Next

        If hasData = True Then
            Dim newXML As XElement
            myXML = n.nk(-421620526) & myXML & n.nk(-421636147)
            returnValue.Add(XElement.Parse(n.nk(-421620584) & noDataMessage & n.nk(-421620595)))

            newXML = XElement.Parse(myXML)
            returnValue.Add(newXML)
            Return returnValue
        Else
            returnValue.Add(Nothing)
            returnValue.Add(Nothing)
            Return returnValue
        End If
    End Function

End Class
