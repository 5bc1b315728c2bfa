Imports System.IO

' The outbox file lives under LocalApplicationData (the constructor takes no folder), so each
' test uses its own user code and deletes the file afterwards.
Public Class GidenMesajKuyrukTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own user code, so its outbox file never collides with another test's
    ''' file.
    ''' </summary>
    Private ReadOnly kullanici As String = "test_" & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' Dispose deletes this path, and the save test checks that it no longer exists.
    ''' </summary>
    Private ReadOnly dosya As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ObredexTech", "Chat", "Outbox", kullanici & ".queue")

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(dosya)
    End Sub

    Private Shared Function Mesaj(id As String, alici As String, Optional gonderim As Date? = Nothing) As BekleyenGidenMesaj
        Return New BekleyenGidenMesaj With {.RequestId = id, .Recipient = alici, .Text = "selam", .SentAt = gonderim}
    End Function

    ''' <summary>
    ''' Drains the queue through TryDequeue until it returns False. A missing ReplyMessageId prints
    ''' as an empty field, so "||0" means no reply and zero attempts.
    ''' </summary>
    Private Shared Function Bosalt(kuyruk As GidenMesajKuyrukServisi) As String
        Dim ozet As New List(Of String)
        Dim m As BekleyenGidenMesaj = Nothing
        While kuyruk.TryDequeue(m)
            ozet.Add($"{m.RequestId}|{m.Recipient}|{m.Text}|{m.ReplyMessageId}|{m.Attempts}")
        End While
        Return String.Join(" ", ozet)
    End Function

    <Theory>
    <InlineData(0)>
    <InlineData(4)>
    Public Sub MesajKuyruktanGonderilipOnaylanir(yanitlanan As Integer)
        Dim kuyruk As New GidenMesajKuyrukServisi(kullanici)
        ' A reply id of 0 becomes Nothing. The text's outer spaces are trimmed, but the inner
        ' non-ASCII letter is kept.
        kuyruk.Enqueue(MesajGonderimDenetleyicisi.BekleyenMesajOlustur("ali", " merhaba ğ ", If(yanitlanan = 0, Nothing, CType(yanitlanan, Integer?))))
        Dim m As BekleyenGidenMesaj = Nothing
        Assert.True(kuyruk.TryDequeue(m))
        ' The command is SEND_B64, the request id, the recipient, the reply id (0 when none), the
        ' UTF-8 Base64 text, and a trailing 10.
        Assert.Equal($"SEND_B64|{m.RequestId}|ali|{yanitlanan}|{Kodla64("merhaba ğ")}|10", kuyruk.BuildSendCommand(m))
        kuyruk.MarkAwaitingAcknowledgement(m)
        Assert.Equal(1, kuyruk.PendingAcknowledgementCount)
        ' Acknowledgement matches the request id in any case. Afterwards TotalCount is 0, so the
        ' message has left both the queue and the pending set.
        Assert.True(kuyruk.Acknowledge(m.RequestId.ToUpperInvariant()))
        Assert.Equal(0, kuyruk.TotalCount)
    End Sub

    <Theory>
    <InlineData(29, 0)>
    <InlineData(30, 1)>
    Public Sub OnaylanmayanMesajZamanAsimindaKuyrugaDoner(saniye As Integer, beklenen As Integer)
        Dim kuyruk As New GidenMesajKuyrukServisi(kullanici)
        Dim gonderim As New Date(2024, 3, 5, 10, 0, 0)
        kuyruk.MarkAwaitingAcknowledgement(Mesaj("r1", "ali", gonderim))
        kuyruk.MarkAwaitingAcknowledgement(Mesaj("r2", "ali"))
        ' With a 30-second timeout, r1 is requeued at 30 seconds but not at 29. r2 has no SentAt
        ' and stays pending in both cases.
        Assert.Equal(beklenen, kuyruk.RequeueTimedOut(TimeSpan.FromSeconds(30), gonderim.AddSeconds(saniye)))
        Assert.Equal($"{beklenen},{2 - beklenen}", $"{kuyruk.QueuedCount},{kuyruk.PendingAcknowledgementCount}")
    End Sub

    <Fact>
    Public Sub YenidenDenemeMesajiKuyrugaGeriKoyar()
        Dim kuyruk As New GidenMesajKuyrukServisi(kullanici)
        kuyruk.MarkAwaitingAcknowledgement(Mesaj("r1", "ali", Date.UtcNow))
        kuyruk.MarkAwaitingAcknowledgement(Mesaj(" ", "ali", Date.UtcNow))
        ' Retry finds ids in any case and returns False for an unknown id. After r1 is dequeued
        ' the total is 0, so the blank-id message was not kept.
        Assert.False(kuyruk.Retry("r2"))
        Assert.True(kuyruk.Retry("R1"))
        Dim m As BekleyenGidenMesaj = Nothing
        Assert.True(kuyruk.TryDequeue(m))
        Assert.Null(m.SentAt)
        Assert.Equal(0, kuyruk.TotalCount)
    End Sub

    <Fact>
    Public Sub YenidenBaglanmadaBekleyenlerKuyrugunArkasinaDoner()
        Dim kuyruk As New GidenMesajKuyrukServisi(kullanici)
        kuyruk.Enqueue(Mesaj("r1", "ali"))
        kuyruk.MarkAwaitingAcknowledgement(Mesaj("r2", "ali", Date.UtcNow))
        ' The returned count is the number moved, 1. Moved messages go behind r1, which was
        ' already queued, and keep zero attempts.
        Assert.Equal(1, kuyruk.RequeueAllPendingAcknowledgements())
        Assert.Equal(0, kuyruk.PendingAcknowledgementCount)
        Assert.Equal("r1|ali|selam||0 r2|ali|selam||0", Bosalt(kuyruk))
    End Sub

    <Fact>
    Public Sub KuyrukVeBekleyenlerDosyayaKaydedilipYuklenir()
        Dim kuyruk As New GidenMesajKuyrukServisi(kullanici)
        kuyruk.Enqueue(Mesaj("r1", "ali"))
        ' "R1" repeats the queued r1's id in another case. After reloading, only the original r1
        ' appears. r2 keeps its pipe-containing text, reply 7 and 2 attempts, and comes back
        ' queued.
        kuyruk.MarkAwaitingAcknowledgement(New BekleyenGidenMesaj With {.RequestId = "R1", .Recipient = "x", .Text = "eski"})
        kuyruk.MarkAwaitingAcknowledgement(New BekleyenGidenMesaj With {.RequestId = "r2", .Recipient = "GRP_1", .Text = "a|b", .ReplyMessageId = 7, .Attempts = 2, .SentAt = Date.UtcNow})
        kuyruk.Save()
        Dim yeni As New GidenMesajKuyrukServisi(kullanici)
        yeni.Load()
        Assert.Equal("r1|ali|selam||0 r2|GRP_1|a|b|7|2", Bosalt(yeni))
        ' Saving an empty queue removes the file instead of leaving an empty one.
        yeni.Save()
        Assert.False(File.Exists(dosya))
    End Sub

    ' YWxp = "ali", Ymly = "bir", aWtp = "iki".
    <Theory>
    <InlineData("r1|YWxp|Ymly|0|7;R1|YWxp|aWtp|0|0;r2|YWxp|aWtp|x|-2;r3|a|b|0; |YWxp|Ymly|0|0", "r1|ali|bir||3 r2|ali|iki||0")>
    <InlineData("r1|YWxp|Ymly|0|7;r2|!!!|Ymly|0|0", "")>
    Public Sub DosyaSatirlariKurallaYuklenir(satirlar As String, beklenen As String)
        Dim kuyruk As New GidenMesajKuyrukServisi(kullanici)
        File.WriteAllLines(dosya, satirlar.Split(";"c))
        ' In the first case, 7 attempts load as 3, and a bad reply id or negative attempts load as
        ' none and 0. The duplicate R1, the four-field r3 and the blank id are skipped. In the
        ' second case, one undecodable recipient empties the whole load, even the valid r1.
        kuyruk.Load()
        Assert.Equal(beklenen, Bosalt(kuyruk))
    End Sub

    <Fact>
    Public Sub EskiAliciListeMetnindenKodaCevrilir()
        Dim kuyruk As New GidenMesajKuyrukServisi(kullanici)
        For Each alici In {"🟢 ali", "  ", "👥 Ekip [grp_42]", "veli"}
            kuyruk.Enqueue(Mesaj("r", alici))
        Next
        ' Legacy list text is reduced to codes: the emoji prefix is dropped, a bracketed group
        ' becomes GRP_42, and a blank recipient is removed.
        kuyruk.RepairLegacyRecipients(Nothing, Nothing)
        Assert.Equal("r|ali|selam||0 r|GRP_42|selam||0 r|veli|selam||0", Bosalt(kuyruk))
    End Sub
End Class
