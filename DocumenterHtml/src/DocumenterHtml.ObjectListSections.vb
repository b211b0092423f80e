' Builds the per-database object sections of the HTML documentation as LINQ to XML trees:
' full-text catalogs, stoplists, functions, database roles, symmetric keys and procedures. Each
' builder follows the same order: get the query set for its documented type from QueriesProxy,
' read header text from a helper built with this instance, fetch the selected object ids, run the
' query for the database in DbName, inner-join the rows to the selected ids, and wrap each
' surviving row in div/p elements handed to ObjectList. A missing query set or header makes a
' builder return Nothing. Any exception is logged, sets the shared HasErrors flag and also yields
' Nothing.
Imports SqlTools
Imports SqlDocQueries
Imports System.Security
Imports System.Security.Cryptography
Imports DocumenterTypes.DocumenterTypes.ServerConfig
Imports PropTable = DocumenterTypes.DocumenterTypes.ServerConfig.DocumenterConfig.Properties
Imports SqlHelpers = SqlTools.SqlHelperMethods
Imports ObjectTypes = SqlDocQueries.QueryList.QueryGrouping.TypeSpecific.InstanceSpecific.ServerSpecific.DatabaseSpecific.DbObjectSpecific.ObjectSpecific
Imports ErrorLib = ErrorLibrary.ErrorLogger
Imports ExpandCollapse = ObjectSelectorComponent.ObjectSelector
Imports DocumentedTypes = ObjectSelectorComponent.DocumentedTypes

Partial Public Class DocumenterHtml

#Region "  DB objects "


