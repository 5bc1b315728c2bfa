''' <summary>
''' Tests SohbetDurumServisi for the own code "me". Status codes are read loosely: " mesgul" becomes
''' busy, and an unknown code becomes offline. The display text adds a note, or a minute-precision
''' last-seen time only when offline. An update for the own code in any case changes CurrentStatus.
''' Five idle minutes turn Online into Away. An automatic Away returns to Online once idle time is
''' under 45 seconds. A status picked by hand stops both transitions.
''' </summary>
Public Class SohbetDurumTests

    Private ReadOnly servis As New SohbetDurumServisi("me")

    <Fact>
    Public Sub KullaniciDurumuGosterilir()
        servis.UpdateUser("ali", " mesgul", "Toplantıda", Nothing)
        Assert.Equal("Meşgul · Toplantıda", servis.GetDisplayText("ALI"))
        Assert.Equal("🔴", servis.GetIcon("ali"))
        servis.UpdateUser("ME", "disarida", Nothing, Nothing)
        Assert.Equal(SohbetDurumServisi.Away, servis.CurrentStatus)
    End Sub

    <Theory>
    <InlineData("CEVRIMICI", "Çevrimiçi")>
    <InlineData("BILINMIYOR", "Çevrimdışı · Son çevrimdışı 05.03.2024 14:07")>
    Public Sub SonGorulmeYalnizcaCevrimdisindaYazilir(durum As String, beklenen As String)
        servis.UpdateUser("ali", durum, "", New Date(2024, 3, 5, 14, 7, 42))
        Assert.Equal(beklenen, servis.GetDisplayText("ali"))
    End Sub

    <Fact>
    Public Sub BostaKalincaOtomatikDisaridaVeGeriDonus()
        Assert.Null(servis.EvaluateIdleTransition(TimeSpan.FromSeconds(299)))
        Assert.Equal(SohbetDurumServisi.Away, servis.EvaluateIdleTransition(TimeSpan.FromMinutes(5)))
        servis.SetCurrentStatus(SohbetDurumServisi.Away, True)
        Assert.Null(servis.EvaluateIdleTransition(TimeSpan.FromSeconds(45)))
        Assert.Equal(SohbetDurumServisi.Online, servis.EvaluateIdleTransition(TimeSpan.FromSeconds(44)))
        Assert.Null(servis.EvaluateIdleTransition(TimeSpan.FromSeconds(1)))
    End Sub

    <Fact>
    Public Sub ElleSecilenDurumOtomatikDonusuIptalEder()
        servis.EvaluateIdleTransition(TimeSpan.FromMinutes(5))
        servis.SetCurrentStatus("mesgul", False)
        Assert.Null(servis.EvaluateIdleTransition(TimeSpan.FromSeconds(10)))
        Assert.Null(servis.EvaluateIdleTransition(TimeSpan.FromMinutes(10)))
        Assert.Equal(SohbetDurumServisi.Busy, servis.GetStatus("ME"))
    End Sub
End Class
