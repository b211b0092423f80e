' Builds the documentation page for one table as an XML tree, writes it into the documenter's
' store directory, and returns the link that other pages use to reach it. The page has a head
' (meta tag, stylesheet link, title), a properties table filled from the table's result set, an
' index section built by PopulateIndex from a freshly run query, and links back to the database
' page and the main index. The file name and the returned link are built from the same two column
' values, so they stay in step. On any failure the method logs the error, sets the shared error
' flag and writes an error page under the same file name. If even that fails, it returns whatever
' ReturnMainErrorPage gives.
#Region "Option Statements"

Option Strict On
Option Explicit On
Option Infer Off

#End Region

#Region "Imports Statements"

Imports SqlDocQueries
Imports SqlTools
Imports DocumenterTypes
Imports System.Xml.Linq
Imports ErrorLibrary

#End Region

Partial Public Class TableQueries

    ''' <summary>
    ''' Supplies DbName and StoreDirectory to PopulateIndexSection, so it must be assigned before
    ''' that method runs. If it is Nothing, the resulting exception reaches the outer Catch, and the
    ''' error path reads it again, which sends control to the innermost fallback.
    ''' </summary>
    Private _documenter As DocumenterHtml

#Region "Design Sections"

#Region "Populate Index Section"

    ''' <summary>
    ''' Writes the table page to the store directory and returns its file name
    ''' </summary>
    ''' <param name="tableResult">Result set of the documented table</param>
    ''' <param name="queries">Queries that fill the index</param>
    ''' <param name="databaseResult">Result set of the database the table belongs to</param>
    ''' <remarks></remarks>
    Private Function PopulateIndexSection(ByVal tableResult As KeyValuePair(Of Integer, ResultSet), ByVal queries As QueryList, ByVal databaseResult As KeyValuePair(Of Integer, ResultSet)) As Object

        ' All names live in the empty namespace, so the elements are written without any namespace
        ' prefix. The actual tag and attribute names are whatever the Strings constants hold;
        ' changing a constant renames that node everywhere on the page.
        Dim ns As XNamespace = XNamespace.Get(String.Empty)
        Dim _section As XName = ns.GetName(Strings.SECTION)
        Dim _head As XName = ns.GetName(Strings.HEAD)
        Dim _meta As XName = ns.GetName(Strings.META)
        Dim _name As XName = ns.GetName(Strings.NAME)
        Dim _content As XName = ns.GetName(Strings.CONTENT)
        Dim _link As XName = ns.GetName(Strings.LINK)
        Dim _rel As XName = ns.GetName(Strings.REL)
        Dim _href As XName = ns.GetName(Strings.HREF)
        Dim _type As XName = ns.GetName(Strings.TYPE)
        Dim _sectionTitle As XName = ns.GetName(Strings.SECTION_TITLE)
        Dim _body As XName = ns.GetName(Strings.BODY)
        Dim _heading As XName = ns.GetName(Strings.HEADING)
        Dim _image As XName = ns.GetName(Strings.IMAGE)
        Dim _source As XName = ns.GetName(Strings.SOURCE)
        Dim _alternate As XName = ns.GetName(Strings.ALTERNATE)
        Dim _subHeading As XName = ns.GetName(Strings.SUB_HEADING)
        Dim _table As XName = ns.GetName(Strings.TABLE)
        Dim _id As XName = ns.GetName(Strings.ID)
        Dim _row As XName = ns.GetName(Strings.ROW)
        Dim _tableHeader As XName = ns.GetName(Strings.TABLE_HEADER)
        Dim _cell As XName = ns.GetName(Strings.CELL)
        Dim _paragraph As XName = ns.GetName(Strings.PARAGRAPH)
        Dim _align As XName = ns.GetName(Strings.ALIGN)
        Dim _anchor As XName = ns.GetName(Strings.ANCHOR)
        Dim _lineBreak As XName = ns.GetName(Strings.LINE_BREAK)

        ' The query, the tree building and the file write all sit inside this Try, so a failure in
        ' any of them produces the error page rather than a half-written table page. ProcessQuery
        ' runs the executable queries against DbName and returns result sets keyed by integer.
        Try
            'process the query then filter the result sets
            Dim resultSets As Dictionary(Of Integer, ResultSet) =
                    ProcessQuery(Symbols.NULL_STRING, queries, QueryType.Executable, _documenter.DbName, Nothing)

            ' Drops the result set keyed 2 and keeps every other one, so keys 1, 2 and 3 leave 1
            ' and 3. The query is deferred and is only evaluated when PopulateIndex enumerates it,
            ' which still happens inside the Try.
            Dim enuResult As IEnumerable(Of KeyValuePair(Of Integer, ResultSet)) = From kvp In resultSets
                                                                           Where kvp.Key <> 2
                                                                           Select kvp


            ' The head is added before the body, so it comes first in the written page. Each
            ' property row calls ProcessColumn twice on the same column, once for the header cell
            ' and once for the value cell. The primary key and identity rows pass their value
            ' through ReturnTrueFalseImage instead of writing it as text. The back link's href
            ' joins DATABASE_LINK, the database result's Symbols.TABLES column and PERIOD. Its
            ' text is BACK_TO_DATABASE followed by that result's DATABASE_COLUMN value.
            Dim xmlBody As New XElement(_section)
            'creates the page head
            xmlBody.Add(New XElement(_head,
                                     New XElement(_meta, New XAttribute(_name, Strings.META_NAME), New XAttribute(_content, Strings.META_CONTENT)),
                                     New XElement(_link, New XAttribute(_rel, Strings.STYLESHEET), New XAttribute(_href, Strings.STYLESHEET_PATH), New XAttribute(_type, Strings.TEXT_CSS)),
                                     New XElement(_sectionTitle, Strings.TABLES)))

            'creates the page body
            xmlBody.Add(New XElement(_body,
                                     New XElement(_heading,
                                                  New XElement(_image, New XAttribute(_source, Strings.LOGO_PATH), New XAttribute(_alternate, Strings.LOGO_TEXT)),
                                                  Strings.HEADING_TEXT),
                                     New XElement(_subHeading, Strings.PROPERTIES),
                                     New XElement(_table, New XAttribute(_id, Strings.PROPERTIES_TABLE),
                                                  New XElement(_row,
                                                               New XElement(_tableHeader, Strings.PROPERTY),
                                                               New XElement(_tableHeader, Strings.VALUE)),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.SCHEMA, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.SCHEMA, tableResult, Strings.TABLE_NAME)))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.OBJECT_NAME, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.OBJECT_NAME, tableResult, Strings.TABLE_NAME)))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.HAS_PRIMARY_KEY, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Strings.HAS_PRIMARY_KEY, tableResult, Strings.TABLE_NAME)), 4))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.CREATE_DATE, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.CREATE_DATE, tableResult, Strings.TABLE_NAME)))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.HAS_IDENTITY, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, DocumenterHelper.ReturnTrueFalseImage(ResultSetColumn.GetValue(ProcessColumn(Strings.HAS_IDENTITY, tableResult, Strings.TABLE_NAME)), 4))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.MODIFY_DATE, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.MODIFY_DATE, tableResult, Strings.TABLE_NAME)))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.ROW_COUNT, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.ROW_COUNT, tableResult, Strings.TABLE_NAME)))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.FILE_GROUP, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.FILE_GROUP, tableResult, Strings.TABLE_NAME)))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.DATA_SPACE, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.DATA_SPACE, tableResult, Strings.TABLE_NAME)))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.INDEX_SPACE, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.INDEX_SPACE, tableResult, Strings.TABLE_NAME)))),
                                                  New XElement(_row,
                                                               New XElement(_cell, ResultSetColumn.GetHeader(ProcessColumn(Strings.DESCRIPTION, tableResult, Strings.TABLE_NAME))),
                                                               New XElement(_cell, ResultSetColumn.GetValue(ProcessColumn(Strings.DESCRIPTION, tableResult, Strings.TABLE_NAME))))),
                                     New XElement(_subHeading, Strings.INDEX_TITLE),
                                     PopulateIndex(enuResult, queries),
                                     New XElement(_paragraph, New XAttribute(_align, Strings.ALIGN_VALUE), Strings.PARAGRAPH_TEXT),
                                     New XElement(_anchor,
                                                  New XAttribute(_href, Strings.DATABASE_LINK &
                                                                 ResultSetColumn.GetValue(ProcessColumn(Symbols.TABLES, databaseResult, Strings.DATABASE_NAME)) &
                                                                 Symbols.PERIOD),
                                                  Strings.BACK_TO_DATABASE,
                                                  ResultSetColumn.GetValue(ProcessColumn(Strings.DATABASE_COLUMN, databaseResult, Strings.DATABASE_NAME))),
                                     New XElement(_lineBreak),
                                     New XElement(_anchor, New XAttribute(_href, Strings.INDEX_LINK), Strings.INDEX_TEXT)))

            'writes the page to the store directory
            Dim xPath As String = _documenter.StoreDirectory.FullName
            ' The file name is RESULT_SET, the table's Symbols.TABLES column, SEPARATOR, its
            ' OBJECT_NAME column and PERIOD. For values "dbo" and "Orders" that gives RESULT_SET &
            ' "dbo" & SEPARATOR & "Orders" & PERIOD. The return below must use the same two
            ' values, or the link will not point at this file.
            DocumenterHelper.PathConcat(_documenter.DbName, xmlBody, xPath,
                                        Symbols.RESULT_SET &
                                        ResultSetColumn.GetValue(ProcessColumn(Symbols.TABLES, tableResult, Strings.TABLE_NAME)) &
                                        Symbols.SEPARATOR &
                                        ResultSetColumn.GetValue(ProcessColumn(Strings.OBJECT_NAME, tableResult, Strings.TABLE_NAME)) &
                                        Symbols.PERIOD, False)

            ' The declared type is Object, but the value is always this concatenated String. It
            ' mirrors the file name above, with RESULT_LINK in place of RESULT_SET, so callers get
            ' a link to the page just written.
            Return Symbols.RESULT_LINK &
                   ResultSetColumn.GetValue(ProcessColumn(Symbols.TABLES, tableResult, Strings.TABLE_NAME)) &
                   Symbols.SEPARATOR &
                   ResultSetColumn.GetValue(ProcessColumn(Strings.OBJECT_NAME, tableResult, Strings.TABLE_NAME)) &
                   Symbols.PERIOD

        Catch ex As Exception
            ' HasErrors is reached through the type name, so the flag is shared and stays set for
            ' the whole documenter run, not just for this table.
            DocumenterHtml.HasErrors = True
            ' The original exception is kept as the inner exception, so the log records both this
            ' procedure's message and the real cause.
            Dim tmp As Exception = New SqlDocException(Symbols.THIS_PROC, Messages.ERROR_POPULATE_INDEX_SECTION, ex)
            ErrorLogger.Log(tmp)

            ' A second Try is needed because building the error file name reads tableResult again.
            ' If the first failure came from those same column reads, they will fail again here.
            Try
                'writes an error page in place of the table page
                Dim errorPage As XElement = DocumenterHelper.ReturnErrorPage(Messages.ERROR_PAGE_TEXT)
                ' The error page goes to the same directory and under the same name as the table
                ' page would have, so the link returned below still resolves to a file.
                Dim xPath As String = _documenter.StoreDirectory.FullName
                DocumenterHelper.PathConcat(_documenter.DbName, errorPage, xPath,
                                            Symbols.RESULT_SET &
                                            ResultSetColumn.GetValue(ProcessColumn(Symbols.TABLES, tableResult, Strings.TABLE_NAME)) &
                                            Symbols.SEPARATOR &
                                            ResultSetColumn.GetValue(ProcessColumn(Strings.OBJECT_NAME, tableResult, Strings.TABLE_NAME)) &
                                            Symbols.PERIOD, False)

                ' Same two column values as the normal path, but with the ERROR_LINK prefix, so
                ' callers can tell this link leads to an error page.
                Return Symbols.ERROR_LINK &
                       ResultSetColumn.GetValue(ProcessColumn(Symbols.TABLES, tableResult, Strings.TABLE_NAME)) &
                       Symbols.SEPARATOR &
                       ResultSetColumn.GetValue(ProcessColumn(Strings.OBJECT_NAME, tableResult, Strings.TABLE_NAME)) &
                       Symbols.PERIOD

            Catch innerEx As Exception
                ' Reached when the error page itself cannot be written or named. No file is
                ' written for this table here, so the caller receives the main error page result
                ' instead.
                Return DocumenterHelper.ReturnMainErrorPage(3)
            End Try
        End Try
    End Function


#End Region

#End Region

End Class
