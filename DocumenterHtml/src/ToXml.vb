Imports SqlDocQueries

' ToXml: the row of a documented object as an element, for the sections of DocumenterHtml.ObjectListSections.

Partial Public Class FullText

    Public Function ToXml(row As KeyValuePair(Of Integer, ResultSet)) As XElement
        Return row.Value.TemplateXElement
    End Function

End Class

Partial Public Class Functions

    Public Function ToXml(row As KeyValuePair(Of Integer, ResultSet)) As XElement
        Return row.Value.TemplateXElement
    End Function

End Class

Partial Public Class Roles

    Public Function ToXml(row As KeyValuePair(Of Integer, ResultSet)) As XElement
        Return row.Value.TemplateXElement
    End Function

End Class

Partial Public Class SymmetricKeys

    Public Function ToXml(row As KeyValuePair(Of Integer, ResultSet)) As XElement
        Return row.Value.TemplateXElement
    End Function

End Class

Partial Public Class Procedures

    Public Function ToXml(row As KeyValuePair(Of Integer, ResultSet)) As XElement
        Return row.Value.TemplateXElement
    End Function

End Class
