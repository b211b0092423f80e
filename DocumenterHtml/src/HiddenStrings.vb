''' <summary>
''' Numbered string look-ups. The numbers are keys of a string table that is not part of the
''' program; each look-up gives the number itself as text, so what the writers then fail to
''' find is logged by them.
''' </summary>
Public NotInheritable Class Natives

    Private Sub New()
    End Sub

    Public Shared Function nk(id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

''' <summary>
''' Numbered string look-ups under other names; the same rule as <see cref="Natives"/>.
''' </summary>
Public NotInheritable Class EncodedStrings

    Private Sub New()
    End Sub

    Public Shared Function Read(id As Integer) As String
        Return Natives.nk(id)
    End Function

    Public Shared Function Decode(id As Integer) As String
        Return Natives.nk(id)
    End Function

End Class
