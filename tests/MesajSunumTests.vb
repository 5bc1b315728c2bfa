''' <summary>
''' The text rules of the conversation view: bubble line wrapping, reply previews, bubble sender,
''' body and delivery status, and the title and body of a batched desktop alert.
''' </summary>
Public Class MesajSunumTests

    <Fact>
    Public Sub SatirlaraBol_BreaksAtTheLastSpaceWithinTheLimitAndKeepsLineBreaks()
        ' With a limit of 8, "bir iki" fits in 7 characters, but adding " üç" would make 10, so
        ' the line breaks at the last space. CRLF comes back as LF.
        Dim sonuc = MesajSunumServisi.MesajiSatirlaraBol("bir iki üç dört" & vbCrLf & "beş", 8)

        Assert.Equal("bir iki" & vbLf & "üç dört" & vbLf & "beş", sonuc)
    End Sub

    <Fact>
    Public Sub SatirlaraBol_CutsAWordLongerThanTheLimit()
        ' A word with no space is cut every 5 characters.
        Assert.Equal("abcde" & vbLf & "fghij" & vbLf & "k", MesajSunumServisi.MesajiSatirlaraBol("abcdefghijk", 5))
    End Sub

    <Fact>
    Public Sub YanitOnizlemesi_ShortensToTheLimitWithDots()
        ' The dots count toward the limit: 102 characters plus "..." make 105.
        Dim sonuc = MesajSunumServisi.YanitOnizlemesiniBicimlendir(New String("a"c, 200), 105)

        Assert.Equal(New String("a"c, 102) & "...", sonuc)
    End Sub

    <Fact>
    Public Sub Balon_GroupTextSplitsTheSenderAtTheFirstSeparator()
        ' In a group, only the first ": " splits off the sender, so the body keeps its later
        ' colon. An incoming group message has no status.
        Dim balon = MesajBalonuServisi.Olustur("Ayşe Kaya: saat: 10", False, False, False, True, 0, False)

        Assert.Equal("Ayşe Kaya", balon.Gonderen)
        Assert.Equal("saat: 10", balon.Govde)
        Assert.Equal(String.Empty, balon.TeslimDurumu)
    End Sub

    <Fact>
    Public Sub Balon_DirectTextHasNoSender()
        ' In a direct chat, a colon is not a separator. An own message with no read or delivery
        ' flag shows as sent.
        Dim balon = MesajBalonuServisi.Olustur("not: yarın", True, False, False, False, 0, False)

        Assert.Equal(String.Empty, balon.Gonderen)
        Assert.Equal("not: yarın", balon.Govde)
        Assert.Equal("✓ Gönderildi", balon.TeslimDurumu)
    End Sub

    <Theory>
    <InlineData(False, True, True, 0, False, "✓✓ Okundu")>
    <InlineData(False, True, False, 0, True, "✓✓ Teslim edildi")>
    <InlineData(True, False, False, 2, False, "✓✓ Okundu")>
    Public Sub Balon_OwnMessageStatus(grupMu As Boolean, okundu As Boolean, tarihVar As Boolean, okuyan As Integer, teslim As Boolean, beklenen As String)
        ' The theory's columns are passed to Olustur in a different order. In a group, two readers
        ' mark the message read even when okundu is False.
        Assert.Equal(beklenen, MesajBalonuServisi.Olustur("x", True, okundu, tarihVar, grupMu, okuyan, teslim).TeslimDurumu)
    End Sub

    <Fact>
    Public Sub Bildirim_SingleMessageShowsSenderAndPreview()
        Dim sonuc As New BildirimToplamSonucu With {.MessageCount = 1, .ConversationCount = 1, .SenderCode = "ali", .Preview = "Merhaba"}

        ' A single message uses the sender code as the title and the preview as the body.
        Assert.Equal("ali", sonuc.Baslik)
        Assert.Equal("Merhaba", sonuc.Icerik)
    End Sub

    <Fact>
    Public Sub Bildirim_BatchInOneConversationCountsAndNamesTheLastSender()
        Dim sonuc As New BildirimToplamSonucu With {.MessageCount = 3, .ConversationCount = 1, .SenderCode = "ali", .Preview = "son"}

        ' Several messages in one conversation show a count title and "sender: preview" as the
        ' body.
        Assert.Equal("3 yeni mesaj", sonuc.Baslik)
        Assert.Equal("ali: son", sonuc.Icerik)
    End Sub
End Class
