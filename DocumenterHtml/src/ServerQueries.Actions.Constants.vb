' The page element names, texts, file names, query keys and column names of the actions pages
' (ServerQueries.Actions). Sql.aa, Sql.sb, Sql.p, the Css class names and the numbered attribute names
' are opaque names of the code; they are given their own name as text.
Partial Public Class ServerQueries

    Private NotInheritable Class Resources

        Public NotInheritable Class Html
            Public Const Extension As String = ".html"

            Public NotInheritable Class Tag
                Public Const html As String = "html"
                Public Const head As String = "head"
                Public Const body As String = "body"
                Public Const title As String = "title"
                Public Const meta As String = "meta"
                Public Const link As String = "link"
                Public Const a As String = "a"
                Public Const h1 As String = "h1"
                Public Const span As String = "span"
                Public Const table As String = "table"
                Public Const thead As String = "thead"
                Public Const tbody As String = "tbody"
                Public Const colgroup As String = "colgroup"
                Public Const column As String = "col"
                Public Const row As String = "tr"
                Public Const tr As String = "tr"
                Public Const th As String = "th"
                Public Const td As String = "td"
                Public Const data As String = "td"
            End Class

            Public NotInheritable Class Attributes
                Public Const rel As String = "rel"
                Public Const type As String = "type"
                Public Const href As String = "href"
                Public Const httpEquiv As String = "http-equiv"
                Public Const content As String = "content"
                Public Const name As String = "name"
                Public Const align As String = "align"
                Public Const StylePadding11 As String = "StylePadding11"
                Public Const StylePadding4 As String = "StylePadding4"
                Public Const Width_150 As String = "Width_150"
                Public Const Width_75 As String = "Width_75"
            End Class

            Public NotInheritable Class Align
                Public Const [End] As String = "right"
            End Class

            Public NotInheritable Class Head
                Public Const MetaHttpEquiv As String = "Content-Type"
                Public Const ActionsMetaContent As String = "text/html; charset=utf-8"
                Public Const MetaName As String = "generator"
                Public Const LinkRel As String = "stylesheet"
                Public Const LinkType As String = "text/css"
            End Class

            Public NotInheritable Class Text
                Public Const Action As String = "Action"
                Public Const Class_None As String = "None"
                Public Const Details As String = "Details"
                Public Const Size As String = "Size"
            End Class
        End Class

        Public NotInheritable Class Docs
            Public Const Action As String = "Actions.html"
            Public Const ActionsTitle As String = "Actions"
            Public Const ActionsHeading As String = "Actions"
            Public Const Table As String = "Actions"
            Public Const TableAction As String = "Action"
            Public Const TableProcedure As String = "Procedure"
            Public Const TableDescription As String = "Description"
            Public Const sql As String = ".html"

            Public NotInheritable Class Folder
                Public Const Actions As String = "Actions\Actions"
                Public Const ActionsAction As String = "Actions\Action_"
            End Class
        End Class

        Public NotInheritable Class Sql
            Public Const aa As String = "aa"
            Public Const sb As String = "sb"
            Public Const p As String = "p"
        End Class

        Public NotInheritable Class Errors
            Public Const TableLog As String = "Actions"
            Public Const Table As String = "The actions page could not be written."
        End Class

        Public NotInheritable Class Css
            Public Const class_one As String = "class_one"
            Public Const class_two As String = "class_two"
        End Class

    End Class

    ' The list of actions on the actions page: the rows it is given.
    Private Function ReturnActionsList(rows As IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)), queries As SqlDocQueries.QueryList) As XElement
        Return RowsElement("table", rows)
    End Function

End Class
