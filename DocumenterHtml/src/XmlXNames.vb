' Namespace-free XName values for HTML tags; XmlSharedElements builds its img elements from Img.
Imports System.Xml.Linq

Public Module XmlXNames
    Public ReadOnly Table As XName = "table"
    Public ReadOnly Tr As XName = "tr"
    Public ReadOnly Th As XName = "th"
    Public ReadOnly Td As XName = "td"
    Public ReadOnly Span As XName = "span"
    Public ReadOnly A As XName = "a"
    Public ReadOnly Img As XName = "img"
    Public ReadOnly H2 As XName = "h2"
End Module
