' Renders the documentation page for one view as an XML element tree, saves it under the store
' directory, and returns the text the caller uses to link to it. BuildViewPage reads the view's
' own fields from viewItem, fetches column rows through ProcessQuery and keeps only those whose
' key column matches the view, and uses parentItem only for the back link. Any failure is logged,
' flagged on DocumenterHtml.HasErrors, and replaced by an error page written to the same file
' name, so the returned link still points at a file.
Imports ErrorLibrary
Imports SqlDocQueries

Partial Public Class Views


    ''' <summary>
    ''' Returns a string link on success or on a handled failure, and whatever
    ''' ReturnMainErrorPage(3) gives if even the error page cannot be written, which is why the
    ''' return type is Object rather than String.
    ''' </summary>
    Private Function BuildViewPage(ByVal viewItem As KeyValuePair(Of Integer, ResultSet), ByVal queryList As QueryList, ByVal parentItem As KeyValuePair(Of Integer, ResultSet)) As Object
        ' An empty namespace keeps every element and attribute unqualified; each XName is built
        ' once here and reused for every element of that kind in the tree below.
        Dim ns As XNamespace = String.Empty
        Dim HtmlName As XName = ns + n.nk(-421642040)
        Dim HeadName As XName = ns + n.nk(-421641987)
        Dim MetaName As XName = ns + n.nk(-421641994)
        Dim HttpEquivName As XName = ns + n.nk(-421642005)
        Dim ContentName As XName = ns + n.nk(-421642086)
        Dim LinkName As XName = ns + n.nk(-421642104)
        Dim RelName As XName = ns + n.nk(-421642051)
        Dim HrefName As XName = ns + n.nk(-421642057)
        Dim TypeName As XName = ns + n.nk(-421642072)
        Dim TitleName As XName = ns + n.nk(-421642147)
        Dim BodyName As XName = ns + n.nk(-421642159)
        Dim HeadingName As XName = ns + n.nk(-421642166)
        Dim ImageName As XName = ns + n.nk(-421642227)
        Dim SrcName As XName = ns + n.nk(-421642233)
        Dim AltName As XName = ns + n.nk(-421642183)
        Dim SectionName As XName = ns + n.nk(-421641540)
        Dim TableName As XName = ns + n.nk(-421642115)
        Dim TableClassName As XName = ns + n.nk(-421642127)
        Dim RowName As XName = ns + n.nk(-421642136)
        Dim HeaderCellName As XName = ns + n.nk(-421642141)
        Dim CellName As XName = ns + n.nk(-421642214)
        Dim NoteName As XName = ns + n.nk(-421641545)
        Dim NoteAttributeName As XName = ns + n.nk(-421641554)
        Dim AnchorName As XName = ns + n.nk(-421642189)
        Dim BreakName As XName = ns + n.nk(-421626984)

        Try
            ' The query is not narrowed to this view when it runs; the narrowing happens in
            ' ColumnSets, so the same call can serve every view page.
            Dim ViewColumns = Me.ProcessQuery(n.nk(-421572128), queryList, QueryType.Standard, ViewsDocumenter.DbName, Nothing)

            ' Keeps a column row only when its key column holds the same value as the view's key
            ' column; for a view whose key value is 7, only rows whose key is also 7 survive. The
            ' query is deferred and runs while Page is built, so errors during filtering are also
            ' caught below.
            Dim ColumnSets = From ColumnSet In ViewColumns _
                             Where ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), ColumnSet)) = ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), viewItem)) _
                             Select ColumnSet

            ' Body order is heading, property table, extended-property section, column table,
            ' note, back link to the parent, break, second link. Each property row pairs GetHeader
            ' and GetValue for one column of viewItem; rows passing the value through
            ' ReturnTrueFalseImage with 4 show a flag as an image instead of text. Adding a
            ' property means adding a row that uses the same column argument in both cells. The
            ' column table has six header cells while each data row emits one cell per entry in
            ' ResultSetColumns, in that order, so the query's column count and order must match
            ' the headers.
            Dim Page As XElement = New XElement(HtmlName, _
                New XElement(HeadName, _
                    New XElement(MetaName, New XAttribute(HttpEquivName, n.nk(-421641261)), New XAttribute(ContentName, n.nk(-421641223))), _
                    New XElement(LinkName, New XAttribute(RelName, n.nk(-421641230)), New XAttribute(HrefName, n.nk(-421626989)), New XAttribute(TypeName, n.nk(-421641340))), _
                    New XElement(TitleName, n.nk(-421611216))), _
                New XElement(BodyName, _
                    New XElement(HeadingName, _
                        New XElement(ImageName, New XAttribute(SrcName, n.nk(-421611228)), New XAttribute(AltName, n.nk(-421611265))), _
                        n.nk(-421611291), _
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), viewItem))), _
                    New XElement(SectionName, n.nk(-421640334)), _
                    New XElement(TableName, New XAttribute(TableClassName, n.nk(-421652596)), _
                        New XElement(RowName, _
                            New XElement(HeaderCellName, n.nk(-421640419)), _
                            New XElement(HeaderCellName, n.nk(-421638418))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421641816), viewItem))), _
                            New XElement(CellName, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), viewItem)))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421653494), viewItem))), _
                            New XElement(CellName, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421653494), viewItem)))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421633483), viewItem))), _
                            New XElement(CellName, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421633483), viewItem)))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421612174), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421612174), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421607065), viewItem))), _
                            New XElement(CellName, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421607065), viewItem)))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421612281), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421612281), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421612217), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421612217), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421612190), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421612190), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421611366), viewItem))), _
                            New XElement(CellName, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421611366), viewItem)))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421611388), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421611388), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421634241), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634241), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421611340), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421611340), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421611358), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421611358), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421611448), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421611448), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421575691), viewItem))), _
                            New XElement(CellName, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421575691), viewItem)), 4))), _
                        New XElement(RowName, _
                            New XElement(CellName, ResultSetColumn.GetHeader(ProcessColumn(n.nk(-421575708), viewItem))), _
                            New XElement(CellName, ResultSetColumn.GetValue(ProcessColumn(n.nk(-421575708), viewItem))))), _
                    New XElement(SectionName, n.nk(-421640485)), _
                    DocumenterHelper.ReturnExtendedProperty(ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638739), viewItem)), ResultSetColumn.GetValue(ProcessColumn(n.nk(-421638832), viewItem))), _
                    New XElement(SectionName, n.nk(-421611407)), _
                    New XElement(TableName, _
                        New XElement(RowName, _
                            New XElement(HeaderCellName, n.nk(-421628021)), _
                            New XElement(HeaderCellName, n.nk(-421629941)), _
                            New XElement(HeaderCellName, n.nk(-421611491)), _
                            New XElement(HeaderCellName, n.nk(-421611512)), _
                            New XElement(HeaderCellName, n.nk(-421611466)), _
                            New XElement(HeaderCellName, n.nk(-421611488))), _
                        From ColumnRow In ColumnSets _
                            Select New XElement(RowName, _
                                From Cell In ColumnRow.Value.ResultSetColumns _
                                    Select New XElement(CellName, Cell.Value))), _
                    New XElement(NoteName, New XAttribute(NoteAttributeName, n.nk(-421639736)), n.nk(-421639682)), _
                    New XElement(AnchorName, _
                        New XAttribute(HrefName, n.nk(-421627270) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), parentItem)) & n.nk(-421639756)), _
                        n.nk(-421572973), _
                        ResultSetColumn.GetValue(ProcessColumn(n.nk(-421641816), parentItem))), _
                    New XElement(BreakName), _
                    New XElement(AnchorName, New XAttribute(HrefName, n.nk(-421627309)), n.nk(-421573281))))

            ' The file name is a fixed prefix, the view's key value, a separator, the value of a
            ' second column and a suffix; for key 7 and a second value X it is prefix, 7,
            ' separator, X, suffix joined with no spaces. The back link above uses the same suffix
            ' with the parent's key, so parent and child pages follow one naming scheme.
            DocumenterHelper.PathConcat(ViewsDocumenter.DbName, Page, ViewsDocumenter.StoreDirectory.FullName, n.nk(-421572214) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), viewItem)) & n.nk(-421627354) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421653494), viewItem)) & n.nk(-421639756), False)

            ' Repeats the key, separator, second value and suffix of the file name just written,
            ' behind a different leading piece, so the caller's link matches the saved file;
            ' changing the naming in one place requires changing it in the other and in the error
            ' path below.
            Return n.nk(-421610521) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), viewItem)) & n.nk(-421627354) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421653494), viewItem)) & n.nk(-421639756)

        Catch ex As Exception

            ' A shared flag that tells the rest of the run that at least one page failed; it is
            ' set before logging, so it records the failure even if logging itself throws.
            DocumenterHtml.HasErrors = True
            ' ErrorLogger.Log sits outside the inner Try, so an exception raised while logging
            ' leaves this method instead of falling through to the error page.
            ErrorLogger.Log(New SqlDocException(n.nk(-421573343), n.nk(-421572289), ex))

            Try
                ' Writes the error page to the same directory and file name as the normal page.
                ' The name is computed from viewItem again, so if the original failure came from
                ' reading those columns, this call fails the same way and control moves to the
                ' inner Catch.
                DocumenterHelper.PathConcat(ViewsDocumenter.DbName, DocumenterHelper.ReturnErrorPage(n.nk(-421572927)), ViewsDocumenter.StoreDirectory.FullName, n.nk(-421572214) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), viewItem)) & n.nk(-421627354) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421653494), viewItem)) & n.nk(-421639756), False)

                ' Uses yet another leading piece but the same key, separator, second value and
                ' suffix as the file name, so the link reaches the error page written just above.
                Return n.nk(-421610631) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421634344), viewItem)) & n.nk(-421627354) & ResultSetColumn.GetValue(ProcessColumn(n.nk(-421653494), viewItem)) & n.nk(-421639756)

            Catch innerEx As Exception

                ' Last resort when no per-view file could be written; the caller gets the main
                ' error page result instead of a link built from viewItem.
                Return DocumenterHelper.ReturnMainErrorPage(3)

            End Try

        End Try

    End Function

End Class
