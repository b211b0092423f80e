' Builds the DDL-detail sections of the HTML documentation for asymmetric keys, assemblies,
' synonyms, database DDL triggers, rules and XML schema collections, each as an XElement tree.
' Every section method follows the same path: fetch the registered queries for its documented
' type, get the section heading from that type's General(), run ProcessQuery against DbName, keep
' only rows whose id is in the user's selection, then emit a header table followed by one result
' set per kept row through AddResult2 and AddResultSet. A method returns Nothing when its type has
' no queries or no heading. It also returns Nothing when anything throws, after setting the shared
' HasErrors flag and logging the exception.
Imports SqlDocQueries
Imports SqlTools
Imports ErrorLibrary
Imports DocumenterTypes
Imports TestSwiches
Imports System.Xml.Linq
Imports ObjectSelectorComponent

Partial Public Class DocumenterHtml

    ''' <summary>
    ''' Local names of the header table, its hr child and its halign attribute. Each section method
    ''' declares locals with these same names holding XName objects, which shadow the constants, so
    ''' inside those methods the constants are reached as DocumenterHtml.table and so on.
    ''' </summary>
    Private Const table As String = "table"
    Private Const hr As String = "hr"
    Private Const halign As String = "halign"

#Region "Asymmetric Keys"
    ''' <summary>
    ''' Returns the asymmetric-key section: an element named by Strings.rsob holding a heading block
    ''' and then the selected keys' result sets, or Nothing when the section is not built.
    ''' </summary>
    Private Function AsymmetricKeys() As XElement
        ' Every name is taken from the empty namespace, so the generated elements and attribute
        ' carry no namespace and serialize without a prefix or xmlns declaration.
        Dim xnsdef = XNamespace.Get(String.Empty)
        Dim rs = xnsdef.GetName(Strings.rsob)
        Dim rssp = xnsdef.GetName(Strings.rssp)
        Dim table = xnsdef.GetName(DocumenterHtml.table)
        Dim hr = xnsdef.GetName(DocumenterHtml.hr)
        Dim halign = xnsdef.GetName(DocumenterHtml.halign)
        Try


            Dim dbAsymmetricKeys = New AsymmetricKeys(Me)
            Dim qs = QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.AsymmetricKey)
            ' Without registered queries for this type the whole section is skipped; this return
            ' sits inside Try, so HasErrors stays untouched.
            If qs Is Nothing Then
                Return Nothing
            End If
            Dim generalName = dbAsymmetricKeys.General()
            ' A missing heading also omits the section rather than emitting one without a header.
            If generalName Is Nothing Then
                Return Nothing
            End If
            ' make the output header
            Dim ids_To_Process As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Asymmetric Keys]")
            ' Each row is a key/value pair whose Value exposes ReferenceObject, used below as the
            ' join key.
            Dim result = dbAsymmetricKeys.ProcessQuery(Strings.AsymmetricKey, qs, QueryType.DdlDetails, DbName)
            ' Inner join against the user's selection on each row's ReferenceObject (the key's
            ' id): rows whose id is not selected are dropped, and rows come out in the order of
            ' result, not the selection order. A duplicate id in ids_To_Process yields the same
            ' row twice. With nothing selected, the section still has its header but no result
            ' tables.
            Dim sorted = From row In result Join idd In ids_To_Process On row.Value.ReferenceObject Equals idd _
             Select row
            ' Heading layout: rsob element, then rssp element, then a table with the hr heading
            ' from Aq, halign set to Strings.left, and Strings.subHdHTML appended; being added as
            ' a string, it becomes escaped text content, not parsed markup.
            Dim AKDetailsOnly = New XElement(rs)
            Dim rst = New XElement(rssp)
            Dim t = New XElement(table)
            t.Add(Aq(hr, generalName))
            t.Add(New XAttribute(halign, Strings.left))
            t.Add(Strings.subHdHTML)
            rst.Add(t)
            AKDetailsOnly.Add(rst)
            ' sorted is a deferred query, so both the projection and the second argument re-run
            ' the join over result and ids_To_Process when AddResult2 enumerates them; result sets
            ' and rows come out in the same order because both come from the same source.
            AKDetailsOnly.Add(AddResult2(
                (From row In sorted _
                Select AddResultSet(row)), sorted))
            Return AKDetailsOnly
        Catch ex As Exception
            ' Any exception, including one from AddResult2 or AddResultSet, discards the partly
            ' built section; HasErrors is the only way a caller can tell this apart from a section
            ' omitted on purpose.
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        ' Reached only after a caught exception; the other Nothing returns leave from inside Try.
        Return Nothing
    End Function

#End Region

#Region "Assembly"

    ''' <summary>
    ''' Builds the assembly section in the same way as AsymmetricKeys, with the same Nothing results
    ''' for missing queries, a missing heading or an exception.
    ''' </summary>
    Private Function Assembly() As XElement

        Dim xnsdef = XNamespace.Get(String.Empty)
        Dim rs = xnsdef.GetName(Strings.rsob)
        Dim rssp = xnsdef.GetName(Strings.rssp)
        Dim table = xnsdef.GetName(DocumenterHtml.table)
        Dim hr = xnsdef.GetName(DocumenterHtml.hr)
        Dim halign = xnsdef.GetName(DocumenterHtml.halign)


        Try
            Dim dbAssembly = New Assemblies(Me)
            Dim qs = QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Assembly)
            If qs Is Nothing Then
                Return Nothing
            End If
            Dim generalName = dbAssembly.General()
            If generalName Is Nothing Then
                Return Nothing
            End If
            ' make the output header
            Dim ids_To_Process As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Assemblies]")
            ' Here the result name is a literal rather than a Strings member, and the
            ' five-argument ProcessQuery form is called with Nothing as its last argument.
            Dim result = dbAssembly.ProcessQuery("Assemblies_Documentation", qs, QueryType.DdlDetails, DbName, Nothing)
            ' Joined on ReferenceObject as in AsymmetricKeys, with the selection read under the
            ' "[Assemblies]" key; assemblies not selected are dropped.
            Dim sorted = From row In result Join id As String In ids_To_Process On row.Value.ReferenceObject Equals id _
                     Select row

            Dim AssemblyDetailsOnly = New XElement(rs)
            Dim rst = New XElement(rssp)
            Dim t = New XElement(table)
            t.Add(Aq(hr, generalName))
            t.Add(New XAttribute(halign, Strings.left))
            t.Add(Strings.subHdHTML)
            rst.Add(t)
            AssemblyDetailsOnly.Add(rst)
            AssemblyDetailsOnly.Add(AddResult2(
                                    (From row In sorted _
                                    Select AddResultSet(row)), sorted))


            Return AssemblyDetailsOnly
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try

        Return Nothing
    End Function

#End Region


#Region "Synonyms"
    ''' <summary>
    ''' Builds the synonym section; unlike the ReferenceObject-based sections it matches rows
    ''' through a named column.
    ''' </summary>
    Private Function Synonyms() As XElement
        Dim xnsd = XNamespace.Get(String.Empty)
        Dim rs = xnsd.GetName(Strings.rsob)
        Dim rssp = xnsd.GetName(Strings.rssp)
        Dim table = xnsd.GetName(DocumenterHtml.table)
        Dim hr = xnsd.GetName(DocumenterHtml.hr)
        Dim halign = xnsd.GetName(DocumenterHtml.halign)
        Try

            Dim d = New Synonyms(Me)
            Dim qs = QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Synonym)
            If qs Is Nothing Then
                Return Nothing
            End If
            Dim generalName = d.General()
            If generalName Is Nothing Then
                Return Nothing
            End If
            ' make the output header
            Dim ids_To_Process As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Synonyms]")

            ' Rows are read by column name below, so the query results must carry an object_id
            ' column whose values equal the selected id strings for a row to be kept.
            Dim result = d.ProcessQuery(Strings.Synonym, qs, QueryType.DdlDetails, DbName)
            ' Same inner join as in AsymmetricKeys, on the synonym's object_id; unselected
            ' synonyms are dropped.
            Dim sorted = From row In result Join id In ids_To_Process On row.Value("object_id") Equals id _
                Select row
            ' RulesDetail here holds the synonym section; apart from the variable name the
            ' assembly of the heading and result sets matches the other methods.
            Dim RulesDetail = New XElement(rs)
            Dim rst = New XElement(rssp)
            Dim t = New XElement(table)
            t.Add(Aq(hr, generalName))
            t.Add(New XAttribute(halign, Strings.left))
            t.Add(Strings.subHdHTML)
            rst.Add(t)

            RulesDetail.Add(rst)
            RulesDetail.Add(AddResult2((From row In sorted Select AddResultSet(row)), sorted))

            Return RulesDetail
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Triggers"
    '''<summary>
    ''' Creates a Trigger table
    ''' </summary>
    Private Function Triggers() As XElement
        Dim xnsdef = XNamespace.Get(String.Empty)
        Dim rs = xnsdef.GetName(Strings.rsob)
        Dim rssp = xnsdef.GetName(Strings.rssp)
        Dim table = xnsdef.GetName(DocumenterHtml.table)
        Dim hr = xnsdef.GetName(DocumenterHtml.hr)
        Dim halign = xnsdef.GetName(DocumenterHtml.halign)
        Try

            ' Only database-scoped DDL triggers are queried, through DatabaseDdlTrigger and
            ' DatabaseDdlTriggers.
            Dim d = New DatabaseDdlTriggers(Me)
            Dim qsD = QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.DatabaseDdlTrigger)
            If qsD Is Nothing Then
                Return Nothing
            End If
            Dim generalName = d.General()
            If generalName Is Nothing Then
                Return Nothing
            End If
            ' The query runs before the selection is read; the order does not matter because the
            ' join is only evaluated when AddResult2 enumerates it.
            Dim resultD = d.ProcessQuery(Strings.databaseDDLTrigger, qsD, QueryType.DdlDetails, DbName, Nothing)

            ' make the output header

            Dim ids_To_Process As List(Of String) = QueriesProxy.GetSelectedObjectIds("[DDL Triggers]")

            ' Same inner join as in AsymmetricKeys, on the trigger's object_id; only selected
            ' database-level triggers are kept.
            Dim sorted = From row In resultD Join id In ids_To_Process On row.Value("object_id") Equals id _
                Select row
            Dim TriggerDetails = New XElement(rs)
            Dim rst = New XElement(rssp)
            Dim t = New XElement(table)
            t.Add(Aq(hr, generalName))
            t.Add(New XAttribute(halign, Strings.left))
            t.Add(Strings.subHdHTML)
            rst.Add(t)
            TriggerDetails.Add(rst)
            TriggerDetails.Add(AddResult2((From row In sorted Select AddResultSet(row)), sorted))
            Return TriggerDetails
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        ' Reached only after a caught exception, as in the other section methods.
        Return Nothing
    End Function

