' Stand-in for DevExpress (namespace DevExpress.XtraEditors), written from EvraVik's call sites, not from DevExpress's code.
' The editors, each on the nearest Windows Forms control; their Properties (Repository items) are
' passed on to that control whenever they change. BaseEdit is what every editor is (an interface here,
' because the editors sit on different Windows Forms classes).
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Namespace DevExpress.XtraEditors

    Public Interface BaseEdit
        ReadOnly Property Properties As RepositoryItem
    End Interface

    ''' <summary>A TextBox. NullValuePrompt is drawn as a grey cue while the box is empty and not focused;
    ''' AppearanceFocused applies while it has the focus.</summary>
    Public Class TextEdit
        Inherits TextBox
        Implements BaseEdit

        Friend ReadOnly props As RepositoryItemTextEdit
        Private tipText As String

        Public Sub New()
            Me.New(New RepositoryItemTextEdit())
        End Sub

        Friend Sub New(properties As RepositoryItemTextEdit)
            props = properties
            AddHandler props.Changed, Sub(s, e) ApplyProperties()
        End Sub

        Public ReadOnly Property Properties As RepositoryItemTextEdit
            Get
                Return props
            End Get
        End Property

        Private ReadOnly Property BaseProperties As RepositoryItem Implements BaseEdit.Properties
            Get
                Return props
            End Get
        End Property

        Public Event EditValueChanged As EventHandler

        Public Property EditValue As Object
            Get
                ' EditValue here is always the box's text: a number or other object that is
                ' assigned comes back as its string, and Nothing as an empty string, whereas a
                ' DevExpress TextEdit keeps the object that was assigned.
                Return Text
            End Get
            Set(value As Object)
                Text = If(value Is Nothing, String.Empty, value.ToString())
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

        Private Sub ApplyProperties()
            props.Appearance.ApplyTo(Me)
            If Focused Then props.AppearanceFocused.ApplyTo(Me)
            MyBase.BorderStyle = ToWinForms(props.BorderStyle)
            ' MaxLength, PasswordChar and AutoHeight only act one way here: setting them back to
            ' 0, an empty character or True does not undo an earlier value, whereas in DevExpress
            ' those settings remove the limit, the mask character or the fixed height again.
            If props.MaxLength > 0 Then MaxLength = props.MaxLength
            If props.PasswordChar <> Nothing Then PasswordChar = props.PasswordChar
            If Not props.AutoHeight Then AutoSize = False
            Invalidate()
        End Sub

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            RaiseEvent EditValueChanged(Me, e)
            Invalidate()
        End Sub

        Protected Overrides Sub OnEnter(e As EventArgs)
            MyBase.OnEnter(e)
            props.AppearanceFocused.ApplyTo(Me)
            Invalidate()
        End Sub

        Protected Overrides Sub OnLeave(e As EventArgs)
            MyBase.OnLeave(e)
            props.Appearance.ApplyTo(Me)
            Invalidate()
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            MyBase.WndProc(m)
            If m.Msg = &HF AndAlso TextLength = 0 AndAlso Not Focused AndAlso Not String.IsNullOrEmpty(props.NullValuePrompt) Then
                Using g = CreateGraphics()
                    Dim flags = TextFormatFlags.Left Or TextFormatFlags.EndEllipsis Or If(Multiline, TextFormatFlags.WordBreak, TextFormatFlags.VerticalCenter)
                    TextRenderer.DrawText(g, props.NullValuePrompt, Font, New Rectangle(2, 1, ClientSize.Width - 4, ClientSize.Height - 2), SystemColors.GrayText, flags)
                End Using
            End If
        End Sub
    End Class

    ''' <summary>A multi-line TextEdit.</summary>
    Public Class MemoEdit
        Inherits TextEdit

        Public Sub New()
            MyBase.New(New RepositoryItemMemoEdit())
            Multiline = True
            ScrollBars = ScrollBars.Vertical
            AcceptsReturn = True
        End Sub

        Public Shadows ReadOnly Property Properties As RepositoryItemMemoEdit
            Get
                Return DirectCast(props, RepositoryItemMemoEdit)
            End Get
        End Property
    End Class

    ''' <summary>A TextEdit that filters the items of its Client list (ListBoxControl / CheckedListBoxControl)
    ''' to those whose text contains the typed text.</summary>
    Public Class SearchControl
        Inherits TextEdit

        Public Sub New()
            MyBase.New(New RepositoryItemSearchControl())
        End Sub

        Public Shadows ReadOnly Property Properties As RepositoryItemSearchControl
            Get
                Return DirectCast(props, RepositoryItemSearchControl)
            End Get
        End Property

        Public Property Client As Object
            Get
                Return Properties.Client
            End Get
            Set(value As Object)
                Properties.Client = value
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            Dim filter = ListFilter.FromClient(Client)
            If filter IsNot Nothing Then filter.Apply(Text)
            MyBase.OnTextChanged(e)
        End Sub
    End Class

    ''' <summary>A DateTimePicker showing dd.MM.yyyy (or Properties.DisplayFormat); EditValue is the Date.</summary>
    Public Class DateEdit
        Inherits DateTimePicker
        Implements BaseEdit

        Public Sub New()
            Format = DateTimePickerFormat.Custom
            CustomFormat = "dd.MM.yyyy"
            AddHandler Properties.Changed, Sub(s, e) ApplyProperties()
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemDateEdit()

        Private ReadOnly Property BaseProperties As RepositoryItem Implements BaseEdit.Properties
            Get
                Return Properties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return Value
            End Get
            Set(value As Object)
                ' Nothing or an empty value becomes the earliest allowed date here, since CDate of
                ' Nothing is Date.MinValue and ClampDate then lifts it to MinDate, whereas a
                ' DevExpress DateEdit accepts null and shows an empty box; dates outside MinDate
                ' and MaxDate are moved to the nearer bound rather than rejected.
                Me.Value = ClampDate(Me, CDate(value))
            End Set
        End Property

        Private Sub ApplyProperties()
            Properties.Appearance.ApplyTo(Me)
            If Not String.IsNullOrEmpty(Properties.DisplayFormat.FormatString) Then CustomFormat = Properties.DisplayFormat.FormatString
            If Properties.MinValue > DateTimePicker.MinimumDateTime Then MinDate = Properties.MinValue
        End Sub

        Friend Shared Function ClampDate(picker As DateTimePicker, value As Date) As Date
            Return If(value < picker.MinDate, picker.MinDate, If(value > picker.MaxDate, picker.MaxDate, value))
        End Function
    End Class

    ''' <summary>A DateTimePicker with up/down buttons showing HH:mm; EditValue is a Date whose time of day counts.</summary>
    Public Class TimeEdit
        Inherits DateTimePicker
        Implements BaseEdit

        Public Sub New()
            Format = DateTimePickerFormat.Custom
            CustomFormat = "HH:mm"
            ShowUpDown = True
            AddHandler Properties.Changed, Sub(s, e) ApplyProperties()
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemTimeEdit()

        Private ReadOnly Property BaseProperties As RepositoryItem Implements BaseEdit.Properties
            Get
                Return Properties
            End Get
        End Property

        Public Property EditValue As Object
            Get
                Return Value
            End Get
            Set(value As Object)
                Me.Value = DateEdit.ClampDate(Me, CDate(value))
            End Set
        End Property

        Private Sub ApplyProperties()
            Properties.Appearance.ApplyTo(Me)
            If Not String.IsNullOrEmpty(Properties.DisplayFormat.FormatString) Then CustomFormat = Properties.DisplayFormat.FormatString
        End Sub
    End Class

    Public Class SpinEdit
        Inherits NumericUpDown
        Implements BaseEdit

        Public Sub New()
            AddHandler Properties.Changed, Sub(s, e) ApplyProperties()
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemSpinEdit()

        Private ReadOnly Property BaseProperties As RepositoryItem Implements BaseEdit.Properties
            Get
                Return Properties
            End Get
        End Property

        Private Sub ApplyProperties()
            Properties.Appearance.ApplyTo(Me)
            ' If MinValue and MaxValue are both 0, this sets Minimum and Maximum to 0 and pins the
            ' box at 0, whereas DevExpress treats that pair as no range limit at all.
            Minimum = Math.Min(Properties.MinValue, Properties.MaxValue)
            Maximum = Properties.MaxValue
            Increment = Properties.Increment
        End Sub
    End Class

    Public Class CheckEdit
        Inherits CheckBox
        Implements BaseEdit

        Public Sub New()
            AddHandler Properties.Changed, Sub(s, e) Properties.Appearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemCheckEdit()

        Private ReadOnly Property BaseProperties As RepositoryItem Implements BaseEdit.Properties
            Get
                Return Properties
            End Get
        End Property
    End Class

    ''' <summary>A PictureBox (framed only with BorderStyle Simple). SizeMode Zoom fits the image; Squeeze fits
    ''' it only when it is larger than the box.</summary>
    Public Class PictureEdit
        Inherits PictureBox
        Implements BaseEdit

        Private tipText As String

        Public Sub New()
            AddHandler Properties.Changed, Sub(s, e) ApplyProperties()
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemPictureEdit()

        Private ReadOnly Property BaseProperties As RepositoryItem Implements BaseEdit.Properties
            Get
                Return Properties
            End Get
        End Property

        Public Shadows Property Image As Image
            Get
                Return MyBase.Image
            End Get
            Set(value As Image)
                MyBase.Image = value
                ApplyProperties()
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

        Private Sub ApplyProperties()
            Properties.Appearance.ApplyTo(Me)
            MyBase.BorderStyle = If(Properties.BorderStyle = BorderStyles.Simple, System.Windows.Forms.BorderStyle.FixedSingle, System.Windows.Forms.BorderStyle.None)
            Dim img = MyBase.Image
            Dim fits = img IsNot Nothing AndAlso img.Width <= ClientSize.Width AndAlso img.Height <= ClientSize.Height
            SizeMode = If(Properties.SizeMode = PictureSizeMode.Squeeze AndAlso fits, PictureBoxSizeMode.CenterImage, PictureBoxSizeMode.Zoom)
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            If Properties.SizeMode = PictureSizeMode.Squeeze Then ApplyProperties()
        End Sub
    End Class

    Public Class ProgressBarControl
        Inherits ProgressBar
        Implements BaseEdit

        Public Sub New()
            AddHandler Properties.Changed, Sub(s, e) ApplyProperties()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Public ReadOnly Property Properties As New RepositoryItemProgressBar()

        ''' <summary>A flat fill, as DevExpress draws it: Mono's sunken border and blocks leave nothing of
        ''' the 4-pixel bars the program uses.</summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            e.Graphics.Clear(Color.FromArgb(226, 232, 240))
            Dim filled = CInt(Width * CDbl(Value - Minimum) / Math.Max(1, Maximum - Minimum))
            Using brush As New SolidBrush(Color.FromArgb(37, 99, 235))
                e.Graphics.FillRectangle(brush, 0, 0, filled, Height)
            End Using
        End Sub

        Private ReadOnly Property BaseProperties As RepositoryItem Implements BaseEdit.Properties
            Get
                Return Properties
            End Get
        End Property

        ''' <summary>The bar value, kept between Minimum and Maximum.</summary>
        Public Property Position As Integer
            Get
                Return Value
            End Get
            Set(value As Integer)
                Me.Value = Math.Max(Minimum, Math.Min(Maximum, value))
            End Set
        End Property

        Public Property EditValue As Object
            Get
                Return Value
            End Get
            Set(value As Object)
                Position = Convert.ToInt32(value)
            End Set
        End Property

        Private Sub ApplyProperties()
            Properties.Appearance.ApplyTo(Me)
            Minimum = Math.Min(Properties.Minimum, Properties.Maximum)
            Maximum = Properties.Maximum
        End Sub
    End Class

End Namespace
