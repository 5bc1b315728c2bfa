' This code ties the chat form's server connection to its message display. A background listener
' hands each raw server line to HandleServerMessage. When the read loop ends, ScheduleReconnect
' moves onto the UI thread, resets pending history requests and starts a backoff timer.
' ShutdownClientSession sets the closing flag that this path checks, so once shutdown begins no
' new reconnect starts. The conversation list's mouse handlers first resolve the clicked row, then
' either open a context menu built around that conversation's key or drive the normal selection
' handler. AddMessage and AddFileMessage render bubbles through the HTML controls when modernRoot
' exists, and otherwise build DevExpress panels by hand.
Imports System.IO
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports EvraVik.Controls

Partial Public Class FrmChat
    Inherits XtraForm

#Region "Yaşam Döngüsü"
    ''' <summary>
    ''' Shutdown order matters. The typing stop goes first, then the closing flag, the queue save
    ''' runs while the connection fields are still set, timers stop next, and the connection closes
    ''' last.
    ''' </summary>
    Private Sub ShutdownClientSession()
        If yazmaDurumServisi IsNot Nothing Then
            ' Runs before client, reader and writer are cleared below, and before the closing flag,
            ' which makes QueueProtocolWrite drop every command.
            SendTypingSignal("STOP_TYPING", yazmaDurumServisi.EndLocalTyping())
        End If

        ' When the client closes later, the receive loop may end and call ScheduleReconnect.
        ' Because this flag is already set at that point, ScheduleReconnect returns at once and no
        ' reconnect timer starts.
        applicationClosing = True

        gidenMesajKuyrugu.Save()

        If reconnectTimer IsNot Nothing Then reconnectTimer.Stop()
        If historyWatchdogTimer IsNot Nothing Then historyWatchdogTimer.Stop()
        If outgoingMessageTimer IsNot Nothing Then outgoingMessageTimer.Stop()
        If presenceTimer IsNot Nothing Then presenceTimer.Stop()
        If typingTimer IsNot Nothing Then typingTimer.Stop()
        If messageSearchTimer IsNot Nothing Then messageSearchTimer.Stop()
        If conversationSearchTimer IsNot Nothing Then conversationSearchTimer.Stop()
        If conversationListRefreshTimer IsNot Nothing Then conversationListRefreshTimer.Stop()
        If aktifSohbetCanliYenilemeZamanlayicisi IsNot Nothing Then aktifSohbetCanliYenilemeZamanlayicisi.Stop()
        If initialRosterFallbackTimer IsNot Nothing Then initialRosterFallbackTimer.Stop()
        If bildirimToplamaServisi IsNot Nothing Then bildirimToplamaServisi.Dispose()

        ' Commands already queued, the typing stop among them, are written before the close.
        protocolWriteTail.Wait(1000)

        ' The fields are copied to locals and set to Nothing before anything is closed. Code that
        ' tests writer or client for Nothing, such as HistoryWatchdogTimer_Tick, then sees the
        ' session as gone. Each close sits in its own Try, so an exception from one does not skip
        ' disposing the others.
        Dim ActiveClient = client
        Dim ActiveReader = reader
        Dim ActiveWriter = writer
        client = Nothing
        reader = Nothing
        writer = Nothing

        Try
            If ActiveClient IsNot Nothing Then ActiveClient.Close()
        Catch
        End Try
        Try
            If ActiveReader IsNot Nothing Then ActiveReader.Dispose()
        Catch
        End Try
        Try
            If ActiveWriter IsNot Nothing Then ActiveWriter.Dispose()
        Catch
        End Try
    End Sub
#End Region

#Region "Sunucu Dinleyici"

    ''' <summary>
    ''' Maps a point in the conversation list to a row index, or returns -1. It tries IndexFromPoint
    ''' first. Next it walks rows from TopIndex, comparing each row rectangle and stopping once a
    ''' row's top is below the client area. Last it estimates from the Y offset: TopIndex 4,
    ''' ItemHeight 40 and Y 95 give 4 + 95 \ 40 = 6, kept only if 6 &lt; ItemCount.
    ''' </summary>
    Private Function SohbetListesiTiklananIndex(location As Point) As Integer
        If lstusers Is Nothing OrElse lstusers.IsDisposed Then
            Return -1
        End If

        Dim itemCount = lstusers.ItemCount
        If itemCount <= 0 Then
            Return -1
        End If

        Dim clickedIndex = lstusers.IndexFromPoint(location)
        If clickedIndex >= 0 AndAlso clickedIndex < itemCount Then
            Return clickedIndex
        End If

        ' Math.Max keeps a negative TopIndex from starting the scan before row 0.
        Dim firstVisibleIndex = Math.Max(0, lstusers.TopIndex)
        For listIndex = firstVisibleIndex To itemCount - 1
            Dim rowBounds As Rectangle
            Try
                rowBounds = lstusers.GetItemRectangle(listIndex)
            Catch
                ' If GetItemRectangle throws, the scan ends and the fallback estimate below still
                ' gets its chance.
                Exit For
            End Try

            If rowBounds.Top >= lstusers.ClientSize.Height Then
                Exit For
            End If
            If rowBounds.Contains(location) Then
                Return listIndex
            End If
        Next listIndex

        If location.Y >= 0 AndAlso location.Y < lstusers.ClientSize.Height Then
            ' Clamping ItemHeight to at least 1 keeps the integer division below from dividing by
            ' zero.
            Dim itemHeight = Math.Max(1, lstusers.ItemHeight)
            Dim estimatedIndex = Math.Max(0, lstusers.TopIndex) + location.Y \ itemHeight
            If estimatedIndex >= 0 AndAlso estimatedIndex < itemCount Then
                Return estimatedIndex
            End If
        End If

        Return -1
    End Function

    ''' <summary>
    ''' Only the right button opens the menu; the Boolean that ShowConversationListContextMenu
    ''' returns is ignored here.
    ''' </summary>
    Private Sub Lstusers_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then
            Return
        End If

        ShowConversationListContextMenu(e.Location)
    End Sub

    ''' <summary>
    ''' Returns True only when the menu was actually shown. A missing row, section header, search
    ''' result, blank key or key starting with "__SECTION__" returns False and opens no menu.
    ''' </summary>
    Private Function ShowConversationListContextMenu(location As Point) As Boolean
        Dim rowIndex = SohbetListesiTiklananIndex(location)
        If rowIndex < 0 Then
            Return False
        End If

        Dim clickedItem As ChatListItem = Nothing
        Try
            clickedItem = TryCast(lstusers.GetItem(rowIndex), ChatListItem)
        Catch
            Return False
        End Try

        If clickedItem Is Nothing OrElse clickedItem.IsSectionHeader OrElse clickedItem.IsSearchResult Then
            Return False
        End If

        Dim conversationKey = HedefKoduAl(clickedItem.RawText)
        If String.IsNullOrWhiteSpace(conversationKey) OrElse conversationKey.StartsWith("__SECTION__", StringComparison.Ordinal) Then
            Return False
        End If

        ' The right-clicked row becomes selected while sohbetSecimOlayiniBastir is held True.
        ' Finally restores the flag's earlier value even if setting SelectedIndex throws.
        Dim previousSuppress = sohbetSecimOlayiniBastir
        sohbetSecimOlayiniBastir = True
        Try
            If lstusers.SelectedIndex <> rowIndex Then
                lstusers.SelectedIndex = rowIndex
            End If
        Finally
            sohbetSecimOlayiniBastir = previousSuppress
        End Try

        ' The key is kept in a field so it outlives this call; a left click clears it again.
        sagTikSohbetAnahtari = conversationKey
        ' A key starting with "GRP_" in any case, such as "grp_12", counts as a group. Groups show
        ' the mentions item, and also the summary item when hasAdminAccess is set. The delete
        ' separator and remove item are hidden for groups. Favorite, mute, files and clear stay
        ' visible for every conversation.
        Dim isGroupConversation = conversationKey.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase)
        ' The menu is built on the first right click and reused after that.
        If sohbetListesiMenu Is Nothing Then
            BuildConversationListMenu()
        End If
        If favoriMenuItem IsNot Nothing Then
            favoriMenuItem.Text = If(favoriSohbetler.Contains(conversationKey), "Favorilerden çıkar", "Favorilere ekle")
        End If
        If muteMenuItem IsNot Nothing Then
            muteMenuItem.Visible = True
        End If
        If filesMenuItem IsNot Nothing Then
            filesMenuItem.Visible = True
        End If
        If mentionsMenuItem IsNot Nothing Then
            mentionsMenuItem.Visible = isGroupConversation
        End If
        If sohbetSilAyirici IsNot Nothing Then
            sohbetSilAyirici.Visible = Not isGroupConversation
        End If
        If sohbetiTemizleMenuItem IsNot Nothing Then
            sohbetiTemizleMenuItem.Visible = True
        End If
        If sohbetiKaldirMenuItem IsNot Nothing Then
            sohbetiKaldirMenuItem.Visible = Not isGroupConversation
        End If
        If adminSummaryMenuItem IsNot Nothing Then
            adminSummaryMenuItem.Visible = isGroupConversation AndAlso hasAdminAccess
        End If
        ' A menu without a bar manager gets barManager1 before Show is called.
        If sohbetListesiMenu.Manager Is Nothing Then
            sohbetListesiMenu.Manager = barManager1
        End If
        sohbetListesiMenu.Show(lstusers, location)
        Return True
    End Function

    ''' <summary>
    ''' Left click opens a conversation. Rows are resolved the same way as for the menu, and section
    ''' headers are ignored. The button check comes after the row lookup, so other buttons do the
    ''' lookup and then return without changing anything.
    ''' </summary>
    Private Sub Lstusers_MouseClick(sender As Object, e As MouseEventArgs)
        Dim rowIndex = SohbetListesiTiklananIndex(e.Location)
        If rowIndex < 0 Then
            Return
        End If

        Dim clickedItem As ChatListItem = Nothing
        Try
            clickedItem = TryCast(lstusers.GetItem(rowIndex), ChatListItem)
        Catch
            Return
        End Try

        If clickedItem Is Nothing OrElse clickedItem.IsSectionHeader Then
            Return
        End If

        If e.Button <> MouseButtons.Left Then
            Return
        End If

        ' Clearing the right-click key means a later menu action cannot pick up a conversation
        ' left over from an earlier right click.
        sagTikSohbetAnahtari = String.Empty
        If lstusers.SelectedIndex <> rowIndex Then
            lstusers.SelectedIndex = rowIndex
        End If

        Dim conversationKey = HedefKoduAl(clickedItem.RawText)
        ' Search result rows take the conversation key from SearchConversationKey instead of
        ' parsing RawText.
        If clickedItem.IsSearchResult Then
            conversationKey = clickedItem.SearchConversationKey
        End If
        ' The selection handler is called directly. Search results always trigger it. Other rows
        ' trigger it only when their key is non-blank and differs from aktifsohbetkullanicisi,
        ' ignoring case, so clicking the already open conversation just reselects the row. The
        ' suppression flag is cleared first so the handler runs with it False.
        If clickedItem.IsSearchResult OrElse
           (Not String.IsNullOrWhiteSpace(conversationKey) AndAlso
            Not String.Equals(aktifsohbetkullanicisi, conversationKey, StringComparison.OrdinalIgnoreCase)) Then
            sohbetSecimOlayiniBastir = False
            lstusers_SelectedIndexChanged(lstusers, EventArgs.Empty)
        End If
    End Sub
    Private Sub SunucudanMesajlariDinle()
        ' The lambda captures this local, so every message in one listening session sees the same
        ' variable, starting at Date.MinValue. A new call to this method starts it fresh.
        Dim lastPresenceRequestUtc As DateTime = Date.MinValue
        ' The callbacks are given in order: each raw line goes to HandleServerMessage, errors are
        ' logged under "RECEIVE_LOOP", and the end of the loop asks for a reconnect.
        ' ScheduleReconnect marshals itself with BeginInvoke, so that last callback may run off
        ' the UI thread.
        SunucuMesajDinlemeServisi.Dinle(
            reader,
            Sub(rawMessage)
                HandleServerMessage(rawMessage, lastPresenceRequestUtc)
            End Sub,
            Sub(errorEx) IstemciTanilamaKaydi.Write("RECEIVE_LOOP", errorEx, Nothing),
            Sub() ScheduleReconnect()
        )
    End Sub

    ''' <summary>
    ''' The closing and disposed flags are checked before posting. They are checked again inside the
    ''' posted delegate, because shutdown can begin between posting and running. If BeginInvoke
    ''' throws, for example because the handle is gone, the exception is swallowed.
    ''' </summary>
    Private Sub ScheduleReconnect()
        If applicationClosing OrElse IsDisposed Then
            Return
        End If

        Try
            BeginInvoke(New Action(
                Sub()
                    ' While the timer is already running, further disconnects neither restart it
                    ' nor change its interval. So repeated failures cannot keep pushing the
                    ' pending reconnect later.
                    If applicationClosing OrElse reconnectTimer Is Nothing OrElse reconnectTimer.Enabled Then
                        Return
                    End If

                    ResetHistoryRequestsForReconnect()
                    lblyaziyor.ForeColor = Color.FromArgb(180, 83, 9)
                    lblyaziyor.Text = "Bağlantı kesildi · yeniden bağlanılıyor…"
                    lblyaziyor.Visible = True
                    ' The delay comes from reconnectAttempt; nothing here changes that counter.
                    reconnectTimer.Interval = SohbetBaglantiServisi.GetReconnectDelay(reconnectAttempt)
                    reconnectTimer.Start()
                End Sub))
        Catch
        End Try
    End Sub

    Private Sub ResetHistoryRequestsForReconnect()
        gecmisDurumServisi.ResetForReconnect(aktifsohbetkullanicisi)
    End Sub

    ''' <summary>
    ''' The tick does nothing while closing, without a writer, or with no active conversation. When
    ''' the history service reports that the active conversation's request timed out and resets it,
    ''' the page is requested again.
    ''' </summary>
    Private Sub HistoryWatchdogTimer_Tick(sender As Object, e As EventArgs)
        If applicationClosing OrElse writer Is Nothing OrElse String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            Return
        End If

        If gecmisDurumServisi.ResetTimedOutRequest(aktifsohbetkullanicisi, DateTime.UtcNow) Then
            RequestHistoryPage(aktifsohbetkullanicisi, False)
        End If
    End Sub
