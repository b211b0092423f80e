Namespace My

    ' Resources.resx and Resource.resx are built into the classes My.Resources and
    ' My.ResourceStrings (see the project file); the writers reach Resource.resx as
    ' My.Resources.Resource.
    Partial Friend Class Resources

        Friend NotInheritable Class Resource
            Inherits ResourceStrings
        End Class

    End Class

End Namespace
