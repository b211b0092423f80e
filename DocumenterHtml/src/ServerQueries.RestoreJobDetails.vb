' Builds an XML tree describing one job from the row in ProcessJobResults and from several result
' sets, writes it to the store directory, and returns a string naming that file. The method first
' runs its queries, then adds labelled sections to one table element in a fixed order. Each
' section is filled either from columns of ProcessJobResults or from rows that helper methods
' build from the query results. If anything fails, the error flag is set, the exception is logged,
' and an error page is written under the same file name, with a main error page as the last
' resort.
Imports System.Xml.Linq
Imports SqlDocQueries
Imports ErrorLibrary
Imports System
Imports System.Collections.Generic

Partial Public Class ServerQueries
    ''' <summary>
    ''' Every per-job value comes from ProcessColumn over the single ProcessJobResults pair.
    ''' RestoreHistoryQueryList supplies three queries, and AgentJobQueryList, if given, supplies
    ''' the alerts query. The return value is a constant prefix, one column value and a constant
    ''' suffix, which is the same variable part used for the written file's name.
    ''' </summary>
    Private Function MakeRestoreJobsPage(ByVal ProcessJobResults As KeyValuePair(Of Integer, ResultSet), ByVal RestoreHistoryQueryList As QueryList, ByVal AgentJobQueryList As QueryList) As String
        ' XNamespace.Get(String.Empty) is the empty namespace, so every XName below is an
        ' unqualified local name and the output carries no namespace declarations.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        ' All element and attribute names are resolved once here and reused throughout. LINQ to
        ' XML atomizes XName, so equal names compare as the same object in the Element lookups
        ' further down.
        Dim rootName As XName = ns.GetName(At(-421642040))
        Dim resultSetsName As XName = ns.GetName(At(-421641987))
        Dim resultSetName As XName = ns.GetName(At(-421641994))
        Dim attributeName As XName = ns.GetName(At(-421642005))
        Dim propertyNameName As XName = ns.GetName(At(-421642086))
        Dim propertyValueName As XName = ns.GetName(At(-421642104))
        Dim shadedName As XName = ns.GetName(At(-421642051))
        Dim booleanName As XName = ns.GetName(At(-421642057))
        Dim propertyName As XName = ns.GetName(At(-421642072))
        Dim colgroupName As XName = ns.GetName(At(-421642147))
        Dim tableName As XName = ns.GetName(At(-421642159))
        Dim rowName As XName = ns.GetName(At(-421642166))
        Dim headerName As XName = ns.GetName(At(-421642227))
        Dim colspanName As XName = ns.GetName(At(-421642233))
        Dim columnName As XName = ns.GetName(At(-421642183))
        Dim propKeyName As XName = ns.GetName(At(-421641540))
        Dim propGroupName As XName = ns.GetName(At(-421642115))
        Dim keypropertyName As XName = ns.GetName(At(-421642136))
        Dim propertyHeaderName As XName = ns.GetName(At(-421642141))
        Dim propertyValueSName As XName = ns.GetName(At(-421642214))
        Dim onClickName As XName = ns.GetName(At(-421631861))
        Dim propValueName As XName = ns.GetName(At(-421642189))
        Dim propKeyHeadName As XName = ns.GetName(At(-421641545))
        Dim propKeyAttName As XName = ns.GetName(At(-421641554))
        ' The queries run inside the Try, so a failing query also leads to the error page rather
        ' than escaping to the caller.
        Try
            ' These three queries share RestoreHistoryQueryList and the same query type and
            ' trailing arguments. Each returns a dictionary of result sets keyed by integer, and
            ' each dictionary feeds its own section below.
            Dim RestoreHistoryResultSet As Dictionary(Of Integer, ResultSet) = ProcessQuery(At(-421651476), RestoreHistoryQueryList, QueryType.Standard, At(-421657358), Nothing)
            Dim JobConfigRS As Dictionary(Of Integer, ResultSet) = ProcessQuery(At(-421651558), RestoreHistoryQueryList, QueryType.Standard, At(-421657358), Nothing)
            Dim JobHistoryRS As Dictionary(Of Integer, ResultSet) = ProcessQuery(At(-421624238), RestoreHistoryQueryList, QueryType.Standard, At(-421657358), Nothing)

            ' Starting from an empty dictionary means that when AgentJobQueryList is Nothing, the
            ' filter below yields an empty list. ReturnTableAlertsAssociatedWithJob then receives
            ' no entries instead of a null reference.
            Dim AlertsResultSet As New Dictionary(Of Integer, ResultSet)
            If AgentJobQueryList IsNot Nothing Then AlertsResultSet = ProcessQuery(At(-421649776), AgentJobQueryList, QueryType.Standard, At(-421657358), Nothing)

            ' AndAlso keeps the job_name lookup to result sets whose procedure name matches. Only
            ' the first row's job_name is compared against this job's name.
            Dim JobResults As List(Of KeyValuePair(Of Integer, ResultSet)) = (From kvp As KeyValuePair(Of Integer, ResultSet) In AlertsResultSet
                                                                              Where kvp.Value.ProcedureName = At(-421648640) AndAlso kvp.Value.Rows.Value(0).Values("job_name").GetValue = ProcessColumn(At(-421641816), ProcessJobResults).Value
                                                                              Select kvp).ToList

