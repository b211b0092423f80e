' Error captions of XmlCollections.
Friend NotInheritable Class StandardMessages

    Private Sub New()
    End Sub

    Public Const ColumnNotFound As String = "Column not found"
    Public Const QueryNameNotFound As String = "Query result not found"
    Public Const ColumnHeaderNotFound As String = "Column header not found"

End Class
