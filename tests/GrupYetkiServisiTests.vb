''' <summary>
''' Tests GrupYetkiServisi using role maps filled directly through GrupRolleri and
''' YalnizcaYoneticiMesajAyarlari. Group ids and user codes match in any case, but role names must
''' match exactly: UYE matches and uye does not. Only KURUCU counts as founder, while KURUCU or
''' YONETICI may manage, and an unknown group grants nothing. With the admins-only setting on,
''' members lose sending but YONETICI keeps it. GrubuTemizle drops both the roles and that setting.
''' </summary>
Public Class GrupYetkiServisiTests

    Private Shared Function GrupluServis() As GrupYetkiServisi
        Dim servis As New GrupYetkiServisi()
        servis.GrupRolleri("GRP_1") = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"ali", "KURUCU"}, {"veli", "YONETICI"}, {"ayse", "UYE"}}
        Return servis
    End Function

    <Fact>
    Public Sub KurucuYalnizcaKurucudur_YonetimHakkiKurucuVeYoneticininDir()
        Dim servis = GrupluServis()
        Assert.True(servis.KurucuMu("grp_1", "ALI"))
        Assert.False(servis.KurucuMu("GRP_1", "veli"))
        Assert.True(servis.YoneticiVeyaKurucuMu("GRP_1", "veli"))
        Assert.False(servis.YoneticiVeyaKurucuMu("GRP_1", "ayse"))
        Assert.False(servis.YoneticiVeyaKurucuMu("GRP_2", "ali"))
    End Sub

    <Fact>
    Public Sub YalnizcaYoneticilerAyari_UyeyiSustururYoneticiyiSusturmaz()
        Dim servis = GrupluServis()
        Assert.True(servis.MesajGonderebilir("GRP_1", "ayse"))
        servis.YalnizcaYoneticiMesajAyarlari("GRP_1") = True
        Assert.False(servis.MesajGonderebilir("GRP_1", "ayse"))
        Assert.True(servis.MesajGonderebilir("GRP_1", "veli"))
    End Sub

    <Fact>
    Public Sub BelirliRoldekiUyeler_RolAdiTamEslesmeli()
        Dim servis = GrupluServis()
        Assert.Equal({"ayse"}, servis.BelirliRoldekiUyeler("GRP_1", "UYE"))
        Assert.Empty(servis.BelirliRoldekiUyeler("GRP_1", "uye"))
        Assert.Empty(servis.BelirliRoldekiUyeler("GRP_9", "UYE"))
    End Sub

    <Fact>
    Public Sub GrubuTemizle_RolleriVeYalnizcaYoneticiAyariniKaldirir()
        Dim servis = GrupluServis()
        servis.YalnizcaYoneticiMesajAyarlari("GRP_1") = True
        servis.GrubuTemizle("GRP_1")
        Assert.False(servis.YoneticiVeyaKurucuMu("GRP_1", "ali"))
        Assert.False(servis.YalnizcaYoneticilerMesajAtabilir("GRP_1"))
    End Sub

End Class