#Region "BuildXMLFile"
            ' Every later Add goes through outputfile.Element(...), which returns the first child
            ' with that name. The code therefore relies on creating exactly one resultSetsName
            ' child and one tableName child under the root.
            Dim outputfile As New XElement(rootName)
            outputfile.Add(New XElement(resultSetsName))
            ' The resultSetsName element gets three children: a result-set element with two
            ' attributes, a property-value element with three attributes, and a colgroup element
            ' whose content is a constant string.
            outputfile.Element(resultSetsName).Add(New XElement(resultSetName, New XAttribute(attributeName, At(-421641261)), New XAttribute(propertyNameName, At(-421641223))))
            outputfile.Element(resultSetsName).Add(New XElement(propertyValueName, New XAttribute(shadedName, At(-421641230)), New XAttribute(booleanName, At(-421641315)), New XAttribute(propertyName, At(-421641340))))
            outputfile.Element(resultSetsName).Add(New XElement(colgroupName, At(-421624194)))

            ' Table tag start
            outputfile.Add(New XElement(tableName))
            ' The row starts empty and is filled by the next statement, which finds it again with
            ' Element(rowName). In that Add, only the two attributes belong to the header element.
            ' The constant string and the job's column value are separate content arguments, so
            ' they become text inside the row after the header element.
            outputfile.Element(tableName).Add(New XElement(rowName))

            ' Table Header
            'Column headers
            outputfile.Element(tableName).Element(rowName).Add(New XElement(headerName, New XAttribute(colspanName, At(-421624208)), New XAttribute(columnName, At(-421599712))), At(-421624301), ProcessColumn(At(-421641816), ProcessJobResults).Value)

            'Server Level properties
            outputfile.Element(tableName).Add(New XElement(propKeyName, At(-421640334)))

            'Description
            outputfile.Element(tableName).Add(New XElement(propGroupName, New XElement(keypropertyName, New XElement(propertyHeaderName, At(-421640419)), New XElement(propertyHeaderName, At(-421638418))),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421641816), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421641816), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421651463), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421651463), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421599438), ProcessJobResults).Header), New XElement(propertyValueSName, ReturnTrueFalseImage(If(ProcessColumn(At(-421599438), ProcessJobResults).Value = At(-421656754), At(-421657351), At(-421628679)), 2))),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421599398), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421599398), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421598865), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421598865), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421641867), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421641867), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421632629), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421632629), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421624314), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421624314), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421624275), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421624275), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623330), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421623330), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421594238), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421594238), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623350), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421623350), ProcessJobResults).Value))))

            ' Each section follows the same pattern: a propKeyName label, then one propGroupName
            ' element whose first keypropertyName child is the header row. In the description
            ' group just added, each row pairs a column's Header with its Value. One value is
            ' first tested for equality with a constant, and the matching one of two strings goes
            ' to ReturnTrueFalseImage, so any other value, including an empty one, takes the
            ' second branch.
            outputfile.Element(tableName).Add(New XElement(propKeyName, At(-421623306)))
            'Steps
            outputfile.Element(tableName).Add(New XElement(propGroupName, New XElement(keypropertyName, New XElement(propertyHeaderName, buildtable(At(-421624238), At(-421651682), RestoreHistoryQueryList)), New XElement(propertyHeaderName, buildtable(At(-421624238), At(-421651700), RestoreHistoryQueryList)),
                                                      New XElement(propertyHeaderName, buildtable(At(-421624238), At(-421599371), RestoreHistoryQueryList)),
                                                      New XElement(propertyHeaderName, buildtable(At(-421624238), At(-421599386), RestoreHistoryQueryList)),
                                                      New XElement(propertyHeaderName, buildtable(At(-421624238), At(-421599471), RestoreHistoryQueryList))),
                                                      (From kvp As KeyValuePair(Of Integer, ResultSet) In JobHistoryRS
                                                       Where kvp.Value.ProcedureName = At(-421648805)
                                                       Select MakeJobScheduleElement(kvp))))

            outputfile.Element(tableName).Add(New XElement(propKeyName, At(-421623321)))

            ' Here several raw column values pass through formatting helpers before insertion:
            ' ShowStepOnClick, ReturnViewableHistoryX, GetRunDetails, GetSpaceUsed and
            ' ToHumanReadableFileSize. The remaining values are inserted unchanged beside their
            ' column headers.
            outputfile.Element(tableName).Add(New XElement(propGroupName, New XElement(keypropertyName, New XElement(propertyHeaderName, At(-421623368)), New XElement(propertyHeaderName, At(-421638418))),
                                                               New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623387), ProcessJobResults).Header), New XElement(propertyValueSName, ShowStepOnClick(ProcessColumn(At(-421623387), ProcessJobResults).Value))),
                                                             New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623466), ProcessJobResults).Header), New XElement(propertyValueSName, ReturnViewableHistoryX(ProcessColumn(At(-421623466), ProcessJobResults).Value))),
                                                            New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623430), ProcessJobResults).Header), New XElement(propertyValueSName, GetRunDetails(ProcessColumn(At(-421623430), ProcessJobResults).Value))),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623523), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421623523), ProcessJobResults).Value)),
                                                         New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421624323), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421624323), ProcessJobResults).Value)),
                                                        New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623545), ProcessJobResults).Header), New XElement(propertyValueSName, GetSpaceUsed(ProcessColumn(At(-421623545), ProcessJobResults).Value))),
                                                         New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623512), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421623512), ProcessJobResults).Value)),
                                                         New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421624549), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421624549), ProcessJobResults).Value)),
                                                         New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623604), ProcessJobResults).Header), New XElement(propertyValueSName, ToHumanReadableFileSize(ProcessColumn(At(-421623604), ProcessJobResults).Value))),
                                                  New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421623564), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421623564), ProcessJobResults).Value)),
                                                 New XElement(keypropertyName, New XElement(propertyValueSName, ProcessColumn(At(-421624407), ProcessJobResults).Header), New XElement(propertyValueSName, ProcessColumn(At(-421624407), ProcessJobResults).Value))))

            outputfile.Element(tableName).Add(New XElement(propKeyName, At(-421623650)))

            ' Unlike the steps group, this query has no ProcedureName filter, so every result set
            ' from the first query becomes one row through MakeAlertElement, after a three-cell
            ' header built by buildtable.
            outputfile.Element(tableName).Add(New XElement(propGroupName, New XElement(keypropertyName, New XElement(propertyHeaderName, buildtable(At(-421651476), At(-421651682), RestoreHistoryQueryList)), New XElement(propertyHeaderName, buildtable(At(-421651476), At(-421651700), RestoreHistoryQueryList)),
                                                          New XElement(propertyHeaderName, buildtable(At(-421651476), At(-421599486), RestoreHistoryQueryList))),
                                                          (From kvp As KeyValuePair(Of Integer, ResultSet) In RestoreHistoryResultSet
                                                           Select MakeAlertElement(kvp))))

            outputfile.Element(tableName).Add(New XElement(propKeyName, At(-421623662)))

            ' The header pairs the second query's name with three column names. Every JobConfigRS
            ' entry, again unfiltered, becomes a row through MakeJobHistElement.
            outputfile.Element(tableName).Add(New XElement(propGroupName, New XElement(keypropertyName, New XElement(propertyHeaderName, buildtable(At(-421651558), At(-421641816), RestoreHistoryQueryList)), New XElement(propertyHeaderName, buildtable(At(-421651558), At(-421651749), RestoreHistoryQueryList)),
                                                         New XElement(propertyHeaderName, buildtable(At(-421651558), At(-421599438), RestoreHistoryQueryList))),
                                                         (From kvp As KeyValuePair(Of Integer, ResultSet) In JobConfigRS
                                                          Select MakeJobHistElement(kvp))))

            outputfile.Element(tableName).Add(New XElement(propKeyName, At(-421623678)))

            ' The rows come from JobResults, the alert result sets already matched to this job by
            ' procedure name and by the first row's job_name.
            outputfile.Element(tableName).Add(ReturnTableAlertsAssociatedWithJob(JobResults))
            ' The table ends with two fixed elements: a key header carrying one attribute and
            ' constant text, and a value element whose boolean attribute and text are constants
            ' too.
            outputfile.Element(tableName).Add(New XElement(propKeyHeadName, New XAttribute(propKeyAttName, At(-421639736)), At(-421639682)))

            outputfile.Element(tableName).Add(New XElement(propValueName, New XAttribute(booleanName, At(-421623720)), At(-421624076)))
