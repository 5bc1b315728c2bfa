' Stand-in for DevExpress (namespace DevExpress.XtraEditors), written from EvraVik's call sites, not from DevExpress's code.
' HtmlContentControl shows its HtmlTemplate filled from DataContext (see HtmlView in Utils.Html.Renderer.vb);
' clicking raises ElementMouseClick with the id of the element under the mouse ("" for one without an id).
' It grows taller when the rendered content needs more room than the height it was given.
Imports DevExpress.Utils
Imports DevExpress.Utils.Html

Namespace DevExpress.XtraEditors

    Public Class HtmlContentControl
        Inherits ScrollableControl
        Implements ISupportInitialize

        Private view As HtmlView
        Private context As Object
        Private laidOut As Size
        Private fittedWidth As Integer = -1

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
            AddHandler HtmlTemplate.Changed, Sub(s, e) Rebuild()
        End Sub

        Public ReadOnly Property HtmlTemplate As New HtmlTemplate()
        Public Property AllowContentSelection As DefaultBoolean
        Public Event ElementMouseClick(sender As Object, e As DxHtmlElementMouseEventArgs)

        Public Property AllowFocus As Boolean
            Get
                Return GetStyle(ControlStyles.Selectable)
            End Get
            Set(value As Boolean)
                SetStyle(ControlStyles.Selectable, value)
            End Set
        End Property

        Public Property DataContext As Object
            Get
                Return context
            End Get
            Set(value As Object)
                context = value
                RefreshDataContext()
            End Set
        End Property

        ''' <summary>Reads the DataContext again and redraws.</summary>
        Public Sub RefreshDataContext()
            laidOut = Size.Empty
            FitHeight()
            Invalidate()
        End Sub

        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Private Sub Rebuild()
            view = New HtmlView(HtmlTemplate)
            RefreshDataContext()
        End Sub

        ''' <summary>The height the content reaches at the given width (and height, for percent heights).</summary>
        Friend Function ContentHeight(width As Integer, height As Integer?) As Integer
            If view Is Nothing Then Return 0
            laidOut = Size.Empty
            Using bmp As New Bitmap(1, 1), g = Graphics.FromImage(bmp)
                Return view.Layout(g, context, width, height, Font, ForeColor)
            End Using
        End Function

        Private Sub EnsureLayout(g As Graphics)
            If view Is Nothing OrElse laidOut = ClientSize Then Return
            view.Layout(g, context, ClientSize.Width, ClientSize.Height, Font, ForeColor)
            laidOut = ClientSize
        End Sub

        Private Sub FitHeight()
            If view Is Nothing OrElse Dock = DockStyle.Fill OrElse ClientSize.Width <= 0 Then Return
            fittedWidth = ClientSize.Width
            Dim needed = ContentHeight(ClientSize.Width, ClientSize.Height)
            If needed > ClientSize.Height Then Height += needed - ClientSize.Height
        End Sub

        Protected Overrides Sub OnSizeChanged(e As EventArgs)
            MyBase.OnSizeChanged(e)
            If ClientSize.Width <> fittedWidth Then FitHeight()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If view Is Nothing Then Return
            EnsureLayout(e.Graphics)
            view.Paint(e.Graphics, Point.Empty)
        End Sub

        Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
            MyBase.OnMouseClick(e)
            If view Is Nothing Then Return
            Dim id = view.HitTest(e.Location)
            If id IsNot Nothing Then RaiseEvent ElementMouseClick(Me, New DxHtmlElementMouseEventArgs(id))
        End Sub
    End Class

End Namespace
