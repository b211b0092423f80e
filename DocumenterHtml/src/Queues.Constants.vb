' Queues' error captions.
Partial Public Class Queues

    Private Const ErrorStringOutput As String = "Queues"
    Private Const ErrorStringGeneral As String = "The queues page could not be written."
    Private Const ErrorStringDetails As String = "The queue details page could not be written."

End Class
