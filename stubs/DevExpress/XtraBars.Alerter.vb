' Stand-in for DevExpress (namespace DevExpress.XtraBars.Alerter), written from EvraVik's call sites, not from DevExpress's code.
' An alert is a small top-most borderless form near the bottom-right corner of the screen, showing the
' HTML template filled from the AlertInfo (${Caption}, ${Text}, ${HotTrackedText}); it closes after
' AutoFormDelay ms. Clicking an element raises HtmlElementMouseClick with the element's id.
Imports DevExpress.Utils.Html

Namespace DevExpress.XtraBars.Alerter

    Public Enum AlertFormLocation
        BottomRight
    End Enum

    ' The callers only use numbers with these two enums; VB needs one member, so it is named after that use.
    Public Enum AlertFormDisplaySpeed
        Speed0 = 0
    End Enum

    Public Enum AlertFormShowingEffect
        Effect6 = 6
    End Enum

    Public Class AlertInfo
        Public Sub New(caption As String, text As String)
            Me.Caption = caption
            Me.Text = text
        End Sub

        ' Caption and Text are read by the template through ${Caption} / ${Text}.
        Public ReadOnly Property Caption As String
        Public ReadOnly Property Text As String
        Public Property HotTrackedText As String
        Public Property Tag As Object
        Public Property AutoCloseFormOnClick As Boolean = True
    End Class

    Public Class AlertFormWidthEventArgs
        Inherits EventArgs

        Public Property Width As Integer
    End Class

    Public Class AlertHtmlElementMouseEventArgs
        Inherits DxHtmlElementMouseEventArgs

        Friend Sub New(elementId As String, popup As AlertHtmlPopupForm)
            MyBase.New(elementId)
            HtmlPopup = popup
        End Sub

        Public ReadOnly Property HtmlPopup As AlertHtmlPopupForm
    End Class

    Public Class AlertHtmlPopupForm
        Inherits Form

        Private ReadOnly alerts As AlertControl
        Private ReadOnly content As New DevExpress.XtraEditors.HtmlContentControl()
        Private ReadOnly closeTimer As New Timer()

        Friend Sub New(owner As AlertControl, info As AlertInfo, width As Integer)
            alerts = owner
            AlertInfo = info
            FormBorderStyle = FormBorderStyle.None
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
            BackColor = Color.White
            content.HtmlTemplate.Set(owner.HtmlTemplate.Template, owner.HtmlTemplate.Styles)
            content.DataContext = info
            content.Dock = DockStyle.Fill
            Controls.Add(content)
            ClientSize = New Size(width, Math.Max(60, content.ContentHeight(width, Nothing)))
            AddHandler content.ElementMouseClick, AddressOf ContentClicked
            closeTimer.Interval = Math.Max(1000, owner.AutoFormDelay)
            AddHandler closeTimer.Tick, Sub(s, e) Close()
        End Sub

        Public ReadOnly Property AlertInfo As AlertInfo

        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides Sub OnShown(e As EventArgs)
            MyBase.OnShown(e)
            closeTimer.Start()
        End Sub

        Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
            closeTimer.Dispose()
            alerts.Forget(Me)
            MyBase.OnFormClosed(e)
        End Sub

        Private Sub ContentClicked(sender As Object, e As DxHtmlElementMouseEventArgs)
            Dim args As New AlertHtmlElementMouseEventArgs(e.ElementId, Me)
            alerts.RaiseElementClick(args)
            If Not args.SuppressOwnerEvent AndAlso AlertInfo.AutoCloseFormOnClick AndAlso Not IsDisposed Then Close()
        End Sub
    End Class

    Public Class AlertControl
        Inherits Component

        Private ReadOnly openForms As New List(Of AlertHtmlPopupForm)

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>
        ''' Apart from AutoFormDelay and FormMaxCount, the settings from here to HtmlImages are only
        ''' stored and nothing in this stub reads them, so alerts appear without animation, close or
        ''' pin buttons, hot-tracking or tool tips, and the screen comes from the owner form
        ''' whatever AlwaysShowOnMainDisplay says, unlike DevExpress, where these properties control
        ''' those features.
        ''' </summary>
        Public Property AllowHotTrack As Boolean
        Public Property AllowHtmlText As Boolean
        Public Property AlwaysShowOnMainDisplay As Boolean
        Public Property AutoFormDelay As Integer = 7000
        Public Property AutoHeight As Boolean
        Public Property FormDisplaySpeed As AlertFormDisplaySpeed
        Public Property FormLocation As AlertFormLocation
        Public Property FormMaxCount As Integer
        Public Property FormShowingEffect As AlertFormShowingEffect
        Public Property HideAnimationType As AlertFormShowingEffect
        Public Property ShowAnimationType As AlertFormShowingEffect
        Public Property ShowCloseButton As Boolean
        Public Property ShowPinButton As Boolean
        Public Property ShowToolTips As Boolean
        Public Property HtmlImages As Object
        Public ReadOnly Property HtmlTemplate As New HtmlTemplate()

        Public Event GetDesiredAlertFormWidth(sender As Object, e As AlertFormWidthEventArgs)
        Public Event HtmlElementMouseClick(sender As Object, e As AlertHtmlElementMouseEventArgs)

        Friend Sub RaiseElementClick(e As AlertHtmlElementMouseEventArgs)
            RaiseEvent HtmlElementMouseClick(Me, e)
        End Sub

        Friend Sub Forget(form As AlertHtmlPopupForm)
            openForms.Remove(form)
        End Sub

        ''' <summary>Shows the alert above the ones already open, on the owner's screen; the oldest closes past FormMaxCount.</summary>
        Public Sub Show(owner As Form, info As AlertInfo)
            Dim widthArgs As New AlertFormWidthEventArgs With {.Width = 350}
            RaiseEvent GetDesiredAlertFormWidth(Me, widthArgs)
            openForms.RemoveAll(Function(f) f.IsDisposed)
            If FormMaxCount > 0 AndAlso openForms.Count >= FormMaxCount Then openForms(0).Close()
            Dim popup As New AlertHtmlPopupForm(Me, info, widthArgs.Width)
            Dim area = If(owner IsNot Nothing, Screen.FromControl(owner), Screen.PrimaryScreen).WorkingArea
            Dim bottom = area.Bottom - 8 - openForms.Sum(Function(f) f.Height + 8)
            popup.Location = New Point(area.Right - popup.Width - 8, bottom - popup.Height)
            openForms.Add(popup)
            popup.Show()
        End Sub
    End Class

End Namespace
