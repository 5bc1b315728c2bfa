''' <summary>
''' Checks SohbetKimlikDogrulamaServisi.KimlikDogrulamaYanitiniCoz. An AUTH_OK reply yields the
''' token, the user code and the display name from its pipe fields. The directory reply becomes the
''' user list, and a profile-not-found reply leaves MevcutProfil Nothing. An empty reply or a bare
''' AUTH_FAIL gives a fixed failure text, while AUTH_FAIL with a message passes that message on.
''' </summary>
Public Class KimlikDogrulamaTests

    <Fact>
    Public Sub GirisYanitiOturumuVeRehberiVerir()
        Dim rehber = "REGISTERED_USERS_V2|" & String.Join(",", Kodla64("veli"), Kodla64("Veli Can"), Kodla64("IT"), Kodla64("Uzman"))
        Dim sonuc = SohbetKimlikDogrulamaServisi.KimlikDogrulamaYanitiniCoz("AUTH_OK|tok1|ali|Ali Veli", rehber, "USER_PROFILE_NOT_FOUND|ali")
        Assert.True(sonuc.Basarili)
        Assert.Equal("tok1|ali|Ali Veli", String.Join("|", sonuc.OturumAnahtari, sonuc.KullaniciKodu, sonuc.GorunenAd))
        Assert.Equal("Veli Can", sonuc.KullaniciRehberi.Single().DisplayName)
        Assert.Null(sonuc.MevcutProfil)
    End Sub

    <Theory>
    <InlineData("", "Sunucudan geçerli yanıt alınamadı.")>
    <InlineData("AUTH_FAIL", "Kullanıcı kodu veya şifre hatalı.")>
    <InlineData("AUTH_FAIL|Hesap kilitli", "Hesap kilitli")>
    Public Sub BasarisizYanitHataMetniVerir(yanit As String, beklenen As String)
        Dim sonuc = SohbetKimlikDogrulamaServisi.KimlikDogrulamaYanitiniCoz(yanit)
        Assert.False(sonuc.Basarili)
        Assert.Equal(beklenen, sonuc.HataMesaji)
    End Sub
End Class
