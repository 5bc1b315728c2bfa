' Stand-in for DevExpress (namespace DevExpress.Utils), written from EvraVik's call sites, not from DevExpress's code.
' Appearance objects keep their values and tell their control when they change; the control applies
' BackColor/ForeColor/Font (and the text options) to its Windows Forms base.
Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True]
    End Enum

    Public Enum HorzAlignment
        Near
        Center
        Far
    End Enum

    Public Enum VertAlignment
        Center
    End Enum

    Public Enum WordWrap
        Wrap
        NoWrap
    End Enum

    Public Enum Trimming
        EllipsisCharacter
    End Enum

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseBorderColor As Boolean
        Public Property UseFont As Boolean
        Public Property UseForeColor As Boolean
    End Class

    Public Class TextOptions
        Friend Event Changed As EventHandler
        Friend HSet, VSet, WrapSet As Boolean
        Private h As HorzAlignment, v As VertAlignment, w As WordWrap, t As Trimming
        Friend TrimSet As Boolean

        Public Property HAlignment As HorzAlignment
            Get
                Return h
            End Get
            Set(value As HorzAlignment)
                h = value : HSet = True : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property VAlignment As VertAlignment
            Get
                Return v
            End Get
            Set(value As VertAlignment)
                v = value : VSet = True : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property WordWrap As WordWrap
            Get
                Return w
            End Get
            Set(value As WordWrap)
                w = value : WrapSet = True : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property Trimming As Trimming
            Get
                Return t
            End Get
            Set(value As Trimming)
                t = value : TrimSet = True : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>The text alignment as a ContentAlignment, starting from the control's current one.</summary>
        Friend Function Align(current As ContentAlignment) As ContentAlignment
            Dim col = If(HSet, CInt(h), If(current = ContentAlignment.TopCenter OrElse current = ContentAlignment.MiddleCenter OrElse current = ContentAlignment.BottomCenter, 1,
                      If(current = ContentAlignment.TopRight OrElse current = ContentAlignment.MiddleRight OrElse current = ContentAlignment.BottomRight, 2, 0)))
            Dim row = If(VSet, 1, If(current >= ContentAlignment.BottomLeft, 2, If(current >= ContentAlignment.MiddleLeft, 1, 0)))
            ' ContentAlignment is a bit field: 1,2,4 = top row; 16,32,64 = middle; 256,512,1024 = bottom.
            Return CType((1 << col) << (row * 4), ContentAlignment)
        End Function
    End Class

    Public Class AppearanceObject
        Friend Event Changed As EventHandler
        Private back, back2, border, fore As Color
        Private fnt As Font

        Public Sub New()
            AddHandler TextOptions.Changed, Sub(s, e) RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public ReadOnly Property Options As New AppearanceOptions()
        Public ReadOnly Property TextOptions As New TextOptions()

        Public Property BackColor As Color
            Get
                Return back
            End Get
            Set(value As Color)
                back = value : Options.UseBackColor = True : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property BackColor2 As Color
            Get
                Return back2
            End Get
            Set(value As Color)
                ' BackColor2 is only stored here: setting it raises no Changed, sets no Options
                ' flag and is never drawn, whereas DevExpress uses it as the second colour of a
                ' gradient background.
                back2 = value
            End Set
        End Property

        Public Property BorderColor As Color
            Get
                Return border
            End Get
            Set(value As Color)
                border = value : Options.UseBorderColor = True : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return fore
            End Get
            Set(value As Color)
                fore = value : Options.UseForeColor = True : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property Font As Font
            Get
                Return fnt
            End Get
            Set(value As Font)
                fnt = value : Options.UseFont = True : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>Puts the colours and font that were set on the control.</summary>
        Friend Sub ApplyTo(c As Control)
            ' Options is never read: a colour or font that has been set is applied even after its
            ' Use flag is turned back off, whereas DevExpress ignores a value whose Use flag is
            ' false; BorderColor is not applied here at all.
            If Not back.IsEmpty Then
                Try
                    c.BackColor = back
                Catch ex As ArgumentException
                    ' Controls that cannot be transparent keep their colour.
                End Try
            End If
            If Not fore.IsEmpty Then c.ForeColor = fore
            If fnt IsNot Nothing Then c.Font = fnt
        End Sub
    End Class

    Public Class FormatInfo
        Friend Event Changed As EventHandler
        Private fmt As String

        Public Property FormatString As String
            Get
                Return fmt
            End Get
            Set(value As String)
                fmt = value : RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    Public Class SvgImageCollection
        Friend ReadOnly Images As New Dictionary(Of String, Svg.SvgImage)

        Public Sub Add(key As String, image As Svg.SvgImage)
            Images(key) = image
        End Sub
    End Class

    ''' <summary>A Windows Forms ToolTip.</summary>
    Public Class ToolTipController
        Private ReadOnly tip As New ToolTip()

        Public Property InitialDelay As Integer
            Get
                Return tip.InitialDelay
            End Get
            Set(value As Integer)
                tip.InitialDelay = value
            End Set
        End Property

        Public Property ReshowDelay As Integer
            Get
                Return tip.ReshowDelay
            End Get
            Set(value As Integer)
                tip.ReshowDelay = value
            End Set
        End Property

        Public Sub SetToolTip(control As Control, text As String)
            tip.SetToolTip(control, text)
        End Sub

        Public Sub Dispose()
            tip.Dispose()
        End Sub
    End Class

End Namespace
