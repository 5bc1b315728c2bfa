' Stand-in for DevExpress (namespace DevExpress.LookAndFeel), written from EvraVik's call sites, not from DevExpress's code.
' There are no skins here: the look-and-feel settings are only kept.
Namespace DevExpress.LookAndFeel

    Public Enum LookAndFeelStyle
        Flat
    End Enum

    Public Class UserLookAndFeel
        Public Property CompactUIMode As DevExpress.Utils.DefaultBoolean
        Public Property SkinName As String
        Public Property Style As LookAndFeelStyle
        Public Property UseDefaultLookAndFeel As Boolean = True

        Public Sub SetSkinStyle(skinName As String)
            Me.SkinName = skinName
        End Sub
    End Class

End Namespace
