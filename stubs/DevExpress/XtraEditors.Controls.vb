' Stand-in for DevExpress (namespace DevExpress.XtraEditors.Controls), written from EvraVik's call sites, not from DevExpress's code.
Namespace DevExpress.XtraEditors.Controls

    Public Enum BorderStyles
        [Default]
        NoBorder
        Simple
    End Enum

    Public Enum PaintStyles
        [Default]
        Light
    End Enum

    Public Enum PictureSizeMode
        Zoom
        Squeeze
    End Enum

    Public Enum CameraMenuItemVisibility
        Never
    End Enum

    ' The designer only passes a number (9); VB needs one member, so it is named after that use.
    Public Enum ButtonPredefines
        Predefined9 = 9
    End Enum

    ''' <summary>An editor button: the stand-in editors draw no extra buttons.</summary>
    Public Class EditorButton
        Protected Sub New()
        End Sub

        Public Sub New(kind As ButtonPredefines)
        End Sub
    End Class

    ''' <summary>What CheckedListBoxControl.CheckedItems hands out: the checked object in Value.</summary>
    Public Class CheckedListBoxItem
        Friend Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Property Value As Object

        Public Overrides Function ToString() As String
            Return If(Value Is Nothing, String.Empty, Value.ToString())
        End Function
    End Class

    Public Class ItemCheckEventArgs
        Inherits EventArgs
    End Class

    Friend Module BorderStylesMapping
        Friend Function ToWinForms(style As BorderStyles) As BorderStyle
            Return If(style = BorderStyles.NoBorder, BorderStyle.None, BorderStyle.FixedSingle)
        End Function
    End Module

End Namespace
