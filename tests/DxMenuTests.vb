Imports System.ComponentModel

Public Class DxMenuTests

    <Fact>
    Public Sub Show_OnceOpeningYukseltir_IptalEdilenMenuGosterilmez()
        ' No Manager: a menu that went past Opening would fail on it.
        Dim menu As New DxAcilirMenu()
        Dim acildi = False
        AddHandler menu.Opening, Sub(sender As Object, e As CancelEventArgs)
                                     acildi = True
                                     e.Cancel = True
                                 End Sub
        menu.Show(New Control(), Point.Empty)
        Assert.True(acildi)
    End Sub

End Class
