' Prebuilt read-only HTML img elements for true/false value markers and for assembly and column
' icons, used in generated pages. The fields differ only in how many "../" segments come before
' the images folder, and the level number in each name equals that count. A page therefore uses
' the field that matches its folder depth below the site root. Tag names come from XmlXNames.
Imports System.Xml.Linq

Public Module XmlSharedElements
    ''' <summary>
    ''' For example, Level2 used in a/b/page.html resolves to images/greencheck.gif at the root.
    ''' </summary>
    Public ReadOnly TrueImageLevel1 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../images/greencheck.gif"), New XAttribute("alt", "true"), New XAttribute("class", "column-image-CL"))
    Public ReadOnly TrueImageLevel2 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../../images/greencheck.gif"), New XAttribute("alt", "true"), New XAttribute("class", "column-image-CL"))
    Public ReadOnly TrueImageLevel3 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../../../images/greencheck.gif"), New XAttribute("alt", "true"), New XAttribute("class", "column-image-CL"))
    Public ReadOnly TrueImageLevel4 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../../../../images/greencheck.gif"), New XAttribute("alt", "true"), New XAttribute("class", "column-image-CL"))


    ''' <summary>
    ''' These cover the same four depths as the true images, with alt "false".
    ''' </summary>
    Public ReadOnly FalseImageLevel1 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../images/redx.gif"), New XAttribute("alt", "false"), New XAttribute("class", "column-image-CL"))
    Public ReadOnly FalseImageLevel2 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../../images/redx.gif"), New XAttribute("alt", "false"), New XAttribute("class", "column-image-CL"))
    Public ReadOnly FalseImageLevel3 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../../../images/redx.gif"), New XAttribute("alt", "false"), New XAttribute("class", "column-image-CL"))
    Public ReadOnly FalseImageLevel4 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../../../../images/redx.gif"), New XAttribute("alt", "false"), New XAttribute("class", "column-image-CL"))

    ''' <summary>
    ''' These two icons exist only at level 3 and carry no class attribute.
    ''' </summary>
    Public ReadOnly AssemblyImageLevel3 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../../../images/D2ToXml/assembly-16x16-18bit.png"), New XAttribute("alt", "Assembly"))
    Public ReadOnly ColumnImageLevel3 As XElement = New XElement(XmlXNames.Img, New XAttribute("src", "../../../images/D2ToXml/column-16x16-18bit.png"), New XAttribute("alt", "Column"))
End Module
