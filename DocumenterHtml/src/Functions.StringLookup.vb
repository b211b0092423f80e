' Functions' numbered string look-up: a hidden string, given as the number itself (GUIDE "Strings").
Partial Public Class Functions

    Private Shared Function BuildDocumentation(id As Integer) As String
        Return Natives.nk(id)
    End Function

End Class
