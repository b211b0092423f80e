' DatabaseDdlTriggers' page element names, error captions and index file name.
Partial Public Class DatabaseDdlTriggers

    Private Const PageBuilder_Footer As String = "DatabaseDdlTriggers.html"

    Private NotInheritable Class ErrorsAndWarnings
        Public Const CoreUserError As String = "Core user error"
        Public Const CoreDevError As String = "Core developer error"
        Public Const CoreFileError As String = "Core file error"
    End Class

    Private NotInheritable Class PageXml
        Public NotInheritable Class PageElements
            Public Const a As String = "a"
            Public Const alt As String = "alt"
            Public Const body As String = "body"
            Public Const content As String = "content"
            Public Const h1 As String = "h1"
            Public Const h3 As String = "h3"
            Public Const head As String = "head"
            Public Const href As String = "href"
            Public Const html As String = "html"
            Public Const httpEquiv As String = "http-equiv"
            Public Const id As String = "id"
            Public Const img As String = "img"
            Public Const link As String = "link"
            Public Const meta As String = "meta"
            Public Const p As String = "p"
            Public Const rel As String = "rel"
            Public Const script As String = "script"
            Public Const span As String = "span"
            Public Const src As String = "src"
            Public Const style As String = "style"
            Public Const table As String = "table"
            Public Const td As String = "td"
            Public Const th As String = "th"
            Public Const title As String = "title"
            Public Const tr As String = "tr"
            Public Const type As String = "type"
        End Class
    End Class

End Class
