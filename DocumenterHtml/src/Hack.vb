' Forwards object-selection and query lookups to the shared ObjectSelectorStorage singleton,
' supplying the database name and query set from the assigned DocumenterHtml.
Imports SqlDocQueries
Imports DocumenterTypes
Imports ErrorLibrary
Imports ObjectSelectorComponent

Public Class Hack

    Private _DocumenterHtml As DocumenterHtml

    ''' <summary>
    ''' Must be set before any lookup other than ObjectSelector, because the other methods read
    ''' DbName or Queries from it; only GetQueries with a Null type returns Nothing before touching
    ''' it.
    ''' </summary>
    Public Property Documenter() As DocumenterHtml
        Get
            Return _DocumenterHtml
        End Get
        Set(value As DocumenterHtml)
            _DocumenterHtml = value
        End Set
    End Property

    Public Function GetQueries(type As DocumentedTypes) As QueryList
        If type = DocumentedTypes.Null Then Return Nothing
        Dim list = ObjectSelectorStorage.Instance.GetQueries(Documenter.DbName, type, Documenter.Queries)
        Return list
    End Function

    ''' <summary>
    ''' Uses the given database instead of Documenter.DbName, but still takes the query set from
    ''' Documenter.
    ''' </summary>
    Public Function GetQueries(db As String, type As DocumentedTypes) As QueryList
        If type = DocumentedTypes.Null Then Return Nothing
        Dim list = ObjectSelectorStorage.Instance.GetQueries(db, type, Documenter.Queries)
        Return list
    End Function

    Public Function CheckIfDocumentObject(type As String, id As String) As Boolean
        Return ObjectSelectorStorage.Instance.CheckIfDocumentObject(Documenter.DbName, type, id)
    End Function

    Public Function GetSelectedObjectIds(ByRef Type As String) As List(Of String)
        Return ObjectSelector.GetSelectedObjectIds(Type, Documenter.DbName)
    End Function

    Public Function GetObjectIdCount(ByRef documentedType As DocumentedTypes, ByRef id As String) As Integer
        Return ObjectSelector.GetObjectIdCount(Documenter.DbName, documentedType, id)
    End Function

    ''' <summary>
    ''' Each access returns the same singleton instance, so every lookup made here shares its state.
    ''' </summary>
    Public ReadOnly Property ObjectSelector() As IObjectSelectorStorage
        Get
            Return ObjectSelectorStorage.Instance
        End Get
    End Property

End Class
