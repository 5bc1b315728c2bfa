Imports System.ComponentModel
Imports System.Reflection
Imports DevExpress.XtraBars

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

    <Fact>
    Public Sub Bagla_GizlileriAtlar_AyiriciGrupBaslatir_CocukluOgeAltMenuOlur_TiklamaOgeyeUlasir()
        Dim klasor As New DxMenuOgesi("Klasöre ekle")
        klasor.Children.Add(New DxMenuOgesi("İş"))
        Dim kapali As New DxMenuOgesi("Mesaj bilgisi") With {.Enabled = False}
        Dim tiklandi = False
        AddHandler kapali.Click, Sub() tiklandi = True
        Dim ogeler As New List(Of DxMenuElemani) From {
            klasor, New DxMenuOgesi("Gizli") With {.Visible = False}, New DxMenuAyirici(), kapali, New DxMenuAyirici()}

        Dim hedef As New BarSubItem()
        Dim eklenenler As New List(Of BarItem)
        Dim baglar As New List(Of BarItemLink)
        DxMenuOgesi.Bagla(ogeler, Function(item)
                                      eklenenler.Add(item)
                                      baglar.Add(hedef.AddItem(item))
                                      Return baglar.Last()
                                  End Function)

        Assert.Equal({"Klasöre ekle", "Mesaj bilgisi"}, eklenenler.Select(Function(item) item.Caption))
        Assert.IsType(Of BarSubItem)(eklenenler(0))
        Assert.Equal({False, True}, baglar.Select(Function(link) link.BeginGroup))
        Assert.False(eklenenler(1).Enabled)
        ' The stand-in raises ItemClick when its entry is chosen.
        GetType(BarItem).GetMethod("PerformClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(eklenenler(1), Nothing)
        Assert.True(tiklandi)
    End Sub

End Class
