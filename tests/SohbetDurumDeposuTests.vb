Imports System.IO

Public Class SohbetDurumDeposuTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a fresh temporary folder, which Dispose deletes along with its contents.
    ''' </summary>
    Private ReadOnly klasor As String = Path.Combine(Path.GetTempPath(), "evravik_test_" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(klasor) Then Directory.Delete(klasor, True)
    End Sub

    ''' <summary>
    ''' A new store for the same user and folder is loaded, as on the next start.
    ''' </summary>
    Private Function Yukle() As SohbetDurumDeposu
        Dim depo As New SohbetDurumDeposu("ali", klasor)
        depo.Yukle()
        Return depo
    End Function

    <Fact>
    Public Sub SohbetListesiDurumuKaydedilipYuklenir()
        Dim depo As New SohbetDurumDeposu("ali", klasor)
        depo.EklenenKullanicilar.Add("veli")
        depo.Favoriler.Add("GRP_1")
        depo.GizlenenSohbetler.Add("a|b")
        depo.Klasorler("İş") = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"veli"}
        ' An empty folder must survive the round trip.
        depo.Klasorler("Boş") = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim zaman As New Date(2024, 3, 5, 10, 0, 0, DateTimeKind.Local)
        depo.EtkinlikZamanlari("veli") = zaman
        depo.EtkinlikMesajKimlikleri("veli") = 42
        depo.EtkinlikZamanlari("GRP_1") = zaman
        depo.Taslaklar("veli") = "yarın|görüşürüz"
        ' A whitespace-only draft is not written, so only the "veli" draft comes back.
        depo.Taslaklar("GRP_1") = "   "
        depo.Kaydet()

        Dim yeni = Yukle()
        Assert.Equal("veli;GRP_1;a|b", String.Join(";", yeni.EklenenKullanicilar.Single(), yeni.Favoriler.Single(), yeni.GizlenenSohbetler.Single()))
        Assert.Equal("Boş:;İş:veli", String.Join(";", yeni.Klasorler.OrderBy(Function(k) k.Key).Select(Function(k) k.Key & ":" & String.Join(",", k.Value))))
        ' After loading, lookups ignore case, and the saved time comes back equal.
        Assert.Equal(zaman, yeni.EtkinlikZamanlari("VELI"))
        ' GRP_1 had a time but no message id, and its id loads as 0.
        Assert.Equal("42,0", $"{yeni.EtkinlikMesajKimlikleri("veli")},{yeni.EtkinlikMesajKimlikleri("GRP_1")}")
        Assert.Equal("veli=yarın|görüşürüz", String.Join(";", yeni.Taslaklar.Select(Function(t) t.Key & "=" & t.Value)))
    End Sub

    <Fact>
    Public Sub DosyaSatirlariKurallaYuklenir()
        Directory.CreateDirectory(klasor)
        ' The K folder name is trimmed, and the blank N value adds nothing. The A line with ticks
        ' gives "can" id 0, and the non-numeric A line is skipped. The undecodable F line is
        ' skipped alone while the valid F line loads. The unknown Z tag is ignored, and the D line
        ' with blank text gives no draft.
        File.WriteAllLines(Path.Combine(klasor, "roster_ali.txt"), {
            "K|" & Kodla64(" Proje ") & "|" & Kodla64("veli"),
            "N|" & Kodla64("  "),
            "A|" & New Date(2024, 3, 5).Ticks.ToString() & "|" & Kodla64("can"),
            "A|x|1|" & Kodla64("bora"),
            "F|!!!",
            "F|" & Kodla64("ayse"),
            "Z|" & Kodla64("zeki"),
            "D|" & Kodla64("can") & "|" & Kodla64(" ")})
        Dim depo = Yukle()
        Assert.Equal("Proje:veli", String.Join(";", depo.Klasorler.Select(Function(k) k.Key & ":" & String.Join(",", k.Value))))
        Assert.Equal("can=0", String.Join(";", depo.EtkinlikMesajKimlikleri.Select(Function(k) k.Key & "=" & k.Value)))
        Assert.Equal("ayse", String.Join(";", depo.Favoriler))
        Assert.Empty(depo.EklenenKullanicilar)
        Assert.Empty(depo.Taslaklar)
    End Sub
End Class