#Region " DB Objects "

    ''' <summary>
    ''' Builds the full-text section: a header, then a group holding a Catalogs block with the
    ''' selected catalogs and a Stoplists heading labelled with the database title. It returns
    ''' Nothing when the query set or header text is missing, or when anything inside the Try
    ''' throws.
    ''' </summary>
    Private Overloads Function DatabaseOptionsFullText() As XElement
        ' XNamespace.Get(String.Empty) is the empty namespace, so every name made from it
        ' serialises without an xmlns declaration and the output stays plain tags.
        Dim lowerNs = XNamespace.Get(String.Empty)
        Dim div = lowerNs.GetName("div")
        Dim p = lowerNs.GetName("p")
        Dim section = lowerNs.GetName("section")
        Dim runat = lowerNs.GetName("runat")
        ' This is an element named xElement that groups the catalog list and the stoplists
        ' heading; it is not a type.
        Dim container = lowerNs.GetName("xElement")
        Dim [class] = lowerNs.GetName("class")

        Try
            ' One FullText helper supplies the header text, runs the query and renders each row
            ' through ToXml, so all three come from the same object.
            Dim fullTextInfo As New FullText(Me)
            Dim queries = QueriesProxy.GetQueries(DocumentedTypes.DatabaseOptionsFullText)
            ' An early Nothing here comes before any header, selection or query work is done.
            If queries Is Nothing Then Return Nothing
            Dim headerText = fullTextInfo.General
            If headerText Is Nothing Then Return Nothing
            ' Example: for a database named Sales the Stoplists heading text becomes "Sales Full
            ' Text".
            Dim dbTitle = DbName & " Full Text"
            ' The selection is looked up by the per-object query key, not by the DocumentedTypes
            ' value used for the query set.
            Dim selectedObjects = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.FullTextXPerObject)
            ' Each row's table column (the catalog's id) is text, like the selected ids.
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = fullTextInfo.ProcessQuery(DocumenterConfig.Queries.FullText, queries, QueryType.Query, DbName, Nothing)
            ' The join is lazy and only runs while the XElement tree below is built, which happens
            ' inside the Try, so a failure while reading results is still logged. The id is
            ' matched as text: id 42 matches "42" but not "042". An id listed twice yields the
            ' object twice. Result order is kept and unselected objects are dropped.
            results = (From expandCollapse In results
                       Join objectId In selectedObjects
                       On expandCollapse.Value("table") Equals objectId
                       Select expandCollapse).AsEnumerable
            ' The outer div holds the section header and the xElement group. ObjectList gets both
            ' the projected div/p elements and the joined rows. Both are deferred queries over the
            ' same join, so each enumeration repeats the join.
            Return New XElement(div,
                       New XElement(p,
                           New XElement(section,
                               HeaderTextStandard(runat, headerText),
                               New XAttribute(ClassAttr, HeaderClass),
                               "Full Text")),
                       New XElement(container,
                           New XElement(div,
                               New XElement(p,
                                   New XAttribute([class], "section"),
                                   "Catalogs"),
                               ObjectList(results.Select(Function(item) New XElement(div, New XElement(p, fullTextInfo.ToXml(item)))), results)),
                           New XElement(div,
                               New XElement(p,
                                   New XElement(section,
                                       HeaderTextStandard(runat, dbTitle),
                                       New XAttribute(ClassAttr, HeaderClass),
                                       "Stoplists")))))
        Catch ex As Exception
            ' A failure sets HasErrors before logging, so the run records the error even though
            ' this method returns the same Nothing as the early exits.
            HasErrors = True
            ErrorLib.Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the stoplist section. It has the same shape as the full-text section, but with one
    ''' list of selected stoplists under a header labelled by StopList.
    ''' </summary>
    Private Overloads Function DatabaseOptionsStoplists() As XElement
        Dim lowerNs = XNamespace.Get(String.Empty)
        Dim div = lowerNs.GetName("div")
        Dim p = lowerNs.GetName("p")
        Dim section = lowerNs.GetName("section")
        Dim runat = lowerNs.GetName("runat")

        Try
            ' The version check comes first, so for a server reported as SQL Server 2000 no helper
            ' is created and no query set is looked up.
            If FormattedServerVersion = SqlServerVersion.SqlServer2000 Then Return Nothing
            Dim stoplistInfo As New FullText(Me)
            Dim queries = QueriesProxy.GetQueries(DocumentedTypes.DatabaseOptionsStoplists)
            If queries Is Nothing Then Return Nothing
            Dim headerText = stoplistInfo.StoplistsGeneral
            If headerText Is Nothing Then Return Nothing
            Dim selectedObjects = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.StoplistsXPerObject)
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = stoplistInfo.ProcessQuery(DocumenterConfig.Queries.Stoplists, queries, QueryType.Query, DbName, Nothing)
            ' This is the same lazy join on text ids as in the full-text section, on the row's
            ' stop_list_name column (the stoplist's id), so duplicate selected ids repeat an entry.
            results = (From expandCollapse In results
                       Join objectId In selectedObjects
                       On expandCollapse.Value("stop_list_name") Equals objectId
                       Select expandCollapse).AsEnumerable
            ' Unlike the full-text section, the list sits directly in the outer div, after the
            ' header paragraph, with no extra grouping element.
            Return New XElement(div,
                       New XElement(p,
                           New XElement(section,
                               HeaderTextStandard(runat, headerText),
                               New XAttribute(ClassAttr, HeaderClass),
                               StopList)),
                       ObjectList(results.Select(Function(item) New XElement(div, New XElement(p, stoplistInfo.ToXml(item)))), results))
        Catch ex As Exception
            ' This handles errors the same way as the other builders here: set the flag, log, then
            ' return Nothing.
            HasErrors = True
            ErrorLib.Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a single Functions section from one query. The rows are filtered by the ids selected
    ''' under the per-object keys for scalar, inline, table, CLR scalar, CLR table and aggregate
    ''' functions.
    ''' </summary>
    Private Overloads Function Functions() As XElement
        Dim lowerNs = XNamespace.Get(String.Empty)
        Dim div = lowerNs.GetName("div")
        Dim p = lowerNs.GetName("p")
        Dim section = lowerNs.GetName("section")
        Dim runat = lowerNs.GetName("runat")

        Try
            Dim functionInfo As New Functions(Me)
            Dim queries = QueriesProxy.GetQueries(DocumentedTypes.Functions)
            If queries Is Nothing Then Return Nothing
            Dim functionNames = functionInfo.General
            ' If the helper yields no header names, the section is dropped before any selection
            ' list is read.
            If functionNames Is Nothing Then Return Nothing
            Dim selectedScalar = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.ScalarFunctionsXPerObject)
            Dim selectedInline = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.InlineFunctionsXPerObject)
            Dim selectedTable = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.TableFunctionsXPerObject)
            Dim selectedClrScalar = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.ClrScalarFunctionsXPerObject)
            Dim selectedClrTable = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.ClrTableFunctionsXPerObject)
            Dim selectedAggregates = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.AggregatesXPerObject)
            ' Union removes duplicates. An id selected under two kinds, say "12" in both the
            ' scalar and inline lists, appears once in allSelected, so its row is listed once
            ' rather than twice.
            Dim allSelected = selectedScalar.Union(selectedInline).Union(selectedTable).Union(selectedTable).Union(selectedClrScalar).Union(selectedClrTable).Union(selectedAggregates)
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = functionInfo.ProcessQuery(DocumenterConfig.Queries.Functions, queries, QueryType.Query, DbName, Nothing)
            ' The join runs against the merged ids, so one pass covers every function type. Each
            ' row's ReferenceObject (the function's id) is compared with them.
            results = (From expandCollapse In results
                       Join objectId In allSelected
                       On expandCollapse.Value.ReferenceObject Equals objectId
                       Select expandCollapse).AsEnumerable
            Return New XElement(div,
                       New XElement(p,
                           New XElement(section,
                               HeaderTextStandard(runat, functionNames),
                               New XAttribute(ClassAttr, HeaderClass),
                               "Functions")),
                       ObjectList(results.Select(Function(item) New XElement(div, New XElement(p, functionInfo.ToXml(item)))), results))
        Catch ex As Exception
            HasErrors = True
            ErrorLib.Log(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the database roles section. It keeps rows whose ID is among the ids selected for role
    ''' members or for database roles.
    ''' </summary>
    Private Overloads Function DatabaseRoles() As XElement
        Dim lowerNs = XNamespace.Get(String.Empty)
        Dim div = lowerNs.GetName("div")
        Dim p = lowerNs.GetName("p")
        Dim section = lowerNs.GetName("section")
        Dim runat = lowerNs.GetName("runat")

        Try
            Dim roleInfo As New Roles(Me)
            Dim queries = QueriesProxy.GetQueries(DocumentedTypes.DatabaseRoles)
            If queries Is Nothing Then Return Nothing
            Dim roleNames = roleInfo.General
            If roleNames Is Nothing Then Return Nothing
            Dim selectedCodes = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.RoleMembers)
            Dim selectedRoles = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.DatabaseRole)
            ' Example: role-member ids {"5","7"} and role ids {"7","9"} union to {"5","7","9"}.
            ' Role 7 is documented once even though it is selected in both lists.
            Dim allSelected = selectedCodes.Union(selectedRoles)
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = roleInfo.ProcessQuery(DocumenterConfig.Queries.DatabaseRoles, queries, QueryType.Query, DbName)
            ' The join is lazy and is evaluated while the tree is built inside the Try. Each
            ' row's ID (the role's principal_id) is compared with the selected ids.
            results = (From expandCollapse In results
                       Join objectId In allSelected
                       On expandCollapse.Value.ID Equals objectId
                       Select expandCollapse).AsEnumerable
            Return New XElement(div,
                       New XElement(p,
                           New XElement(section,
                               HeaderTextStandard(runat, roleNames),
                               New XAttribute(ClassAttr, HeaderClass),
                               "Roles")),
                       ObjectList(results.Select(Function(item) New XElement(div, New XElement(p, roleInfo.ToXml(item)))), results))
        Catch ex As Exception
            HasErrors = True
            ErrorLib.Log(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the symmetric keys section from the keys helper's header, the SymmetricKeys query and
    ''' the ids selected for per-key documentation.
    ''' </summary>
    Private Overloads Function SymmetricKeys() As XElement
        Dim lowerNs = XNamespace.Get(String.Empty)
        Dim div = lowerNs.GetName("div")
        Dim p = lowerNs.GetName("p")
        Dim section = lowerNs.GetName("section")
        Dim runat = lowerNs.GetName("runat")

          Try
              Dim keys As New SymmetricKeys(Me)
              Dim queries = QueriesProxy.GetQueries(DocumentedTypes.SymmetricKeys)
              If queries Is Nothing Then Return Nothing
              Dim keyNames = keys.General
              If keyNames Is Nothing Then Return Nothing
              ' Only the keys selected here are documented, matched on each row's ReferenceObject
              ' (the key's id).
              Dim selectedObjects = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.SymmetricKeysXPerObject)
              ' This call passes four arguments with no trailing Nothing, as in the roles section.
              Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = keys.ProcessQuery(DocumenterConfig.Queries.SymmetricKeys, queries, QueryType.Query, DbName)
              results = (From expandCollapse In results
                         Join objectId In selectedObjects
                         On expandCollapse.Value.ReferenceObject Equals objectId
                         Select expandCollapse).AsEnumerable
              ' If nothing is selected, the join yields no rows but the header paragraph is still
              ' emitted; only the list passed to ObjectList is empty.
              Return New XElement(div,
                         New XElement(p,
                             New XElement(section,
                                 HeaderTextStandard(runat, keyNames),
                                 New XAttribute(ClassAttr, HeaderClass),
                                 "Symmetric Keys")),
                         ObjectList(results.Select(Function(item) New XElement(div, New XElement(p, keys.ToXml(item)))), results))
          Catch ex As Exception
              HasErrors = True
              ErrorLib.Log(ex)
              Return Nothing
          End Try
    End Function

#Region "Stored Procedures"

    ''' <summary>
    ''' Builds the procedures section. It follows the symmetric keys pattern, using the Procedures
    ''' query and the ids selected for per-procedure documentation.
    ''' </summary>
    Private Overloads Function Procedures() As XElement
        Dim lowerNs = XNamespace.Get(String.Empty)
        Dim div = lowerNs.GetName("div")
        Dim p = lowerNs.GetName("p")
        Dim section = lowerNs.GetName("section")
        Dim runat = lowerNs.GetName("runat")

        Try
            Dim procedureInfo As New Procedures(Me)
            Dim queries = QueriesProxy.GetQueries(DocumentedTypes.Procedures)
            If queries Is Nothing Then Return Nothing
            Dim procedureNames = procedureInfo.General
            If procedureNames Is Nothing Then Return Nothing
            Dim selectedObjects = QueriesProxy.GetSelectedObjectIds(DocumenterConfig.Queries.ProceduresXPerObject)
            Dim results As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = procedureInfo.ProcessQuery(DocumenterConfig.Queries.Procedures, queries, QueryType.Query, DbName, Nothing)
            ' Each row's ReferenceObject (the procedure's id) is compared with the selected ids,
            ' and the join is deferred until the tree is built.
            results = (From expandCollapse In results
                       Join objectId In selectedObjects
                       On expandCollapse.Value.ReferenceObject Equals objectId
                       Select expandCollapse).AsEnumerable
            ' ToXml runs once per surviving row each time the projected sequence is enumerated,
            ' not once when the query runs.
            Return New XElement(div,
                       New XElement(p,
                           New XElement(section,
                               HeaderTextStandard(runat, procedureNames),
                               New XAttribute(ClassAttr, HeaderClass),
                               "Procedures")),
                       ObjectList(results.Select(Function(item) New XElement(div, New XElement(p, procedureInfo.ToXml(item)))), results))
        Catch ex As Exception
            HasErrors = True
            ErrorLib.Log(ex)
            Return Nothing
        End Try
    End Function

#End Region

#End Region


#End Region

End Class
