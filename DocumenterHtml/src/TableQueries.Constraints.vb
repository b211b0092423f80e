' Builds XElement fragments for an HTML table listing a table's constraints, fed by query result
' sets. Each function materializes the key/result-set pairs, then returns either a lone "No
' Constraints" cell or a table whose first row holds header cells and whose later rows each come
' from one result set. Column values are located by display name and section through
' ProcessColumn, then unwrapped with ResultSetColumn.GetValue. The short variant emits one link
' per constraint, and the detailed variant emits nine cells per constraint.
Imports SqlDocQueries
Imports DocumenterTypes
Imports System.Xml.Linq
Partial Public Class TableQueries

#Region "AppendResultSetConstraints"
    ''' <summary>
    ''' Builds the one-column list of constraint links. The declared return type is Object, but
    ''' every path returns an XElement.
    ''' </summary>
    Private Function AppendResultSetConstraintLinks(ByVal resultSets As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), ByVal queries As QueryList) As Object
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim mn As XName = ns.GetName("td")
        ' Materializing once lets the Count check and the loop work on the same snapshot without
        ' enumerating the source twice.
        Dim rst = resultSets.ToList

        ' With no result sets, the caller gets a single td element rather than a table, so callers
        ' must accept either shape.
        If rst.Count = 0 Then Dim td As New XElement(mn) : td.Add("No Constraints") : Return td
        Dim ConstraintList As New XElement("table")
        Dim rs As New XElement("tr")

        ' The header text comes from ProcessColumn, which resolves "Constraint Definition" within
        ' the "Table Constraints" section of the query list.
        Dim th As XElement = New XElement("th", ProcessColumn("Table Constraints", "Constraint Definition", queries))
        rs.Add(th)
        ConstraintList.Add(rs)


        For Each x In rst

            ' Each value is looked up by its display name in the "Table Constraints" section of
            ' the current result set.
            Dim SchemaName = ResultSetColumn.GetValue(ProcessColumn("Schema Name", x, "Table Constraints"))
            Dim ConstraintName = ResultSetColumn.GetValue(ProcessColumn("Object Name", x, "Table Constraints"))
            Dim ConstraintID = ResultSetColumn.GetValue(ProcessColumn("Constraint Definition", x, "Table Constraints"))

            ' The third argument is the value read from the "Constraint Definition" column; the
            ' type "Constraint", False and 3 are fixed for every row.
            Dim link = DocumenterHelper.LinkToColumn(SchemaName, ConstraintName, ConstraintID, "Constraint", TableQueriesDocumenter.QueriesProxy, False, 3)
            Dim x1 As New XElement("tr")
            Dim x2 As New XElement("td", link)
            x1.Add(x2)
            ConstraintList.Add(x1)
        Next
        Return ConstraintList
    End Function

    ''' <summary>
    ''' Builds the detailed constraint table, with one header row and then one nine-cell row per
    ''' result set, all drawn from the "Constraint Details" section.
    ''' </summary>
    Private Function AppendResultSetConstraints(ByVal resultSets As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)), ByVal queries As QueryList) As XElement
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim mn As XName = ns.GetName("td")
        Dim rst = resultSets.ToList

        If rst.Count = 0 Then Dim td As New XElement(mn) : td.Add("No Constraints") : Return td
        Dim ConstraintList As New XElement("table")
        Dim rs As New XElement("tr")
        ' Cells are placed by position, so header order must match row order below. For example,
        ' the ninth header, "Constraint ID", sits above the ninth cell, which holds the constraint
        ' link.
        Dim td1 As New XElement("th", (ProcessColumn("Constraint Details", "Constraint Definition", queries)))
        Dim td2 As New XElement("th", (ProcessColumn("Constraint Details", "Field Name", queries)))
        Dim td3 As New XElement("th", (ProcessColumn("Constraint Details", "Is Disabled", queries)))
        Dim td4 As New XElement("th", (ProcessColumn("Constraint Details", "Is Schema Bound", queries)))
        Dim td5 As New XElement("th", (ProcessColumn("Constraint Details", "Constraint Type", queries)))
        Dim td6 As New XElement("th", (ProcessColumn("Constraint Details", "OnUpdateAction", queries)))
        Dim td7 As New XElement("th", (ProcessColumn("Constraint Details", "OnDeleteAction", queries)))
        Dim td8 As New XElement("th", (ProcessColumn("Constraint Details", "Is Replicated", queries)))
        Dim td9 As New XElement("th", (ProcessColumn("Constraint Details", "Constraint ID", queries)))
        rs.Add(td1)
        rs.Add(td2)
        rs.Add(td3)
        rs.Add(td4)
        rs.Add(td5)
        rs.Add(td6)
        rs.Add(td7)
        rs.Add(td8)
        rs.Add(td9)

        ConstraintList.Add(rs)
        For Each x In rst
            Dim ConstraintName = ResultSetColumn.GetValue(ProcessColumn("Constraint Name", x, "Constraint Details"))
            Dim ConstraintID = ResultSetColumn.GetValue(ProcessColumn("Constraint ID", x, "Constraint Details"))
            ' The link is built from the constraint name and ID without a schema. HasErrors and
            ' the message are passed along for the case where the link cannot be built.
            Dim ConstraintName1 = DocumenterHelper.LinkByObjectIdAndTypeWithoutSchema(ConstraintName, "Constraint", ConstraintID, TableQueriesDocumenter.QueriesProxy, DocumenterHtml.HasErrors, "Constraint", "The constraint link could not be built.")
            Dim x1 As New XElement("tr")
            Dim ConstraintDef = ResultSetColumn.GetValue(ProcessColumn("Constraint Definition", x, "Constraint Details"))
            Dim Field = ResultSetColumn.GetValue(ProcessColumn("Field Name", x, "Constraint Details"))
            Dim IsDisabled = ResultSetColumn.GetValue(ProcessColumn("Is Disabled", x, "Constraint Details"))
            Dim IsSchemaBound = ResultSetColumn.GetValue(ProcessColumn("Is Schema Bound", x, "Constraint Details"))
            Dim ConstraintType = ResultSetColumn.GetValue(ProcessColumn("Constraint Type", x, "Constraint Details"))
            Dim OnUpdate = ResultSetColumn.GetValue(ProcessColumn("OnUpdateAction", x, "Constraint Details"))
            Dim OnDelete = ResultSetColumn.GetValue(ProcessColumn("OnDeleteAction", x, "Constraint Details"))
            Dim IsReplicated = ResultSetColumn.GetValue(ProcessColumn("Is Replicated", x, "Constraint Details"))
            Dim x2 As New XElement("td", ConstraintDef)
            Dim x3 As New XElement("td", Field)
            ' Three flag columns (disabled, schema bound, replicated) are rendered through
            ' ReturnTrueFalseImage instead of raw text.
            Dim x4 As New XElement("td", DocumenterHelper.ReturnTrueFalseImage(IsDisabled, 3))
            Dim x5 As New XElement("td", DocumenterHelper.ReturnTrueFalseImage(IsSchemaBound, 3))
            Dim x6 As New XElement("td", ConstraintType)
            Dim x7 As New XElement("td", OnUpdate)
            Dim x8 As New XElement("td", OnDelete)
            Dim x9 As New XElement("td", DocumenterHelper.ReturnTrueFalseImage(IsReplicated, 3))
            ' The link cell goes last, under the "Constraint ID" header, although it shows the
            ' name-based link.
            Dim x10 As New XElement("td", ConstraintName1)
            x1.Add(x2)
            x1.Add(x3)
            x1.Add(x4)
            x1.Add(x5)
            x1.Add(x6)
            x1.Add(x7)
            x1.Add(x8)
            x1.Add(x9)
            x1.Add(x10)
            ConstraintList.Add(x1)
        Next
        Return ConstraintList
    End Function
#End Region
End Class
