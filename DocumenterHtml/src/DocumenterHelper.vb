' Shared helpers that turn SQL Server catalog data into the HTML pieces and files of the generated
' documentation. They write XElement pages to disk and map type codes and numeric type keys to
' DocumentedTypes values and folders. They also build relative links, permission grids, dependency
' trees and small formatting rows. Link builders resolve a type, ask a proxy or
' ObjectSelectorStorage how many documented objects have the id, and emit an <a> only when that
' count is above zero, otherwise the text in a span. Links climb one "../" per level, so a link
' resolves only when the page sits that many folders below the folder holding the target folders.
' Permission grids are built as XML strings and parsed back, and errors set a ByRef HasErrors flag
' and go to ErrorLogger rather than stopping the page.
Imports ErrorLibrary
Imports SqlDocQueries
Imports System.Text
Imports DocumenterTypes
Imports System.Globalization
Imports ObjectSelectorComponent
''' <summary>
''' Every function here is Shared and the class keeps no fields, so calls share no state; the nested
''' ObjectElement is the only instance type.
''' </summary>
Public Class DocumenterHelper

    ''' <summary>
    ''' Saves the xElem passed in to the db passed in.  Appends the path to the base (_fullname)
    ''' and stores to the directory accordingly.  Returns the path created within the provided _path parameters
    ''' </summary>
    ''' <param name="db">Is the database name you want to document on.  Usually found in XDoc.DocumenterIn.DatabasesToDocument.CurrentName</param>
    ''' <param name="xElem">Is the XElement that can be instantiated anywhere.  Use XDoc._Current.BaseHtml to get the current base html element</param>
    ''' <param name="_FullName">Is usually found in FullName from the calling modules object (if calling from Objects)</param>
    ''' <param name="_Path">Is usually found in the Path from the calling modules object (if calling from Objects)</param>
    ''' <param name="serverQueries"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PathConcat(ByVal db As String,
                               ByRef xElem As XElement,
                               ByVal _FullName As String,
                               ByVal _Path As String,
                               Optional ByVal serverQueries As Boolean = False) As String

        ' The output file is _FullName\db\_Path; with db empty, as GetErrorPage passes it,
        ' Path.Combine skips the empty segment and the file lands directly at _FullName\_Path.
        Dim FileName As String = IO.Path.Combine(_FullName, db)
        ' If _Path is rooted, Path.Combine drops the earlier segments and the file is written at
        ' _Path itself.
        FileName = IO.Path.Combine(FileName, _Path)

        ' The parent folder of the target file is created first because StreamWriter fails when a
        ' folder in the path is missing; CreateDirectory builds every missing level at once, e.g.
        ' both parts of Tables\Tables under the database folder.
        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(FileName)) Then IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FileName))

        ' Append False overwrites any earlier page with the same name, and UTF-8 matches the
        ' charset that GetErrorPage declares in its meta tag.
        Using txt As New IO.StreamWriter(FileName, False, Encoding.UTF8)
            xElem.Save(txt)
        End Using

        ' Server-level callers get _Path back unchanged, with no db prefix and no slash
        ' conversion.
        If serverQueries Then Return _Path
        ' Otherwise the result is a web-style relative link from the output base, e.g. db "Sales"
        ' and _Path "Tables\Tables\12.htm" give "Sales/Tables/Tables/12.htm".
        Return IO.Path.Combine(db, _Path).Replace("\"c, "/"c)

    End Function

    ''' <summary>
    ''' Replaces each key found in text with its value wrapped in square brackets, one pair at a
    ''' time in dictionary enumeration order, so a later key can match text an earlier replacement
    ''' produced; e.g. {"a" -&gt; "b"} turns "a+a" into "[b]+[b]".
    ''' </summary>
    Private Shared Function ReplaceWithBracketedValues(ByVal text As String,
        ByVal replacements As Dictionary(Of String, String)) As String

        ' Without a dictionary the text comes back as given, even when it is Nothing; with a
        ' non-empty dictionary a Nothing text raises on Replace.
        If replacements Is Nothing Then Return text

        For Each s As KeyValuePair(Of String, String) In replacements
            text = text.Replace(s.Key, String.Format("[{0}]", s.Value))
        Next

        Return text
    End Function

    ''' <summary>
    ''' Writes one generic page named Error.htm directly under directory and returns just that file
    ''' name, the same name ReturnMainErrorPage prefixes with "../" segments for deeper pages.
    ''' </summary>
    Public Shared Function GetErrorPage(ByRef directory As String) As String
        Dim Path As String = "Error.htm"
        Dim ErrorPage As XElement
        Dim path_xml As String

        ' The stylesheet link is relative, so Style.css must sit in the same folder as Error.htm
        ' for the page to be styled.
        ErrorPage = <html>
                        <head>
                            <meta http-equiv="Content-Type" content="text/html; charset=utf-8"/>
                            <link rel="stylesheet" href="Style.css" type="text/css"/>
                        </head>
                        <body>An error occurred while generating this page.  See the Summary Log for more details.</body>
                    </html>
        ' String.Empty for db puts the file straight under directory; the path PathConcat returns
        ' is kept in path_xml while the method returns Path.
        path_xml = PathConcat(String.Empty, ErrorPage, directory, Path, False)

        Return Path
    End Function

    ''' <summary>
    ''' Maps a sys.objects type code to a readable name with underscores, which
    ''' LinkByObjectIdAndTypeFromPrincipal shows in brackets after an object's name. Matching is
    ''' exact and case-sensitive after trimming, and unknown codes give an empty string.
    ''' </summary>
    Public Shared Function ResolveSysObjectsTypeToName(ByVal Type As String) As String

        ' Type must not be Nothing, because Trim is called on it before the emptiness test; padded
        ' fixed-width codes such as "U " match after trimming.
        If Not String.IsNullOrEmpty(Type.Trim) Then

            Select Case Type.Trim()
                Case "AF"
                    Return "Aggregate_Function"
                Case "C"
                    Return "Check_Constraint"
                Case "D"
                    Return "Default_Constraint"
                Case "F"
                    Return "Foreign_Key_Constraint"
                Case "FN"
                    Return "Sql_Scalar_Function"
                Case "FS"
                    Return "Clr_Scalar_Function"
                Case "FT"
                    Return "Clr_Table_Valued_Function"
                Case "IF"
                    Return "Sql_Inline_Table_Valued_Function"
                Case "IT"
                    Return "Internal_Table"
                Case "P"
                    Return "Sql_Stored_Procedure"
                Case "PC"
                    Return "Clr_Stored_Procedure"
                Case "PG"
                    Return "Plan_Guide"
                Case "PK"
                    Return "Primary_Key_Constraint"
                Case "R"
                    Return "Rule"
                Case "RF"
                    Return "Replication_Filter_Procedure"
                Case "S"
                    Return "System_Table"
                Case "SN"
                    Return "Synonym"
                Case "SO"
                    Return "Sequence_Object"
                Case "SQ"
                    Return "Service_Queue"
                Case "TA"
                    Return "Clr_Trigger"
                Case "TF"
                    Return "Sql_Table_Valued_Function"
                Case "TR"
                    Return "Sql_Trigger"
                Case "TT"
                    Return "Table_Type"
                Case "U"
                    Return "User_Table"
                Case "UQ"
                    Return "Unique_Constraint"
                Case "V"
                    Return "View"
                Case "ET"
                    Return "External_Table"
                Case "ST"
                    Return "Stats_Tree"
                Case "EC"
                    Return "Edge_Constraint"
                Case "X"
                    Return "Extended_Stored_Procedure"
            End Select
        End If

        ' Reached for blank input and for any code not listed above.
        Return String.Empty

    End Function

    ''' <summary>
    ''' Maps a type shortcut (sys.objects codes, principal type descriptions and local codes such as
    ''' CO, SRV or JOB) to the DocumentedTypes value that GetObjectIdCount is queried with and that
    ''' the LinkByObjectIdAndType family uses as the link folder. Several codes share a value: FN,
    ''' FS, FT, IF and TF give Aggregate_Function, P, PC, RF and X give Stored_Procedure, and ET and
    ''' ST give View, so they link into the same folder.
    ''' </summary>
    Public Shared Function GenericResolveTypeShortcutToName(ByVal Type As String) As DocumentedTypes

        If Not String.IsNullOrEmpty(Type) Then

            ' Trimming lets padded codes such as "U " match, but the comparison itself is
            ' case-sensitive, so "u" falls to Not_A_Documented_Type.
            Type = Type.Trim
            Select Case Type
                Case "PRIMARY_Column"
                    Return DocumentedTypes.PRIMARY_Column
                Case "AF"
                    Return DocumentedTypes.Aggregate_Function
                Case "CO"
                    Return DocumentedTypes.Column
                Case "TTYPE"
                    Return DocumentedTypes.Table_Type
                Case "LT"
                    Return DocumentedTypes.Login
                Case "PR"
                    Return DocumentedTypes.Database_Principal
                Case "D"
                    Return DocumentedTypes.Default_Or_Default_Constraint
                Case "SRV"
                    Return DocumentedTypes.Server
                Case "F"
                    ' The code F resolves to User_Table; LinkByObjectIdAndTypeWithoutSchema relies
                    ' on this pairing when it adds an "s" to the folder name for F.
                    Return DocumentedTypes.User_Table
                Case "FN"
                    Return DocumentedTypes.Aggregate_Function
                Case "FS"
                    Return DocumentedTypes.Aggregate_Function
                Case "FT"
                    Return DocumentedTypes.Aggregate_Function
                Case "PKC"
                    Return DocumentedTypes.Primary_Key_Constraint
                Case "UQC"
                    Return DocumentedTypes.Unique_Constraint
                Case "IF"
                    Return DocumentedTypes.Aggregate_Function
                Case "FKC"
                    Return DocumentedTypes.Foreign_Key_Constraint
                Case "P"
                    Return DocumentedTypes.Stored_Procedure
                Case "PC"
                    Return DocumentedTypes.Stored_Procedure
                Case "JOB"
                    Return DocumentedTypes.SQL_Agent_Job
                Case "QUE"
                    Return DocumentedTypes.Service_Queue
                Case "R"
                    Return DocumentedTypes.Rule_Or_Check_Constraint
                Case "RF"
                    Return DocumentedTypes.Stored_Procedure
                Case "AR"
                    Return DocumentedTypes.Database_Role
                Case "DR"
                    Return DocumentedTypes.Database_Role
                Case "CER"
                    Return DocumentedTypes.Certificate
                Case "ASM"
                    Return DocumentedTypes.Assembly
                Case "XSC"
                    Return DocumentedTypes.Xml_Schema_Collection
                Case "SCH"
                    Return DocumentedTypes.Schema
                Case "SN"
                    Return DocumentedTypes.Synonym
                Case "SQ"
                    Return DocumentedTypes.Service_Queue
                Case "UDT"
                    Return DocumentedTypes.User_Defined_Type
                Case "TA"
                    Return DocumentedTypes.Trigger
                Case "TF"
                    Return DocumentedTypes.Aggregate_Function
                Case "TR"
                    Return DocumentedTypes.Trigger
                Case "U"
                    Return DocumentedTypes.User_Table
                Case "V"
                    Return DocumentedTypes.View
                Case "ET"
                    Return DocumentedTypes.View
                Case "ST"
                    Return DocumentedTypes.View
                Case "SQL_USER"
                    Return DocumentedTypes.Database_User
                Case "WINDOWS_USER"
                    Return DocumentedTypes.Database_User
                Case "WINDOWS_GROUP"
                    Return DocumentedTypes.Database_User
                Case "CERTIFICATE_MAPPED_USER"
                    Return DocumentedTypes.Database_User
                Case "ASYMMETRIC_KEY_MAPPED_USER"
                    Return DocumentedTypes.Database_User
                Case "EC"
                    Return DocumentedTypes.Edge_Constraint
                Case "X"
                    Return DocumentedTypes.Stored_Procedure
                Case "INTERNAL_TABLE"
                    Return DocumentedTypes.Internal_Table
                Case Else
                    ' Any unlisted code ends here, and the link builders treat this value as a
                    ' request for plain text instead of a link.
                    Return DocumentedTypes.Not_A_Documented_Type
            End Select

        Else

            ' Nothing and empty input are also treated as not documented instead of raising.
            Return DocumentedTypes.Not_A_Documented_Type

        End If

    End Function

    ''' <summary>
    ''' Maps a type code to the folder, relative to the documentation root, that holds pages of that
    ''' kind; each folder ends in a backslash so an id can be appended directly. No trimming is
    ''' done, so a padded code such as "U " gives an empty string unless the caller trims, as
    ''' LinkToColumn does. Synonyms are matched here as "SYN", unlike the SN code used by the name
    ''' lookups.
    ''' </summary>
    Public Shared Function GenericResolveTypeShortcutToPath(ByVal Type As String) As String

        Select Case Type
            Case "U"
                Return "Tables\Tables\"
            Case "EC"
                Return "Constraints\Edges\"
            Case "AF"
                Return "Objects\Functions\"
            Case "FN"
                Return "Objects\Functions\"
            Case "IF"
                Return "Objects\Functions\"
            Case "TF"
                Return "Objects\Functions\"
            Case "D"
                Return "Constraints\Default\"
            Case "FS"
                Return "Objects\Functions\"
            Case "FT"
                Return "Objects\Functions\"
            Case "PC"
                Return "Objects\Stored_Procedures\"
            Case "R"
                Return "Constraints\Rules\"
            Case "IT"
                Return "Tables\Tables\"
            Case "S"
                Return "Tables\Tables\"
            Case "SYN"
                Return "Objects\Synonyms\"
            Case "SQ"
                Return "Objects\Service_Queues\"
            Case "TA"
                Return "Triggers\"
            Case "TR"
                Return "Triggers\"
            Case "X"
                Return "Objects\Stored_Procedures\"
            Case "P"
                Return "Objects\Stored_Procedures\"
            Case Else
                ' Unknown codes give an empty folder, and GenericResolveLinkByTypeShortcut then
                ' produces "../../<id>.htm" with no folder part.
                Return ""
        End Select

    End Function

    ''' <summary>
    ''' Maps a type key held as a numeric string to a DocumentedTypes value; the keys are matched
    ''' exactly, without trimming. Several keys share a value, e.g. 314459272 and 306198842 both
    ''' give User_Table, and 306198727 and 306199323 both give View. Keys absent from the list, such
    ''' as 306199288, which only the path lookup below lists, give Not_A_Documented_Type.
    ''' </summary>
    Public Shared Function GenericResolveTypeNumberToName(ByRef type As String) As DocumentedTypes

        Select Case type 'Keep old lookup for currently existing Object_Id HashTable
            Case "314459272"
                Return DocumentedTypes.User_Table
            Case "306199242"
                Return DocumentedTypes.Aggregate_Function
            Case "306198460"
                Return DocumentedTypes.Edge_Constraint
            Case "306198070"
                Return DocumentedTypes.Stored_Procedure
            Case "306198558"
                Return DocumentedTypes.Default_Or_Default_Constraint
            Case "306198662"
                Return DocumentedTypes.Rule_Or_Check_Constraint
            Case "306199134"
                Return DocumentedTypes.Trigger
            Case "306198968"
                Return DocumentedTypes.Synonym
            Case "306198727"
                Return DocumentedTypes.View
            Case "306199052"
                Return DocumentedTypes.Internal_Table
            Case "306199323"
                Return DocumentedTypes.View
            Case "306199301"
                Return DocumentedTypes.Column
            Case "314459262"
                Return DocumentedTypes.PRIMARY_Column
            Case "306199218"
                Return DocumentedTypes.SQL_Agent_Job
            Case "306198842"
                Return DocumentedTypes.User_Table
            Case "306198428"
                Return DocumentedTypes.Credential
            Case "306199129"
                Return DocumentedTypes.Not_A_Documented_Type
            Case "306198105"
                Return DocumentedTypes.Table_Type
            Case "334459373"
                Return DocumentedTypes.Login
            Case "306199014"
                Return DocumentedTypes.User_Defined_Type
            Case "306198187"
                Return DocumentedTypes.Schema
            Case "306198882"
                Return DocumentedTypes.Primary_Key_Constraint
            Case "306198810"
                Return DocumentedTypes.Database_Role
            Case "306199407"
                Return DocumentedTypes.Foreign_Key_Constraint
            Case "306199455"
                Return DocumentedTypes.Database_Principal
            Case "306198301"
                Return DocumentedTypes.Xml_Schema_Collection
            Case "306198349"
                Return DocumentedTypes.Assembly
            Case "306199561"
                Return DocumentedTypes.Certificate
            Case "306198623"
                Return DocumentedTypes.Unique_Constraint
            Case Else
                Return DocumentedTypes.Not_A_Documented_Type
        End Select

    End Function

    ''' <summary>
    ''' Companion to GenericResolveTypeNumberToName keyed by the same numeric strings, returning the
    ''' folder for each kind. BuildATreeBranch uses the name lookup for the documented count and
    ''' this one for the link, so a key needs an entry in both; e.g. 306199052 is Internal_Table
    ''' there and Tables\Internal\ here.
    ''' </summary>
    Public Shared Function GenericResolveTypeNumberToTypePath(ByRef type As String) As String

        Select Case type 'Keep old lookup for currently existing Object_Id HashTable
            Case "314459272"
                Return "Tables\Tables\"
            Case "306199242"
                Return "Objects\Functions\"
            Case "306198460"
                Return "Constraints\Edges\"
            Case "306198070"
                Return "Objects\Stored_Procedures\"
            Case "306198558"
                Return "Constraints\Default\"
            Case "306198662"
                Return "Constraints\Rules\"
            Case "306199134"
                Return "Triggers\"
            Case "306199288"
                ' This key appears only in this lookup, and its folder is empty.
                Return String.Empty
            Case "306198968"
                Return "Objects\Synonyms\"
            Case "306198727"
                ' Both view keys share Objects\Views\, just as both resolve to View in the name
                ' lookup.
                Return "Objects\Views\"
            Case "306199052"
                Return "Tables\Internal\"
            Case "306199323"
                Return "Objects\Views\"
            Case "306199301"
                Return "Columns\"
            Case "314459262"
                Return "Columns\Primary\"
            Case "306199218"
                Return "SQL_Jobs\"
            Case "306198842"
                Return "Tables\Tables\"
            Case "306198428"
                Return "Credentials\"
            Case "306199129"
                'Not currently documented IE. doesn't require a link
                Return String.Empty
            Case "306198105"
                Return "Types\Table_Types\"
            Case "334459373"
                Return "Logins\"
            Case "306199014"
                Return "Types\User_Defined\"
            Case "306198187"
                Return "Schemas\"
            Case "306198882"
                Return "Constraints\Primary_Keys\"
            Case "306198810"
                Return "Database_Roles\"
            Case "306199407"
                Return "Constraints\Foreign_Keys\"
            Case "306199455"
                Return "Database_Principals\"
            Case "306198301"
                Return "Types\Xml_Schema_Collections\"
            Case "306198349"
                Return "Assemblies\"
            Case "306199561"
                Return "Certificates\"
            Case "306198623"
                Return "Constraints\Unique_Constraints\"
            Case Else
                Return String.Empty
        End Select

    End Function

    ''' <summary>
    ''' Builds a link two folders up from a numeric type key; only the folder Tables\Tables\ takes a
    ''' column suffix. e.g. key 314459272, object 42, column 3 gives "../../Tables\Tables\42.3.htm",
    ''' while any other folder ignores column_id.
    ''' </summary>
    Public Shared Function GenericResolveLinkByTypeName(ByVal type As String, ByVal object_id As String, Optional ByVal column_id As String = "") As String

        Dim _path As String = GenericResolveTypeNumberToTypePath(type)

        ' And evaluates both sides, which does no harm because neither has side effects; an empty
        ' column_id gives the plain object page.
        If _path.Equals("Tables\Tables\") And Not String.IsNullOrEmpty(column_id) Then

            Return String.Format("../../{0}{1}.{2}.htm", _path, object_id, column_id)

        Else

            ' An unknown key gives an empty folder and so "../../<object_id>.htm".
            Return String.Format("../../{0}{1}.htm", _path, object_id)

        End If

    End Function

    'Type of objects that are mentioned in pages they are not documented
    'Columns,tables,types
    'As [Columns],[Types of Tables],[Types of Columns] are not documented this lookup is being used for the link
    Public Shared Function GenericResolveLinkByTypeShortcut(ByVal type As String, ByVal object_id As String, Optional ByVal column_id As String = "") As String

        ' Same scheme as GenericResolveLinkByTypeName, keyed by type shortcut; the path lookup
        ' does not trim, so the code must arrive trimmed. e.g. type "U", object 42, column 3 gives
        ' "../../Tables\Tables\42.3.htm".
        Dim _path As String = GenericResolveTypeShortcutToPath(type)

        ' IT and S also resolve to Tables\Tables\, so they take the column suffix too.
        If _path.Equals("Tables\Tables\") And Not String.IsNullOrEmpty(column_id) Then

            Return String.Format("../../{0}{1}.{2}.htm", _path, object_id, column_id)

        Else

            Return String.Format("../../{0}{1}.htm", _path, object_id)

        End If

    End Function

    ''' <summary>
    ''' Builds a tree based on the root id passed
    ''' </summary>
    ''' <param name="rootId"></param>
    ''' <param name="Queues"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BuildATree(ByVal objectsThatDependOnTableRows As Dictionary(Of Int32, ResultSet),
                                      ByVal rootId As String,
                                      ByVal Queues As QueryList,
                                      ByVal _Documenter As DocumenterHtml,
                                      Optional ByVal id As String = "1"
                                      ) As XElement

        ' Builds a nested <ol> of the objects that depend on rootId from rows in which each row's
        ' relative_id names its parent in the tree. Each row becomes an ObjectElement and the root
        ' row is taken out of the pool. BuildATreeBranch walks the pool into <node> elements, and
        ' ReturnXElementWithDescendantsOptionallyPointingBackToParent turns them into li/ol
        ' markup. With the DocumentDependencies switch off, only a fixed message span is returned.
        If Not TestSwiches.DocumenterSwitches.DocumentDependencies Then

            Dim result As XElement
            result = <span>No dependencies detected.</span>
            Return result

        End If

        Dim AllGuids As List(Of DocumenterHelper.ObjectElement)
        Dim RootElement As DocumenterHelper.ObjectElement
        Dim Roots As IEnumerable(Of DocumenterHelper.ObjectElement)

        ' Each result set must supply object_id, relative_id, object_schema, object_name and type,
        ' and a fresh Guid is stored on each element. ToList fixes the instances, so the processed
        ' flags set during the walk stay on these same objects instead of being lost on
        ' re-enumeration.
        AllGuids = (From results In objectsThatDependOnTableRows.Values
                  Let object_id = results("object_id")
                  Let relative_id = results("relative_id")
                  Let NewGuid = Guid.NewGuid().ToString()
                  Let object_schema = results("object_schema")
                  Let object_name = results("object_name")
                  Let type = results("type")
                  Select New DocumenterHelper.ObjectElement() With {.object_id = object_id, .relative_id = relative_id, .guid = NewGuid,
                                                      .object_schema = object_schema, .object_name = object_name, .type = type}).ToList()

        RootElement = Nothing
        ' Roots collects every row whose object_id is rootId by string equality, so rootId must be
        ' formatted like the rows' ids, e.g. "42" and not " 42".
        Roots = (From objects In AllGuids
                Where objects.object_id = rootId
                Select objects).ToList()
        ' ToList never returns Nothing, so the real cases are zero, one or several matches; with
        ' zero, RootElement stays Nothing.
        If Not Roots Is Nothing Then

            If Roots.Count = 1 Then

                RootElement = Roots.FirstOrDefault()

            End If


            If Roots.Count > 1 Then

                'There is more than one root, meaning there are multiple objects which are dependent 
                '  upon the Table with rows.  In each instance, the object stays the same but the
                '  column_id differs.  Because all tables contain a primary key, the object will 
                '  point to itself more than once in each directed graph, so we will need to find
                '  the element where the column_id is the same as its' object_id on the root element.
                RootElement = (From objects In Roots
                        Where objects.object_id = objects.relative_id
                        Select objects).FirstOrDefault()

            End If

        End If

        ' Removing the root keeps BuildATreeBranch from offering it as its own child; Remove with
        ' a Nothing root or an element not in the list just returns False.
        If AllGuids.Count > 0 Then

            AllGuids.Remove(RootElement)

        End If


        Dim TreeResult As XElement
        Dim ChildResult As XElement
        ' A Nothing root makes BuildATreeBranch return Nothing, which skips the wrapper below and
        ' makes this method return Nothing.
        TreeResult = BuildATreeBranch(AllGuids, RootElement, _Documenter)
        If Not TreeResult Is Nothing Then

            ' The outer <ol> carries the caller's id (default "1"), and the highest-call flag
            ' makes the root the first <li>, linked when documented, with its dependants nested
            ' under it.
            ChildResult = New XElement("ol", New XAttribute("id", id), ReturnXElementWithDescendantsOptionallyPointingBackToParent(TreeResult, True))
            Return ChildResult

        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Converts the &lt;node&gt; tree from BuildATreeBranch into HTML list markup, reading each
    ''' node's Name and link attributes, which BuildATreeBranch always sets (link may be empty). A
    ''' node with children becomes an &lt;li&gt; holding an &lt;ol&gt; of its children when
    ''' highestCall is True, or just that bare &lt;ol&gt; when False. A leaf becomes a single
    ''' &lt;li&gt;, linked when its link is non-empty.
    ''' </summary>
    Private Shared Function ReturnXElementWithDescendantsOptionallyPointingBackToParent(ByVal result As XElement, ByVal highestCall As Boolean) As XElement

        If result.HasElements Then
            'The result has 2 children: 
            '  * The element < li >, which contains the self-referencing link (optional), and then the container for all children < ol >
            '  * The < ol > element, which contains 0 - n child elements.

            Dim MyResult As XElement = Nothing

            If highestCall Then

                'Because this is a highest call, we want to follow the path back to itself.  In all lower recursively called calls,
                '  we will not follow the path back from an element to each child.
                If Not String.IsNullOrEmpty(result.Attribute("link").Value) Then

                    MyResult = New XElement("li", New XElement("a", New XAttribute("href", result.Attribute("link").Value), result.Attribute("Name").Value))

                Else

                    MyResult = New XElement("li", result.Attribute("Name").Value)

                End If

            End If


            ' Gathers one converted entry per child <node>, in document order.
            Dim result_children As XElement = New XElement("ol")

            'Iterate the children of this element
            For Each child As XElement In result.Elements()

                Dim result_children_child_child As XElement = Nothing

                'If the child element has children, return it with a link back to itself
                If child.HasElements Then

                    ' A child with its own dependants is rendered as a full <li> with a nested
                    ' <ol>, so depth in the markup follows depth in the node tree; e.g. A→B→C
                    ' becomes li A > ol > li B > ol > li C.
                    result_children_child_child = ReturnXElementWithDescendantsOptionallyPointingBackToParent(child, True)

                Else

                    result_children_child_child = ReturnXElementWithDescendantsOptionallyPointingBackToParent(child, False)

                End If

                result_children.Add(result_children_child_child)

            Next

            If highestCall Then

                'This is the highest call, so add the containers and return the highest result.
                MyResult.Add(result_children)
                Return MyResult

            End If

            'Otherwise, simply quit and return the lowest call.
            Return result_children

        Else

            'Simply return the object with the name converted to a link.
            'Because there is only one { [li] > [A link to self]< } node
            '  the highest call will never have children. 
            If Not String.IsNullOrEmpty(result.Attribute("link").Value) Then

                Return New XElement("li", New XElement("a", New XAttribute("href", result.Attribute("link").Value), result.Attribute("Name").Value))

            Else

                Return New XElement("li", result.Attribute("Name").Value)

            End If

        End If

    End Function

    ''' <summary>
    ''' Recursively builds the &lt;node&gt; for parent_Element and its dependants from the shared
    ''' pool TheBigGraph; a child is any element whose relative_id equals the parent's object_id.
    ''' The processed flag on the shared instances is what stops an element being placed twice. It
    ''' is set on chosen children before recursing and on the parent after its loop, so each call
    ''' changes state that every later call sees.
    ''' </summary>
    Private Shared Function BuildATreeBranch(ByVal TheBigGraph As List(Of ObjectElement), _
                                             ByVal parent_Element As ObjectElement, _
                                             ByVal _Documenter As DocumenterHtml) As XElement

        Try

            If Not parent_Element Is Nothing Then

                Dim self_reference As String = String.Empty

                ' The type is resolved through the numeric-key lookup, so the rows must carry
                ' those keys rather than sys.objects codes; an unknown key gives
                ' Not_A_Documented_Type.
                Dim resolveType As DocumentedTypes = DocumenterHelper.GenericResolveTypeNumberToName(parent_Element.type)
                Dim ObjectCount As Integer = _Documenter.QueriesProxy.GetObjectIdCount(resolveType, parent_Element.object_id)
                ' Only objects the proxy reports as documented get a link; otherwise link stays
                ' empty and the list shows plain text.
                If ObjectCount > 0 Then
                    self_reference = DocumenterHelper.GenericResolveLinkByTypeName(parent_Element.type, parent_Element.object_id, String.Empty)
                End If

                Dim object_name As String = parent_Element.object_schema & "." & parent_Element.object_name
                ' Without a schema the name stands alone, e.g. "Orders" instead of "dbo.Orders".
                If String.IsNullOrEmpty(parent_Element.object_schema) Then object_name = parent_Element.object_name
                ' ObjectId and RelativeId are carried along, but only Name and link are read back
                ' when the markup is produced.
                Dim parent_result As XElement = New XElement("node", New XAttribute("Name", object_name), New XAttribute("ObjectId", parent_Element.object_id), New XAttribute("RelativeId", parent_Element.relative_id), New XAttribute("link", self_reference))

                'This should iterate through the list of all children of parent_Element
                For Each child As ObjectElement In TheBigGraph

                    ' Elements already placed in the tree, or marked while resolving duplicate
                    ' rows, are skipped.
                    If child.processed Then Continue For

                    'Find all of the children for this parent, if there are any children returned for this parent
                    '  then iterate through each one, checking it for children, and so on...
                    Dim children As List(Of ObjectElement) = Nothing

                    ' A child of this parent is found by its relative_id; the follow-up query
                    ' gathers every row for that child object, since one object can appear several
                    ' times with different relative_ids.
                    If child.relative_id.Equals(parent_Element.object_id) Then
                        Dim child_object_id As String = child.object_id
                        children = (From objects In TheBigGraph
                                Where objects.object_id.Equals(child_object_id)
                                Select objects).ToList()
                    End If

                    ' Elements that are not children of this parent leave children as Nothing and
                    ' are passed over.
                    If children Is Nothing Then Continue For

                    If children.Count = 0 Then
                        'There are no children for this parent, so we will take
                        '  the child itself, add it to the result and exit.
                        child.processed = True
                        ' Returning here ends the scan for this parent at once, without marking
                        ' the parent processed.
                        Return parent_result
                    End If

                    If children.Count = 1 Then
                        Dim first_child As ObjectElement = children(0)
                        ' With a single row for the child object it is marked before recursing, so
                        ' deeper calls cannot pick it up again.
                        first_child.processed = True

                        parent_result.Add(BuildATreeBranch(TheBigGraph, first_child, _Documenter))

                    Else

                        If children.Count > 1 Then

                            ' With several rows for the child object, all are marked processed so
                            ' later iterations skip them, and the row whose relative_id is this
                            ' parent's id is the one followed; if more than one matches, the last
                            ' wins.
                            Dim correct_child As ObjectElement = Nothing

                            For Each sub_child As ObjectElement In children

                                sub_child.processed = True

                                If sub_child.relative_id.Equals(parent_Element.object_id) Then

                                    correct_child = sub_child

                                End If

                            Next

                            ' Only that one row is recursed into, so an object gets one branch
                            ' under each parent however many rows it has.
                            parent_result.Add(BuildATreeBranch(TheBigGraph, correct_child, _Documenter))

                        End If

                    End If

                Next

                ' Marking the parent after its loop keeps it out of later scans where it appears
                ' as someone else's child.
                parent_Element.processed = True
                Return parent_result

            End If

        Catch ex As Exception
            Throw ex
        End Try

        ' Reached only when parent_Element is Nothing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Turns the text "true" or "false", in any letter case, into the shared image element for that
    ''' value at the given level. Levels outside 1–4 fall back to level 1, and empty or any other
    ''' text gives Nothing. The permission row builders pass "true" with level 3 and call ToString
    ''' on the result to splice its markup into their strings.
    ''' </summary>
    Public Shared Function ReturnTrueFalseImage(ByRef value As String,
                                             ByVal level As Integer) As XElement

        If String.IsNullOrEmpty(value) Then Return Nothing

        ' e.g. "True" at level 2 gives TrueImageLevel2, and "TRUE" at level 9 gives
        ' TrueImageLevel1.
        If value.ToLower() = "true" Then
            Select Case level
                Case 1
                    Return XmlSharedElements.TrueImageLevel1
                Case 2
                    Return XmlSharedElements.TrueImageLevel2
                Case 3
                    Return XmlSharedElements.TrueImageLevel3
                Case 4
                    Return XmlSharedElements.TrueImageLevel4
                Case Else
                    Return XmlSharedElements.TrueImageLevel1
            End Select
        End If

        If value.ToLower() = "false" Then
            Select Case level
                Case 1
                    Return XmlSharedElements.FalseImageLevel1
                Case 2
                    Return XmlSharedElements.FalseImageLevel2
                Case 3
                    Return XmlSharedElements.FalseImageLevel3
                Case 4
                    Return XmlSharedElements.FalseImageLevel4
                Case Else
                    Return XmlSharedElements.FalseImageLevel1
            End Select
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Links a principal name to "../../Logins/&lt;principalId&gt;.htm" when ObjectSelectorStorage
    ''' counts at least one documented Server_Principals entry with that id; otherwise the name is
    ''' returned as text in a span.
    ''' </summary>
    Public Shared Function LinkByLogin(ByRef principalId As String,
                                        ByRef principalType As String,
                                        ByRef principalName As String,
                                        ByRef QueriesProxy As Hack) As XElement

        Dim ObjectCount As Integer

        ObjectCount = ObjectSelectorStorage.Instance.GetObjectIdCount("Server_Principals", DocumentedTypes.Server_Principal, principalId)

        If ObjectCount = 0 Then Return New XElement("span", New XText(principalName))

        ' The embedded expressions are escaped by LINQ to XML, so names containing &, < or quotes
        ' still produce well-formed markup.
        Dim LoginLink As XElement = <a href=<%= "../../Logins/" & principalId & ".htm" %>><span><%= principalName %></span></a>

        Return LoginLink

    End Function

    ''' <summary>
    ''' Same lookup as LinkByLogin with a depth set by Level, one "../" per level, e.g. Level 3 and
    ''' id 7 give "../../../Logins/7.htm". An empty or Nothing loginId gives Nothing rather than a
    ''' span, so callers must allow for a missing element.
    ''' </summary>
    Public Shared Function LinkToLogin(ByRef loginId As String, _
                                 ByRef loginName As String, _
                                 Optional ByRef Level As Integer = 2) As XElement

        If String.IsNullOrEmpty(loginId) Then Return Nothing

        Dim ObjectCount As Integer = ObjectSelectorStorage.Instance.GetObjectIdCount("Server_Principals", DocumentedTypes.Server_Principal, loginId)

        If ObjectCount = 0 Then
            Return New XElement("span", New XText(loginName))
        End If

        Dim length As Integer
        Dim myRelative As String = String.Empty

        ' Level 0 or below skips the loop, giving "Logins/<id>.htm" relative to the current
        ' folder.
        For length = 1 To Level

            myRelative = myRelative & "../"

        Next

        Dim result As XElement = <a href=<%= myRelative & "Logins/" & loginId & ".htm" %>><span><%= loginName %></span></a>

        Return result
    End Function

    ''' <summary>
    ''' Links a column to its page "&lt;objectId&gt;.&lt;columnId&gt;.htm" inside the folder for its
    ''' parent object's type, or shows just the column name when the parent is not counted as
    ''' documented. The type code is trimmed and resolved twice, once to a DocumentedTypes value for
    ''' the count and once to a folder. e.g. type "U ", object 42, column 3, level 2 gives
    ''' "../../Tables\Tables\42.3.htm"; PutInH5 wraps either result in an &lt;h5&gt;.
    ''' </summary>
    Public Shared Function LinkToColumn(ByRef objectId As String,
                                        ByRef columnId As String,
                                        ByRef columnName As String,
                                        ByRef objectType As String,
                                        ByRef QueriesProxy As Hack,
                                        Optional ByVal PutInH5 As Boolean = True,
                                        Optional level As Integer = 2) As XElement

        Dim typeName As DocumentedTypes

        ' objectType must not be Nothing, since Trim is called on it directly.
        typeName = GenericResolveTypeShortcutToName(objectType.Trim())
        Dim typePath As String = String.Empty

        typePath = GenericResolveTypeShortcutToPath(objectType.Trim())

        ' The count is asked about the parent object's id, not the column, so a documented table
        ' makes all of its column links live.
        Dim ObjectCount As Integer = QueriesProxy.GetObjectIdCount(typeName, objectId)

        Dim length As Integer 'start the length at 1
        Dim myRelative As String = String.Empty

        For length = 1 To level

            myRelative = myRelative & "../"

        Next

        ' The text-only fallback keeps the same h5 or span wrapper choice, so the layout does not
        ' depend on whether the object is documented.
        If ObjectCount = 0 Then
            If PutInH5 Then
                Return New XElement("h5", New XText(columnName))
            Else
                Return New XElement("span", New XText(columnName))
            End If
        End If

        Dim fullPath = String.Format("{0}{1}{2}.{3}.htm", myRelative, typePath, objectId, columnId)
        Dim text = columnName

        If PutInH5 Then
            Return New XElement("h5", New XElement("a", New XText(text), New XAttribute("href", fullPath)))
        Else
            Return New XElement("a", New XText(text), New XAttribute("href", fullPath))
        End If

    End Function

    ''' <summary>
    ''' Links an owner principal to its database user or database role page, chosen by the
    ''' one-letter database principal type code, with Level "../" segments in front. S, U, G, C and
    ''' K are counted as Database_User and go to Database_Users/; A and R are counted as
    ''' Database_Role and go to Database_Roles/. Any other code, or a zero count, shows the name in
    ''' a span.
    ''' </summary>
    Public Shared Function LinkByOwner(ByRef principalId As String, _
                                       ByRef principalType As String, _
                                       ByRef principalName As String, _
                                       ByRef QueriesProxy As Hack, _
                                       Optional ByRef Level As Integer = 2) As XElement

        Dim element As XElement
        Dim doubledots As String = String.Empty

        Dim length As Integer
        ' e.g. Level 2, type "R" and id 5 give "../../Database_Roles/5.htm".
        For length = 1 To Level

            doubledots = doubledots & "../"

        Next
        ' Or evaluates every comparison; matching is exact and case-sensitive, so a padded or
        ' lower-case code falls through to the plain span.
        If principalType = "S" Or principalType = "U" Or principalType = "G" Or principalType = "C" Or principalType = "K" Then

            Dim ObjectCount As Integer
            ObjectCount = QueriesProxy.GetObjectIdCount(DocumentedTypes.Database_User, principalId)

            If ObjectCount > 0 Then

                element = New XElement("a", New XAttribute("href", doubledots & "Database_Users/" &
                         principalId & ".htm"), principalName)

            Else

                element = New XElement("span", principalName)

            End If

        Else

            If principalType = "A" Or principalType = "R" Then
                Dim ObjectCount As Integer
                ObjectCount = QueriesProxy.GetObjectIdCount(DocumentedTypes.Database_Role, principalId)

                If ObjectCount > 0 Then

                    element = New XElement("a", New XAttribute("href", doubledots & "Database_Roles/" & principalId & ".htm"), principalName)

                Else

                    element = New XElement("span", principalName)

                End If

            Else

                element = New XElement("span", principalName)

            End If

        End If

        Return element
    End Function

    ''' <summary>
    ''' Links a schema name to "Schemas/&lt;schemaId&gt;.htm", Level folders up, when the proxy
    ''' counts a documented schema with that id, and otherwise returns the name in a span; e.g.
    ''' Level 2 and id 1 give "../../Schemas/1.htm".
    ''' </summary>
    Public Shared Function LinkBySchema(ByRef schemaId As String, _
                                        ByRef schemaName As String, _
                                        ByRef QueriesProxy As Hack, _
                                        Optional ByRef Level As Integer = 2) As XElement
        Dim ObjectCount As Integer
        ObjectCount = QueriesProxy.GetObjectIdCount(DocumentedTypes.Schema, schemaId)

        If ObjectCount = 0 Then

            Return New XElement("span", schemaName)

        End If

        Dim strResult As String = String.Empty

        Dim length As Integer
        For length = 1 To Level

            strResult = strResult & "../"

        Next

        Return New XElement("a", New XAttribute("href", strResult & "Schemas/" &
                              schemaId & ".htm"), schemaName)
    End Function

    ''' <summary>
    ''' Usually used for  Links from constraints to
    '''   <list type="Bullet">
    '''     <item>Tables (only SysObjects are allowed to be actual links, as they are documented)</item>
    '''     <item>Check, Default, Extended Properties, Unique Constraints (none of these are documented)</item>
    '''   </list>
    ''' </summary>
    ''' <param name="objectId"></param>
    ''' <param name="objectType">This parameter is the type_desc of the table</param>
    ''' <param name="objectName"></param>
    ''' <param name="QueriesProxy"></param>
    ''' <param name="Level"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LinkByObjectIdAndType(ByRef objectId As String,
                                        ByRef objectType As String,
                                        ByRef objectName As String,
                                        ByRef schemaName As String,
                                        ByRef QueriesProxy As Hack,
                                        ByRef HasErrors As Boolean,
                                        ByRef ErrorHeader As String,
                                        ByRef ErrorMessage As String,
                                        Optional ByRef Level As Integer = 2) As XElement

        ' Builds a link for an object from its id, type code, name and schema, using the
        ' DocumentedTypes name as the folder. e.g. type "V ", id 42, schema "dbo", name "Orders"
        ' and Level 2 give "../../View/42.htm" labelled "dbo.Orders". The inputs are trimmed in
        ' place, and since they are ByRef the caller's variables are trimmed too. Any of the four
        ' being empty gives Nothing, an undocumented type or zero count gives the label in a span,
        ' and an exception sets HasErrors, is logged and gives Nothing.
        Dim ObjectCount As Integer

        Try

            ' A Nothing argument makes Trim throw, which the Catch turns into a logged error and a
            ' Nothing result.
            objectId = objectId.Trim()
            objectType = objectType.Trim()
            objectName = objectName.Trim()
            schemaName = schemaName.Trim()
            ' Objects without a schema must go through LinkByObjectIdAndTypeWithoutSchema, since
            ' an empty schemaName ends here with Nothing.
            If String.IsNullOrEmpty(objectId) Or String.IsNullOrEmpty(objectType) Or String.IsNullOrEmpty(objectName) Or String.IsNullOrEmpty(schemaName) Then
                Return Nothing
            End If

            Dim object_name As String = String.Empty

            If String.IsNullOrEmpty(schemaName) Then

                object_name = objectName

            Else

                object_name = schemaName & "." & objectName

            End If

            Dim documentedType As DocumentedTypes
            documentedType = GenericResolveTypeShortcutToName(objectType)
            ' Codes outside the shortcut lookup are never counted and appear only as text.
            If documentedType = DocumentedTypes.Not_A_Documented_Type Then
                Return <span><%= object_name %></span>
            End If


            ObjectCount = QueriesProxy.GetObjectIdCount(documentedType, objectId)

            If ObjectCount = 0 Then

                Return <span><%= object_name %></span>

            End If

            Dim link_string As String = String.Empty

            ' l is declared by the loop itself; Level 0 leaves the link relative to the current
            ' folder.
            For l = 1 To Level

                link_string += "../"

            Next

            Return <a href=<%= link_string & documentedType.ToString() & "/" & objectId & ".htm" %>><span><%= object_name %></span></a>

        Catch ex As Exception

            'Something went horrible wrong - the field probably doesn't exist or is null
            HasErrors = True
            ' HasErrors is set through ByRef so the caller can flag the page while the rest of its
            ' content is still produced.
            ErrorLogger.Log(New SqlDocException(ErrorHeader, ErrorMessage, ex))

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Variant of LinkByObjectIdAndType for permission rows that adds the kind of securable to the
    ''' label, e.g. "dbo.Orders (User_Table)". For the OBJECT_OR_COLUMN class the kind comes from
    ''' ResolveSysObjectsTypeToName on the type code; for other classes objectTypeName is shown as
    ''' given. Whether a link is made still depends on objectType through the shortcut lookup and
    ''' the proxy count.
    ''' </summary>
    Public Shared Function LinkByObjectIdAndTypeFromPrincipal(ByRef objectId As String,
                                        ByRef objectType As String,
                                        ByRef objectName As String,
                                        ByRef schemaName As String,
                                        ByRef objectClass As String,
                                        ByRef objectTypeName As String,
                                        ByRef QueriesProxy As Hack,
                                        ByRef HasErrors As Boolean,
                                        ByRef ErrorHeader As String,
                                        ByRef ErrorMessage As String,
                                        Optional ByRef Level As Integer = 2) As XElement

        Dim ObjectCount As Integer

        Try

            objectId = objectId.Trim()
            objectType = objectType.Trim()
            objectName = objectName.Trim()
            schemaName = schemaName.Trim()

            ' The same four fields are required as in LinkByObjectIdAndType; objectClass and
            ' objectTypeName are neither trimmed nor checked.
            If String.IsNullOrEmpty(objectId) Or String.IsNullOrEmpty(objectType) Or String.IsNullOrEmpty(objectName) Or String.IsNullOrEmpty(schemaName) Then
                Return Nothing
            End If

            Dim object_name As String = String.Empty

            If String.IsNullOrEmpty(schemaName) Then

                object_name = objectName

            Else

                object_name = schemaName & "." & objectName

            End If

            Dim type_name As String = String.Empty

            ' objectClass is compared exactly; ReturnPermissionsForPrincipal passes the class key
            ' it is iterating, so only the OBJECT_OR_COLUMN key takes this branch.
            If objectClass = "OBJECT_OR_COLUMN" Then

                type_name = ResolveSysObjectsTypeToName(objectType)

            Else

                type_name = objectTypeName

            End If

            ' With a code the sys.objects lookup does not know, the label ends in " ()", since
            ' that lookup returns an empty string.
            object_name = object_name + " (" + type_name + ")"

            Dim documentedType As DocumentedTypes
            documentedType = GenericResolveTypeShortcutToName(objectType)
            If documentedType = DocumentedTypes.Not_A_Documented_Type Then
                Return <span><%= object_name %></span>
            End If


            ObjectCount = QueriesProxy.GetObjectIdCount(documentedType, objectId)

            If ObjectCount = 0 Then

                Return <span><%= object_name %></span>

            End If


            Dim link_string As String = String.Empty

            For l = 1 To Level

                link_string += "../"

            Next

            Return <a href=<%= link_string & documentedType.ToString() & "/" & objectId & ".htm" %>><span><%= object_name %></span></a>

        Catch ex As Exception

            'Something went horrible wrong - the field probably doesn't exist or is null
            HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorHeader, ErrorMessage, ex))

        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Links info exists in the format Parent.Child (alias) - this function turns these types of links into parent.Child (aliasHttp)
    ''' </summary>
    ''' <param name="objectId"></param>
    ''' <param name="objectType"></param>
    ''' <param name="objectName"></param>
    ''' <param name="QueriesProxy"></param>
    ''' <param name="HasErrors"></param>
    ''' <param name="ErrorHeader"></param>
    ''' <param name="ErrorMessage"></param>
    ''' <param name="Level"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LinkByObjectIdAndTypeWithoutSchema(ByRef objectId As String,
                                        ByRef objectType As String,
                                        ByRef objectName As String,
                                        ByRef QueriesProxy As Hack,
                                        ByRef HasErrors As Boolean,
                                        ByRef ErrorHeader As String,
                                        ByRef ErrorMessage As String,
                                        Optional ByRef Level As Integer = 2) As XElement

        ' Variant of LinkByObjectIdAndType for objects shown without a schema: only id, type and
        ' name are required and the label is the name alone. For type "F" the folder is the
        ' DocumentedTypes name plus "s", so with F resolving to User_Table the link at Level 2 is
        ' "../../User_Tables/<id>.htm". Every other type uses the bare DocumentedTypes name.
        Dim ObjectCount As Integer

        Try

            objectId = objectId.Trim()
            objectType = objectType.Trim()
            objectName = objectName.Trim()

            ' An empty id, type or name still gives Nothing, and a Nothing one throws in Trim and
            ' is logged through the Catch.
            If String.IsNullOrEmpty(objectId) Or String.IsNullOrEmpty(objectType) Or String.IsNullOrEmpty(objectName) Then

                Return Nothing

            End If

            Dim documentedType As DocumentedTypes
            documentedType = GenericResolveTypeShortcutToName(objectType)

            If documentedType = DocumentedTypes.Not_A_Documented_Type Then

                Return <span><%= objectName %></span>

            End If


            ObjectCount = QueriesProxy.GetObjectIdCount(documentedType, objectId)

            If ObjectCount = 0 Then

                Return <span><%= objectName %></span>

            End If

            Dim link_string As String = String.Empty

            For l = 1 To Level

                link_string += "../"

            Next

            ' objectType was trimmed above, so a padded "F " also takes this branch.
            If objectType = "F" Then

                Return <a href=<%= link_string & documentedType.ToString() & "s/" & objectId & ".htm" %>><span><%= objectName %></span></a>

            Else

                Return <a href=<%= link_string & documentedType.ToString() & "/" & objectId & ".htm" %>><span><%= objectName %></span></a>

            End If

        Catch ex As Exception

            'Something went horrible wrong - the field probably doesn't exist or is null
            HasErrors = True
            ErrorLogger.Log(New SqlDocException(ErrorHeader, ErrorMessage, ex))

        End Try
        Return Nothing

    End Function

    ''' <summary>
    '''    Returned in the format hhmmss
    ''' </summary>
    ''' <param name="hhmmss"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertHHMMSSIntegerToReadableFormat(ByRef hhmmss As String) As String

        ' Turns an integer-style time such as "93000" into "09:30:00": the text is left-padded
        ' with zeros to six digits and parsed exactly as HHmmss. Empty input gives an empty
        ' string. Anything that does not parse, such as more than six digits, letters or an hour
        ' above 23, is caught and also gives an empty string.
        If String.IsNullOrEmpty(hhmmss) Then Return String.Empty

        Dim result As String = String.Empty
        Dim work_string As String = String.Empty
        ' The invariant culture keeps the parse independent of the machine's regional settings.
        Dim myCultureInfo As CultureInfo = CultureInfo.InvariantCulture

        'Pad hhmmss to 6 characters
        'convert to datetime
        'convert to hh:mm:ss

        work_string = hhmmss.PadLeft(6, "0"c)

        Try

            Dim result_date As DateTime = DateTime.ParseExact(work_string, "HHmmss", myCultureInfo)
            ' "HH" is the 24-hour clock, so 143000 gives "14:30:00" and 023000 gives "02:30:00".
            ' The fixed en-US culture keeps ':' as the separator on any machine.
            result = result_date.ToString("HH:mm:ss", New CultureInfo("en-US"))

        Catch ex As Exception

            Return String.Empty

        End Try

        Return result

    End Function

    ''' <summary>
    ''' Builds one table row per user in DistinctUsers, each pairing a linked owner name with that
    ''' user's permission grid for the object in r. Each user list holds the name at index 0, the
    ''' principal id at 1 and the principal type at 2, as passed to LinkByOwner. The object id is
    ''' read from r's column named columnName (object_id by default), and a missing column is logged
    ''' and flags HasErrors.
    ''' </summary>
    Public Shared Function ReturnObjectLevelPermissions(ByVal DistinctUsers As List(Of List(Of String)),
                                                        ByVal r As KeyValuePair(Of Integer, ResultSet),
                                                        ByVal objectLevelPermissionsListRows As Dictionary(Of Integer, ResultSet),
                                                        ByRef permissionColumns As List(Of String),
                                                        ByRef QueriesProxy As Hack,
                                                        ByRef HasErrors As Boolean,
                                                        ByRef ErrorHeader As String,
                                                        ByRef database As String,
                                                        ByRef server As String,
                                                        Optional ByVal columnName As String = "object_id") As List(Of XElement)

        Dim server_principals As List(Of XElement) = New List(Of XElement)

        If Not DistinctUsers Is Nothing AndAlso DistinctUsers.Count > 0 Then

            For Each user As List(Of String) In DistinctUsers

                Dim principalLink As XElement
                Dim element As XElement = New XElement("tr")
                Dim object_name As String = " "
                ' Level 2 is fixed here, so owner links assume the page sits two folders below the
                ' root.
                principalLink = DocumenterHelper.LinkByOwner(user(1), user(2), user(0), QueriesProxy, 2)
                Dim p2 As XElement = New XElement("div", object_name, principalLink)
                ' The grid is filtered by this user's name and the object id read from r, so every
                ' user row lists the same permissionColumns with that user's own states.
                Dim dataGridView1 As XElement = ReturnObjectLevelPermissionTable(user(0).ToString(), SqlDocQueries.ResultSetColumn.GetValue(ReturnPropertyValueOrSqlDocError(columnName, r, HasErrors, database, server, ErrorHeader), New DocumentationType() {}), objectLevelPermissionsListRows, permissionColumns, HasErrors, database, server, ErrorHeader)

                element.Add(p2)
                element.Add(dataGridView1)
                server_principals.Add(element)
            Next

            Return server_principals

        End If

        ' Reached when DistinctUsers is Nothing or empty, giving a single message span.
        server_principals.Add(<span>No permissions.</span>)

        Return server_principals

    End Function

    ''' <summary>
    ''' Groups a principal's permission rows by securable class and then by MajorId, producing one
    ''' table row per securable. Each row holds a link to the securable and a grid of the permission
    ''' names valid for its class, with grant, grant-with-grant and deny marks. A principal with no
    ''' rows gets a single message span instead.
    ''' </summary>
    Public Shared Function ReturnPermissionsForPrincipal(ByRef principalPermissions As IQueryable(Of PrincipalPermissionRow),
                                                            ByRef QueriesProxy As Hack,
                                                            ByRef HasErrors As Boolean,
                                                            ByRef ErrorHeader As String,
                                                            ByRef ErrorMessage As String,
                                                            ByRef database As String,
                                                            ByRef server As String) As List(Of XElement)

        Dim server_principals As List(Of XElement) = New List(Of XElement)

        ' Count runs the IQueryable here, and each later filter runs it again, so the source must
        ' be enumerable more than once.
        If principalPermissions.Count = 0 Then

            server_principals.Add(New XElement("span", New XText("Principal has no permissions.  That sucks..")))

            Return server_principals

        End If

        ' Maps each class header to the permission names shown for securables of that class; the
        ' order of each list is the row order in its grid.
        Dim principalsThatMapToHeaders As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

        Dim column_names_database As List(Of String) = New List(Of String)
        column_names_database.AddRange(New String() {"ALTER", "ALTER_ANY_APPLICATION_ROLE", "ALTER_ANY_ASSEMBLY", "ALTER_ANY_ASYMMETRIC_KEY",
             "ALTER_ANY_CERTIFICATE", "ALTER_ANY_CONTRACT", "ALTER_ANY_DATABASE_DDL_TRIGGER", "ALTER_ANY_DATABASE_EVENT_NOTIFICATION",
             "ALTER_ANY_DATASPACE", "ALTER_ANY_FULLTEXT_CATALOG", "ALTER_ANY_MESSAGE_TYPE", "ALTER_ANY_REMOTE_SERVICE_BINDING",
             "ALTER_ANY_ROLE", "ALTER_ANY_ROUTE", "ALTER_ANY_SCHEMA", "ALTER_ANY_SERVICE", "ALTER_ANY_SYMMETRIC_KEY",
             "ALTER_ANY_USER", "AUTHENTICATE", "BACKUP_DATABASE", "BACKUP_LOG", "CONTROL", "CHECKPOINT", "CONNECT",
             "CONNECT_REPLICATION", "CREATE_AGGREGATE", "CREATE_ASSEMBLY", "CREATE_ASYMMETRIC_KEY", "CREATE_CERTIFICATE",
             "CREATE_CONTRACT", "CREATE_DATABASE_DDL_EVENT_NOTIFICATION", "CREATE_DEFAULT", "CREATE_FULLTEXT_CATALOG",
             "CREATE_FUNCTION", "CREATE_MESSAGE_TYPE", "CREATE_PROCEDURE", "CREATE_QUEUE", "CREATE_REMOTE_SERVICE_BINDING",
             "CREATE_ROLE", "CREATE_ROUTE", "CREATE_RULE", "CREATE_SCHEMA", "CREATE_SERVICE", "CREATE_SYMMETRIC_KEY",
             "CREATE_SYNONYM", "CREATE_TABLE", "CREATE_TYPE", "CREATE_VIEW", "CREATE_XML_SCHEMA_COLLECTION",
             "ALTER_ANY_DATABASE_AUDIT", "DELETE", "EXECUTE", "INSERT", "REFERENCES", "SELECT", "SHOWPLAN",
             "SUBSCRIBE_QUERY_NOTIFICATIONS", "TAKE_OWNERSHIP", "UPDATE", "VIEW_DEFINITION", "VIEW_DATABASE_STATE"})
        principalsThatMapToHeaders.Add("Database", column_names_database)

        Dim column_names_object As List(Of String) = New List(Of String)
        column_names_object.AddRange(New String() {"ALTER", "CONTROL", "DELETE", "EXECUTE", "INSERT", "RECEIVE",
             "REFERENCES", "SELECT", "TAKE_OWNERSHIP", "UPDATE", "VIEW_CHANGE_TRACKING", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Objects", column_names_object)

        Dim column_names_schema As List(Of String) = New List(Of String)
        column_names_schema.AddRange(New String() {"ALTER", "CONTROL", "DELETE", "EXECUTE", "INSERT",
             "REFERENCES", "SELECT", "TAKE_OWNERSHIP", "UPDATE", "VIEW_CHANGE_TRACKING", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Schemas", column_names_schema)

        Dim column_names_database_principal As List(Of String) = New List(Of String)
        column_names_database_principal.AddRange(New String() {"ALTER", "CONTROL", "IMPERSONATE", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Database_Principals", column_names_database_principal)

        Dim column_names_assembly As List(Of String) = New List(Of String)
        column_names_assembly.AddRange(New String() {"ALTER", "CONTROL", "EXECUTE", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Assemblies", column_names_assembly)

        Dim column_names_type As List(Of String) = New List(Of String)
        column_names_type.AddRange(New String() {"ALTER", "CONTROL", "EXECUTE", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Types", column_names_type)

        Dim column_names_xml_schema_collection As List(Of String) = New List(Of String)
        column_names_xml_schema_collection.AddRange(New String() {"ALTER", "CONTROL", "EXECUTE", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Xml_Schema_Collections", column_names_xml_schema_collection)

        Dim column_names_message_type As List(Of String) = New List(Of String)
        column_names_message_type.AddRange(New String() {"ALTER", "CONTROL", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Message_Types", column_names_message_type)

        Dim column_names_service_contract As List(Of String) = New List(Of String)
        column_names_service_contract.AddRange(New String() {"ALTER", "CONTROL", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Service_Contracts", column_names_service_contract)

        Dim column_names_service As List(Of String) = New List(Of String)
        column_names_service.AddRange(New String() {"ALTER", "CONTROL", "SEND", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Services", column_names_service)

        Dim column_names_remote_service_binding As List(Of String) = New List(Of String)
        column_names_remote_service_binding.AddRange(New String() {"ALTER", "CONTROL", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Remote_Service_Bindings", column_names_remote_service_binding)

        Dim column_names_route As List(Of String) = New List(Of String)
        column_names_route.AddRange(New String() {"ALTER", "CONTROL", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Routes", column_names_route)

        Dim column_names_fulltext_catalog As List(Of String) = New List(Of String)
        column_names_fulltext_catalog.AddRange(New String() {"ALTER", "CONTROL", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Fulltext_Catalogs", column_names_fulltext_catalog)

        Dim column_names_symmetric_key As List(Of String) = New List(Of String)
        column_names_symmetric_key.AddRange(New String() {"ALTER", "CONTROL", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Symmetric_Keys", column_names_symmetric_key)

        Dim column_names_certificate As List(Of String) = New List(Of String)
        column_names_certificate.AddRange(New String() {"ALTER", "CONTROL", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Certificates", column_names_certificate)

        Dim column_names_asymmetric_key As List(Of String) = New List(Of String)
        column_names_asymmetric_key.AddRange(New String() {"ALTER", "CONTROL", "REFERENCES", "TAKE_OWNERSHIP", "VIEW_DEFINITION"})
        principalsThatMapToHeaders.Add("Asymmetric_Keys", column_names_asymmetric_key)

        ' Maps the ClassId values found in the rows to the headers above; some keys are class
        ' descriptions such as OBJECT_OR_COLUMN, others numeric strings, and rows whose ClassId
        ' matches no key are never shown.
        Dim classHeaders As Dictionary(Of String, String) = New Dictionary(Of String, String)
        classHeaders.Add("306199242", "Database")
        classHeaders.Add("OBJECT_OR_COLUMN", "Objects")
        classHeaders.Add("314459272", "Schemas")
        classHeaders.Add("306198070", "Database_Principals")
        classHeaders.Add("ASSEMBLY", "Assemblies")
        classHeaders.Add("306198558", "Types")
        classHeaders.Add("XML_SCHEMA_COLLECTION", "Xml_Schema_Collections")
        classHeaders.Add("MESSAGE_TYPE", "Message_Types")
        classHeaders.Add("SERVICE_CONTRACT", "Service_Contracts")
        classHeaders.Add("SERVICE", "Services")
        classHeaders.Add("REMOTE_SERVICE_BINDING", "Remote_Service_Bindings")
        classHeaders.Add("ROUTE", "Routes")
        classHeaders.Add("FULLTEXT_CATALOG", "Fulltext_Catalogs")
        classHeaders.Add("SYMMETRIC_KEY", "Symmetric_Keys")
        classHeaders.Add("CERTIFICATE", "Certificates")
        classHeaders.Add("ASYMMETRIC_KEY", "Asymmetric_Keys")

        ' The outer loop groups the output, so all securables of one class are emitted before
        ' those of the next class.
        For Each principalClassId As String In classHeaders.Keys

            Dim principals = From rows In principalPermissions Where rows.ClassId = principalClassId Select rows

            If principals.Count() > 0 Then

                ' Distinct MajorId values give one row per securable, so several permission rows
                ' on the same object collapse into one grid.
                Dim soIdentitiesGroupedByMajorId = (From r In principals Select r.MajorId).Distinct()

                For Each majorIdString As String In soIdentitiesGroupedByMajorId

                    Dim principalsByMajorId = From r In principals Where r.MajorId = majorIdString Select r
                    ' The first row of the group supplies the id, type, name and schema for the
                    ' heading link.
                    Dim first As PrincipalPermissionRow = (From r In principalsByMajorId Where r.MajorId = majorIdString Select r).First()
                    Dim grouping As XElement = New XElement("tr")
                    Dim object_name As String = " "
                    ' Level 2 is fixed, and the class key is passed as objectClass so
                    ' OBJECT_OR_COLUMN rows get their sys.objects kind in the label.
                    Dim objectLink As XElement = LinkByObjectIdAndTypeFromPrincipal(first.MajorId, first.TypeShortcut, first.ObjectName, first.SchemaName, principalClassId, first.TypeDesc, QueriesProxy, HasErrors, ErrorHeader, ErrorMessage, 2)
                    Dim heading As XElement = New XElement("div", object_name, objectLink)
                    grouping.Add(heading)
                    ' classHeaders turns the ClassId into a header, and principalsThatMapToHeaders
                    ' turns the header into the permission names to list; every header above has a
                    ' list.
                    Dim columnListByClass As List(Of String) = principalsThatMapToHeaders(classHeaders(principalClassId))
                    ' A failure inside the grid is logged and gives Nothing, and adding Nothing to
                    ' the row leaves only the heading.
                    Dim returnPermissionCells As XElement = ReturnPrincipalPermissions(principalsByMajorId, columnListByClass, HasErrors, ErrorHeader, ErrorMessage, database, server)
                    grouping.Add(returnPermissionCells)
                    server_principals.Add(grouping)

                Next

            End If

        Next

        Return server_principals

    End Function

    ''' <summary>
    ''' Builds a fixed grid of the column-level permissions SELECT, REFERENCES and UPDATE, one row
    ''' each, by concatenating XML text and parsing it once at the end.
    ''' </summary>
    Private Shared Function ReturnColumnPermissionsForPrincipal(ByRef DatabaseUserColumnPermissions As IQueryable(Of ObjectColumnPermissionRow)) As XElement

        Dim table_xml As String = String.Empty
        table_xml += "<table class='DataTable'>"
        table_xml += "<tr>"
        table_xml += "<th>Permission</th>"
        table_xml += "<th>Grantor</th>"
        table_xml += "<th>Grant</th>"
        table_xml += "<th>Grant_With_Grant</th>"
        table_xml += "<th>Deny</th>"
        table_xml += "</tr>"

        ' Only these three permissions appear, in this order, whatever the rows contain; other
        ' permission names are ignored.
        Dim permissionsForColumns As String() = {"SELECT", "REFERENCES", "UPDATE"}

        For Each permission As String In permissionsForColumns

            table_xml += ReturnObjectPermissions(permission, DatabaseUserColumnPermissions)

        Next

        table_xml += "</table>"
        ' Each spliced value is either a fixed word, a grantor escaped through XText, or the
        ' markup of an XElement, which keeps the text parseable.
        Dim xresult As XElement = XElement.Parse(table_xml)
        Return xresult

    End Function

    ''' <summary>
    ''' Same grid as the overload above, built from PrincipalColumnPermissionRow rows.
    ''' </summary>
    Private Shared Function ReturnColumnPermissionsForPrincipal(ByRef DatabaseUserColumnPermissions As IQueryable(Of PrincipalColumnPermissionRow)) As XElement

        Dim table_xml As String = String.Empty
        table_xml += "<table class='DataTable'>"
        table_xml += "<tr>"
        table_xml += "<th>Permission</th>"
        table_xml += "<th>Grantor</th>"
        table_xml += "<th>Grant</th>"
        table_xml += "<th>Grant_With_Grant</th>"
        table_xml += "<th>Deny</th>"
        table_xml += "</tr>"

        Dim permissionsForColumns As String() = {"SELECT", "REFERENCES", "UPDATE"}

        For Each permission As String In permissionsForColumns

            table_xml += ReturnObjectPermissions(permission, DatabaseUserColumnPermissions)

        Next

        table_xml += "</table>"
        Dim xresult As XElement = XElement.Parse(table_xml)
        Return xresult

    End Function

    ''' <summary>
    ''' Returns one &lt;tr&gt; string for a single permission: the name, the grantor, and an image
    ''' in the Grant, Grant_With_Grant or Deny cell chosen by the state letter G, W or D. All rows
    ''' are scanned and the last one whose PermissionName equals the upper-cased name decides, so
    ''' with duplicates the later row's grantor and state are shown.
    ''' </summary>
    Private Shared Function ReturnObjectPermissions(ByRef permission As String,
                                                    ByRef DatabaseUserObjectPermissions As IQueryable(Of ObjectColumnPermissionRow)) As String

        Dim tr_front As String = "<tr>"
        Dim tr_back As String = "</tr>"
        Dim tdString As String = "<td>"
        Dim td_back As String = "</td>"
        Dim td As String = "<td></td>"
        Dim result As String = String.Empty
        Dim Grantor As String = String.Empty
        Dim permissionState As String = String.Empty
        Dim permissionType As String = String.Empty

        permissionType = permission.ToUpper()

        For Each element As ObjectColumnPermissionRow In DatabaseUserObjectPermissions

            ' The row side is compared as stored, so PermissionName values must already be upper
            ' case to match.
            If permissionType = element.PermissionName Then
                Grantor = element.Grantor
                permissionState = element.State
            End If

        Next

        ' With no match the state stays empty and all three mark cells are empty; e.g. state "w"
        ' becomes "W" and marks only the middle cell.
        permissionState = permissionState.ToUpper()


        result = result + tr_front
        result = result + tdString + permission + td_back
        ' XText escapes &, < and > so the row still parses, and the If turns a Nothing grantor
        ' into an empty cell.
        result = result + tdString + New XText(If(Grantor, String.Empty)).ToString() + td_back

        If permissionState = "G" Then
            ' ToString on the returned image element gives its markup, which is spliced into the
            ' row text.
            result = result + tdString + ReturnTrueFalseImage("true", 3).ToString() + td_back
        Else
            result = result + td
        End If

        If permissionState = "W" Then
            result = result + tdString + ReturnTrueFalseImage("true", 3).ToString() + td_back
        Else
            result = result + td
        End If

        If permissionState = "D" Then
            result = result + tdString + ReturnTrueFalseImage("true", 3).ToString() + td_back
        Else
            result = result + td
        End If

        result = result + tr_back

        Return result

    End Function

    ''' <summary>
    ''' Same row builder as the overload above, for PrincipalColumnPermissionRow rows.
    ''' </summary>
    Private Shared Function ReturnObjectPermissions(ByRef permission As String,
                                    ByRef DatabaseUserObjectPermissions As IQueryable(Of PrincipalColumnPermissionRow)) As String

        Dim tr_front As String = "<tr>"
        Dim tr_back As String = "</tr>"
        Dim tdString As String = "<td>"
        Dim td_back As String = "</td>"
        Dim td As String = "<td></td>"
        Dim result As String = String.Empty
        Dim Grantor As String = String.Empty
        Dim permissionState As String = String.Empty
        Dim permissionType As String = String.Empty

        permissionType = permission.ToUpper()

        For Each element As PrincipalColumnPermissionRow In DatabaseUserObjectPermissions

            If permissionType = element.PermissionName Then

                Grantor = element.Grantor
                permissionState = element.State

            End If

        Next

        permissionState = permissionState.ToUpper()


        result = result + tr_front
        result = result + tdString + permission + td_back
        result = result + tdString + New XText(If(Grantor, String.Empty)).ToString() + td_back

        If permissionState = "G" Then
            result = result + tdString + ReturnTrueFalseImage("true", 3).ToString() + td_back
        Else
            result = result + td
        End If

        If permissionState = "W" Then
            result = result + tdString + ReturnTrueFalseImage("true", 3).ToString() + td_back
        Else
            result = result + td
        End If

        If permissionState = "D" Then
            result = result + tdString + ReturnTrueFalseImage("true", 3).ToString() + td_back
        Else
            result = result + td
        End If

        result = result + tr_back

        Return result

    End Function

    ''' <summary>
    ''' Builds the permission grid for one securable: the header row plus one row per name in
    ''' permissionColumns through ReturnColumnPermission, parsed into an XElement. Any exception,
    ''' including a parse failure, sets has_errors, is logged with the caller's header and message,
    ''' and gives Nothing.
    ''' </summary>
    Private Shared Function ReturnPrincipalPermissions(ByRef permissionItems As IEnumerable(Of PrincipalPermissionRow), _
                          ByRef permissionColumns As List(Of String), _
                          ByRef has_errors As Boolean, _
                          ByRef ErrorHeader As String, _
                          ByRef ErrorMessage As String, _
                          ByRef database As String, _
                          ByRef server As String) As XElement

        Try

            Dim tr As String = String.Empty

            tr += "<table class='DataTable'>"
            tr += "<tr>"
            tr += "<th>Permission</th>"
            tr += "<th>Grantor</th>"
            tr += "<th>Grant</th>"
            tr += "<th>Grant_With_Grant_Option</th>"
            tr += "<th>Deny</th>"
            tr += "</tr>"

            ' Rows follow permissionColumns order, one per name, even for permissions the
            ' principal does not hold.
            For Each permission As String In permissionColumns

                ' permissionItems is enumerated again for each permission name, so a query source
                ' runs once per row.
                tr += ReturnColumnPermission(permission, permissionItems)

            Next

            tr = tr + "</table>"

            Dim results As XElement = XElement.Parse(tr)

            Return results

        Catch ex As Exception
            has_errors = True
            ErrorLogger.Log(New SqlDocException(ErrorHeader, ErrorMessage, ex))
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the permission grid for one principal on one object from result-set rows. Rows are
    ''' kept when their major_id equals objectId and their principal_name equals principalName. Each
    ''' name in permissionColumns then becomes a row through ReturnObjectLevelPermissionRow.
    ''' </summary>
    Private Shared Function ReturnObjectLevelPermissionTable(ByVal principalName As String,
                                                             ByVal objectId As String,
                                                             ByRef objectLevelPermissionsListRows As Dictionary(Of Integer, ResultSet),
                                                             ByRef permissionColumns As List(Of String),
                                                             ByRef HasErrors As Boolean,
                                                             ByRef database As String,
                                                             ByRef server As String,
                                                             ByRef ErrorHeader As String) As XElement

        Dim tr As String = String.Empty

        tr += "<table class='DataTable'>"
        tr += "<tr>"
        tr += "<th>Permission</th>"
        tr += "<th>Grantor</th>"
        tr += "<th>Grant</th>"
        tr += "<th>Grant_With_Grant_Option</th>"
        tr += "<th>Deny</th>"
        tr += "</tr>"

        Dim has_errors As Boolean = HasErrors
        Dim database_name As String = database
        Dim server_name As String = server
        Dim error_header As String = ErrorHeader

        ' VB does not allow ByRef parameters inside a query expression, so the query filters with
        ' the local copies above. An error flag raised while filtering is set on has_errors and
        ' is copied back to HasErrors once the query has run, and the error is still logged.
        Dim matching_rows = From row In objectLevelPermissionsListRows
                            Where SqlDocQueries.ResultSetColumn.GetValue(ReturnPropertyValueOrSqlDocError("major_id", row, has_errors, database_name, server_name, error_header), New DocumentationType() {}) = objectId And
                                  SqlDocQueries.ResultSetColumn.GetValue(ReturnPropertyValueOrSqlDocError("principal_name", row, has_errors, database_name, server_name, error_header), New DocumentationType() {}) = principalName
                            Select row
        ' ToArray runs the filter once here, so has_errors already holds any flag raised while
        ' filtering when it is checked.
        Dim rows As KeyValuePair(Of Integer, ResultSet)() = matching_rows.ToArray()
        If has_errors Then HasErrors = True

        For Each permission As String In permissionColumns

            ' The ByRef values are passed on directly, so errors in the row builder reach the
            ' caller without another copy-back.
            tr += ReturnObjectLevelPermissionRow(permission, rows, HasErrors, database, server, ErrorHeader)

        Next

        tr = tr + "</table>"

        ' Permission names are spliced in unescaped, so they must be plain words for this parse to
        ' succeed.
        Dim results As XElement = XElement.Parse(tr)

        Return results

    End Function

    ''' <summary>
    ''' Row builder for result-set rows. permission_name, grantor and state are read by column name
    ''' through ReturnPropertyValueOrSqlDocError, so a missing column is logged and flags HasErrors.
    ''' As in the other row builders, the last matching row decides grantor and state.
    ''' </summary>
    Private Shared Function ReturnObjectLevelPermissionRow(ByVal permission As String,
                                                           ByRef rows As KeyValuePair(Of Integer, ResultSet)(),
                                                           ByRef HasErrors As Boolean,
                                                           ByRef database As String,
                                                           ByRef server As String,
                                                           ByRef ErrorHeader As String) As String

        Dim tr As String = String.Empty
        Dim Grantor As String = String.Empty
        Dim permissionState As String = String.Empty
        Dim permissionType As String = String.Empty

        permissionType = permission.ToUpper()

        For Each row As KeyValuePair(Of Integer, ResultSet) In rows

            ' permission_name is compared exactly with the upper-cased permission, so the data
            ' must be upper case to match.
            If permissionType = SqlDocQueries.ResultSetColumn.GetValue(ReturnPropertyValueOrSqlDocError("permission_name", row, HasErrors, database, server, ErrorHeader), New DocumentationType() {}) Then

                Grantor = SqlDocQueries.ResultSetColumn.GetValue(ReturnPropertyValueOrSqlDocError("grantor", row, HasErrors, database, server, ErrorHeader), New DocumentationType() {})
                permissionState = SqlDocQueries.ResultSetColumn.GetValue(ReturnPropertyValueOrSqlDocError("state", row, HasErrors, database, server, ErrorHeader), New DocumentationType() {})

            End If

        Next

        permissionState = permissionState.ToUpper()

        tr += "<tr>"
        tr += "<td>" + permission + "</td>"
        tr += "<td>" + New XText(If(Grantor, String.Empty)).ToString() + "</td>"

        If permissionState = "G" Then
            tr += "<td>" + ReturnTrueFalseImage("true", 3).ToString() + "</td>"
        Else
            tr += "<td></td>"
        End If

        If permissionState = "W" Then
            tr += "<td>" + ReturnTrueFalseImage("true", 3).ToString() + "</td>"
        Else
            tr += "<td></td>"
        End If

        If permissionState = "D" Then
            tr += "<td>" + ReturnTrueFalseImage("true", 3).ToString() + "</td>"
        Else
            tr += "<td></td>"
        End If

        tr += "</tr>"

        Return tr

    End Function

    ''' <summary>
    ''' Row builder for PrincipalPermissionRow items used by ReturnPrincipalPermissions; e.g.
    ''' "EXECUTE" with a matching row in state "G" shows that row's grantor and a mark in the Grant
    ''' cell only.
    ''' </summary>
    Private Shared Function ReturnColumnPermission(ByVal column As String, ByRef DatabaseUserObjectPermissions As IEnumerable(Of PrincipalPermissionRow)) As String

        Dim tr As String = String.Empty
        Dim Grantor As String = String.Empty
        Dim permissionState As String = String.Empty
        Dim permissionType As String = String.Empty

        permissionType = column.ToUpper()

        For Each element As PrincipalPermissionRow In DatabaseUserObjectPermissions

            If permissionType = element.PermissionName Then
                Grantor = element.Grantor
                permissionState = element.State
            End If


        Next

        permissionState = permissionState.ToUpper()

        tr += "<tr>"
        tr += "<td>" + column + "</td>"
        tr += "<td>" + New XText(If(Grantor, String.Empty)).ToString() + "</td>"

        If permissionState = "G" Then
            tr += "<td>" + ReturnTrueFalseImage("true", 3).ToString() + "</td>"
        Else
            tr += "<td></td>"
        End If

        If permissionState = "W" Then
            tr += "<td>" + ReturnTrueFalseImage("true", 3).ToString() + "</td>"
        Else
            tr += "<td></td>"
        End If

        If permissionState = "D" Then
            tr += "<td>" + ReturnTrueFalseImage("true", 3).ToString() + "</td>"
        Else
            tr += "<td></td>"
        End If

        tr += "</tr>"

        Return tr

    End Function

    ''' <summary>
    ''' Looks up a column by name in a row pair's ResultSet and returns it, or Nothing. A missing
    ''' column and any exception are both logged as DocumenterExceptions naming the column, query,
    ''' database and server, and both set HasErrors. The query name is captured first so the message
    ''' can include it.
    ''' </summary>
    Private Shared Function ReturnPropertyValueOrSqlDocError(ByRef column_name As String,
                              ByRef r As KeyValuePair(Of Int32, ResultSet),
                              ByRef HasErrors As Boolean,
                              ByRef database As String,
                              ByRef server As String,
                              ByRef ErrorHeader As String) As ResultSetColumn

        Dim _Query_Name As String = String.Empty
        Try

            ' r.Value is read before the Nothing check below, so a Nothing ResultSet raises here
            ' and is reported through the Catch with an empty query name.
            _Query_Name = r.Value.QueryName

            Dim column As Object = Nothing
            If Not r.Value Is Nothing Then
                column = r.Value.GetColumnByName(column_name)
            End If

            If column Is Nothing Then

                'The property value does not exist.
                HasErrors = True
                ErrorLogger.Log(New [DocumenterException](ErrorHeader, String.Format("The column, ""{0}"", was not found in the query with a name of ""{1}"" in the database ""{2}"" and server ""{3}"".", column_name, _Query_Name, database, server), Nothing))

            End If

            Return column

        Catch ex As Exception

            HasErrors = True
            ErrorLogger.Log(New [DocumenterException](ErrorHeader, String.Format("An error occurred while retrieving the property value for column, ""{0}"", in the query with a name of ""{1}"" in the database ""{2}"" and server ""{3}"".", column_name, _Query_Name, database, server), ex))

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Builds a table with a fixed header row and one row per inner dictionary across all of
    ''' permissionDictionaries. Each inner dictionary must hold the keys PermissionName, name,
    ''' Sql_Logins, User_Tables and Scalar_Functions, or Item raises KeyNotFoundException. The last
    ''' three become level-2 images, and a blank or non-boolean value leaves its cell empty. A count
    ''' of zero returns a message span without looking at the list.
    ''' </summary>
    Public Shared Function ReturnLoginServerPermissions(ByRef count As Integer,
                                                        ByRef permissionDictionaries As List(Of Dictionary(Of Integer, Dictionary(Of String, String)))) As XElement

        If count = 0 Then

            Return New XElement("span", New XText("No permissions are granted on this data type."))

        End If

        Dim result As XElement = New XElement("table")
        Dim table_headers As XElement
        table_headers = New XElement("tr", New XElement("th", New XText("PermissionName"), New XAttribute("class", "ReadOnlyCell")), New XElement("th", New XText("name"), New XAttribute("class", "ReadOnlyCell")), New XElement("th", New XText("Sql_Logins"), New XAttribute("class", "ReadOnlyCell")), New XElement("th", New XText("User_Tables"), New XAttribute("class", "ReadOnlyCell")), New XElement("th", New XText("Scalar_Functions"), New XAttribute("class", "ReadOnlyCell")))

        result.Add(table_headers)

        For Each permissions As Dictionary(Of Integer, Dictionary(Of String, String)) In permissionDictionaries

            ' The query result is added as one piece of content, and XElement.Add adds each
            ' generated <tr> from it in turn.
            result.Add(From pertype In permissions.Values
                       Select New XElement("tr", New XElement("td", New XText(pertype.Item("PermissionName"))), New XElement("td", New XText(pertype.Item("name"))), New XElement("td", DocumenterHelper.ReturnTrueFalseImage(pertype.Item("Sql_Logins"), 2)), New XElement("td", DocumenterHelper.ReturnTrueFalseImage(pertype.Item("User_Tables"), 2)), New XElement("td", DocumenterHelper.ReturnTrueFalseImage(pertype.Item("Scalar_Functions"), 2))))

        Next

        Return result

    End Function

    ''' <summary>
    ''' Produces an H2 heading and a one-cell table showing an object's SQL text, or Nothing when
    ''' SQL documentation is switched off. The text is wrapped in &lt;td&gt; and parsed as XML, so
    ''' it must be well-formed element content. Text such as "a &lt; b" fails to parse, is logged,
    ''' and the cell shows "Error" instead.
    ''' </summary>
    Public Shared Function ReturnSql(ByRef sql As String) As List(Of XElement)

        If Not TestSwiches.DocumenterSwitches.DocumentSql Then Return Nothing

        Dim result As List(Of XElement) = New List(Of XElement)
        result.Add(New XElement(XmlXNames.H2, New XText("View Sql:")))

        Try
            Dim v As XElement
            v = New XElement(XmlXNames.Table, New XElement(XmlXNames.Tr, New XElement(XmlXNames.Th, New XText("Sql"))), New XElement(XmlXNames.Tr, XElement.Parse("<td>" + sql + "</td>")))
            result.Add(v)

        Catch ex As Exception

            ErrorLogger.Log(New SqlDocException("Sql Output Generation", "Setting Sql As Text Failed.", ex))

            Dim v As XElement
            v = New XElement(XmlXNames.Table, New XElement(XmlXNames.Tr, New XElement(XmlXNames.Th, New XText("Sql"))), New XElement(XmlXNames.Tr, New XElement(XmlXNames.Td, "Error")))
            result.Add(v)

        End Try


        Return result

    End Function

    ''' <summary>
    ''' Returns a Name/Value table with one data row when value is non-empty, and otherwise a
    ''' message span; name is not checked, so an empty name still gives the table.
    ''' </summary>
    Public Shared Function ReturnExtendedProperty(ByVal name As String, ByVal value As String) As XElement

        If Not String.IsNullOrEmpty(value) Then
            Dim result As XElement = New XElement("table")
            Dim Header As XElement = New XElement("tr")
            Dim Name_Space As XElement = New XElement("th", "Name")
            Dim Value_Space As XElement = New XElement("th", "Value")
            Header.Add(Name_Space)
            Header.Add(Value_Space)
            result.Add(Header)

            Dim Row As XElement = New XElement("tr")
            Dim Name_Col As XElement = New XElement("td", name)
            Dim Value_Col As XElement = New XElement("td", value)
            Row.Add(Name_Col)
            Row.Add(Value_Col)

            result.Add(Row)

            Return result
        End If

        Dim span As XElement = <span>No extended properties defined.</span>

        Return span

    End Function

    ''' <summary>
    ''' Returns a two-cell row of header and value, or Nothing when value is Nothing or empty;
    ''' adding that Nothing to a parent adds nothing, so callers need no check. Both strings are
    ''' spliced into XML text before parsing, so they must be valid element content; e.g. value "a
    ''' &amp; b" raises XmlException.
    ''' </summary>
    Public Shared Function ReturnRowIfHasValue(ByRef header As String, ByRef value As String) As XElement

        If value Is Nothing OrElse value = String.Empty Then Return Nothing

        Dim element As String = String.Empty

        element += "<tr>"
        element = element + "<td>" + header + "</td>"
        element = element + "<td>" + value + "</td>"
        element += "</tr>"

        Return XElement.Parse(element)

    End Function

    ''' <summary>
    ''' Builds, without saving, a minimal error page naming the failed section; the section text is
    ''' element content and so is escaped by LINQ to XML.
    ''' </summary>
    Public Shared Function ReturnErrorPage(ByRef Section As String) As XElement

        Dim er As XElement
        er = New XElement("html", New XElement("head", New XElement("title", "An error occured on this page and the content could not be generated.")), New XElement("body", New XElement(XmlXNames.H2, String.Format("An error occured while generating this page in section, ""{0}"".  See the Summary Log for more details.", Section))))

        Return er

    End Function

    ''' <summary>
    ''' Returns the relative link to the Error.htm page that GetErrorPage writes, climbing Level
    ''' folders, e.g. Level 2 gives "../../Error.htm" and Level 0 gives "Error.htm".
    ''' </summary>
    Public Shared Function ReturnMainErrorPage(ByRef Level As Integer) As String

        Dim relativePath As String = String.Empty
        Dim index As Integer

        For index = 1 To Level

            relativePath += "../"

        Next

        Return relativePath + "Error.htm"
    End Function

    ''' <summary>
    ''' Mutable record for one dependency row in the tree builder: object_id and relative_id define
    ''' the edge to its parent, type holds the numeric type key, and processed is the visit flag
    ''' BuildATreeBranch sets on the shared instances. BuildATree stores a new Guid in guid for each
    ''' row.
    ''' </summary>
    Public Class ObjectElement

        Private _guid As String
        Private _object_id As String
        Private _relative_id As String
        Private _object_schema As String
        Private _object_name As String
        Private _type As String
        ''' <summary>
        ''' Starts False on every new element; only BuildATreeBranch sets it.
        ''' </summary>
        Private _processed As Boolean

        Public Property guid As String
            Get
                Return _guid
            End Get
            Set(value As String)
                _guid = value
            End Set
        End Property

        Public Property object_id As String
            Get
                Return _object_id
            End Get
            Set(value As String)
                _object_id = value
            End Set
        End Property

        Public Property relative_id As String
            Get
                Return _relative_id
            End Get
            Set(value As String)
                _relative_id = value
            End Set
        End Property

        Public Property object_schema As String
            Get
                Return _object_schema
            End Get
            Set(value As String)
                _object_schema = value
            End Set
        End Property

        Public Property object_name As String
            Get
                Return _object_name
            End Get
            Set(value As String)
                _object_name = value
            End Set
        End Property

        Public Property type As String
            Get
                Return _type
            End Get
            Set(value As String)
                _type = value
            End Set
        End Property

        Public Property processed As Boolean
            Get
                Return _processed
            End Get

            Set(value As Boolean)
                _processed = value
            End Set
        End Property

        ''' <summary>
        ''' A Nothing or empty schema still gives the dot, e.g. ".Orders"; BuildATreeBranch builds
        ''' its own label and drops the dot in that case.
        ''' </summary>
        Public Function GetName() As String
            Return String.Format("{0}.{1}", object_schema, object_name)
        End Function

    End Class

End Class
