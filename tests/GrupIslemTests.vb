''' <summary>
''' Covers the member filters and command strings of GrupIslemServisi. Add candidates drop blanks,
''' the own code, the bot code, existing members and any-case duplicates, and the first spelling
''' wins. Removable members drop the own code, blanks and duplicates, and a Nothing list gives an
''' empty result. Commands join the verb, the group id and the code with pipes. A blank argument
''' throws ArgumentException, and when both are blank the user code is the one named.
''' </summary>
Public Class GrupIslemTests

    <Fact>
    Public Sub EklenecekUyelerSuzulurVeKomutYazilir()
        Dim adaylar = GrupIslemServisi.EklenecekUyeleriBul({"ali", "Veli", "VELI", "ME", "bot", " ", "ayse"}, {"AYSE"}, "me", "bot")
        Assert.Equal("ali,Veli", String.Join(",", adaylar))
        Assert.Equal("ADD_MEMBER|g1|ali", GrupIslemServisi.UyeEklemeKomutu("g1", "ali"))
    End Sub

    <Fact>
    Public Sub CikarilabilecekUyelerSuzulurVeKomutYazilir()
        Assert.Equal("ali", String.Join(",", GrupIslemServisi.CikarilabilecekUyeleriBul({"Me", "ali", "ALI", " "}, "me")))
        Assert.Empty(GrupIslemServisi.CikarilabilecekUyeleriBul(Nothing, "me"))
        Assert.Equal("REMOVE_MEMBER|g1|ali", GrupIslemServisi.UyeCikarmaKomutu("g1", "ali"))
    End Sub

    <Fact>
    Public Sub GrupSilmeVeAyrilmaKomutlariYazilir()
        Assert.Equal("DELETE_GROUP|g1", GrupIslemServisi.GrupSilmeKomutu("g1"))
        Assert.Equal("LEAVE_GROUP|g1", GrupIslemServisi.GruptanAyrilmaKomutu("g1"))
    End Sub

    <Theory>
    <InlineData(" ", "ali", "grupKimligi")>
    <InlineData(" ", " ", "kullaniciKodu")>
    Public Sub BosAlanliKomutYazilmaz(grup As String, kullanici As String, alan As String)
        Assert.Equal(alan, Assert.Throws(Of ArgumentException)(Sub() GrupIslemServisi.UyeEklemeKomutu(grup, kullanici)).ParamName)
    End Sub
End Class
