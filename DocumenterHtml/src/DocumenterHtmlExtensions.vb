Imports System.Runtime.CompilerServices
Imports SqlDocQueries

Namespace Global.DocumenterHtmlExtensions

    ''' <summary>
    ''' Instance-style forms of ResultSetColumn's shared GetValue and GetHeader, and the row
    ''' members the writers read from a ResultSet.
    ''' </summary>
    Public Module DocumenterHtmlExtensions

        <Extension()>
        Public Function GetValue(col As ResultSetColumn) As String
            Return ResultSetColumn.GetValue(col)
        End Function

        <Extension()>
        Public Function GetHeader(col As ResultSetColumn) As String
            Return ResultSetColumn.GetHeader(col)
        End Function

        ''' <summary>The row's id: its ID column.</summary>
        <Extension()>
        Public Function ID(rs As ResultSet) As String
            Return ResultSetColumn.GetValue(rs.GetColumnByName("ID"))
        End Function

        ''' <summary>The id of the object the row documents: its ReferenceObject column.</summary>
        <Extension()>
        Public Function ReferenceObject(rs As ResultSet) As String
            Return ResultSetColumn.GetValue(rs.GetColumnByName("ReferenceObject"))
        End Function

        ''' <summary>The row's first result: the value of its first column.</summary>
        <Extension()>
        Public Function result1(rs As ResultSet) As String
            Return ResultSetColumn.GetValue(rs.ResultSetColumns.FirstOrDefault())
        End Function

        ''' <summary>Whether the row has a column of that name.</summary>
        <Extension()>
        Public Function ContainsColumn(rs As ResultSet, name As String) As Boolean
            Return rs.GetColumnByName(name) IsNot Nothing
        End Function

        ''' <summary>The row as an element: one Column child per column, with its name and header.</summary>
        <Extension()>
        Public Function TemplateXElement(rs As ResultSet) As XElement
            Return New XElement("ResultSet", New XAttribute("Name", If(rs.QueryName, String.Empty)),
                                rs.ResultSetColumns.Select(Function(c) New XElement("Column", New XAttribute("Name", c.Name), New XAttribute("Header", If(c.Header, String.Empty)), ResultSetColumn.GetValue(c))))
        End Function

    End Module

End Namespace