#End Region

#Region "Rules"
    ''' <summary>
    ''' Builds the rules section, following the same steps and Nothing results as AsymmetricKeys.
    ''' </summary>
    Private Function Rules() As XElement
        Dim xnsdef = XNamespace.Get(String.Empty)
        Dim rs = xnsdef.GetName(Strings.rsob)
        Dim rssp = xnsdef.GetName(Strings.rssp)
        Dim table = xnsdef.GetName(DocumenterHtml.table)
        Dim hr = xnsdef.GetName(DocumenterHtml.hr)
        Dim halign = xnsdef.GetName(DocumenterHtml.halign)

        Try
            Dim d = New Rules(Me)
            Dim qs = QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.Rule)
            If qs Is Nothing Then
                Return Nothing
            End If
            Dim generalName = d.General()
            If generalName Is Nothing Then
                Return Nothing
            End If
            ' make the output header
            Dim ids_To_Process As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Rules]")
            Dim result = d.ProcessQuery(Strings.Rule, qs, QueryType.DdlDetails, DbName, Nothing)
            ' Joined on ReferenceObject against the "[Rules]" selection; rules not selected are
            ' dropped, and a duplicated id repeats its row.
            Dim sorted = From row In result Join id In ids_To_Process On row.Value.ReferenceObject Equals id _
                     Select row
            Dim detailsOnly = New XElement(rs)

            Dim rst = New XElement(rssp)
            Dim t = New XElement(table)
            t.Add(Aq(hr, generalName))
            t.Add(New XAttribute(halign, Strings.left))
            t.Add(Strings.subHdHTML)
            rst.Add(t)
            detailsOnly.Add(rst)
            detailsOnly.Add(AddResult2(
                            (From row In sorted _
                            Select AddResultSet(row)), sorted))

            Return detailsOnly
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Xml Schemas"
    ''' <summary>
    ''' Builds the XML schema collection section, following the same steps and Nothing results as
    ''' AsymmetricKeys.
    ''' </summary>
    Private Function XmlSchemas() As XElement
        Dim xnsdef = XNamespace.Get(String.Empty)
        Dim rs = xnsdef.GetName(Strings.rsob)
        Dim rssp = xnsdef.GetName(Strings.rssp)
        Dim table = xnsdef.GetName(DocumenterHtml.table)
        Dim hr = xnsdef.GetName(DocumenterHtml.hr)
        Dim halign = xnsdef.GetName(DocumenterHtml.halign)


        Try
            Dim d = New Schemas(Me)
            Dim qs = QueriesProxy.GetQueries(ObjectSelectorComponent.DocumentedTypes.XmlSchemaCollection)
            If qs Is Nothing Then
                Return Nothing
            End If
            Dim generalName = d.General()
            If generalName Is Nothing Then
                Return Nothing
            End If
            ' make the output header
            Dim ids_To_Process As List(Of String) = QueriesProxy.GetSelectedObjectIds("[Xml Schema Collections]")
            ' Uses the four-argument ProcessQuery form, as AsymmetricKeys and Synonyms do.
            Dim result = d.ProcessQuery(Strings.XmlSchemaCollection, qs, QueryType.DdlDetails, DbName)
            ' Joined on ReferenceObject against the "[Xml Schema Collections]" selection; with
            ' nothing selected only the heading block is produced.
            Dim sorted = From row In result Join id In ids_To_Process On row.Value.ReferenceObject Equals id _
                     Select row
            Dim detailsOnly = New XElement(rs)

            Dim rst = New XElement(rssp)
            Dim t = New XElement(table)
            t.Add(Aq(hr, generalName))
            t.Add(New XAttribute(halign, Strings.left))
            t.Add(Strings.subHdHTML)
            rst.Add(t)
            detailsOnly.Add(rst)
            detailsOnly.Add(AddResult2((From row In sorted Select AddResultSet(row)), sorted))
            Return detailsOnly
        Catch ex As Exception
            HasErrors = True
            ErrorLogger.Log(ex)
        End Try
        ' Reached only after a caught exception; the earlier Nothing returns come from inside Try.
        Return Nothing
    End Function

#End Region

End Class
