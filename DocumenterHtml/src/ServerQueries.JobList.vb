' Builds an XML description of the selected jobs and hands it to DocumenterHelper.PathConcat with
' the store directory, returning that call's result. Job results from ProcessQuery are filtered to
' the selected ids, then turned into elements together with the job and schedule queries. On any
' exception it sets the shared error flag, logs the exception and passes an error page through the
' same call instead.
#Region "Imports"

Imports System.Xml.Linq
Imports SqlDocWriterNs.Data
Imports DocumenterTypes
Imports DocumenterTypes.DocumenterEnums
Imports SqlDocQueries
Imports SqlTools
Imports System.Reflection.Assembly
Imports ObjectSelectorComponent
Imports ErrorLibrary

#End Region

Partial Public Class ServerQueries
#Region "_Documenter"

#End Region

#Region "Instance"

#Region "Public Methods"

    ''' <summary>
    ''' https://msdn.microsoft.com/en-us/library/ms186865(v=sql.90).aspx
    ''' </summary>
    ''' <returns></returns>
    Public Function Jobs() As String
        ' Errors in the body are caught below rather than propagating, so the caller still gets a
        ' PathConcat result.
        Try

            Dim jobQueries As QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Job)
            Dim scheduleQueries As QueryList = _Documenter.QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Schedule)

            ' With no job queries, Nothing is returned before any work, so callers must handle a
            ' null result.
            If jobQueries Is Nothing Then Return Nothing

            Dim selectedDatabases As List(Of String) = _Documenter.QueriesProxy.GetSelectedObjectIds(n.nk(-421648993))
            Dim jobResults As IEnumerable(Of KeyValuePair(Of Int32, ResultSet)) = ProcessQuery(n.nk(-421649007), jobQueries, QueryType.Standard, n.nk(-421657358), Nothing)
            ' The inner join keeps a result only if CStr of its key equals a selected id. For
            ' example, key 7 becomes "7" and stays only if "7" is selected. The join is deferred
            ' until ProcessResultsToElements enumerates it.
            jobResults = jobResults _
            .Join(selectedDatabases _
                    , Function(result) CStr(result.Key) _
                    , Function(selectedId) selectedId _
                    , Function(result, selectedId) result) _
            .AsEnumerable()

            ' The root holds a fixed header block, then a container whose last child is the
            ' elements built from the filtered results.
            Dim jobsElement As XElement = New XElement(n.nk(-421642040),
                                              New XElement(n.nk(-421641987),
                                                  New XElement(n.nk(-421641994),
                                                      New XAttribute(n.nk(-421642005), n.nk(-421641261)),
                                                      New XAttribute(n.nk(-421642086), n.nk(-421641223))),
                                                  New XElement(n.nk(-421642104),
                                                      New XAttribute(n.nk(-421642051), n.nk(-421641230)),
                                                      New XAttribute(n.nk(-421642057), n.nk(-421598070)),
                                                      New XAttribute(n.nk(-421642072), n.nk(-421641340))),
                                                  New XElement(n.nk(-421642147), n.nk(-421648918))),
                                              New XElement(n.nk(-421642159),
                                                  New XElement(n.nk(-421642166), n.nk(-421624076)),
                                                  ProcessResultsToElements(jobResults, jobQueries, scheduleQueries)))
            Return DocumenterHelper.PathConcat(String.Empty, jobsElement, _Documenter.StoreDirectory.FullName, n.nk(-421624095), True)
        Catch ex As Exception
            ' The shared flag is set before logging so the run is marked as failed.
            DocumenterHtml.HasErrors = True
            ErrorLogger.Log(New SqlDocException(n.nk(-421598153), n.nk(-421624185), ex))
            ' The same name argument as the success path is used, so the error page takes the
            ' place of the job output.
            Return DocumenterHelper.PathConcat(String.Empty, DocumenterHelper.ReturnErrorPage(n.nk(-421597292)), _Documenter.StoreDirectory.FullName, n.nk(-421624095), True)
        End Try
    End Function


#End Region

#End Region

End Class
