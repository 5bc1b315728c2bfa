Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' FrmChat's server-line dispatch, lifecycle timers and outgoing queue, run through the form's own
''' members (private ones by reflection). The form has no connection (OBREDEX_UI_PREVIEW=1); where
''' lines are sent, a writer over a MemoryStream stands for the socket.
''' </summary>
Public Class FrmChatDispatchTests
    Implements IDisposable

    ''' <summary>
    ''' Unlike ConversationListTests, Static is not included, so only non-public instance members
    ''' resolve.
    ''' </summary>
    Private Const Bayraklar As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own short user code
    ''' and its own form.
    ''' </summary>
    Private ReadOnly kod As String = "p1" & Guid.NewGuid().ToString("N").Substring(0, 8)
    Private ReadOnly form As FrmChat

    Public Sub New()
        ' Set before the constructor runs. The variable is process-wide and is never cleared, so
        ' it stays set for other test classes too.
        Environment.SetEnvironmentVariable("OBREDEX_UI_PREVIEW", "1")
        form = New FrmChat(kod, Nothing, "Deneme", Nothing, Nothing, False)
        ' Starts the form in the background: it gets its handle and runs Load without showing.
        form.ArkaPlandaBaslat()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing first runs the form's closing path; Dispose follows even when the form is
        ' already closed.
        If Not form.IsDisposed Then form.Close()
        form.Dispose()
    End Sub

    Private Function Alan(ad As String) As Object
        Return GetType(FrmChat).GetField(ad, Bayraklar).GetValue(form)
    End Function

    Private Sub AlanYaz(ad As String, deger As Object)
        GetType(FrmChat).GetField(ad, Bayraklar).SetValue(form, deger)
    End Sub

    Private Function Cagir(ad As String, ParamArray args As Object()) As Object
        Return GetType(FrmChat).GetMethod(ad, Bayraklar).Invoke(form, args)
    End Function

    Private Sub Satir(line As String)
        ' Every dispatched line gets Date.MinValue as its time.
        Cagir("HandleServerMessage", line, Date.MinValue)
    End Sub

    ''' <summary>A message line as the server sends it; a file line carries its name as the stored path.</summary>
    Friend Shared Function MesajSatiri(id As Integer, gonderen As String, alici As String, metin As String, Optional tip As String = "text") As String
        ' Field order: id, sender, recipient, text, a fixed timestamp, False, False, an empty
        ' field, False, two empty fields, the type, and for file lines the text again as the
        ' stored path.
        Return String.Join("|", id, gonderen, alici, metin, "2026-01-02T10:00:00", False, False, "", False, "", "", tip, If(tip = "file", metin, ""))
    End Function

    Private Function Mesaj(id As Integer) As FrmChat.Mesaj
        ' Goes through the form's own cache lookup, so an unknown or removed id yields Nothing,
        ' which the clearing tests assert.
        Return CType(Cagir("GetCachedMessage", id), FrmChat.Mesaj)
    End Function

    Private Function Yazici() As MemoryStream
        Dim akis As New MemoryStream()
        ' AutoFlush sends each write to the MemoryStream at once, so tests can read its bytes
        ' without flushing.
        AlanYaz("writer", New StreamWriter(akis) With {.AutoFlush = True})
        Return akis
    End Function

    ''' <summary>
    ''' Pumps the UI thread (queued writes, BeginInvoke callbacks) until the condition holds.
    ''' </summary>
    Friend Shared Sub Bekle(kosul As Func(Of Boolean))
        ' The loop polls for up to five seconds, pumping messages so queued writes and BeginInvoke
        ' callbacks run on this thread. The final Assert turns a timeout into a failure.
        Dim bitis = DateTime.UtcNow.AddSeconds(5)
        While Not kosul() AndAlso DateTime.UtcNow < bitis
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Assert.True(kosul())
    End Sub

    <Fact>
    Public Sub MessageB64_DinleyiciIsparcigindanGelenSatirArayuzdeIslenir()
        ' The line is handled from a pool thread, as a listener would deliver it. The task can
        ' only finish once Bekle pumps the UI thread.
        Dim gorev = Task.Run(Sub() Satir("MESSAGE_B64|" & Kodla64(MesajSatiri(7, "veli", kod, "Merhaba"))))
        Bekle(Function() gorev.IsCompleted)
        ' Wait rethrows any exception the handler raised.
        gorev.Wait()
        Assert.Equal("Merhaba", Mesaj(7).mesaj)
    End Sub

    <Fact>
    Public Sub UnreadCounts_SayaclarinTumunuSunucununkiyleDegistirir()
        Dim servis = CType(Alan("okunmamisMesajServisi"), OkunmamisMesajServisi)
        servis.Sayaclar("eski") = 3
        ' Entries are separated by ";" and key from count by ",". veli's count "x" is not a number
        ' and is expected to read as 0.
        Satir("UNREAD_COUNTS|" & Kodla64("GRP_1") & ",4;" & Kodla64("veli") & ",x")
        ' The stale count of eski must be gone after the server list replaces all counters.
        Assert.Equal(0, servis.SayiyiGetir("eski"))
        Assert.Equal(4, servis.SayiyiGetir("GRP_1"))
        Assert.Equal(0, servis.SayiyiGetir("veli"))
    End Sub

    <Fact>
    Public Sub Status_DurumOzelMetinVeSonGorulmeIslenir()
        ' The status is sent as lower-case mesgul and is expected back as MESGUL. The custom text
        ' and last-seen time are stored per user.
        Satir("STATUS|veli|mesgul|" & Kodla64("Toplantıda") & "|2026-01-02T09:00:00")
        Dim durum = CType(Alan("durumServisi"), SohbetDurumServisi)
        Assert.Equal("MESGUL", durum.GetStatus("veli"))
        Assert.Equal("Toplantıda", durum.CustomStatuses("veli"))
        Assert.Equal(New DateTime(2026, 1, 2, 9, 0, 0), durum.LastSeenValues("veli").Value)
    End Sub

    <Fact>
    Public Sub Typing_AcikGruptaYazaniGosterir_StopTypingSiler()
        ' GRP_1 is made the open conversation, so the typing notice for it lands in lblyaziyor.
        AlanYaz("aktifsohbetkullanicisi", "GRP_1")
        Dim etiket = CType(Alan("lblyaziyor"), Control)
        Satir("TYPING|veli|GRP_1")
        Assert.Equal("veli yazıyor...", etiket.Text)
        Satir("STOP_TYPING|veli|GRP_1")
        Assert.Equal("", etiket.Text)
    End Sub

    <Fact>
    Public Sub ReadReceipt_KendiMesajimiOkunmusYaparVeOkuyaniEkler()
        ' Message 8 is sent by this user to veli, so a read receipt from veli applies to it.
        Satir(MesajSatiri(8, kod, "veli", "Selam"))
        Satir("READ_RECEIPT|8|veli")
        Assert.True(Mesaj(8).okundu)
        Assert.Equal({"veli"}, Mesaj(8).okuyanlar)
    End Sub

    <Fact>
    Public Sub ChatSearchEnd_YalnizcaGecmisteOlmayanSonuclariEkler()
        ' Message 9 is already in history when the search returns it; message 3 arrives only
        ' through the search.
        Satir(MesajSatiri(9, "veli", kod, "rapor hazır"))
        Satir("CHAT_SEARCH_BEGIN")
        Satir("CHAT_SEARCH_RESULT|" & Kodla64(MesajSatiri(9, "veli", kod, "rapor hazır")))
        Satir("CHAT_SEARCH_RESULT|" & Kodla64(MesajSatiri(3, "veli", kod, "eski rapor")))
        Satir("CHAT_SEARCH_END")
        ' The history page that later holds the found message does not store it a second time.
        Satir(MesajSatiri(3, "veli", kod, "eski rapor"))
        Dim gecmis = CType(Alan("tumMesajgecmisi"), List(Of FrmChat.Mesaj))
        ' Each id is expected exactly once, even though 9 came twice and 3 came from both the
        ' search and a later line.
        Assert.Equal({3, 9}, gecmis.Select(Function(m) m.mesajid).OrderBy(Function(id) id))
        ' The cache and the history must hold the same object for message 3, not two copies.
        Assert.Same(gecmis.Single(Function(m) m.mesajid = 3), Mesaj(3))
    End Sub

    <Fact>
    Public Sub SecimModu_HicbirMesajSeciliDegilkenIletmez()
        ' A writer is in place, so any forward line would show up as bytes in akis.
        Dim akis = Yazici()
        Satir(MesajSatiri(30, "veli", kod, "iki"))
        AlanYaz("seciliMesajId", 30)
        ' Selection mode starts with message 30 as the context message; toggling 30 then leaves
        ' nothing selected.
        Cagir("MultiSelectMessage_Click", Nothing, EventArgs.Empty)
        Cagir("ToggleMessageSelection", 30)
        ' The picker is answered with its first target and OK, so any refusal has to come from the
        ' empty selection.
        FrmChatGorunumTests.AcilincaYap(Of FrmIletimHedefiSecimi)(
            Sub(f)
                CType(GetType(FrmIletimHedefiSecimi).GetField("hedefListesi", Bayraklar).GetValue(f), DevExpress.XtraEditors.ListBoxControl).SelectedIndex = 0
                f.DialogResult = DialogResult.OK
            End Sub)

        Cagir("ForwardMessage_Click", Nothing, EventArgs.Empty)

        ' Zero bytes means no forward line was written.
        Assert.Equal(0L, akis.Length)
    End Sub

    <Fact>
    Public Sub ConversationCleared_VerilenKimligeKadarGrupMesajlariniSiler()
        Satir(MesajSatiri(10, "veli", "GRP_1", "bir"))
        Satir(MesajSatiri(11, "veli", "GRP_1", "iki"))
        ' Clearing GRP_1 up to id 10 must remove message 10 and keep message 11.
        Satir("CONVERSATION_CLEARED|" & Kodla64("GRP_1") & "|10")
        Assert.Null(Mesaj(10))
        Assert.NotNull(Mesaj(11))
    End Sub

    <Fact>
    Public Sub ConversationCleared_KisiSohbetindeGelenMesajlariDaSiler()
        Satir(MesajSatiri(12, "veli", kod, "gelen"))
        ' veli sent message 12 to this user; clearing veli's conversation must remove received
        ' messages as well.
        Satir("CONVERSATION_CLEARED|" & Kodla64("veli") & "|12")
        Assert.Null(Mesaj(12))
    End Sub

    <Fact>
    Public Sub GroupCreated_RolleriYetkiyeYazar_RemovedGroupGondermeyiKapatir()
        ' The fields are group code, name, creator, time, members, a True flag, and roles as
        ' user:role. Only this user holds YONETICI, and ayse is expected to be unable to send.
        Satir("GROUP_CREATED|GRP_7|Satış|veli|2026-01-02T10:00:00|veli," & kod & ",ayse|True|" & kod & ":YONETICI")
        Dim yetki = CType(Alan("grupYetkiServisi"), GrupYetkiServisi)
        Assert.True(yetki.KurucuMu("GRP_7", "veli"))
        Assert.True(yetki.MesajGonderebilir("GRP_7", kod))
        Assert.False(yetki.MesajGonderebilir("GRP_7", "ayse"))
        ' Removing the group is expected to take this user's send right away as well.
        Satir("REMOVED_GROUP|GRP_7|" & Kodla64("Satış"))
        Assert.False(yetki.MesajGonderebilir("GRP_7", kod))
    End Sub

    <Fact>
    Public Sub YazilanKuyrukMesajiOnayBekler_SendAckOnuKuyruktanCikarir()
        Dim akis = Yazici()
        Dim kuyruk = CType(Alan("gidenMesajKuyrugu"), GidenMesajKuyrukServisi)
        kuyruk.Enqueue(New BekleyenGidenMesaj With {.RequestId = "r1", .Recipient = "veli", .Text = "selam"})
        ' Sending moves the message from queued to awaiting acknowledgement once its line is
        ' written.
        Cagir("SendNextOutgoingMessage")
        ' The write runs asynchronously, so both the pending count and the cleared in-progress
        ' flag are awaited before the bytes are read.
        Bekle(Function() kuyruk.PendingAcknowledgementCount = 1 AndAlso Not CBool(Alan("outgoingMessageWriteInProgress")))
        Assert.StartsWith("SEND_B64|r1|veli|0|" & Kodla64("selam") & "|5", Encoding.UTF8.GetString(akis.ToArray()))
        ' An acknowledgement with the same request id removes the message, leaving the queue
        ' empty.
        Satir("SEND_ACK|r1")
        Assert.Equal(0, kuyruk.TotalCount)
    End Sub

    <Fact>
    Public Sub YazilamayanKuyrukMesajiKuyrugaGeriDoner()
        ' The writer's stream is disposed at once, so the queued write fails.
        Yazici().Dispose()
        Dim kuyruk = CType(Alan("gidenMesajKuyrugu"), GidenMesajKuyrukServisi)
        kuyruk.Enqueue(New BekleyenGidenMesaj With {.RequestId = "r2", .Recipient = "veli", .Text = "selam"})
        Cagir("SendNextOutgoingMessage")
        ' A failed write must return the message to the queue and leave nothing awaiting
        ' acknowledgement.
        Bekle(Function() kuyruk.QueuedCount = 1 AndAlso Not CBool(Alan("outgoingMessageWriteInProgress")))
        Assert.Equal(0, kuyruk.PendingAcknowledgementCount)
        ' Takes the returned message out again; the dequeued value is not used.
        kuyruk.TryDequeue(Nothing)
    End Sub

    <Fact>
    Public Sub AramaZamanlayicilari_GenelVeSohbetIciAramaSatiriniYazar()
        Dim akis = Yazici()
        CType(Alan("txtKullaniciAra"), Control).Text = "rapor"
        ' Both timer ticks are called by hand. The global search reads txtKullaniciAra, and the
        ' conversation search reads txtAra plus the open conversation.
        Cagir("MessageSearchTimer_Tick", Nothing, EventArgs.Empty)
        AlanYaz("aktifsohbetkullanicisi", "GRP_1")
        CType(Alan("txtAra"), Control).Text = "bütçe"
        Cagir("ConversationSearchTimer_Tick", Nothing, EventArgs.Empty)
        ' The text is split on CR and LF with empty parts dropped, so the line-ending style does
        ' not matter.
        Dim satirlar = Function() Encoding.UTF8.GetString(akis.ToArray()).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Writes complete asynchronously, so both lines are awaited before their order is
        ' compared.
        Bekle(Function() satirlar().Length = 2)
        Assert.Equal({"SEARCH|" & Kodla64("rapor"), "CHAT_SEARCH|GRP_1|" & Kodla64("bütçe")}, satirlar())
    End Sub

    <Fact>
    Public Sub IlkListeYedekZamanlayicisi_ToplamayiBitirirVeDurur()
        ' Running the fallback tick by hand must end batching and stop the timer, so it cannot
        ' fire again.
        Cagir("InitialRosterFallbackTimer_Tick", Nothing, EventArgs.Empty)
        Assert.False(CBool(Alan("initialRosterBatching")))
        Assert.False(CType(Alan("initialRosterFallbackTimer"), Timer).Enabled)
    End Sub

    <Fact>
    Public Sub Kapatma_OturumuKapatirVeBaglantiyiBirakir()
        ' A writer must exist for closing to release; afterwards the field is expected to be
        ' Nothing.
        Yazici()
        form.Close()
        Assert.True(CBool(Alan("applicationClosing")))
        Assert.Null(Alan("writer"))
    End Sub

End Class
