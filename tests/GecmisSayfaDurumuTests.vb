''' <summary>
''' Tests the per-conversation history paging state kept by SohbetGecmisDurumServisi. Its
''' constructor argument of 12 behaves as a 12-second request watchdog. A request runs
''' TryBeginRequest, then BeginReceiving, then CompletePage or FailRequest. ResetTimedOutRequest and
''' ResetForReconnect clear that state from outside this flow. Conversation codes match in any case.
''' </summary>
Public Class GecmisSayfaDurumuTests

    Private ReadOnly t0 As New Date(2024, 3, 5, 10, 0, 0, DateTimeKind.Utc)
    Private ReadOnly servis As New SohbetGecmisDurumServisi(12)
    Private once As Integer

    <Fact>
    Public Sub IlkSayfaVeEskiSayfaIstenir()
        Assert.True(servis.TryBeginRequest("Ali", False, 0, t0, once))
        Assert.Equal(0, once)
        ' A second first-page request for the same conversation, in a different case, is refused
        ' while the first is pending.
        Assert.False(servis.TryBeginRequest("ali", False, 0, t0.AddSeconds(1), once))
        servis.BeginReceiving("ali")
        Assert.Equal(0, servis.CompletePage("ali", True, 100, 50, 120))
        Assert.False(servis.IsReceiving)
        ' The older-page request hands back 100 through once, which is the third argument of the
        ' previous CompletePage.
        Assert.True(servis.TryBeginRequest("ALI", True, 150, t0.AddSeconds(2), once))
        Assert.Equal(100, once)
        Assert.Equal(150, servis.CompletePage("ali", True, 60, 170, 120))
        Dim d = servis.GetState("ali")
        Assert.Equal("60,50,False", $"{d.OldestMessageId},{d.RenderSkip},{d.Loading}")
    End Sub

    <Theory>
    <InlineData(False, True)>
    <InlineData(True, False)>
    Public Sub EskiSayfaIlkSayfaVeDevamiOlmadanIstenmez(ilkSayfaGeldi As Boolean, devamVar As Boolean)
        If ilkSayfaGeldi Then servis.CompletePage("ali", devamVar, 100, 50, 120)
        ' An older page is refused both before any first page arrives and after a page that
        ' reported nothing more.
        Assert.False(servis.TryBeginRequest("ali", True, 150, t0, once))
    End Sub

    <Theory>
    <InlineData(11, False)>
    <InlineData(12, True)>
    Public Sub GozcuZamanAsimindaIstegiSifirlar(saniye As Integer, sifirlandi As Boolean)
        servis.TryBeginRequest("ali", False, 0, t0, once)
        ' At 11 seconds nothing is reset and the new request stays blocked. At 12 seconds both
        ' succeed, so the limit is inclusive.
        Assert.Equal(sifirlandi, servis.ResetTimedOutRequest("ali", t0.AddSeconds(saniye)))
        Assert.Equal(sifirlandi, servis.TryBeginRequest("ali", False, 0, t0.AddSeconds(saniye), once))
    End Sub

    <Fact>
    Public Sub AsilanIstegiYeniIstekDegistirir()
        servis.TryBeginRequest("ali", False, 0, t0, once)
        ' Without a reset call, a request at the 12-second mark replaces the stale one and moves
        ' RequestStartedUtc.
        Assert.True(servis.TryBeginRequest("ali", False, 0, t0.AddSeconds(12), once))
        Assert.Equal(t0.AddSeconds(12), servis.GetState("ali").RequestStartedUtc.Value)
    End Sub

    <Fact>
    Public Sub HataBosHedefteEtkinSohbeteSayilir()
        servis.TryBeginRequest("ali", False, 0, t0, once)
        servis.BeginReceiving("ali")
        ' A blank target falls back to the second argument. A Nothing fallback is fine when the
        ' target is given, and two blanks give Nothing.
        Dim d = servis.FailRequest(" ", "ali")
        Assert.Equal("1,False,False", $"{d.RetryCount},{d.Loading},{servis.IsReceiving}")
        Assert.Equal(2, servis.FailRequest("ali", Nothing).RetryCount)
        Assert.Null(servis.FailRequest("", ""))
    End Sub

    <Fact>
    Public Sub YenidenBaglanincaTumSayfalarSifirlanir()
        servis.CompletePage("ali", True, 100, 10, 120)
        servis.TryBeginRequest("veli", False, 0, t0, once)
        servis.BeginReceiving("veli")
        ' Resetting for reconnect with "ali" also resets "veli" and clears IsReceiving.
        servis.ResetForReconnect("ali")
        For Each hedef In {"ali", "veli"}
            Dim d = servis.GetState(hedef)
            Assert.Equal("False,False,False,0", $"{d.Initialized},{d.Loading},{d.HasMore},{d.OldestMessageId}")
        Next
        Assert.False(servis.IsReceiving)
    End Sub
End Class
