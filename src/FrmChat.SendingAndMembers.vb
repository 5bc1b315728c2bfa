' Handles navigation to a replied-to message, adding and removing group members, the outgoing
' message queue, sending text and attachments, and opening conversations on the chat form. Reply
' navigation keeps its target in the pendingReplyNavigation fields. It either shifts the active
' conversation's RenderSkip and re-renders, or requests another history page, with a limit of
' MaximumReplyNavigationPages pages. Text messages go through gidenMesajKuyrugu: the send button
' enqueues and saves, SendNextOutgoingMessage writes one item at a time, and the timer requeues
' unacknowledged items and keeps draining the queue. Member changes write commands straight to the
' shared writer under its lock.
Imports DevExpress.XtraDialogs
Imports DevExpress.XtraEditors
Imports System.IO
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.Utils

Partial Public Class FrmChat
    Inherits XtraForm


#Region "UyeDuzenleme"

    ''' <summary>
    ''' Moves one step toward the pending reply target: it scrolls if the message is already
    ''' rendered, re-renders with a shifted window if the message is cached but off-screen, and
    ''' otherwise asks for one more history page.
    ''' </summary>
    Private Sub ContinueReplyMessageNavigation()
        Dim targetMessageId As Integer = pendingReplyNavigationMessageId
        Dim target As String = pendingReplyNavigationTarget

        ' A missing id or target, or a switch to another conversation (compared
        ' case-insensitively), ends the navigation with no message to the user.
        If targetMessageId <= 0 OrElse String.IsNullOrWhiteSpace(target) OrElse
           Not String.Equals(aktifsohbetkullanicisi, target, StringComparison.OrdinalIgnoreCase) Then
            ClearPendingReplyNavigation()
            Return
        End If

        Dim cachedMessage As Mesaj = GetCachedMessage(targetMessageId)
        If cachedMessage IsNot Nothing AndAlso IsMessageInConversation(cachedMessage, target) Then
            ' Pending state is cleared before the scroll is scheduled, so a later call cannot
            ' repeat it.
            If IsActiveMessageRendered(targetMessageId) Then
                ClearPendingReplyNavigation()
                ScheduleScrollToReplyMessage(targetMessageId)
                Return
            End If

            ' Messages of this conversation are sorted newest first, so the target's index is its
            ' offset from the newest message, the same direction in which RenderSkip counts.
            Dim activeMessages As List(Of Mesaj) = tumMesajgecmisi.
                Where(Function(message) IsMessageInConversation(message, target)).
                OrderByDescending(Function(message) message.mesajid).
                ToList()

            Dim sourceIndex As Integer = activeMessages.FindIndex(Function(message) message.mesajid = targetMessageId)
            If sourceIndex >= 0 Then
                Dim gecmis As GecmisSayfaDurumu = GetGecmisSayfaDurumu(target)
                Dim previousRenderSkip As Integer = gecmis.RenderSkip
                ' This leaves up to 60 newer messages before the target. For example, index 100
                ' gives a skip of 40, while index 30 gives 0 and keeps the newest page.
                gecmis.RenderSkip = Math.Max(0, sourceIndex - 60)
                ClearPendingReplyNavigation()
                ' The selection handler is called directly to re-render the active conversation
                ' with the new skip.
                lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)
                ' Deferred until after the re-render: if the target still did not appear, the
                ' previous skip is restored and the view re-rendered, so the list is not left
                ' shifted. Pending state is already cleared, so no further attempt follows.
                BeginInvoke(Sub()
                                If Not IsActiveMessageRendered(targetMessageId) AndAlso gecmis.RenderSkip <> previousRenderSkip Then
                                    gecmis.RenderSkip = previousRenderSkip
                                    lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)
                                End If
                            End Sub)
                Return
            End If
        End If

        Dim historyPageState As GecmisSayfaDurumu = GetGecmisSayfaDurumu(target)
        ' While a page load is already in progress, nothing is requested and the pending state is
        ' kept.
        If historyPageState.Loading Then Return
        ' The search stops when the page limit is reached or when initialized history reports no
        ' more pages, and the user is told the message can no longer be found.
        If pendingReplyNavigationPageCount >= MaximumReplyNavigationPages OrElse
           (historyPageState.Initialized AndAlso Not historyPageState.HasMore) Then
            ClearPendingReplyNavigation()
            XtraMessageBox.Show("Yanıtlanan mesaj artık bu sohbet geçmişinde bulunamıyor.",
                                "Yanıtlanan mesaj",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Each requested page counts toward the limit. The Initialized flag is passed along with
        ' the request.
        pendingReplyNavigationPageCount += 1
        RequestHistoryPage(target, historyPageState.Initialized)
    End Sub

    ''' <summary>
    ''' A zero id and a Nothing target are the "no navigation pending" state that the first check of
    ''' ContinueReplyMessageNavigation tests for.
    ''' </summary>
    Private Sub ClearPendingReplyNavigation()
        pendingReplyNavigationMessageId = 0
        pendingReplyNavigationTarget = Nothing
        pendingReplyNavigationPageCount = 0
    End Sub
    ''' <summary>
    ''' Works only when the selected list entry resolves to a valid group. Member codes come from
    ''' grupUyeBilgileri as a comma-separated string.
    ''' </summary>
    Private Sub uyeEkleToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim selectedText As String = lstusers.SelectedItem?.ToString()
        Dim conversationTarget As SohbetHedefBilgisi = SohbetHedefCozumleyicisi.Coz(selectedText)
        If Not conversationTarget.Gecerli OrElse Not conversationTarget.GrupMu Then Return

        Dim grupAdi As String = conversationTarget.HedefKodu

        ' Mevcut üyeleri al
        Dim mevcutUyeler As String = If(grupUyeBilgileri.ContainsKey(grupAdi), grupUyeBilgileri(grupAdi), "")
        ' An unknown group yields an empty string, and splitting it gives a list with one empty
        ' entry rather than an empty list.
        Dim mevcutUyeList As List(Of String) = mevcutUyeler.Split(","c).ToList()

        ' Candidates are picked by the service from kayitliKullanicilar, given the current
        ' members, this user's code and TECHNICAL_SUPPORT_USER_CODE.
        Dim eklenebilecekUyeler As List(Of String) = GrupIslemServisi.EklenecekUyeleriBul(kayitliKullanicilar,
                                                                                          mevcutUyeList,
                                                                                          kullaniciAdim,
                                                                                          TECHNICAL_SUPPORT_USER_CODE)

        If eklenebilecekUyeler.Count = 0 Then
            XtraMessageBox.Show("Eklenebilecek yeni kullanıcı bulunmuyor", "Bilgi",
                                 MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Profile bilgisini kullanarak görünen isimleri göster
        Dim eklenebilecekProfiller = eklenebilecekUyeler.Select(
            Function(code)
                ' A code with no known profile gets a placeholder whose display name is the code
                ' itself, so the dialog can still list it.
                Dim profile As KullaniciProfilBilgisi
                If Not kullaniciProfilleri.TryGetValue(code, profile) Then
                    profile = New KullaniciProfilBilgisi With {
                        .Code = code,
                        .DisplayName = code
                    }
                End If
                Return profile
            End Function).ToList()

        ' Üye seçim penceresini aç
        Using uyeSecim As New FrmUyeSecimi(eklenebilecekProfiller, "Üye seçimi", "Üyeleri Ekle", True)
            uyeSecim.Text = "Gruba Üye Ekle"

            ' Cancelling the dialog writes nothing.
            If uyeSecim.ShowDialog() = DialogResult.OK Then
                Try
                    ' Seçilen üyeleri ekle
                    For Each secilenUye In uyeSecim.SeciliUyeler
                        ' One command is written per selected member, under the writer's lock. The
                        ' success message follows the writes, and no server reply is awaited here.
                        ' With no connection, or when a write fails, an error is shown instead.
                        SyncLock writer
                            writer.WriteLine(GrupIslemServisi.UyeEklemeKomutu(grupAdi, secilenUye))
                        End SyncLock
                    Next
                    XtraMessageBox.Show("Üye ekleme başarıyla tamamlandı", "Başarılı",
                                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                Catch ex As Exception
                    XtraMessageBox.Show("Üye eklenemedi. Bağlantınızı kontrol edip tekrar deneyin.", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only one member can be removed per dialog, and removal needs a second Yes confirmation.
    ''' </summary>
    Private Sub uyeCikarToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim selectedText As String = lstusers.SelectedItem?.ToString()
        Dim conversationTarget As SohbetHedefBilgisi = SohbetHedefCozumleyicisi.Coz(selectedText)
        If Not conversationTarget.Gecerli OrElse Not conversationTarget.GrupMu Then Return

        Dim grupAdi As String = conversationTarget.HedefKodu
        ' The group code goes into the protocol command, while the group name is only used as the
        ' dialog's caption text.
        Dim gosterilecekGrupAdi As String = conversationTarget.GrupAdi

        ' Mevcut üyeleri al
        Dim mevcutUyeler As String = If(grupUyeBilgileri.ContainsKey(grupAdi), grupUyeBilgileri(grupAdi), "")
        Dim mevcutUyeList As List(Of String) = mevcutUyeler.Split(","c).ToList()

        ' Sadece çıkarılabilecek üyeleri al (kendim hariç)
        Dim cikarilabilecekUyeler As List(Of String) = GrupIslemServisi.CikarilabilecekUyeleriBul(mevcutUyeList,
                                                                                                   kullaniciAdim)

        If cikarilabilecekUyeler.Count = 0 Then
            XtraMessageBox.Show("Çıkarılabilecek üye bulunmuyor", "Bilgi",
                                 MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Profile bilgisini kullanarak görünen isimleri göster
        Dim cikarilabilecekProfiller = cikarilabilecekUyeler.Select(
            Function(code)
                Dim profile As KullaniciProfilBilgisi
                If Not kullaniciProfilleri.TryGetValue(code, profile) Then
                    profile = New KullaniciProfilBilgisi With {
                        .Code = code,
                        .DisplayName = code
                    }
                End If
                Return profile
            End Function).ToList()

        ' Üye seçim penceresini aç
        Using uyeCikarWindow As New FrmUyeCikar(cikarilabilecekProfiller, gosterilecekGrupAdi, Nothing, Nothing)

            If uyeCikarWindow.ShowDialog() = DialogResult.OK Then
                Dim silinecekUye As String = uyeCikarWindow.SeciliUye

                ' An OK with no member selected does nothing.
                If Not String.IsNullOrEmpty(silinecekUye) Then
                    ' Onay mesajı
                    Dim result = XtraMessageBox.Show($"'{GetDisplayName(silinecekUye)}' kullanıcısını gruptan çıkarmak istediğinize emin misiniz?",
                                                     "Onay", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                    ' A command is written only after an explicit Yes. With no connection, or when
                    ' the write fails, an error is shown.
                    If result = DialogResult.Yes Then
                        Try
                            ' Üyeyi çıkar
                            SyncLock writer
                                ' Unlike adding, a successful removal shows no confirmation
                                ' message.
                                writer.WriteLine(GrupIslemServisi.UyeCikarmaKomutu(grupAdi,
                                                                                   silinecekUye))
                            End SyncLock
                        Catch ex As Exception
                            XtraMessageBox.Show("Üye çıkarılamadı. Bağlantınızı kontrol edip tekrar deneyin.", "Hata", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Items waiting longer than 6 seconds for acknowledgement go back into the queue, and the
    ''' queue is saved only if something actually moved.
    ''' </summary>
    Private Sub OutgoingMessageTimer_Tick(sender As Object, e As EventArgs)
        Dim requeuedCount As Integer = gidenMesajKuyrugu.RequeueTimedOut(TimeSpan.FromSeconds(6), DateTime.UtcNow)
        If requeuedCount > 0 Then gidenMesajKuyrugu.Save()
        ' Sending needs both queued items and a live writer. Otherwise the timer stops only when
        ' no acknowledgements are outstanding, so requeueing can continue while replies are
        ' awaited.
        If gidenMesajKuyrugu.QueuedCount > 0 AndAlso writer IsNot Nothing Then
            SendNextOutgoingMessage()
        Else
            If gidenMesajKuyrugu.PendingAcknowledgementCount = 0 Then outgoingMessageTimer.Stop()
            ' The label is hidden only if it currently shows queue text, so other status text on
            ' the same label is left alone.
            If lblyaziyor IsNot Nothing AndAlso lblyaziyor.Text.StartsWith("Gönderim kuyruğu", StringComparison.Ordinal) Then
                lblyaziyor.Visible = False
                lblyaziyor.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' outgoingMessageWriteInProgress allows only one queued write at a time; calls made while a
    ''' write is running return at once.
    ''' </summary>
    Private Sub SendNextOutgoingMessage()
        If outgoingMessageWriteInProgress OrElse gidenMesajKuyrugu.QueuedCount = 0 OrElse writer Is Nothing Then Return

        Dim item As BekleyenGidenMesaj = Nothing
        If Not gidenMesajKuyrugu.TryDequeue(item) Then Return
        ' An item without a recipient is dropped. Saving stores the queue without it, and the
        ' indicator is refreshed.
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Recipient) Then
            gidenMesajKuyrugu.Save()
            UpdateOutgoingQueueIndicator()
            Return
        End If

        ' The flag is set before the write is queued, so a timer tick in between cannot start a
        ' second write.
        outgoingMessageWriteInProgress = True
        Dim command As String = gidenMesajKuyrugu.BuildSendCommand(item)
        ' Each item carries its own failure and finish callbacks, so the queue outcome is decided
        ' per message.
        QueueProtocolWrite(command,
                           False,
                           Sub() FailOutgoingMessage(item),
                           Sub() FinishQueuedOutgoingMessage(item))
    End Sub

    ''' <summary>
    ''' Visibility depends on TotalCount, but the text shows QueuedCount, so the label can read 0
    ''' while items still await acknowledgement.
    ''' </summary>
    Private Sub UpdateOutgoingQueueIndicator()
        If lblyaziyor Is Nothing Then Return

        Dim totalCount As Integer = gidenMesajKuyrugu.TotalCount
        If totalCount = 0 Then
            If lblyaziyor.Text.StartsWith("Gönderim kuyruğu", StringComparison.Ordinal) Then lblyaziyor.Visible = False
            Return
        End If

        lblyaziyor.ForeColor = Color.FromArgb(37, 99, 235)
        lblyaziyor.Text = "Gönderim kuyruğu: " & gidenMesajKuyrugu.QueuedCount.ToString()
        lblyaziyor.Visible = True
        lblyaziyor.BringToFront()
    End Sub
    ''' <summary>
    ''' Sends the typed text through the queue, then any pending attachment. With neither, or with
    ''' no list selection, nothing happens.
    ''' </summary>
    Private Sub buttonsend_Click(sender As Object, e As EventArgs)
        Dim message As String = txtMessage.Text.Trim()
        Dim hasPendingAttachment As Boolean = Not String.IsNullOrWhiteSpace(pendingAttachmentPath)

        If String.IsNullOrWhiteSpace(message) AndAlso Not hasPendingAttachment Then Return

        If lstusers.SelectedItem Is Nothing Then
            XtraMessageBox.Show("Lütfen bir kullanıcı veya grup seçin", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' A full queue blocks the whole send, attachment included, and leaves the text in the box.
        If gidenMesajKuyrugu.TotalCount >= MaximumOutgoingQueueSize Then
            lblyaziyor.ForeColor = Color.Firebrick
            lblyaziyor.Text = "Gönderim kuyruğu dolu. Mesajların gönderilmesini bekleyin."
            lblyaziyor.Visible = True
            Return
        End If

        ' The target comes from the active conversation first, then from the selected entry's
        ' conversation key, and finally from the resolver.
        Dim kullanici As String = (If(aktifsohbetkullanicisi, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(kullanici) Then
            Dim selectedText As String = If(lstusers.SelectedItem IsNot Nothing, lstusers.SelectedItem.ToString(), String.Empty)
            Dim conversationKey As String = HedefKoduAl(selectedText)
            If Not String.IsNullOrWhiteSpace(conversationKey) Then
                kullanici = conversationKey
            Else
                Dim conversationTarget As SohbetHedefBilgisi = SohbetHedefCozumleyicisi.Coz(selectedText)
                If Not conversationTarget.Gecerli Then Return
                kullanici = conversationTarget.HedefKodu
            End If
        End If

        If String.IsNullOrWhiteSpace(kullanici) Then Return

        If Not String.IsNullOrWhiteSpace(message) Then
            ' The current reply id is stored in the queued item and then cleared. The item is
            ' saved before any send attempt, so it survives a restart.
            gidenMesajKuyrugu.Enqueue(MesajGonderimDenetleyicisi.BekleyenMesajOlustur(kullanici, message, replyToMessageId))
            gidenMesajKuyrugu.Save()
            replyToMessageId = Nothing
            If replyComposerBar IsNot Nothing Then replyComposerBar.Visible = False
            sohbetTaslaklari.Remove(kullanici)
            txtMessage.Clear()
            UpdateComposerLayout()

            Dim sentRenderHistory As GecmisSayfaDurumu = GetGecmisSayfaDurumu(kullanici)
            ' A non-zero skip means an older page is shown. Resetting it and re-rendering brings
            ' the view back to the newest messages, where the sent one appears.
            If sentRenderHistory.RenderSkip <> 0 Then
                sentRenderHistory.RenderSkip = 0
                lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)
            End If
            SaveRosterState()

            typingTimer.Stop()
            ' Sending a message ends the local typing state and tells the other side typing
            ' stopped.
            SendTypingSignal("STOP_TYPING", yazmaDurumServisi.EndLocalTyping())

            ' With no connection, the item stays queued and a reconnect is scheduled. If the timer
            ' is idle, one send starts now and the timer takes over. If it is already running, it
            ' will pick the item up.
            If writer Is Nothing Then
                UpdateOutgoingQueueIndicator()
                ScheduleReconnect()
            ElseIf Not outgoingMessageTimer.Enabled Then
                SendNextOutgoingMessage()
                outgoingMessageTimer.Start()
            Else
                UpdateOutgoingQueueIndicator()
            End If
        End If

        ' The attachment is sent independently of the text queue and of whether any text was
        ' typed.
        If hasPendingAttachment Then SendPendingAttachment()
    End Sub

    Private Sub dosyabtn_Click(sender As Object, e As EventArgs)
        If lstusers.SelectedItem Is Nothing Then
            XtraMessageBox.Show("Önce kullanıcı seçiniz", "EvraVik", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The second filter entry matches every file, so the first entry only sets the default
        ' view.
        Dim fileDialog As New XtraOpenFileDialog With {
            .Title = "Gönderilecek dosyayı seçin",
            .Filter = "Desteklenen dosyalar|*.pdf;*.doc;*.docx;*.rtf;*.txt;*.xls;*.xlsx;*.xlsm;*.csv;*.ppt;*.pptx;*.odp;*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.webp;*.tif;*.tiff;*.mp4;*.mkv;*.avi;*.mov;*.wmv;*.webm;*.m4v;*.mp3;*.wav;*.ogg;*.m4a;*.wma;*.flac;*.aac;*.zip;*.rar;*.7z|Tüm güvenli dosyalar|*.*",
            .CheckFileExists = True,
            .Multiselect = False
        }
        If fileDialog.ShowDialog() <> DialogResult.OK Then Return
        ' The chosen file is only staged as pending here; it is sent by the send button.
        SelectPendingAttachment(fileDialog.FileName)
    End Sub

    ''' <summary>
    ''' Reapplies saved per-person list state (added and hidden flags) for people who appear in a
    ''' newly reported group member list.
    ''' </summary>
    Private Sub GrupOlusturmaKisiSohbetleriniGeriYukle(grupUyeleri As String)
        If bekleyenGrupOlusturmaKisiDurumu.Count = 0 Then Return

        ' The comma-separated members are trimmed, blanks are dropped, and matching is
        ' case-insensitive.
        Dim katilanUyeler As HashSet(Of String) = New HashSet(Of String)((If(grupUyeleri, String.Empty)).Split(","c).Select(Function(code) code.Trim()).
            Where(Function(code) code.Length > 0), System.StringComparer.OrdinalIgnoreCase)
        Dim kullaniciBilgileriDegisti As Boolean = False

        ' The loop runs over a copy because entries are removed from the dictionary inside it.
        For Each pendingKullaniciKonusmasi In bekleyenGrupOlusturmaKisiDurumu.ToList()
            Dim kullaniciKonusmaKodu As String = pendingKullaniciKonusmasi.Key

            If Not katilanUyeler.Contains(kullaniciKonusmaKodu) Then
                Continue For
            End If

            Dim sonKullaniciMesajId As Integer
            ' When no id is stored, TryGetValue leaves 0. The saved state is applied only if the
            ' person's last message id still equals the recorded Item3; otherwise it is discarded.
            sonKonusmaMesajIdleri.TryGetValue(kullaniciKonusmaKodu, sonKullaniciMesajId)
            If sonKullaniciMesajId <> pendingKullaniciKonusmasi.Value.Item3 Then
                bekleyenGrupOlusturmaKisiDurumu.Remove(kullaniciKonusmaKodu)
                Continue For
            End If

            ' The Add or Remove call comes first in the OrElse, so it always runs; its Boolean
            ' result marks whether anything changed. Item1 controls eklenenKullanicilar and Item2
            ' controls gizlenenSohbetler.
            kullaniciBilgileriDegisti =
                (If(pendingKullaniciKonusmasi.Value.Item1,
                    eklenenKullanicilar.Add(kullaniciKonusmaKodu),
                    eklenenKullanicilar.Remove(kullaniciKonusmaKodu)) OrElse kullaniciBilgileriDegisti)
            kullaniciBilgileriDegisti =
                (If(pendingKullaniciKonusmasi.Value.Item2,
                    gizlenenSohbetler.Add(kullaniciKonusmaKodu),
                    gizlenenSohbetler.Remove(kullaniciKonusmaKodu)) OrElse kullaniciBilgileriDegisti)
            bekleyenGrupOlusturmaKisiDurumu.Remove(kullaniciKonusmaKodu)
        Next

        ' Roster state is saved only when at least one set changed.
        If kullaniciBilgileriDegisti Then SaveRosterState()
    End Sub

    Private Sub buttonkisi_Click(sender As Object, e As EventArgs)
        If yeniSohbetMenu Is Nothing Then Return
        ' The menu opens 4 pixels below the button's lower edge.
        yeniSohbetMenu.Show(buttonkisi, New Point(0, buttonkisi.Height + 4))
    End Sub

    ''' <summary>
    ''' The list filter and the search text are reset first, so the new person's entry is listed
    ''' after the refresh. A missing entry is ignored.
    ''' </summary>
    Private Sub OpenNewlyAddedPersonConversation(userCode As String)
        Dim normalizedCode As String = userCode
        If String.IsNullOrWhiteSpace(normalizedCode) Then Return
        normalizedCode = normalizedCode.Trim()
        activeConversationFilter = ConversationListFilter.All

        If txtKullaniciAra IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtKullaniciAra.Text) Then
            txtKullaniciAra.Text = String.Empty
        End If

        KullaniciListesiniYenile()

        Dim chatItem As ChatListItem = chatItems.FirstOrDefault(
            Function(item) String.Equals(item.ConversationKey, normalizedCode, StringComparison.OrdinalIgnoreCase))
        If chatItem Is Nothing Then Return

        ' The selection change is suppressed while the item is set, and the handler is then called
        ' once explicitly.
        sohbetSecimOlayiniBastir = True
        Try
            lstusers.SelectedItem = chatItem
        Finally
            sohbetSecimOlayiniBastir = False
        End Try

        lstusers_SelectedIndexChanged(lstusers, EventArgs.Empty)
        Try
            ' Scrolling to the top is best effort; any exception is ignored.
            lstusers.TopIndex = 0
        Catch
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Disposes the designer components container before base disposal when disposing is true.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso (components IsNot Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
