' Stand-in for DevExpress (namespace DevExpress.Utils.Svg), written from EvraVik's call sites, not from DevExpress's code.
' SVG is not rendered: the image only keeps its markup.
Imports System.IO

Namespace DevExpress.Utils.Svg

    Public Class SvgImage
        Friend ReadOnly Markup As String

        Private Sub New(markup As String)
            Me.Markup = markup
        End Sub

        Public Shared Function FromStream(stream As Stream) As SvgImage
            Using reader As New StreamReader(stream)
                Return New SvgImage(reader.ReadToEnd())
            End Using
        End Function
    End Class

End Namespace
