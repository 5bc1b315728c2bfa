' Stand-in for DevExpress (namespace DevExpress.XtraEditors.Repository), written from EvraVik's call sites, not from DevExpress's code.
' The Properties objects of the editors: they keep the settings and raise Changed so that the editor
' passes them on to its Windows Forms base (see XtraEditors.vb).
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors.Repository

    Public Class ClearButton
        Inherits EditorButton
    End Class

    Public Class SearchButton
        Inherits EditorButton
    End Class

    Public Class MaskProperties
        Public Property EditMask As String
    End Class

    Public Class RepositoryItem
        Implements ISupportInitialize

        Friend Event Changed As EventHandler
        Private border As BorderStyles
        Private autoH As Boolean = True

        Public Sub New()
            AddHandler Appearance.Changed, Sub(s, e) Notify()
        End Sub

        Friend Sub Notify()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Empty in this stub, so each setting raises Changed and takes effect at once; DevExpress
        ''' holds back updates between BeginInit and EndInit.
        ''' </summary>
        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property AppearanceFocused As New AppearanceObject()
        Public ReadOnly Property AppearanceReadOnly As New AppearanceObject()
        Public ReadOnly Property AppearanceDisabled As New AppearanceObject()
        Public Property AllowFocused As Boolean = True

        Public Property AutoHeight As Boolean
            Get
                Return autoH
            End Get
            Set(value As Boolean)
                autoH = value : Notify()
            End Set
        End Property

        Public Property BorderStyle As BorderStyles
            Get
                Return border
            End Get
            Set(value As BorderStyles)
                border = value : Notify()
            End Set
        End Property
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem

        Private maxLen As Integer
        Private prompt As String
        Private pwd As Char

        Public Sub New()
            AddHandler DisplayFormat.Changed, Sub(s, e) Notify()
        End Sub

        Public ReadOnly Property DisplayFormat As New FormatInfo()
        Public ReadOnly Property EditFormat As New FormatInfo()
        Public ReadOnly Property Mask As New MaskProperties()
        Public Property NullValuePromptShowForEmptyValue As Boolean
        Public Property Padding As Padding

        Public Property MaxLength As Integer
            Get
                Return maxLen
            End Get
            Set(value As Integer)
                maxLen = value : Notify()
            End Set
        End Property

        Public Property NullValuePrompt As String
            Get
                Return prompt
            End Get
            Set(value As String)
                prompt = value : Notify()
            End Set
        End Property

        Public Property PasswordChar As Char
            Get
                Return pwd
            End Get
            Set(value As Char)
                pwd = value : Notify()
            End Set
        End Property
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit
    End Class

    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemTextEdit
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemTextEdit

        Private minDate As Date

        Public ReadOnly Property CalendarTimeProperties As New RepositoryItemTimeEdit()

        Public Property MinValue As Date
            Get
                Return minDate
            End Get
            Set(value As Date)
                minDate = value : Notify()
            End Set
        End Property
    End Class

    Public Class RepositoryItemSearchControl
        Inherits RepositoryItemTextEdit

        Private target As Object

        Public ReadOnly Property Buttons As New List(Of EditorButton)
        Public Property ShowClearButton As Boolean = True
        Public Property ShowSearchButton As Boolean = True

        ''' <summary>The list (ListBoxControl / CheckedListBoxControl) that the typed text filters.</summary>
        Public Property Client As Object
            Get
                Return target
            End Get
            Set(value As Object)
                target = value : Notify()
            End Set
        End Property
    End Class

    Public Class RepositoryItemPictureEdit
        Inherits RepositoryItem

        Private mode As PictureSizeMode

        Public Property ShowCameraMenuItem As CameraMenuItemVisibility
        Public Property ShowMenu As Boolean = True

        Public Property SizeMode As PictureSizeMode
            Get
                Return mode
            End Get
            Set(value As PictureSizeMode)
                mode = value : Notify()
            End Set
        End Property
    End Class

    Public Class RepositoryItemProgressBar
        Inherits RepositoryItem

        Private min As Integer, max As Integer = 100

        Public Property ShowTitle As Boolean

        Public Property Minimum As Integer
            Get
                Return min
            End Get
            Set(value As Integer)
                min = value : Notify()
            End Set
        End Property

        Public Property Maximum As Integer
            Get
                Return max
            End Get
            Set(value As Integer)
                max = value : Notify()
            End Set
        End Property
    End Class

    Public Class RepositoryItemSpinEdit
        Inherits RepositoryItem

        ''' <summary>
        ''' MaxValue starts at 100 in this stub. DevExpress's spin edit starts both MinValue and
        ''' MaxValue at 0 and treats that pair as no limit.
        ''' </summary>
        Private min As Decimal, max As Decimal = 100, stepBy As Decimal = 1

        Public Property MinValue As Decimal
            Get
                Return min
            End Get
            Set(value As Decimal)
                min = value : Notify()
            End Set
        End Property

        Public Property MaxValue As Decimal
            Get
                Return max
            End Get
            Set(value As Decimal)
                max = value : Notify()
            End Set
        End Property

        Public Property Increment As Decimal
            Get
                Return stepBy
            End Get
            Set(value As Decimal)
                stepBy = value : Notify()
            End Set
        End Property
    End Class

End Namespace
