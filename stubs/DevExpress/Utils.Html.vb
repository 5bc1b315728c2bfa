' Stand-in for DevExpress (namespace DevExpress.Utils.Html), written from EvraVik's call sites, not from DevExpress's code.
Namespace DevExpress.Utils.Html

    Public Class HtmlTemplate
        Friend Event Changed As EventHandler
        ''' <summary>
        ''' Friend in this stub, unlike DevExpress's public Template and Styles properties, so
        ''' outside callers must use Set.
        ''' </summary>
        Friend Template As String = String.Empty
        Friend Styles As String = String.Empty

        Friend Sub New()
        End Sub

        Public Sub New(template As String, styles As String)
            [Set](template, styles)
        End Sub

        Public Sub [Set](template As String, styles As String)
            Me.Template = If(template, String.Empty)
            Me.Styles = If(styles, String.Empty)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class DxHtmlElementMouseEventArgs
        Inherits EventArgs

        Friend Sub New(elementId As String)
            Me.ElementId = elementId
        End Sub

        Public ReadOnly Property ElementId As String
        Public Property CancelBubble As Boolean
        Public Property SuppressOwnerEvent As Boolean
    End Class

End Namespace
