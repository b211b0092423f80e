' Holds the state and per-row functions used to filter and project result rows, each row being a
' key paired with a ResultSet. fv and fw test whether a candidate row has the same column value as
' a reference row they hold. fy and ga each turn a row into a string and into a nested XElement.
' Those two nested classes read element names and the DbName value from their outer fx or fz
' instance through a back-reference. Every field must be assigned before any of these methods is
' called.
Imports System.Xml.Linq
Imports DocumenterTypes
Imports SqlDocQueries

Partial Public Class DocumenterHtml

    Partial Friend NotInheritable Class fr
        Partial Friend NotInheritable Class fs
            Friend NotInheritable Class fv
                Public azs As ax(Of aq(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet), IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet))), IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)))
                Public azt As DocumenterHtml.fr.fs

                ''' <summary>
                ''' The result is True only when ResultSetColumn.Equals matches the column read from
                ''' the reference row, reached through azs.czl.czd, with the same column read from
                ''' row. The third ProcessColumn argument differs between the two sides.
                ''' </summary>
                Public Function azu(ByVal row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                    Return SqlDocQueries.ResultSetColumn.Equals(azt.aza.ProcessColumn(n.nk(-421634344), azs.czl.czd, n.nk(-421652494)), azt.aza.ProcessColumn(n.nk(-421634344), row, n.nk(-421652574)))
                End Function
            End Class

            ''' <summary>
            ''' Works like fv, but the reference row is read directly from azv.czd.
            ''' </summary>
            Friend NotInheritable Class fw
                Public azv As aq(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet), IEnumerable(Of KeyValuePair(Of Integer, SqlDocQueries.ResultSet)))
                Public azw As DocumenterHtml.fr.fs

                ''' <summary>
                ''' Both sides read the same column, but the row side passes a different third
                ''' argument than fv does.
                ''' </summary>
                Public Function azx(ByVal row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As Boolean
                    Return SqlDocQueries.ResultSetColumn.Equals(azw.aza.ProcessColumn(n.nk(-421634344), azv.czd, n.nk(-421652494)), azw.aza.ProcessColumn(n.nk(-421634344), row, n.nk(-421652552)))
                End Function
            End Class
        End Class
    End Class

    Friend NotInheritable Class fx
        Public azy As XName
        Public azz As XName
        Public baa As DocumenterHtml

        Friend NotInheritable Class fy
            Public bab As Procedures
            Public bac As DocumenterHtml.fx

            ''' <summary>
            ''' Returns the text of the column that bae also places in its link attribute.
            ''' </summary>
            Public Function bad(ByVal row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
                Return SqlDocQueries.ResultSetColumn.GetValue(bab.ProcessColumn(n.nk(-421634344), row))
            End Function

            ''' <summary>
            ''' Builds three nested elements named azy, azz and a fixed name. The innermost element
            ''' has two attributes and text from a second column. The first attribute joins DbName,
            ''' a fixed piece, the value that bad returns and a fixed suffix.
            ''' </summary>
            Public Function bae(ByVal row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                Return New XElement(bac.azy, New XElement(bac.azz, New XElement(n.nk(-421642189), New XAttribute(n.nk(-421642057), bac.baa.DbName & n.nk(-421653067) & SqlDocQueries.ResultSetColumn.GetValue(bab.ProcessColumn(n.nk(-421634344), row)) & n.nk(-421639756)), New XAttribute(n.nk(-421654470), n.nk(-421654487)), New XText(SqlDocQueries.ResultSetColumn.GetValue(bab.ProcessColumn(n.nk(-421641816), row))))))
            End Function
        End Class
    End Class

    Friend NotInheritable Class fz
        Public baf As XName
        Public bag As XName
        Public bah As DocumenterHtml

        Friend NotInheritable Class ga
            Public bai As RemoteServiceBindings
            Public baj As DocumenterHtml.fz

            Public Function bak(ByVal row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As String
                Return SqlDocQueries.ResultSetColumn.GetValue(bai.ProcessColumn(n.nk(-421652154), row))
            End Function

            ''' <summary>
            ''' Mirrors bae, but with a different middle piece and key column, which are the same
            ''' column that bak reads.
            ''' </summary>
            Public Function bal(ByVal row As KeyValuePair(Of Integer, SqlDocQueries.ResultSet)) As XElement
                Return New XElement(baj.baf, New XElement(baj.bag, New XElement(n.nk(-421642189), New XAttribute(n.nk(-421642057), baj.bah.DbName & n.nk(-421652122) & SqlDocQueries.ResultSetColumn.GetValue(bai.ProcessColumn(n.nk(-421652154), row)) & n.nk(-421639756)), New XAttribute(n.nk(-421654470), n.nk(-421654487)), New XText(SqlDocQueries.ResultSetColumn.GetValue(bai.ProcessColumn(n.nk(-421641816), row))))))
            End Function
        End Class
    End Class
End Class
