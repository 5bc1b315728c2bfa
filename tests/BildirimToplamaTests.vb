''' <summary>
''' Exercises the chat notification batcher. Queue decides per message whether it may notify and
''' adds it to a pending batch. Flush raises BatchReady with that batch's summary. ApplySettings
''' installs the per-conversation mute, mention-only and desktop flags that Queue consults.
''' </summary>
Public Class BildirimToplamaTests

    ''' <summary>
    ''' Holds the last BatchReady result, so each test can read what Flush raised.
    ''' </summary>
    Private sonuc As BildirimToplamSonucu

    ' The timer is set far off, so only Flush raises the batch here.
    Private Function Yeni() As SohbetBildirimToplamaServisi
        Dim servis As New SohbetBildirimToplamaServisi(60000, 60000)
        AddHandler servis.BatchReady, Sub(r) sonuc = r
        Return servis
    End Function

    <Fact>
    Public Sub GelenMesajlarTekBildirimdeToplanir()
        Using servis = Yeni()
            Assert.True(servis.Queue("ali", "ali", "selam", "me"))
            ' ALI and ali count as one conversation. The empty text yields the fixed placeholder
            ' preview, and the reported key is the last one queued.
            Assert.True(servis.Queue("ALI", "ali", "", "me"))
            servis.Flush()
            Assert.Equal("2,1,ali,Yeni bir mesaj aldınız,ALI", $"{sonuc.MessageCount},{sonuc.ConversationCount},{sonuc.SenderCode},{sonuc.Preview},{sonuc.ConversationKey}")
            sonuc = Nothing
            servis.Flush()
            Assert.Null(sonuc)
        End Using
    End Sub

    <Fact>
    Public Sub FarkliSohbetlerdeAnahtarBosVeOnizlemeKisalir()
        Using servis = Yeni()
            servis.Queue("ali", "ali", "selam", "me")
            servis.Queue("GRP_1", "veli", New String("x"c, 60), "me")
            servis.Flush()
            ' With two conversations the key is empty. The 60-character text becomes 47 characters
            ' plus three dots, 50 in all.
            Assert.Equal($"2,veli,{New String("x"c, 47)}...,", $"{sonuc.ConversationCount},{sonuc.SenderCode},{sonuc.Preview},{sonuc.ConversationKey}")
        End Using
    End Sub

    <Theory>
    <InlineData(60, "False", "True", "selam", False)>
    <InlineData(-60, "False", "True", "selam", True)>
    <InlineData(0, "False", "False", "selam", False)>
    <InlineData(0, "False", "x", "selam", True)>
    <InlineData(0, "True", "True", "selam", False)>
    <InlineData(0, "True", "True", "bak @ME", True)>
    <InlineData(0, "True", "True", "@herkes toplantı", True)>
    <InlineData(0, "True", "True", "12345678901234567890123456789012345678901234567890 @me", True)>
    Public Sub SohbetTercihiBildirimiSuzer(sessizDakika As Integer, yalnizEtiket As String, masaustu As String, ozet As String, izin As Boolean)
        Using servis = Yeni()
            ' Each entry holds the Base64 key, the Base64 mute-until time (or yok), the
            ' mention-only flag and the desktop flag. A mute 60 minutes ahead blocks. Desktop
            ' False blocks, but an unreadable x does not. Mention-only passes @ME, @herkes and a
            ' mention after 50 characters.
            Dim sessiz = If(sessizDakika = 0, "yok", Date.Now.AddMinutes(sessizDakika).ToString("s"))
            servis.ApplySettings($"{Kodla64("GRP_1")},{Kodla64(sessiz)},{yalnizEtiket},{masaustu}")
            Assert.Equal(izin, servis.Queue("GRP_1", "veli", ozet, "me"))
        End Using
    End Sub

    <Fact>
    Public Sub AyarlarHerSeferindeYenilenirVeSonKayitGecerli()
        Using servis = Yeni()
            Dim kod = Kodla64("ali")
            servis.ApplySettings($"{kod},,False,False")
            Assert.False(servis.Queue("ali", "ali", "a", "me"))
            servis.ApplySettings($"{kod},,False")
            Assert.True(servis.Queue("ali", "ali", "a", "me"))
            servis.ApplySettings($"{kod},,False,True;{kod},,False,False")
            Assert.False(servis.Queue("ali", "ali", "a", "me"))
        End Using
    End Sub

    <Fact>
    Public Sub KapatilincaBekleyenBildirimAtilir()
        Dim servis = Yeni()
        servis.Queue("ali", "ali", "a", "me")
        ' After Dispose the pending message is discarded and Queue refuses new ones.
        servis.Dispose()
        servis.Flush()
        Assert.Null(sonuc)
        Assert.False(servis.Queue("ali", "ali", "a", "me"))
    End Sub
End Class
