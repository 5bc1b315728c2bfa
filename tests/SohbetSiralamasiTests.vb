''' <summary>
''' Tests SohbetSiralamasiServisi, which writes into dictionaries the caller owns. Order is newest
''' time first, then higher message id, then code ignoring case. Codes are trimmed, and blank codes
''' are rejected. An update needs a later time, or the same time with a higher id.
''' SunucuListesiniBaslat empties the time map, and SunucuEtkinligiEkle overwrites without that
''' check or any reordering until SiralamayiYenile runs.
''' </summary>
Public Class SohbetSiralamasiTests

    Private ReadOnly zamanlar As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly kimlikler As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly saat10 As New Date(2024, 3, 5, 10, 0, 0)

    <Fact>
    Public Sub SohbetlerSonEtkinligeGoreSiralanir()
        Dim s As New SohbetSiralamasiServisi(zamanlar, kimlikler)
        s.EtkinlikKaydet("eski", saat10, 9)
        s.EtkinlikKaydet("Bora", saat10.AddMinutes(5), 3)
        s.EtkinlikKaydet("ayse", saat10.AddMinutes(5), 3)
        s.EtkinlikKaydet(" can ", saat10.AddMinutes(5), 4)
        Assert.Equal("can,ayse,Bora,eski", String.Join(",", s.SiraliSohbetKodlari))
        ' The priority map ranks the first conversation 0 and finds it in any case.
        Assert.Equal(0, s.OncelikHaritasiOlustur()("CAN"))
        Assert.Equal(4, kimlikler("can"))
    End Sub

    <Theory>
    <InlineData(" ali ", 0, 5, False)>
    <InlineData("ali", 0, 6, True)>
    <InlineData("ali", -1, 9, False)>
    <InlineData(" ", 1, 0, False)>
    Public Sub YalnizcaDahaYeniEtkinlikKabulEdilir(kod As String, dakika As Integer, kimlik As Integer, kabul As Boolean)
        Dim s As New SohbetSiralamasiServisi(zamanlar, kimlikler)
        s.EtkinlikKaydet("ali", saat10, 5)
        Assert.Equal(kabul, s.EtkinlikKaydet(kod, saat10.AddMinutes(dakika), kimlik))
        Assert.Equal(If(kabul, kimlik, 5), kimlikler("ali"))
    End Sub

    <Fact>
    Public Sub SunucuListesiDenetimsizYazarVeSonraSiralanir()
        Dim s As New SohbetSiralamasiServisi(zamanlar, kimlikler)
        s.EtkinlikKaydet("eski", saat10, 1)
        s.SunucuListesiniBaslat()
        Assert.Empty(zamanlar)
        s.EtkinlikKaydet("ali", saat10, 5)
        ' Even this older entry replaces ali's time, which is why veli ends up ahead after the
        ' refresh.
        s.SunucuEtkinligiEkle("ali", saat10.AddMinutes(-5), 1)
        s.SunucuEtkinligiEkle("veli", saat10, 2)
        Assert.Equal("ali", String.Join(",", s.SiraliSohbetKodlari))
        s.SiralamayiYenile()
        Assert.Equal("veli,ali", String.Join(",", s.SiraliSohbetKodlari))
    End Sub
End Class
