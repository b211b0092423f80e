''' <summary>
''' Class exception desinged for  DocumenterHtml
''' </summary>
Public Class DocumenterException
    Inherits Exception

    ''' <summary>
    ''' Message and the optional inner exception go to the base Exception, and the caption is kept
    ''' separately for the report.
    ''' </summary>
    Public Sub New(ByVal caption As String, ByVal message As String, Optional ByRef innerexception As Exception = Nothing)
        MyBase.New(message, innerexception)

        Me.Caption = caption
    End Sub

    Public Property Caption As String

    ''' <summary>
    ''' Reports the current time when called, not when thrown, then the caption, the message and the
    ''' inner exception's full text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sb As New System.Text.StringBuilder

        sb.AppendLine("Date: " & Date.Now)
        sb.AppendLine("Caption: " & Me.Caption)
        sb.AppendLine("Message: " & Me.Message)

        ' With no inner exception, the report has three lines.
        If Me.InnerException IsNot Nothing Then
            sb.AppendLine("InnerException: " & Me.InnerException.ToString)
        End If

        Return sb.ToString
    End Function

End Class