#End Region

#Region "Mesaj İşleme"
    ''' <summary>
    ''' The receiving target is read before EndReceiving is called. If that target is not blank, its
    ''' request is then cancelled. A blank error text falls back to a default message, and the
    ''' result is shown both in the status label and in an alert.
    ''' </summary>
    Private Sub HandleServerError(errorMessage As String)
        Dim receivedTarget = gecmisDurumServisi.ReceivingTarget
        gecmisDurumServisi.EndReceiving()
        If Not String.IsNullOrWhiteSpace(receivedTarget) Then
            gecmisDurumServisi.CancelRequest(receivedTarget)
        End If

        Dim displayMessage = If(String.IsNullOrWhiteSpace(errorMessage),
                                "Sunucu isteği tamamlanamadı.",
                                errorMessage.Trim())
        lblyaziyor.ForeColor = Color.Firebrick
        lblyaziyor.Text = displayMessage
        lblyaziyor.Visible = True

        ShowBrandedAlert("Obredex Tech Chat", displayMessage, "Bilgilendirme", Nothing)
    End Sub

    Private Shared Function ExtractReplyMessageId(parts As String()) As Integer?
        Return SohbetProtokolCozumleyicisi.ExtractReplyMessageId(parts)
    End Function

    Private Shared Function ParseServerMessagePayload(payload As String) As Mesaj
        Return SohbetProtokolCozumleyicisi.ParseMessagePayload(payload)
    End Function

    Private Sub ApplyNotificationSettings(payload As String)
        bildirimToplamaServisi.ApplySettings(payload)
    End Sub

    ''' <summary>
    ''' The payload is split on '|' and needs at least seven fields, otherwise it is ignored
    ''' silently. Field 0 is not shown, and fields 1 to 6 fill the six lines in order. For example,
    ''' "X|10|2|3|4|5|0" shows 10 total messages and 0 errors.
    ''' </summary>
    Private Sub ShowAdminSummary(payload As String)
        Dim parts = payload.Split("|"c)
        If parts.Length < 7 Then
            Return
        End If

        XtraMessageBox.Show(
            "Toplam mesaj: " & parts(1) & Environment.NewLine &
            "Bugünkü mesaj: " & parts(2) & Environment.NewLine &
            "Toplam dosya: " & parts(3) & Environment.NewLine &
            "Aktif kullanıcı: " & parts(4) & Environment.NewLine &
            "Aktif grup: " & parts(5) & Environment.NewLine &
            "Son 24 saat hata: " & parts(6),
            "EvraVik Yönetim Özeti",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Any control whose Tag is an Integer counts as a rendered message; the classic bubbles put
    ''' the message id in their container's Tag.
    ''' </summary>
    Private Function HasRenderedConversationMessage() As Boolean
        If flowMessage Is Nothing OrElse flowMessage.IsDisposed Then
            Return False
        End If

        Return flowMessage.Controls.Cast(Of Control)().Any(Function(control) TypeOf control.Tag Is Integer)
    End Function

    ''' <summary>
    ''' Rebuilds the view with a date label and a start notice only when nothing is rendered yet and
    ''' the cached start is complete. That means at most one cached message, and either history not
    ''' yet initialized or no more pages. For example, one cached message with HasMore False
    ''' rebuilds the view; with HasMore True it returns and leaves older pages to history loading.
    ''' </summary>
    Private Sub PrepareConversationStartForFirstLiveMessage(tarih As DateTime)
        If bulkRenderingMessages OrElse flowMessage Is Nothing OrElse flowMessage.IsDisposed Then
            Return
        End If
        If String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            Return
        End If
        If HasRenderedConversationMessage() Then
            Return
        End If

        Dim cachedCount = tumMesajgecmisi.Where(Function(message) IsMessageInConversation(message, aktifsohbetkullanicisi)).Count()
        Dim historyState = GetGecmisSayfaDurumu(aktifsohbetkullanicisi)
        Dim hasCompleteCachedStart = cachedCount <= 1 AndAlso
                                     (Not historyState.Initialized OrElse Not historyState.HasMore)
        If Not hasCompleteCachedStart Then
            Return
        End If

        ' The scroll request version is bumped and historyViewportRestoring is held True while the
        ' controls are rebuilt. Finally resets the flag and resumes layout even if an exception
        ' occurs.
        conversationScrollRequestVersion += 1
        historyViewportRestoring = True
        flowMessage.SuspendLayout()
        Try
            ClearRenderedMessageControls()
            labeltarihekle(tarih)
            flowMessage.Controls.Add(CreateConversationStartNotice())
        Finally
            flowMessage.ResumeLayout(True)
            historyViewportRestoring = False
        End Try
    End Sub

    ''' <summary>
    ''' Two rendering paths exist. With modernRoot set, the bubble text and delivery state come from
    ''' MesajBalonuServisi, a reply preview and pin prefix are added, and the rendered list is
    ''' trimmed. The classic path builds the panel by hand and does no trimming.
    ''' </summary>
    Private Sub AddMessage(mesajId As Integer, mesaj As String, tarih As DateTime, benimMesajim As Boolean, okundu As Boolean,
                           okunmatarihi As DateTime?, okuyanlar As List(Of String), grupMu As Boolean,
                           Optional grupAvatariniGoster As Boolean = True)
        If modernRoot IsNot Nothing Then
            Dim messageRecord = GetCachedMessage(mesajId)
            ' The reader count is 0 when okuyanlar is Nothing. The delivered flag is True only
            ' when a cached record exists and has teslimedildi set.
            Dim bubbleInfo = MesajBalonuServisi.Olustur(mesaj,
                                                        benimMesajim,
                                                        okundu,
                                                        okunmatarihi.HasValue,
                                                        grupMu,
                                                        If(okuyanlar Is Nothing, 0, okuyanlar.Count),
                                                        messageRecord IsNot Nothing AndAlso messageRecord.teslimedildi)
            Dim gonderenAdi = bubbleInfo.Gonderen
            Dim mesajGovdesi = bubbleInfo.Govde
            Dim teslimDurumu = bubbleInfo.TeslimDurumu
            Dim yanitlananMesajId As Integer = 0
            Dim yanitBasligi = String.Empty
            Dim yanitOnizlemesi = String.Empty
            ' The reply preview is chosen in this order: a placeholder when the replied message is
            ' not cached, then deleted, file, poll, and finally the edited text if it is non-blank
            ' or else the original. The result is formatted to a limit of 105.
            If messageRecord IsNot Nothing AndAlso messageRecord.yanitmesajid.HasValue Then
                yanitlananMesajId = messageRecord.yanitmesajid.Value
                Dim repliedRecord = GetCachedMessage(yanitlananMesajId)
                If repliedRecord Is Nothing Then
                    yanitBasligi = "Yanıtlanan mesaj"
                    yanitOnizlemesi = "Mesajı görüntülemek için tıklayın"
                Else
                    yanitBasligi = GetDisplayName(repliedRecord.gonderen)
                    If repliedRecord.silindi Then
                        yanitOnizlemesi = "Bu mesaj silindi"
                    ElseIf String.Equals(repliedRecord.mesajtipi, "file", StringComparison.OrdinalIgnoreCase) Then
                        ' If() falls back to "Dosya eki" only when mesaj is Nothing; an empty
                        ' string is kept as it is.
                        yanitOnizlemesi = "Belge · " & If(repliedRecord.mesaj, "Dosya eki")
                    ElseIf String.Equals(repliedRecord.mesajtipi, "poll", StringComparison.OrdinalIgnoreCase) Then
                        yanitOnizlemesi = "Anket · " & If(repliedRecord.mesaj, "Anket")
                    Else
                        yanitOnizlemesi = If(repliedRecord.duzenlendi AndAlso Not String.IsNullOrWhiteSpace(repliedRecord.duzenlenmismesaj),
                                             repliedRecord.duzenlenmismesaj, repliedRecord.mesaj)
                    End If
                End If
                yanitOnizlemesi = MesajSunumServisi.YanitOnizlemesiniBicimlendir(yanitOnizlemesi, 105)
            End If
            If messageRecord IsNot Nothing AndAlso messageRecord.sabitlenmis Then
                mesajGovdesi = "Sabitlendi · " & mesajGovdesi
            End If
            ' The avatar uses the cached record's sender when there is one, and otherwise the
            ' sender name from the bubble info.
            Dim avatarKaynakKullanici = If(messageRecord IsNot Nothing, messageRecord.gonderen, gonderenAdi)
            ' Direct chats always pass False for the group avatar flag, whatever
            ' grupAvatariniGoster says.
            Dim htmlControl = CreateMessageHtmlControl(mesajId, gonderenAdi, mesajGovdesi, tarih, benimMesajim, teslimDurumu,
                                                       yanitlananMesajId, yanitBasligi, yanitOnizlemesi, grupMu,
                                                       If(Not grupMu, False, grupAvatariniGoster),
                                                       avatarKaynakKullanici)
            flowMessage.Controls.Add(htmlControl)
            TrimRenderedMessageControls()
            ScheduleConversationScrollToBottom()
            Return
        End If

        ' Dış Panel (Tüm genişlik)
        Dim pnlBalonContainer As New PanelControl()
        pnlBalonContainer.Width = flowMessage.ClientSize.Width - 25
        pnlBalonContainer.AutoSize = True
        pnlBalonContainer.Padding = New Padding(5)
        pnlBalonContainer.Margin = New Padding(5)
        pnlBalonContainer.Tag = mesajId

        ' 1. Label oluştur (balon olarak)
        Dim lblMesaj As New LabelControl()
        lblMesaj.AutoSizeMode = LabelAutoSizeMode.Vertical
        lblMesaj.MaximumSize = New Size(320, 0) ' Genişlik sınırlaması burada
        lblMesaj.Padding = New Padding(12, 8, 12, 8)
        lblMesaj.Font = New Font("Segoe UI", 10)
        lblMesaj.Tag = mesajId

        ' 2. Zaman ve tik bilgisi - alt satıra ekle
        Dim mesajSaat = tarih.ToString("HH:mm")
        Dim tikSimge As String = ""
        Dim tooltipText As String = ""

        ' Only your own messages get ticks. Group messages always show one tick, with a tooltip
        ' listing readers when there are any. Direct messages show two ticks only when okundu is
        ' True and a read date is present.
        If benimMesajim Then
            If grupMu Then
                ' Grup mesajları için
                tikSimge = " ✓" ' Sadece gönderildi tiki
                If okuyanlar IsNot Nothing AndAlso okuyanlar.Count > 0 Then
                    tooltipText = $"Okuyanlar ({okuyanlar.Count}): {String.Join(", ", okuyanlar)}"
                Else
                    tooltipText = "Gönderildi"
                End If
            Else
                ' Bireysel sohbet için
                If okundu AndAlso okunmatarihi.HasValue Then
                    ' Eğer okundu ise ve okunma tarihi varsa ✓✓ göster - okundu tiki
                    tikSimge = " ✓✓"
                    If okunmatarihi IsNot Nothing Then
                        tooltipText = $"Okundu: {okunmatarihi:dd.MM.yyyy HH:mm}"
                    ElseIf okuyanlar IsNot Nothing AndAlso okuyanlar.Count > 0 Then
                        tooltipText = $"Okuyanlar: {String.Join(", ", okuyanlar)}"
                    Else
                        tooltipText = "Okundu"
                    End If
                Else
                    ' Eğer okundu değilse sadece ✓ göster
                    tikSimge = " ✓" ' Sadece gönderildi simgesi
                    tooltipText = "Gönderildi (Henüz okunmadı)"
                End If
            End If
        End If

        ' Balon metni
        lblMesaj.Text = $"{mesaj}{Environment.NewLine}{mesajSaat}{tikSimge}"

        ' 3. Stil ayarları
        Dim balonRenk = If(benimMesajim, Color.FromArgb(0, 132, 255), Color.FromArgb(240, 240, 240))
        Dim yaziRenk = If(benimMesajim, Color.White, Color.Black)

        ' Arama eşleşmesi vurgulama
        Dim aramaSonuclari = Controls.Find("txtAra", True)
        If aramaSonuclari.Length > 0 Then
            Dim aramaKutusu = TryCast(aramaSonuclari(0), SearchControl)
            Dim aramaTermi = aramaKutusu.Text.Trim()
            If aramaTermi.Length > 0 AndAlso mesaj.IndexOf(aramaTermi, StringComparison.OrdinalIgnoreCase) >= 0 Then
                balonRenk = Color.Gold   ' Vurgulama rengi
                yaziRenk = Color.Black    ' Yazı rengi
                lblMesaj.Font = New Font("Segoe UI", 10, FontStyle.Bold) ' Kalın yazı
            End If
        End If

        lblMesaj.BackColor = balonRenk
        lblMesaj.ForeColor = yaziRenk

        ' 4. Balon pozisyonu
        If benimMesajim Then
            ' Own bubbles are placed against the right edge. For example, a 500-wide container and
            ' a 200 preferred label width give Left = 500 - 200 - 20 = 280.
            lblMesaj.Left = pnlBalonContainer.Width - lblMesaj.PreferredSize.Width - 20 ' Sağa
        Else
            lblMesaj.Left = 10 ' Sola
        End If
        lblMesaj.Top = 5

        ' Mesaj balonuna sağ tık menüsü ekle
        AddHandler lblMesaj.MouseUp, AddressOf MessageContext_MouseUp

        ' Tooltip ekle (mesaj detayları)
        If Not String.IsNullOrEmpty(tooltipText) Then
            Dim toolTip As New DevExpress.Utils.ToolTipController()
            toolTip.SetToolTip(lblMesaj, tooltipText)
            toolTip.SetToolTip(pnlBalonContainer, tooltipText)
            ' The tooltip shows 300 ms after hover and 100 ms when moving between the two
            ' controls; both show the same text.
            toolTip.InitialDelay = 300
            toolTip.ReshowDelay = 100
            ' The controller goes with the bubble it serves.
            AddHandler pnlBalonContainer.Disposed, Sub() toolTip.Dispose()
        End If

        ' Balonu panele ekle
        pnlBalonContainer.Controls.Add(lblMesaj)

        ' Yüksekliği ayarla
        pnlBalonContainer.Height = lblMesaj.Bottom + 5

        ' Ana akışa ekle
        flowMessage.Controls.Add(pnlBalonContainer)
        ScheduleConversationScrollToBottom()
    End Sub

    ''' <summary>
    ''' A file message renders the same two ways as AddMessage. The modern path uses
    ''' CreateFileHtmlControl and trims the list; the classic path builds a fixed-width panel.
    ''' </summary>
    Private Sub AddFileMessage(mesajId As Integer, dosyaAdi As String, tarih As DateTime, benimMesajim As Boolean, sunucuDosyaYolu As String)
        If modernRoot IsNot Nothing Then
            Dim htmlControl = CreateFileHtmlControl(mesajId, dosyaAdi, tarih, benimMesajim)
            flowMessage.Controls.Add(htmlControl)
            TrimRenderedMessageControls()
            ScheduleConversationScrollToBottom()
            Return
        End If

        ' Dış Panel (Tüm genişlik)
        Dim pnlBalonContainer As New PanelControl()
        pnlBalonContainer.Width = flowMessage.ClientSize.Width - 20
        pnlBalonContainer.Height = 100
        pnlBalonContainer.Margin = New Padding(0, 5, 0, 5)
        pnlBalonContainer.BackColor = Color.Transparent
        pnlBalonContainer.Tag = mesajId

        ' Asıl balon (Dosyaya özel genişlik)
        Dim balonGenislik = 280
        Dim pnlBalon As New PanelControl()
        pnlBalon.Width = balonGenislik
        pnlBalon.Height = 70
        pnlBalon.Padding = New Padding(12)
        pnlBalon.BackColor = If(benimMesajim, Color.FromArgb(0, 120, 215), Color.White)
        pnlBalon.BorderStyle = BorderStyles.Simple
        pnlBalon.Tag = mesajId

        ' Balon pozisyonu
        If benimMesajim Then
            ' With a 480-wide container, the 280-wide bubble sits at Left = 480 - 280 - 10 = 190.
            pnlBalon.Left = pnlBalonContainer.Width - balonGenislik - 10  ' Sağa
        Else
            pnlBalon.Left = 10  ' Sola
        End If
        pnlBalon.Top = 5

        ' İkon
        Dim lblIkon = New LabelControl() With {
            .Text = "📄",
            .Font = New Font("Segoe UI", 24),
            .AutoSize = False,
            .Width = 40,
            .Height = 40
        }
        lblIkon.Appearance.TextOptions.HAlignment = HorzAlignment.Center
        lblIkon.Appearance.TextOptions.VAlignment = VertAlignment.Center
        lblIkon.ForeColor = If(benimMesajim, Color.White, Color.FromArgb(0, 120, 215))
        lblIkon.Location = New Point(5, 10)

        ' Dosya adı ve indirme bağlantısı
        Dim lblDosyaAdi As New LabelControl() With {
            .Text = dosyaAdi,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .ForeColor = If(benimMesajim, Color.White, Color.Black),
            .AutoSize = False,
            .Width = balonGenislik - 70,
            .Height = 40,
            .Location = New Point(50, 8)
        }
        lblDosyaAdi.Appearance.TextOptions.HAlignment = HorzAlignment.Near
        lblDosyaAdi.Appearance.TextOptions.VAlignment = VertAlignment.Center
        lblDosyaAdi.Cursor = Cursors.Hand
        ' Both clickable labels carry the file name in Tag and share DosyaIndir_Click.
        lblDosyaAdi.Tag = dosyaAdi
        AddHandler lblDosyaAdi.Click, AddressOf DosyaIndir_Click
        ' These lambdas set the form's Cursor, not the label's own.
        AddHandler lblDosyaAdi.MouseEnter, Sub(s, e) Cursor = Cursors.Hand
        AddHandler lblDosyaAdi.MouseLeave, Sub(s, e) Cursor = Cursors.Default

        ' Alt panel
        Dim pnlAlt As New PanelControl() With {
            .Width = balonGenislik - 24,
            .Height = 25,
            .Location = New Point(12, 52),
            .BackColor = Color.Transparent
        }

        ' Zaman bilgisi
        Dim lblSaat As New LabelControl() With {
            .Text = tarih.ToString("HH:mm"),
            .Font = New Font("Segoe UI", 8),
            .ForeColor = If(benimMesajim, Color.FromArgb(200, 230, 255), Color.Gray),
            .AutoSize = True,
            .Location = New Point(0, 5)
        }

        ' İndir bağlantısı
        Dim lblIndir As New LabelControl() With {
            .Text = " İndir",
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Underline),
            .ForeColor = If(benimMesajim, Color.FromArgb(200, 230, 255), Color.FromArgb(0, 120, 215)),
            .AutoSize = True,
            .Location = New Point(balonGenislik - 70, 4),
            .Cursor = Cursors.Hand,
            .Tag = dosyaAdi
        }
        AddHandler lblIndir.Click, AddressOf DosyaIndir_Click
        AddHandler lblIndir.MouseEnter, Sub(s, e) Cursor = Cursors.Hand
        AddHandler lblIndir.MouseLeave, Sub(s, e) Cursor = Cursors.Default

        pnlAlt.Controls.AddRange(New Control() {lblSaat, lblIndir})

        ' Sağ tık menüsü ekle
        AddHandler pnlBalon.MouseUp, AddressOf MessageContext_MouseUp
        AddHandler lblDosyaAdi.MouseUp, AddressOf MessageContext_MouseUp

        ' Ana balon içeriğini ekle
        pnlBalon.Controls.AddRange(New Control() {lblIkon, lblDosyaAdi, pnlAlt})

        ' Yüksekliği içeriğe göre ayarla
        pnlBalon.Height = lblDosyaAdi.Bottom + 30

        ' Balonu kapsayıcıya ekle
        pnlBalonContainer.Height = pnlBalon.Bottom + 5
        pnlBalonContainer.Controls.Add(pnlBalon)

        ' Kapsayıcıyı ana akış paneline ekle
        flowMessage.Controls.Add(pnlBalonContainer)
        ScheduleConversationScrollToBottom()
    End Sub

#End Region

#Region "Dosya İstemci Akışı"
    ''' <summary>
    ''' Both helpers pass the session token, message id and file name to DosyaAktarimServisi. This
    ''' one writes to a path; the other copies into a stream, capped at maximumBytes.
    ''' </summary>
    Private Sub DownloadAttachmentToFile(info As AttachmentActionInfo, targetPath As String)
        DosyaAktarimServisi.DosyayaIndir(sessionToken, info.MessageId, info.FileName, targetPath)
    End Sub

    Private Sub DownloadAttachment(info As AttachmentActionInfo, destination As Stream, maximumBytes As Long)
        DosyaAktarimServisi.AkisaIndir(sessionToken, info.MessageId, info.FileName, destination, maximumBytes)
    End Sub
#End Region

End Class
