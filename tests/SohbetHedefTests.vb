''' <summary>
''' Tests SohbetHedefCozumleyicisi. A leading emoji is stripped, a grp_ prefix in any case becomes
''' GRP_, and a bracketed group code also yields the name before it. A bare GRP_ is a group but
''' invalid, and an unclosed bracket, a section header or blank text is invalid. Conversation keys
''' go to the other party or the group. Notification keys go to the sender unless the message went
''' to a group.
''' </summary>
Public Class SohbetHedefTests

    <Theory>
    <InlineData("🟢 ali", True, False, "ali", "")>
    <InlineData("🔴 grp_dev", True, True, "GRP_dev", "")>
    <InlineData("GRP_", False, True, "GRP_", "")>
    <InlineData("👥 Ekip [grp_42]", True, True, "GRP_42", "Ekip")>
    <InlineData("Ekip [GRP_42", False, False, "", "")>
    <InlineData("__SECTION__Favoriler", False, False, "", "")>
    <InlineData(" ", False, False, "", "")>
    Public Sub ListeMetniHedefeCozulur(metin As String, gecerli As Boolean, grup As Boolean, kod As String, ad As String)
        Dim h = SohbetHedefCozumleyicisi.Coz(metin)
        Assert.Equal($"{gecerli}|{grup}|{kod}|{ad}", $"{h.Gecerli}|{h.GrupMu}|{h.HedefKodu}|{h.GrupAdi}")
    End Sub

    <Theory>
    <InlineData("ali", "me", "ali", "ali")>
    <InlineData("me", "ali", "ali", "me")>
    <InlineData("ali", "grp_1", "grp_1", "grp_1")>
    Public Sub MesajSohbeteVeBildirimeAnahtarlanir(gonderen As String, alici As String, sohbet As String, bildirim As String)
        Assert.Equal(sohbet, SohbetHedefCozumleyicisi.MesajSohbetAnahtari("ME", gonderen, alici))
        Assert.Equal(bildirim, SohbetHedefCozumleyicisi.BildirimSohbetAnahtari(gonderen, alici))
    End Sub
End Class
