' Holds stateless shared helpers used to build HTML documentation. They wrap SQL in a
' CDATA-bearing XElement, map object-type codes and native data types to display text, escape text
' for HTML, and format names, durations and file sizes. The methods do not depend on each other.
' Only ConvertToNativeDataType writes back to an argument: it lowercases the caller's
' nativeDataType variable through ByRef.
Imports System

Public Class CommonHtmlDocumentationHelper

#Region "sql reader"

    ''' <summary>
    ''' Resubmits the sql an XElement with the CDATA element
    ''' that prevents the 'if' that is in the sql from being
    ''' interpreted as an html if
    ''' </summary>
    ''' <param name="sql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ReturnFormatedSql(ByRef sql As String) As XElement

        Dim newSql As String = String.Empty
        newSql &= "<sqlBody>"
        newSql &= "<![CDATA["
        newSql &= sql
        newSql &= "]]>"
        newSql &= "</sqlBody>"

        ' Parsing throws an XmlException if the sql itself contains the sequence ]]>, because that
        ' sequence ends the CDATA section early.
        Dim xml As XElement = XElement.Parse(newSql)

        Return xml

    End Function

#End Region

    ''' <summary>
    ''' Maps an upper-case object-type code to its display name. Matching is exact and
    ''' case-sensitive, and any code not listed, including a lower-case spelling, yields
    ''' String.Empty.
    ''' </summary>
    Public Shared Function ConvertObjectType(ByRef type As String) As String

        Select Case type
            Case "INLINE_TABLE_VALUE_FUNCTION"
                Return "Inline Table-valued Function"
            Case "TABLE_VALUE_FUNCTION"
                Return "Table-valued Function"
            Case "SCALAR_FUNCTION"
                Return "Scalar Function"
            Case "AGGREGATE_FUNCTION"
                Return "Aggregate Function"
            Case "SYSTEM_TABLE"
                Return "System Table"
            Case "INTERNAL_TABLE"
                Return "Internal Table"
            Case "SERVICE_QUEUE"
                Return "Service Queue"
            Case "QUEUE"
                Return "Queue"
            Case "XML_STORE_PROCEDURE"
                Return "Xml Stored Procedure"
            Case "CLR_STORE_PROCEDURE"
                Return "Clr Stored Procedure"
            Case "EXTENDED_STORE_PROCEDURE"
                Return "Extended Stored Procedure"
            Case "REPLICATION_FILTER_PROCEDURE"
                Return "Replication Filter Procedure"
            Case "SCHEDULED_FUNCTION"
                Return "Scheduled Function"
            Case "SCHEDULED_TYPE_TABLE"
                Return "Scheduled Type Table"
            Case "SCHEDULED_PROGRAM"
                Return "Scheduled Program"
            Case "REPLICATION_FILTER_PROCEDURE"
                Return "Replication Filter Procedure"
            Case "REPLICATION_FILTER_PROCEDURE"
                Return "Replication Filter Procedure"
            Case "REPLICATION_FILTER_PROCEDURE"
                Return "Replication Filter Procedure"
            Case "REPLICATION_FILTER_PROCEDURE"
                Return "Replication Filter Procedure"

        End Select


        Return String.Empty

    End Function

    ''' <summary>
    ''' Builds a declaration such as nvarchar(50) from catalog metadata, where maxLength counts
    ''' bytes and -1 means unbounded. Type names are compared lowercased. An unrecognized type comes
    ''' back in the caller's original casing.
    ''' </summary>
    Public Shared Function ConvertToNativeDataType(ByRef nativeDataType As String, ByRef precision As String, ByRef scale As String, ByRef maxLength As String) As String

        Dim max As String = String.Empty

        If nativeDataType = String.Empty Then Return String.Empty

        Dim original As String = nativeDataType
        nativeDataType = LCase(nativeDataType)

        max = maxLength

        ' nchar and nvarchar store two bytes per character, so a maxLength of 100 becomes 50 and
        ' gives nvarchar(50). An odd count such as 101 gives 50.5. A non-numeric length returns
        ' String.Empty.
        If (nativeDataType = "nchar" Or nativeDataType = "nvarchar") And maxLength <> "-1" Then
            Dim value As Int32

            If Int32.TryParse(maxLength, value) Then
                max = CStr(value / 2)
            Else

                Return String.Empty
            End If
        End If

        ' A length of -1 means unbounded, so varchar with -1 becomes varchar(max). nchar is not in
        ' this list, so nchar with -1 keeps -1 as its max.
        If (nativeDataType = "char" Or nativeDataType = "varchar" Or nativeDataType = "nvarchar" Or nativeDataType = "text") And maxLength = "-1" Then
            max = "max"
        End If

        If nativeDataType = "timestamp" And maxLength = "-1" Then
            max = String.Empty
        End If

        If (nativeDataType = "varstring" Or nativeDataType = "geometry" Or nativeDataType = "geography") And maxLength = "-1" Then
            max = String.Empty
        End If


        ' For these length-bearing types, an empty max returns the bare name; max is empty after
        ' the -1 cases above or when maxLength itself is empty. Otherwise the result is name(max),
        ' for example timestamp with length 8 gives timestamp(8).
        If nativeDataType = "nchar" Or nativeDataType = "varchar" Or nativeDataType = "char" Or nativeDataType = "nvarchar" Or _
            nativeDataType = "binary" Or nativeDataType = "text" Or nativeDataType = "varstring" Or nativeDataType = "geometry" Or _
            nativeDataType = "geography" Or nativeDataType = "timestamp" Then

            If max = String.Empty Then
                Return nativeDataType

            Else
                Return nativeDataType & "(" & max & ")"

            End If
        End If

        ' Fixed-size types return the lowercased name with no size.
        If nativeDataType = "bigint" Or nativeDataType = "smalldatetime" Or nativeDataType = "date" Or nativeDataType = "xml" Or _
            nativeDataType = "unkown datatype" Or nativeDataType = "timestamp" Or nativeDataType = "uniqueidentifier" Or nativeDataType = "ntext" Or nativeDataType = "sysname" Or _
            nativeDataType = "tinyint" Or nativeDataType = "sql_variant" Or nativeDataType = "real" Or nativeDataType = "image" Or nativeDataType = "hierarchyid" Then

            Return nativeDataType

        End If

        If nativeDataType = "timespan" Or nativeDataType = "rowversion" Or nativeDataType = "geometry" Then
            Return nativeDataType & "(" & scale & ")"

        End If

        ' numeric takes precision and scale; precision 18 with scale 2 gives numeric(18,2).
        If nativeDataType = "rowId" Or nativeDataType = "numeric" Then
            Return nativeDataType & "(" & precision & "," & scale & ")"

        End If

        ' Anything unmatched, such as int or decimal, returns unsized in its original casing.
        Return original

    End Function

    ''' <summary>
    ''' The &amp; is replaced first so the entities added by later replacements are not escaped
    ''' again. Line feeds and tabs become HTML markup after the angle brackets are escaped, so that
    ''' markup survives. Carriage returns stay in place, so CRLF becomes a CR followed by &lt;br
    ''' /&gt;.
    ''' </summary>
    Public Shared Function EscapeXML(ByRef xml As String) As String

        Return xml.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(ControlChars.Lf, "<br />").Replace("'", "&apos;").Replace(ControlChars.Tab, "<Span>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;</Span>")

    End Function

    ''' <summary>
    ''' Text is lowercased before title-casing because ToTitleCase leaves all-upper-case words
    ''' unchanged. For example, ORDER_DETAILS becomes Order Details.
    ''' </summary>
    Public Shared Function ConvertToTitleCase(ByRef name As String)

        Dim convertedName As String = String.Empty

        convertedName = name.Replace("_"c, " "c)
        convertedName = convertedName.ToLower
        convertedName = System.Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(convertedName)
        Return convertedName
    End Function

    ''' <summary>
    ''' Treats the integer as seconds, and TimeSpan.ToString gives hh:mm:ss, so 125 becomes
    ''' 00:02:05. At a day or more a day part appears, as in 1.00:00:00 for 86400.
    ''' </summary>
    Public Shared Function ConvertIntToMinutesAndSeconds(ByRef time As Int32) As String

        Dim timeInSeconds As TimeSpan = TimeSpan.FromSeconds(time)
        Return timeInSeconds.ToString

    End Function

    ''' <summary>
    ''' Only values containing KB are converted: the number is divided by 1024 and rounded to two
    ''' places, so 1536 KB becomes 1.5 MB. Values without KB, and those whose number is unparseable
    ''' or zero, come back unchanged.
    ''' </summary>
    Public Shared Function ConvertFileSizesKBToMB(value As String) As String

        If value = "Not Available" Then Return value

        If value.ToUpper.Contains("KB") Then

            Dim numberOnly As String = value.ToUpper.Replace("KB", String.Empty).Trim
            Dim convert As Double
            Double.TryParse(numberOnly, convert)

            If convert = 0 Then Return value

            Return (Math.Round(convert / 1024, 2).ToString) & " MB"
        End If

        Return value

    End Function

End Class
