' Stand-in for DevExpress (namespace DevExpress.XtraEditors), written from EvraVik's call sites, not from DevExpress's code.
' Forms, dialogs, labels, buttons and panels, each on the nearest Windows Forms class. Appearance
' colours and fonts are passed on to the Windows Forms control; skins do not exist here.
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors

    Public Enum LabelAutoSizeMode
        None
        Vertical
        Horizontal
    End Enum

    Public Enum ImageAlignToText
        LeftCenter
        RightCenter
    End Enum

    Public Enum ImageLocation
        MiddleCenter
    End Enum

    ''' <summary>The one ToolTip behind the ToolTip property of the editors and buttons.</summary>
    Friend Module SharedToolTip
        Friend ReadOnly Tip As New ToolTip()
    End Module

    Public Class XtraForm
        Inherits Form

        Public Sub New()
            AddHandler Appearance.Changed, Sub(s, e) Appearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel()
    End Class

    Public NotInheritable Class XtraMessageBox
        Private Sub New()
        End Sub

        Public Shared Function Show(text As String) As DialogResult
            Return MessageBox.Show(text)
        End Function

        Public Shared Function Show(text As String, caption As String) As DialogResult
            Return MessageBox.Show(text, caption)
        End Function

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon)
        End Function
    End Class

    Public NotInheritable Class XtraInputBox
        Private Sub New()
        End Sub

        ''' <summary>The typed text, or "" when cancelled.</summary>
        Public Shared Function Show(owner As IWin32Window, prompt As String, title As String, defaultResponse As String) As String
            ' The owner argument is ignored in this stub, because Interaction.InputBox takes none;
            ' DevExpress uses it as the owner window of the input box.
            Return Interaction.InputBox(prompt, title, defaultResponse)
        End Function
    End Class

    Public Class XtraOpenFileDialog
        Inherits Component

        Public Property CheckFileExists As Boolean = True
        Public Property FileName As String = String.Empty
        Public Property Filter As String
        Public Property Multiselect As Boolean
        Public Property Title As String

        Public Function ShowDialog() As DialogResult
            Return ShowDialog(Nothing)
        End Function

        Public Function ShowDialog(owner As IWin32Window) As DialogResult
            Using dialog As New OpenFileDialog With {.CheckFileExists = CheckFileExists, .FileName = FileName, .Filter = Filter, .Multiselect = Multiselect, .Title = Title}
                Dim result = dialog.ShowDialog(owner)
                ' Only FileName is copied back, and it holds only the first chosen file, so with
                ' Multiselect the other files are lost. DevExpress's dialog also returns every
                ' chosen file in FileNames.
                FileName = dialog.FileName
                Return result
            End Using
        End Function
    End Class

    Public Class XtraSaveFileDialog
        Inherits Component

        Public Property FileName As String = String.Empty
        Public Property Filter As String

        Public Function ShowDialog(owner As IWin32Window) As DialogResult
            Using dialog As New SaveFileDialog With {.FileName = FileName, .Filter = Filter}
                Dim result = dialog.ShowDialog(owner)
                FileName = dialog.FileName
                Return result
            End Using
        End Function
    End Class

    Public Class LabelControlImageOptions
        Private ReadOnly owner As Label

        Friend Sub New(owner As Label)
            Me.owner = owner
        End Sub

        Public Property Alignment As ContentAlignment
            Get
                Return owner.ImageAlign
            End Get
            Set(value As ContentAlignment)
                owner.ImageAlign = value
            End Set
        End Property

        Public Property Image As Image
            Get
                Return owner.Image
            End Get
            Set(value As Image)
                owner.Image = value
            End Set
        End Property
    End Class

    ''' <summary>A transparent Label. AutoSizeMode: Horizontal = grows with the text, Vertical = keeps
    ''' its width and takes the height of the wrapped text, None = fixed size.</summary>
    Public Class LabelControl
        Inherits Label

        Private sizeMode As LabelAutoSizeMode = LabelAutoSizeMode.Horizontal

        Public Sub New()
            AutoSize = True
            BackColor = Color.Transparent
            ImageOptions = New LabelControlImageOptions(Me)
            AddHandler Appearance.Changed, Sub(s, e) ApplyAppearance()
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property ImageOptions As LabelControlImageOptions
        ''' <summary>
        ''' Only stored in this stub. The image is placed by ImageOptions.Alignment alone, while
        ''' DevExpress uses this value to place the label's image beside its text.
        ''' </summary>
        Public Property ImageAlignToText As ImageAlignToText

        Public Property AutoSizeMode As LabelAutoSizeMode
            Get
                Return sizeMode
            End Get
            Set(value As LabelAutoSizeMode)
                sizeMode = value
                AutoSize = value = LabelAutoSizeMode.Horizontal
                FitHeight()
            End Set
        End Property

        Private Sub ApplyAppearance()
            Appearance.ApplyTo(Me)
            TextAlign = Appearance.TextOptions.Align(TextAlign)
            AutoEllipsis = Appearance.TextOptions.TrimSet
            FitHeight()
        End Sub

        Private Sub FitHeight()
            If sizeMode <> LabelAutoSizeMode.Vertical OrElse Width <= 0 Then Return
            Height = TextHeight(Width)
        End Sub

        Private Function TextHeight(w As Integer) As Integer
            Return TextRenderer.MeasureText(If(Text.Length = 0, " ", Text), Font, New Size(Math.Max(1, w - Padding.Horizontal), Integer.MaxValue), TextFormatFlags.WordBreak).Height + Padding.Vertical
        End Function

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            FitHeight()
        End Sub

        Protected Overrides Sub OnFontChanged(e As EventArgs)
            MyBase.OnFontChanged(e)
            FitHeight()
        End Sub

        ' The height is fitted as the bounds are set, not from OnSizeChanged: under Mono a resize made
        ' inside OnSizeChanged is lost once the window exists, and later heights are then ignored.
        Protected Overrides Sub SetBoundsCore(x As Integer, y As Integer, width As Integer, height As Integer, specified As BoundsSpecified)
            If sizeMode = LabelAutoSizeMode.Vertical AndAlso width > 0 Then height = TextHeight(width)
            MyBase.SetBoundsCore(x, y, width, height, specified)
        End Sub
    End Class

    ''' <summary>A LabelControl that looks like a link (blue, hand cursor); its Click is the link.</summary>
    Public Class HyperlinkLabelControl
        Inherits LabelControl

        Public Sub New()
            ForeColor = Color.FromArgb(37, 99, 235)
            Cursor = Cursors.Hand
        End Sub
    End Class

    Public Class SimpleButtonImageOptions
        Private ReadOnly owner As Button
        Private align As ImageAlignToText

        Friend Sub New(owner As Button)
            Me.owner = owner
        End Sub

        Public Property Image As Image
            Get
                Return owner.Image
            End Get
            Set(value As Image)
                owner.Image = value
            End Set
        End Property

        Public Property ImageToTextAlignment As ImageAlignToText
            Get
                Return align
            End Get
            Set(value As ImageAlignToText)
                align = value
                owner.TextImageRelation = If(value = ImageAlignToText.LeftCenter, TextImageRelation.ImageBeforeText, TextImageRelation.TextBeforeImage)
            End Set
        End Property

        ''' <summary>
        ''' ImageToTextIndent and SvgImage are only stored. This button never draws an SVG image or
        ''' changes the gap between image and text, unlike DevExpress's SimpleButton.
        ''' </summary>
        Public Property ImageToTextIndent As Integer
        Public Property SvgImage As Svg.SvgImage

        Public Property Location As ImageLocation
            Get
                Return ImageLocation.MiddleCenter
            End Get
            Set(value As ImageLocation)
                owner.ImageAlign = ContentAlignment.MiddleCenter
                owner.TextImageRelation = TextImageRelation.Overlay
            End Set
        End Property
    End Class

    ''' <summary>A flat Button (so it is an IButtonControl). Hovered/pressed appearances become the flat
    ''' mouse-over / mouse-down colours; PaintStyle Light drops the border.</summary>
    Public Class SimpleButton
        Inherits Button

        Private style As PaintStyles
        Private tipText As String

        Public Sub New()
            FlatStyle = FlatStyle.Flat
            FlatAppearance.BorderColor = Color.FromArgb(203, 213, 225)
            BackColor = Color.FromArgb(248, 250, 252)
            ImageOptions = New SimpleButtonImageOptions(Me)
            AddHandler Appearance.Changed, Sub(s, e) Appearance.ApplyTo(Me)
            AddHandler AppearanceHovered.Changed, Sub(s, e) If Not AppearanceHovered.BackColor.IsEmpty Then FlatAppearance.MouseOverBackColor = AppearanceHovered.BackColor
            AddHandler AppearancePressed.Changed, Sub(s, e) If Not AppearancePressed.BackColor.IsEmpty Then FlatAppearance.MouseDownBackColor = AppearancePressed.BackColor
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceHovered As New AppearanceObject()
        Public ReadOnly Property AppearancePressed As New AppearanceObject()
        Public ReadOnly Property ImageOptions As SimpleButtonImageOptions
        Public ReadOnly Property LookAndFeel As New UserLookAndFeel()

        Public Property AllowFocus As Boolean
            Get
                Return GetStyle(ControlStyles.Selectable)
            End Get
            Set(value As Boolean)
                SetStyle(ControlStyles.Selectable, value)
            End Set
        End Property

        Public Property PaintStyle As PaintStyles
            Get
                Return style
            End Get
            Set(value As PaintStyles)
                style = value
                FlatAppearance.BorderSize = If(value = PaintStyles.Light, 0, 1)
            End Set
        End Property

        Public Property ToolTip As String
            Get
                Return tipText
            End Get
            Set(value As String)
                tipText = value
                SharedToolTip.Tip.SetToolTip(Me, value)
            End Set
        End Property

        Protected Overrides Sub OnMouseEnter(e As EventArgs)
            MyBase.OnMouseEnter(e)
            If Not AppearanceHovered.ForeColor.IsEmpty Then ForeColor = AppearanceHovered.ForeColor
        End Sub

        Protected Overrides Sub OnMouseLeave(e As EventArgs)
            MyBase.OnMouseLeave(e)
            If Not AppearanceHovered.ForeColor.IsEmpty Then ForeColor = If(Appearance.ForeColor.IsEmpty, SystemColors.ControlText, Appearance.ForeColor)
        End Sub
    End Class

    Public Class XtraScrollEventArgs
        Inherits EventArgs

        Friend Sub New(type As ScrollEventType, oldValue As Integer, newValue As Integer)
            Me.Type = type
            Me.OldValue = oldValue
            Me.NewValue = newValue
        End Sub

        Public ReadOnly Property Type As ScrollEventType
        Public ReadOnly Property OldValue As Integer
        Public ReadOnly Property NewValue As Integer
    End Class

    ''' <summary>A Panel whose Scroll event reports vertical scrolling by scroll bar and by mouse wheel
    ''' as XtraScrollEventArgs (old and new AutoScroll offset, both positive). Where the Windows Forms base
    ''' gives no old value (-1) or does not scroll on the wheel, the panel does it from its own last value.
    ''' The wheel scrolls the panel under the mouse even when the focus is elsewhere (WheelRedirect).</summary>
    Public Class XtraScrollableControl
        Inherits Panel

        Private Shared filterAdded As Boolean
        Private wheeling As Boolean
        Private lastValue As Integer

        Public Sub New()
            AddHandler Appearance.Changed, Sub(s, e) Appearance.ApplyTo(Me)
            If Not filterAdded Then
                filterAdded = True
                Application.AddMessageFilter(New WheelRedirect())
            End If
        End Sub

        Friend Sub Wheel(delta As Integer)
            OnMouseWheel(New MouseEventArgs(MouseButtons.None, 0, 0, 0, delta))
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public Shadows Event Scroll(sender As Object, e As XtraScrollEventArgs)

        ''' <summary>As in Windows Forms: minus the scroll offsets (Mono's own getter adds the Padding).</summary>
        Public Shadows Property AutoScrollPosition As Point
            Get
                Return New Point(-HorizontalScroll.Value, -VerticalScroll.Value)
            End Get
            Set(value As Point)
                MyBase.AutoScrollPosition = value
            End Set
        End Property

        Private Sub RaiseScroll(type As ScrollEventType, oldValue As Integer, newValue As Integer)
            lastValue = newValue
            RaiseEvent Scroll(Me, New XtraScrollEventArgs(type, oldValue, newValue))
        End Sub

        Protected Overrides Sub OnScroll(se As ScrollEventArgs)
            MyBase.OnScroll(se)
            If Not wheeling AndAlso (se.ScrollOrientation = ScrollOrientation.VerticalScroll OrElse Not HorizontalScroll.Visible) Then RaiseScroll(se.Type, If(se.OldValue >= 0, se.OldValue, lastValue), se.NewValue)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            Dim before = VerticalScroll.Value
            wheeling = True
            Try
                MyBase.OnMouseWheel(e)
            Finally
                wheeling = False
            End Try
            If VerticalScroll.Value = before AndAlso VerticalScroll.Visible Then
                Dim wanted = before - Math.Sign(e.Delta) * SystemInformation.MouseWheelScrollLines * 16
                Dim limit = Math.Max(0, VerticalScroll.Maximum - VerticalScroll.LargeChange + 1)
                AutoScrollPosition = New Point(-AutoScrollPosition.X, Math.Max(0, Math.Min(limit, wanted)))
            End If
            Dim after = VerticalScroll.Value
            If after <> before Then RaiseScroll(If(after < before, ScrollEventType.SmallDecrement, ScrollEventType.SmallIncrement), before, after)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Not wheeling Then lastValue = VerticalScroll.Value
        End Sub
    End Class

    ''' <summary>Sends a mouse wheel message to the innermost scrollable XtraScrollableControl under the mouse
    ''' when the control that got it (the focused one) is not inside that panel, and no other scrolling
    ''' control (text box, list) lies under the mouse within it.</summary>
    Friend Class WheelRedirect
        Implements IMessageFilter

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            If m.Msg <> &H20A Then Return False
            Dim target = Control.FromHandle(m.HWnd)
            Dim form = If(target Is Nothing, Nothing, target.FindForm())
            If form Is Nothing Then Return False
            Dim panel As XtraScrollableControl = Nothing
            Dim current As Control = form
            Do
                Dim child = current.GetChildAtPoint(current.PointToClient(Control.MousePosition), GetChildAtPointSkip.Invisible)
                If child Is Nothing Then Exit Do
                If TypeOf child Is XtraScrollableControl AndAlso DirectCast(child, XtraScrollableControl).VerticalScroll.Visible Then
                    panel = DirectCast(child, XtraScrollableControl)
                ElseIf TypeOf child Is TextBoxBase OrElse TypeOf child Is ListBox OrElse TypeOf child Is DataGridView Then
                    Return False
                End If
                current = child
            Loop
            If panel Is Nothing OrElse panel Is target OrElse panel.Contains(target) Then Return False
            Dim word = (m.WParam.ToInt64() >> 16) And &HFFFF
            panel.Wheel(CInt(If(word > 32767, word - 65536, word)))
            Return True
        End Function
    End Class

    ''' <summary>A panel with a 1 px border (Appearance.BorderColor) unless BorderStyle is NoBorder.</summary>
    Public Class PanelControl
        Inherits XtraScrollableControl
        Implements ISupportInitialize

        Private border As BorderStyles

        Public Sub New()
            ResizeRedraw = True
        End Sub

        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return border
            End Get
            Set(value As BorderStyles)
                border = value
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' Empty in this stub, so each setting takes effect at once; DevExpress holds back updates
        ''' between BeginInit and EndInit.
        ''' </summary>
        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Windows moves the focus on when a panel holding it is hidden; Mono leaves it on the
        ''' hidden child, where the form's keys (Escape in selection mode) no longer arrive.</summary>
        Protected Overrides Sub SetVisibleCore(value As Boolean)
            Dim hadFocus = Not value AndAlso ContainsFocus
            MyBase.SetVisibleCore(value)
            If hadFocus AndAlso Parent IsNot Nothing Then Parent.SelectNextControl(Me, True, True, True, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            If border = BorderStyles.NoBorder Then Return
            Dim color = If(Appearance.BorderColor.IsEmpty, System.Drawing.Color.FromArgb(214, 220, 230), Appearance.BorderColor)
            ControlPaint.DrawBorder(e.Graphics, ClientRectangle, color, ButtonBorderStyle.Solid)
        End Sub
    End Class

    ''' <summary>A GroupBox drawn here: a 1 px frame (none with BorderStyle NoBorder) and the caption in
    ''' AppearanceCaption's font and colour, so the children keep the box's own font.</summary>
    Public Class GroupControl
        Inherits GroupBox
        Implements ISupportInitialize

        Private border As BorderStyles

        Public Sub New()
            ResizeRedraw = True
            AddHandler Appearance.Changed, Sub(s, e) Appearance.ApplyTo(Me)
            AddHandler AppearanceCaption.Changed, Sub(s, e) Invalidate()
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceCaption As New AppearanceObject()

        Public Property BorderStyle As BorderStyles
            Get
                Return border
            End Get
            Set(value As BorderStyles)
                border = value
                Invalidate()
            End Set
        End Property

        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim captionFont = If(AppearanceCaption.Font, Font)
            Dim captionSize = TextRenderer.MeasureText(e.Graphics, Text, captionFont)
            Dim top = captionSize.Height \ 2
            If border <> BorderStyles.NoBorder Then ControlPaint.DrawBorder(e.Graphics, New Rectangle(0, top, Width, Height - top), System.Drawing.Color.FromArgb(214, 220, 230), ButtonBorderStyle.Solid)
            Using back As New SolidBrush(BackColor)
                e.Graphics.FillRectangle(back, 6, 0, captionSize.Width + 4, captionSize.Height)
            End Using
            TextRenderer.DrawText(e.Graphics, Text, captionFont, New Point(8, 0), If(AppearanceCaption.ForeColor.IsEmpty, ForeColor, AppearanceCaption.ForeColor))
        End Sub
    End Class

End Namespace