#End Region
            ' The file name is a constant prefix, the job column value and a constant suffix. The
            ' last argument to PathConcat is True here and False in the error path.
            PathConcat(String.Empty, outputfile, _Documenter.StoreDirectory.FullName, At(-421651523) & ProcessColumn(At(-421651463), ProcessJobResults).Value & At(-421639756), True)
            ' The returned string uses the same column value and suffix as the file name above, so
            ' the caller receives a name that matches the file just written.
            Return At(-421623739) & ProcessColumn(At(-421651463), ProcessJobResults).Value & At(-421639756)

        Catch ex As Exception
            ' The flag is set before logging, so the error is recorded on DocumenterHtml even if
            ' the logger itself throws.
            DocumenterHtml.HasErrors = True
            ' The original exception is wrapped as the inner exception of a SqlDocException, so
            ' its details go to ErrorLogger.
            ErrorLogger.Log(New SqlDocException(At(-421598153), At(-421623691), ex))
            ' A second Try is needed because building the fallback file name calls ProcessColumn
            ' on ProcessJobResults again. If that or the write throws, control falls to the main
            ' error page.
            Try
                ' The error page goes under the same name the successful path would have used, so
                ' the returned string still matches an existing file.
                PathConcat(String.Empty, ReturnErrorPage(At(-421623746)), _Documenter.StoreDirectory.FullName, At(-421651523) & ProcessColumn(At(-421651463), ProcessJobResults).Value.ToString & At(-421639756), False)
                Return At(-421623739) & ProcessColumn(At(-421651463), ProcessJobResults).Value.ToString & At(-421639756)
            Catch ex2 As Exception
                ' This is the last fallback when neither the job page nor its error page could be
                ' written.
                Return ReturnMainErrorPage(2)
            End Try
        End Try

    End Function

End Class
