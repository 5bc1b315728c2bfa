' Adds chat-form features for mentions, scheduled messages, conversation folders, calendar export,
' link opening and group polls. User actions become pipe-delimited protocol packets sent over the
' shared writer, either through QueueProtocolWrite with success and failure callbacks or by a
' locked WriteLine. Server replies reach PlanliMesajPaketiniIsle and AnketSunucuPaketiniIsle,
' which return True when they consume a packet so the caller stops dispatching it. Folder
' membership lives in sohbetKlasorleri as case-insensitive sets of conversation keys;
' SaveRosterState persists it after each change and KullaniciListesiniYenile redraws the list.
' Poll cards need cached state in anketDurumlari: a message without it gets a loading card and a
' state request, and the later POLL_STATE_B64 reply fills the cache and refreshes the card.
Imports System.Net.Sockets
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Text
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.ToolbarForm
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.XtraDialogs
Imports System.Media
Imports System.Drawing.Imaging
Imports ObredexResources

Partial Public Class FrmChat : Inherits DevExpress.XtraEditors.XtraForm
    ' --- Mention autocomplete popup state ---

    Private Sub InsertSelectedMention()
        ' Nothing is inserted unless the popup holds a MentionAdayi and a mention start was
        ' recorded; HideMentionPopup resets mentionStartIndex to -1, so a hidden popup blocks
        ' insertion until a new start is tracked.
        Dim candidate = TryCast(mentionPopup.SelectedItem, MentionAdayi)
        If candidate Is Nothing OrElse mentionStartIndex < 0 Then
            Return
        End If

        ' The replaced span runs from the recorded '@' position to the caret, clamped to the text
        ' length, and always covers at least one character so the '@' itself is replaced. Example:
        ' text "hi @al" with start 3 and caret 6 gives prefix "hi ", empty suffix and result "hi
        ' @Kod ". If the caret sits at 3, replaceEnd becomes 4.
        Dim replaceEnd = Math.Max(mentionStartIndex + 1, Math.Min(txtMessage.SelectionStart, txtMessage.Text.Length))
        Dim prefix = txtMessage.Text.Substring(0, mentionStartIndex)
        Dim suffix = txtMessage.Text.Substring(replaceEnd)
        Dim mention = "@" & candidate.Kod & " "

        ' mentionUpdating is raised around the programmatic Text change so text-change handlers
        ' can tell it apart from typing; Finally clears it even if the assignment throws.
        mentionUpdating = True
        Try
            txtMessage.Text = prefix & mention & suffix
            ' The caret lands right after the inserted mention and its trailing space, so typing
            ' continues past it.
            txtMessage.SelectionStart = prefix.Length + mention.Length
            txtMessage.SelectionLength = 0
        Finally
            mentionUpdating = False
        End Try

        HideMentionPopup()
        txtMessage.Focus()
    End Sub

    ''' <summary>
    ''' The popup may not exist yet, hence the null check; the index reset happens regardless.
    ''' </summary>
    Private Sub HideMentionPopup()
        mentionStartIndex = -1
        If mentionPopup IsNot Nothing Then
            mentionPopup.Visible = False
        End If
    End Sub


    Private Sub BuildCalendarButton()
        ' The button sits on panel1, anchored top-right. BringToFront keeps it above sibling
        ' controls, and the composer layout pass runs after the button exists.
        calendarButton = New SimpleButton() With {
            .Parent = panel1,
            .Text = String.Empty,
            .ToolTip = "Zamanla mesaj gönder",
            .Size = New Size(42, 42),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .PaintStyle = PaintStyles.Light
        }

        calendarButton.ImageOptions.Image = ArayuzVarliklari.LoadChatCalendarIcon()
        ConfigureChatIconButton(calendarButton)
        AddHandler calendarButton.Click, AddressOf ScheduleCurrentMessage
        txtMessage.ToolTip = "Enter: gönder  •  Ctrl+Enter: yeni satır"
        buttonsend.ToolTip = "Gönder (Enter)"
        calendarButton.BringToFront()
        UpdateComposerLayout()
    End Sub

    Private Sub ScheduleCurrentMessage(sender As Object, e As EventArgs)
        ' Null text counts as empty. Checks run in order (active conversation, non-blank text, no
        ' pending attachment, live writer), and each failure shows a box and returns before the
        ' dialog opens.
        Dim metin = If(txtMessage.Text, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            XtraMessageBox.Show("Önce bir sohbet seçin.", "Mesajı planla", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(metin) Then
            XtraMessageBox.Show("Planlanacak mesaj metnini yazın.", "Mesajı planla", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not String.IsNullOrWhiteSpace(pendingAttachmentPath) Then
            XtraMessageBox.Show("V22'de planlı gönderim metin mesajları için kullanılabilir. Dosya ekini normal şekilde gönderebilirsiniz.", "Mesajı planla", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If writer Is Nothing Then
            XtraMessageBox.Show("Sunucu bağlantısı yok. Planlı mesaj oluşturulamadı.", "Mesajı planla", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The schedule dialog starts 30 minutes from now.
        Using dlg As New FrmPlanliMesaj(DateTime.Now.AddMinutes(30))
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Packet fields are SCHEDULE_B64, a fresh request id, conversation, reply id (0 when
            ' none), Base64 of the UTF-8 text, and UTC ticks. Base64 keeps pipes and line breaks
            ' in the text from splitting fields. For example, "a|b" becomes "YXxi". UTC ticks make
            ' the time independent of the client's zone.
            Dim requestId = Guid.NewGuid().ToString("N")
            Dim cevaplanan = If(replyToMessageId.HasValue, replyToMessageId.Value, 0)
            Dim mesajBase64 = Convert.ToBase64String(Encoding.UTF8.GetBytes(metin))
            Dim paket = "SCHEDULE_B64|" & requestId & "|" & aktifsohbetkullanicisi & "|" & cevaplanan.ToString() & "|" & mesajBase64 & "|" & dlg.PlanlananTarih.ToUniversalTime().Ticks.ToString()
            ' The first callback reports a send failure and the second clears the composer. Both
            ' marshal their work onto the form's thread with BeginInvoke.
            QueueProtocolWrite(
                paket,
                False,
                Sub() BeginInvoke(New Action(Sub() XtraMessageBox.Show("Planlı mesaj sunucuya gönderilemedi.", "Mesajı planla", MessageBoxButtons.OK, MessageBoxIcon.Warning))),
                Sub()
                    ' aktifsohbetkullanicisi is read when this callback runs, not when the packet
                    ' was built. The draft, composer text and reply target are cleared, the reply
                    ' bar is hidden, and the roster state is saved.
                    BeginInvoke(New Action(Sub()
                                               sohbetTaslaklari.Remove(aktifsohbetkullanicisi)
                                               txtMessage.Clear()
                                               replyToMessageId = Nothing
                                               If replyComposerBar IsNot Nothing Then
                                                   replyComposerBar.Visible = False
                                               End If
                                               SaveRosterState()
                                               UpdateComposerLayout()
                                           End Sub))
                End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' Returns True when the packet is a scheduling reply, False so other handlers can try it.
    ''' Prefix matching is ordinal.
    ''' </summary>
    Private Function PlanliMesajPaketiniIsle(paket As String) As Boolean
        If paket.StartsWith("SCHEDULED_OK|", StringComparison.Ordinal) Then
            Dim parts = paket.Split("|"c)
            Dim localTime = ""
            Dim ticks As Long
            ' The fourth field holds UTC ticks, shown in local "dd.MM.yyyy HH:mm". A missing or
            ' unparsable field leaves the time blank in the confirmation.
            If parts.Length >= 4 AndAlso Long.TryParse(parts(3), ticks) Then
                localTime = New DateTime(ticks, DateTimeKind.Utc).ToLocalTime().ToString("dd.MM.yyyy HH:mm")
            End If
            BeginInvoke(New Action(Sub() XtraMessageBox.Show("Mesaj planlandı: " & localTime, "Mesajı planla", MessageBoxButtons.OK, MessageBoxIcon.Information)))
            Return True
        End If

        If paket.StartsWith("SCHEDULE_FAILED|", StringComparison.Ordinal) Then
            ' Splitting into at most three parts keeps pipes inside the error text. Example:
            ' "SCHEDULE_FAILED|id|a|b" shows "a|b". With no third field, a default message is
            ' used.
            Dim parts = paket.Split(New Char() {"|"c}, 3)
            Dim mesaj = If(parts.Length > 2, parts(2), "Planlı mesaj oluşturulamadı.")
            BeginInvoke(New Action(Sub() XtraMessageBox.Show(mesaj, "Mesajı planla", MessageBoxButtons.OK, MessageBoxIcon.Warning)))
            Return True
        End If

        Return False
    End Function

    Private Sub BuildFolderFeatures()
        folderMenuItem = New DxMenuOgesi("Klasöre ekle")
        If sohbetListesiMenu IsNot Nothing Then
            ' The folder submenu goes in as the second item, or first when the menu is empty. Each
            ' Opening rebuilds it for the conversation the menu targets.
            Dim insertIndex = Math.Min(1, sohbetListesiMenu.Items.Count)
            sohbetListesiMenu.Items.Insert(insertIndex, folderMenuItem)
            AddHandler sohbetListesiMenu.Opening, Sub(sender, args) PrepareConversationFolderMenu(GetConversationMenuTargetKey())
        End If
    End Sub

    Private Sub PrepareConversationFolderMenu(conversationKey As String)
        If folderMenuItem Is Nothing Then
            Return
        End If

        ' Children are cleared before the early exit, so no entries from a previous conversation
        ' survive. With no target key, the submenu stays empty.
        folderMenuItem.Children.Clear()
        If String.IsNullOrWhiteSpace(conversationKey) Then
            Return
        End If

        ' Folders are listed alphabetically. A check mark prefixes folders already holding this
        ' conversation, and clicking either entry toggles membership.
        For Each folderName In sohbetKlasorleri.Keys.OrderBy(Function(value) value).ToList()
            Dim folderSet = sohbetKlasorleri.Item(folderName)
            Dim item As New DxMenuOgesi(If(folderSet.Contains(conversationKey), "✓ " & folderName, folderName))
            AddHandler item.Click, Sub() ToggleConversationFolder(folderName, conversationKey)
            folderMenuItem.Children.Add(item)
        Next

        ' The separator appears only when at least one folder entry sits above it.
        If folderMenuItem.Children.Count > 0 Then
            folderMenuItem.Children.Add(New DxMenuAyirici())
        End If

        Dim createItem As New DxMenuOgesi("Yeni klasör oluştur…")
        ' Creating a folder does not add the conversation to it. The submenu is rebuilt so the new
        ' folder shows up.
        AddHandler createItem.Click, Sub()
                                         CreateConversationFolder()
                                         PrepareConversationFolderMenu(conversationKey)
                                     End Sub
        folderMenuItem.Children.Add(createItem)
    End Sub

    ''' <summary>
    ''' Returns the trimmed name, or empty when cancelled or blank. Names over 30 characters keep
    ''' their first 30 and are trimmed again in case the cut ends on a space. An existing name is
    ''' returned without creating or saving anything.
    ''' </summary>
    Private Function CreateConversationFolder() As String
        Dim folderName = XtraInputBox.Show(Me, "Klasör adını girin:", "Yeni sohbet klasörü", "")
        folderName = If(folderName, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(folderName) Then
            Return String.Empty
        End If

        If folderName.Length > 30 Then
            folderName = folderName.Substring(0, 30).Trim()
        End If

        If Not sohbetKlasorleri.ContainsKey(folderName) Then
            sohbetKlasorleri(folderName) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            SaveRosterState()
        End If

        Return folderName
    End Function

    Private Sub ToggleConversationFolder(folderName As String, conversationKey As String, Optional forceAdd As Boolean = False)
        If String.IsNullOrWhiteSpace(folderName) OrElse String.IsNullOrWhiteSpace(conversationKey) Then
            Return
        End If

        Dim folder As HashSet(Of String) = Nothing
        If Not sohbetKlasorleri.TryGetValue(folderName, folder) Then
            folder = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            sohbetKlasorleri(folderName) = folder
        End If

        ' HashSet.Add returns False when the key is already present, so the ElseIf branch removes
        ' it, giving a toggle. With forceAdd the key always ends up present. A missing folder is
        ' created on the fly, and keys compare ignoring case.
        If forceAdd Then
            folder.Add(conversationKey)
        ElseIf Not folder.Add(conversationKey) Then
            folder.Remove(conversationKey)
        End If

        SaveRosterState()
        ' The list is redrawn only when the folder filter is showing this folder, with names
        ' compared ignoring case under the current culture.
        If activeConversationFilter = ConversationListFilter.Folders AndAlso
           String.Equals(activeConversationFolder, folderName, StringComparison.CurrentCultureIgnoreCase) Then
            KullaniciListesiniYenile()
        End If
    End Sub

    ''' <summary>
    ''' The menu is built fresh on every click. When the sender is not a Control, btnFilterFolders
    ''' serves as the anchor, and the menu opens directly below it.
    ''' </summary>
    Private Sub ShowFolderFilterMenu(sender As Object, e As EventArgs)
        Dim relatedButton = TryCast(sender, Control)
        If relatedButton Is Nothing Then
            relatedButton = btnFilterFolders
        End If

        Dim filterMenu As New DxAcilirMenu() With {.Manager = barManager1}
        For Each folderName In sohbetKlasorleri.Keys.OrderBy(Function(value) value).ToList()
            ' Each handler captures its own folder name to select that folder as the filter.
            Dim capturedFolder = folderName
            Dim folderItem As New DxMenuOgesi(capturedFolder)
            AddHandler folderItem.Click, Sub()
                                             activeConversationFolder = capturedFolder
                                             activeConversationFilter = ConversationListFilter.Folders
                                             KullaniciListesiniYenile()
                                         End Sub
            filterMenu.Items.Add(folderItem)
        Next

        If filterMenu.Items.Count > 0 Then
            filterMenu.Items.Add(New DxMenuAyirici())
        End If

        Dim createItem As New DxMenuOgesi("Yeni klasör oluştur…")
        ' A newly created folder becomes the active filter at once. A cancelled or blank name
        ' leaves the filter untouched.
        AddHandler createItem.Click, Sub(s, a)
                                         Dim createdFolder = CreateConversationFolder()
                                         If Not String.IsNullOrWhiteSpace(createdFolder) Then
                                             activeConversationFolder = createdFolder
                                             activeConversationFilter = ConversationListFilter.Folders
                                             KullaniciListesiniYenile()
                                         End If
                                     End Sub
        filterMenu.Items.Add(createItem)

        ' The delete submenu is added only when at least one folder exists.
        If sohbetKlasorleri.Count > 0 Then
            Dim deleteRoot As New DxMenuOgesi("Klasörü sil")
            For Each folderName In sohbetKlasorleri.Keys.OrderBy(Function(value) value).ToList()
                Dim capturedFolder = folderName
                Dim deleteItem As New DxMenuOgesi(capturedFolder)
                AddHandler deleteItem.Click, Sub() DeleteConversationFolder(capturedFolder)
                deleteRoot.Children.Add(deleteItem)
            Next
            filterMenu.Items.Add(deleteRoot)
        End If

        filterMenu.Show(relatedButton, New Point(0, relatedButton.Height))
    End Sub

    Private Sub DeleteConversationFolder(folderName As String)
        If String.IsNullOrWhiteSpace(folderName) OrElse Not sohbetKlasorleri.ContainsKey(folderName) Then
            Return
        End If

        ' Only the grouping is removed after confirmation; the conversations stay.
        Dim result = XtraMessageBox.Show("'" & folderName & "' klasörü silinsin mi? Sohbetlerin kendisi silinmez.", "Klasörü sil", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If result <> DialogResult.Yes Then
            Return
        End If

        sohbetKlasorleri.Remove(folderName)

        ' If the deleted folder was the active one, the filter falls back to All so the list never
        ' filters on a missing folder. The list is refreshed in every case.
        If String.Equals(activeConversationFolder, folderName, StringComparison.CurrentCultureIgnoreCase) Then
            activeConversationFolder = String.Empty
            activeConversationFilter = ConversationListFilter.All
        End If

        SaveRosterState()
        KullaniciListesiniYenile()
    End Sub

    ''' <summary>
    ''' False when no folder is active or the active name has no entry. Membership uses the set's
    ''' case-insensitive comparer.
    ''' </summary>
    Private Function ConversationIsInActiveFolder(conversationKey As String) As Boolean
        If String.IsNullOrWhiteSpace(activeConversationFolder) Then
            Return False
        End If

        Dim folder As HashSet(Of String) = Nothing
        Return sohbetKlasorleri.TryGetValue(activeConversationFolder, folder) AndAlso folder.Contains(conversationKey)
    End Function

    Private Sub BuildCalendarAndLinkActions()
        calendarMenuItem = New DxMenuOgesi("Takvime ekle")
        openLinkMenuItem = New DxMenuOgesi("Bağlantıyı aç")
        AddHandler calendarMenuItem.Click, AddressOf AddSelectedMessageToCalendar
        AddHandler openLinkMenuItem.Click, AddressOf OpenSelectedMessageLink
        ' The inserts assume mesajMenusu already holds at least four items. The two actions and a
        ' separator land at positions 4 to 6.
        mesajMenusu.Items.Insert(4, calendarMenuItem)
        mesajMenusu.Items.Insert(5, openLinkMenuItem)
        mesajMenusu.Items.Insert(6, New DxMenuAyirici())
        AddHandler mesajMenusu.Opening, AddressOf CorporateMessageMenu_Opening
    End Sub

    Private Sub CorporateMessageMenu_Opening(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If calendarMenuItem Is Nothing OrElse openLinkMenuItem Is Nothing Then
            Return
        End If

        Dim secili = GetCachedMessage(seciliMesajId)
        ' Calendar export is offered for cached, non-deleted messages except file and poll types.
        Dim canShowMessage = secili IsNot Nothing AndAlso Not secili.silindi AndAlso
                             Not String.Equals(secili.mesajtipi, "file", StringComparison.OrdinalIgnoreCase) AndAlso
                             Not String.Equals(secili.mesajtipi, "poll", StringComparison.OrdinalIgnoreCase)
        calendarMenuItem.Visible = canShowMessage

        ' Edited text is preferred when present. When the message is not eligible, the text is
        ' empty, which also hides the link item.
        Dim metin = If(canShowMessage, If(secili.duzenlendi AndAlso Not String.IsNullOrWhiteSpace(secili.duzenlenmismesaj), secili.duzenlenmismesaj, secili.mesaj), String.Empty)
        openLinkMenuItem.Visible = ZenginMetinServisi.IlkBaglanti(metin) IsNot Nothing
    End Sub

    Private Sub AddSelectedMessageToCalendar(sender As Object, e As EventArgs)
        Dim secili = GetCachedMessage(seciliMesajId)
        If secili Is Nothing OrElse secili.silindi Then
            Return
        End If

        Dim metin = If(secili.duzenlendi AndAlso Not String.IsNullOrWhiteSpace(secili.duzenlenmismesaj), secili.duzenlenmismesaj, secili.mesaj)
        ' The title is the plain text with line breaks turned into spaces. Over 70 characters it
        ' becomes the first 67 plus "...", exactly 70 in total. An empty result falls back to a
        ' fixed title.
        Dim baslik = ZenginMetinServisi.DuzMetin(If(metin, String.Empty)).Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If baslik.Length > 70 Then baslik = baslik.Substring(0, 67) & "..."
        If String.IsNullOrWhiteSpace(baslik) Then baslik = "Obredex Tech Chat etkinliği"

        Using dlg As New FrmTakvimEtkinligi(baslik)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                ' The description carries the sender's display name and the plain message text.
                ' Any export failure is logged with the message id and shown to the user.
                Dim aciklama = "Obredex Tech Chat mesajı" & vbCrLf & "Gönderen: " & GetDisplayName(secili.gonderen) & vbCrLf & vbCrLf & ZenginMetinServisi.DuzMetin(metin)
                TakvimEntegrasyonServisi.IcsOlusturVeAc(dlg.EtkinlikBasligi, aciklama, dlg.Konum, dlg.Baslangic, dlg.SureDakika)
            Catch ex As Exception
                IstemciTanilamaKaydi.Write("CALENDAR_EXPORT", ex, seciliMesajId.ToString())
                XtraMessageBox.Show("Takvim etkinliği oluşturulamadı: " & ex.Message, "Takvime ekle", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    Private Sub OpenSelectedMessageLink(sender As Object, e As EventArgs)
        Dim secili = GetCachedMessage(seciliMesajId)
        If secili Is Nothing Then
            Return
        End If

        Dim metin = If(secili.duzenlendi AndAlso Not String.IsNullOrWhiteSpace(secili.duzenlenmismesaj), secili.duzenlenmismesaj, secili.mesaj)
        ' Only the first link found in the (edited, if available) text is opened.
        Dim firstLink = ZenginMetinServisi.IlkBaglanti(metin)
        If firstLink Is Nothing Then
            Return
        End If

        Try
            ' UseShellExecute hands the URL to the system's default handler. Any failure shows a
            ' generic warning.
            Process.Start(New ProcessStartInfo(firstLink.Url) With {.UseShellExecute = True})
        Catch ex As Exception
            XtraMessageBox.Show("Bağlantı açılamadı.", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

#Region " Anket "

    Private Sub anketbtn_Click(sender As Object, e As EventArgs)
        If lstusers.SelectedItem Is Nothing Then
            XtraMessageBox.Show("Önce anketi göndereceğiniz kişi veya grubu seçin.", "Yeni Anket", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Order of checks: a list selection, a live writer, then a group conversation, recognised
        ' by the GRP_ prefix on the active code.
        If writer Is Nothing Then
            XtraMessageBox.Show("Sunucu bağlantısı hazır değil. Bağlantı kurulduktan sonra tekrar deneyin.", "Yeni Anket", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim aktifKod = If(aktifsohbetkullanicisi, String.Empty).Trim()
        If Not aktifKod.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
            XtraMessageBox.Show("Anketler yalnızca grup sohbetlerinde oluşturulabilir.", "Yeni Anket", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim hedefKodu = If(aktifsohbetkullanicisi, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(hedefKodu) Then
            Dim secim = lstusers.SelectedItem.ToString()
            Dim hedef = SohbetHedefCozumleyicisi.Coz(secim)
            If Not hedef.Gecerli Then
                Return
            End If
            hedefKodu = hedef.HedefKodu
        End If

        Using dlg As New FrmAnketOlustur(GetConversationDisplayName(hedefKodu))
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                Dim paket = AnketProtokolServisi.OlusturmaKomutuOlustur(hedefKodu, dlg.AnketBilgisi)
                ' Locking the writer keeps this line from interleaving with other writes on the
                ' same stream, and Flush sends it immediately. Failures are logged with the target
                ' code.
                SyncLock writer
                    writer.WriteLine(paket)
                    writer.Flush()
                End SyncLock
            Catch ex As Exception
                IstemciTanilamaKaydi.Write("POLL_CREATE", ex, hedefKodu)
                XtraMessageBox.Show("Anket gönderilemedi: " & ex.Message, "Yeni Anket", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Every recognised POLL_ packet returns True, even when malformed, so it is never passed on to
    ''' other handlers. Most replies also mark the poll protocol as available.
    ''' </summary>
    Private Function AnketSunucuPaketiniIsle(paket As String) As Boolean
        If paket.StartsWith("POLL_CAPABILITIES|", StringComparison.Ordinal) Then
            anketProtokoluKullanilabilir = True
            Dim parts = paket.Split("|"c)
            ' The third field, if present, records the server's poll version, which is used later
            ' in error text.
            If parts.Length > 2 Then
                anketSunucuSurumu = parts(2).Trim()
            End If
            Return True
        End If

        If paket.StartsWith("POLL_STATE_B64|", StringComparison.Ordinal) Then
            Dim durum = AnketProtokolServisi.DurumPaketiniCoz(paket)
            ' State that cannot be decoded, or has a non-positive id, is swallowed. Otherwise it
            ' is cached by message id and dropped from the pending-request set, and the card is
            ' redrawn only if that message is currently rendered.
            If durum Is Nothing OrElse durum.MesajId <= 0 Then
                Return True
            End If

            anketProtokoluKullanilabilir = True
            anketDurumlari(durum.MesajId) = durum
            anketDurumuIstenenMesajlar.Remove(durum.MesajId)
            If IsActiveMessageRendered(durum.MesajId) Then
                RefreshActiveConversationForPoll(durum.MesajId)
            End If
            Return True
        End If

        If paket.StartsWith("POLL_CREATED|", StringComparison.Ordinal) Then
            anketProtokoluKullanilabilir = True
            Dim parts = paket.Split("|"c)
            Dim mesajId As Integer
            ' Creation and closing both re-request the poll state with the True flag. Creation
            ' also scrolls the conversation to the bottom.
            If parts.Length >= 2 AndAlso Integer.TryParse(parts(1), mesajId) Then
                RequestPollState(mesajId, True)
                ScheduleConversationScrollToBottom()
            End If
            Return True
        End If

        If paket.StartsWith("POLL_CLOSED|", StringComparison.Ordinal) Then
            anketProtokoluKullanilabilir = True
            Dim parts = paket.Split("|"c)
            Dim mesajId As Integer
            If parts.Length >= 2 AndAlso Integer.TryParse(parts(1), mesajId) Then
                RequestPollState(mesajId, True)
            End If
            Return True
        End If

        If paket.StartsWith("POLL_ERROR|", StringComparison.Ordinal) Then
            Dim pollHata = paket.Substring("POLL_ERROR|".Length)
            If String.IsNullOrWhiteSpace(pollHata) Then pollHata = "Anket işlemi tamamlanamadı."
            ' Everything after the prefix is shown. When it matches one specific legacy error
            ' text, the known server version (or a placeholder) and a server-update note are
            ' appended.
            Dim eskiPollSunucu = String.Equals(pollHata.Trim(), "Oy kaydedilirken bir hata oluştu.", StringComparison.OrdinalIgnoreCase)
            If eskiPollSunucu Then
                Dim surum = If(String.IsNullOrWhiteSpace(anketSunucuSurumu), "bilinmiyor / eski sunucu", anketSunucuSurumu)
                pollHata &= Environment.NewLine & Environment.NewLine &
                            "Bağlı anket sunucusu: " & surum & Environment.NewLine &
                            "Bu hata eski sunucu EXE'sinden geliyorsa yalnız Client Rebuild etmek yeterli değildir; çalışan EvraVikServer da güncellenmelidir."
            End If
            XtraMessageBox.Show(pollHata, "Anket", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return True
        End If

        Return False
    End Function

    Private Sub AddPollMessage(message As Mesaj)
        If message Is Nothing Then
            Return
        End If

        anketProtokoluKullanilabilir = True

        Dim durum As AnketDurumu = Nothing
        If anketDurumlari.TryGetValue(message.mesajid, durum) AndAlso durum IsNot Nothing Then
            ' Card width is the flow panel width minus 72, but never below 470: an 800 px panel
            ' gives 728, a 500 px panel gives 470. The own-message flag compares the sender with
            ' kullaniciAdim ignoring case, and Tag carries the message id.
            Dim kartGenisligi = Math.Max(470, flowMessage.ClientSize.Width - 72)
            Dim kart As New AnketKartiKontrolu(durum, message.gonderen.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase), GetDisplayName(message.gonderen), message.tarih, kartGenisligi)
            kart.Tag = message.mesajid
            AddHandler kart.OyIstendi, AddressOf AnketOyIstendi
            AddHandler kart.KapatIstendi, Sub() AnketKapatIstendi(message.mesajid)
            AddHandler kart.Click, AddressOf MessageControl_Click
            AddHandler kart.MouseUp, AddressOf MessageContext_MouseUp
            flowMessage.Controls.Add(kart)
            TrimRenderedMessageControls()
            ScheduleConversationScrollToBottom()
        Else
            ' Without cached state, a loading card is shown and state requested with the False
            ' flag. The POLL_STATE_B64 reply later fills the cache and refreshes the card if it is
            ' still rendered.
            flowMessage.Controls.Add(CreatePollLoadingCard(message))
            ScheduleConversationScrollToBottom()
            RequestPollState(message.mesajid, False)
        End If
    End Sub

#End Region

End Class
