''' <summary>
''' Checks the poll protocol service, which builds the create, vote, close and state-request command
''' lines and parses a state packet. In a packet, bad fields are expected to fall back to defaults
''' or be dropped without rejecting the whole packet.
''' </summary>
Public Class AnketTests

    <Fact>
    Public Sub AnketOlusturmaKomutuYazilir()
        Dim bilgi As New AnketOlusturmaBilgisi With {.Soru = " Ne yiyelim? ", .CokluSecim = True}
        ' The blank option is expected to vanish and the others to be trimmed, as are the question
        ' and the group code.
        bilgi.Secenekler.AddRange({" Pizza ", " ", "Döner"})
        Dim beklenen = String.Join("|", "CREATE_POLL_B64", "GRP_1", Kodla64("Ne yiyelim?"), "True", "False", Kodla64("Pizza"), Kodla64("Döner"))
        Assert.Equal(beklenen, AnketProtokolServisi.OlusturmaKomutuOlustur(" GRP_1 ", bilgi))
    End Sub

    <Fact>
    Public Sub OyKomutuGecerliSecenekleriTasir()
        ' Zero, negative and repeated ids are dropped and first-seen order is kept, so
        ' {2,0,2,-1,3} gives 2,3.
        Assert.Equal("POLL_VOTE|5|2,3", AnketProtokolServisi.OyKomutuOlustur(5, {2, 0, 2, -1, 3}))
    End Sub

    <Fact>
    Public Sub AnketKapatmaKomutuYazilir()
        Assert.Equal("POLL_CLOSE|7", AnketProtokolServisi.KapatmaKomutuOlustur(7))
    End Sub

    <Fact>
    Public Sub AnketDurumuPaketiCozulur()
        ' Vote count x reads as 0, and the entry with id x and the two-field entry are skipped.
        Dim secenekler = $"1,{Kodla64("Pizza")},3,True;2,{Kodla64("Döner")},x,False;x,{Kodla64("Bozuk")},1,False;4,eksik"
        Dim d = AnketProtokolServisi.DurumPaketiniCoz($"POLL_STATE_B64|10|20|{Kodla64("ali")}|{Kodla64("Ne yiyelim?")}|True|evet|False|-4|{secenekler}")
        Assert.Equal("10,20,ali,Ne yiyelim?,True,False,False,0", $"{d.MesajId},{d.AnketId},{d.Olusturan},{d.Soru},{d.CokluSecim},{d.Anonim},{d.Kapali},{d.ToplamOy}")
        Assert.Equal("1:Pizza:3:True 2:Döner:0:False", String.Join(" ", d.Secenekler.Select(Function(o) $"{o.SecenekId}:{o.Metin}:{o.OySayisi}:{o.KullaniciSecti}")))
        Assert.Equal("GET_POLL|10", AnketProtokolServisi.DurumIstemeKomutuOlustur(10))
    End Sub

    <Theory>
    <InlineData("POLL_ERROR|1|2|a|b|True|False|False|3|")>
    <InlineData("POLL_STATE_B64|1|2|a|b|True|False|False|3")>
    <InlineData("POLL_STATE_B64|x|2|a|b|True|False|False|3|")>
    Public Sub GecersizDurumPaketiYokSayilir(paket As String)
        Assert.Null(AnketProtokolServisi.DurumPaketiniCoz(paket))
    End Sub
End Class
