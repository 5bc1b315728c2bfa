Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports Microsoft.Win32
Imports DevExpress.XtraDialogs
Imports System.Media
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraPdfViewer

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' The unread count at the user's pick and the message the new-messages separator found, kept
    ''' for the refreshes that follow (the server zeroes the count once the conversation is read).
    ''' </summary>
    Private secimdekiOkunmamisSayisi As Integer
    Private yeniMesajlarAyiriciId As Integer

    Private Sub lstusers_SelectedIndexChanged(sender As Object, e As EventArgs)
        If sohbetSecimOlayiniBastir Then Return
        Dim oncekiAktifSohbet = aktifsohbetkullanicisi
        ' A call with no sender is treated as a refresh of the current view, not a user pick. Only
        ' user picks reset the paging, restore the draft, and drop the attachment and reply state.
        Dim preserveViewport = sender Is Nothing
        Dim isNearBottom = False
        Dim anchorMessageId = 0
        Dim anchorOffset = 0
        ' The one-shot flag is read and cleared on every call that gets past the suppression
        ' check, so it affects only this refresh.
        Dim wasPreservingViewportThisCall = preserveViewportOnNextRefresh
        preserveViewportOnNextRefresh = False

        If preserveViewport AndAlso flowMessage IsNot Nothing AndAlso Not flowMessage.IsDisposed Then
            isNearBottom = IsConversationNearBottom()
            ' The anchor is captured only when the one-shot flag was set or the view is not near
            ' the bottom. Otherwise anchorMessageId stays 0 and the view goes to the bottom.
            If wasPreservingViewportThisCall OrElse Not isNearBottom Then
                CaptureConversationViewportAnchor(anchorMessageId, anchorOffset)
            End If
        End If
        ' The counter is bumped even when the checks below return early.
        conversationScrollRequestVersion += 1
        Dim selectedListItem = TryCast(lstusers.SelectedItem, ChatListItem)
        Dim selectionDecision = SohbetSecimServisi.KararVer(
                                               lstusers.SelectedItem IsNot Nothing,
                                               selectedListItem IsNot Nothing AndAlso selectedListItem.IsTechnicalSupportEntry,
                                               Not String.IsNullOrWhiteSpace(TECHNICAL_SUPPORT_USER_CODE),
                                               selectedListItem IsNot Nothing AndAlso selectedListItem.IsSearchResult,
                                               selectedListItem IsNot Nothing AndAlso selectedListItem.IsSectionHeader)

        If selectionDecision = SohbetSecimKarari.TeknikDestekHazirDegil Then
            XtraMessageBox.Show(
                "Teknik destek hesabı henüz tanımlanmadı. Hesap kodu tanımlandığında bu satırdan doğrudan sohbet başlatılacaktır.",
                "Obredex Tech Destek Ekibi",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information)
            ' The selection is cleared in a posted call, not inside this handler. The later change
            ' arrives with no selected item and ends up in the empty-conversation path.
            BeginInvoke(New Action(Sub()
                                       lstusers.SelectedIndex = -1
                                   End Sub))
            Return
        End If

        If selectionDecision = SohbetSecimKarari.AramaSonucunaGit Then
            NavigateToSearchResult(selectedListItem)
            Return
        End If

        If selectionDecision = SohbetSecimKarari.BolumBasligi Then
            BeginInvoke(New Action(Sub()
                                       lstusers.SelectedIndex = -1
                                   End Sub))
            Return
        End If

        If selectionDecision = SohbetSecimKarari.SecimYok Then
            ShowEmptyConversationState()
            Return
        End If

        Console.WriteLine("Seçildi: " & lstusers.SelectedItem.ToString())

        If sender IsNot Nothing Then
            SetHistoryLoadingIndicator(False, oncekiAktifSohbet)
        End If

        lblyaziyor.Visible = False
        lblyaziyor.Text = ""
        ' Plain list entries that are not ChatListItem fall back to their ToString text as the
        ' conversation id.
        Dim seciliSohbetId = If(selectedListItem IsNot Nothing, selectedListItem.RawText, If(lstusers.SelectedItem IsNot Nothing, lstusers.SelectedItem.ToString(), String.Empty))
        Dim sonMesajKonusmaTarihi As Date? = Nothing

        If btnGrupMenu IsNot Nothing Then
            btnGrupMenu.Visible = False
        End If

        ' An empty id returns after the group button is hidden but before any conversation state
        ' changes.
        If String.IsNullOrWhiteSpace(seciliSohbetId) Then Return

        Dim hedef = SohbetHedefCozumleyicisi.Coz(seciliSohbetId)
        If Not hedef.Gecerli Then
            ShowEmptyConversationState()
            Return
        End If

        Dim grupSohbeti = hedef.GrupMu
        Dim hedefKodu = hedef.HedefKodu
        If grupSohbeti Then
            Dim listedeGorunenGrupAdi = If(selectedListItem Is Nothing, String.Empty, selectedListItem.DisplayName)
            ' A name carried by the target itself always wins. The name shown in the list is used
            ' only when no name is stored for this group yet.
            If KullanilabilirGrupAdiMi(hedef.GrupAdi) Then
                grupAdlari(hedefKodu) = hedef.GrupAdi.Trim()
            ElseIf Not grupAdlari.ContainsKey(hedefKodu) AndAlso KullanilabilirGrupAdiMi(listedeGorunenGrupAdi) Then
                grupAdlari(hedefKodu) = listedeGorunenGrupAdi.Trim()
            End If
        End If

        ShowActiveConversationState()
        UpdateConversationHeader(seciliSohbetId, grupSohbeti)
        If btnGrupMenu IsNot Nothing Then
            btnGrupMenu.Visible = grupSohbeti
        End If

        If grupSohbeti Then
            ApplyGroupPhotoToHeader(hedefKodu, GetConversationDisplayName(hedefKodu))
        Else
            Dim profil As KullaniciProfilBilgisi = Nothing
            If kullaniciProfilleri.TryGetValue(hedefKodu, profil) Then
                SetProfileImage(pictureAvatar, profil, profil.DisplayName)
            Else
                OlusturAvatar(GetDisplayName(hedefKodu))
            End If
        End If

        ' Switching to a different conversation by user choice stops the local typing signal and
        ' drops the pending attachment and reply. A refresh of the same or another conversation
        ' without a sender keeps them.
        If sender IsNot Nothing AndAlso Not String.Equals(aktifsohbetkullanicisi, hedefKodu, StringComparison.OrdinalIgnoreCase) Then
            SendTypingSignal("STOP_TYPING", yazmaDurumServisi.EndLocalTyping())
            ClearPendingAttachment()
            CancelReplyComposer()
        End If
        aktifsohbetkullanicisi = hedefKodu
        RefreshTypingIndicator(hedefKodu)
        If sender IsNot Nothing Then

            ' Eski kullanıcının yazıyor yazısını temizle
            Try
                conversation.Update()
            Catch
            End Try
        End If
        ClearRenderedMessageControls()

        If sender IsNot Nothing Then

            ' Her kullanıcının taslağı sohbetTaslaklari sözlüğünde tutulur;
            ' seçim sırasında yalnızca ilgili kullanıcının taslağı geri yüklenir.
            taslakYukleniyor = True
            Try
                Dim mevcutTaslak As String = String.Empty
                sohbetTaslaklari.TryGetValue(hedefKodu, mevcutTaslak)
                txtMessage.Text = mevcutTaslak
                txtMessage.SelectionStart = txtMessage.Text.Length
            Finally
                taslakYukleniyor = False
            End Try
        End If

        If isSelectionMode Then ExitSelectionMode(True)
        activePinnedMessageIndex = 0
        UpdatePinnedMessageBar()
        ' The unread count is read here, before ClearUnreadBadge further down, so the new-messages
        ' separator is placed using the count from before this selection cleared it.
        If sender IsNot Nothing Then
            secimdekiOkunmamisSayisi = okunmamisMesajServisi.SayiyiGetir(hedefKodu)
            yeniMesajlarAyiriciId = 0
        End If
        Dim okunmamisSayisi = secimdekiOkunmamisSayisi

        If Not writer Is Nothing Then
            QueueProtocolWrite("READ_CONVERSATION|" & hedefKodu, False, Nothing, Nothing)
        End If
        Dim historyPage = GetGecmisSayfaDurumu(hedefKodu)

        If sender IsNot Nothing Then
            ' A user pick always starts at the newest page. A refresh keeps the current
            ' RenderSkip, so an older window stays in view.
            historyPage.RenderSkip = 0
        End If

        Dim bellektekiSohbetMesajlari = tumMesajgecmisi.Where(Function(m) IsMessageInConversation(m, hedefKodu)).ToList()
        Dim bellektekiSohbetMesajSayisi = bellektekiSohbetMesajlari.Count
        ' If nothing is initialized yet, a history request goes out. The loading state replaces
        ' the view only when no message for this conversation is already in memory; otherwise
        ' cached messages render while the request is pending.
        If Not historyPage.Initialized Then
            RequestHistoryPage(hedefKodu, False)
        End If
        ClearUnreadBadge(hedefKodu)
        UpdateComposerAccessPresentation()

        If Not historyPage.Initialized AndAlso bellektekiSohbetMesajSayisi = 0 Then
            ShowHistoryLoadingState()
            Return
        End If

        Console.WriteLine($"[DEBUG] Aktif sohbet kullanıcı set edildi: {aktifsohbetkullanicisi}")

        Dim aramaMetni = ""
        Dim aramaKutulari = Me.Controls.Find("txtAra", True)
        Dim aramaKutusu As DevExpress.XtraEditors.SearchControl = Nothing

        If aramaKutulari.Length > 0 Then
            aramaKutusu = TryCast(aramaKutulari(0), DevExpress.XtraEditors.SearchControl)
        End If

        If aramaKutusu IsNot Nothing Then
            aramaMetni = aramaKutusu.Text.Trim()
        End If

        Dim gosterilecekMesajlar = bellektekiSohbetMesajlari
        If Not String.IsNullOrWhiteSpace(aramaMetni) Then
            gosterilecekMesajlar = gosterilecekMesajlar.Where(Function(m) IsMessageInConversation(m, hedefKodu) _
        AndAlso (If(String.IsNullOrEmpty(m.duzenlenmismesaj), m.mesaj, m.duzenlenmismesaj).IndexOf(aramaMetni, StringComparison.OrdinalIgnoreCase) >= 0 _
        OrElse m.gonderen.IndexOf(aramaMetni, StringComparison.OrdinalIgnoreCase) >= 0)).ToList()
        End If

        ' Newest-first order makes Skip/Take pick a window counted back from the latest message.
        ' With 300 messages, RenderSkip 0 shows the newest 120, and RenderSkip 120 shows the 121st
        ' to 240th newest.
        gosterilecekMesajlar = gosterilecekMesajlar _
            .OrderByDescending(Function(m) m.tarih) _
            .ThenByDescending(Function(m) m.mesajid) _
            .ToList()

        Dim okunmamisMesajId As Integer = If(String.IsNullOrWhiteSpace(aramaMetni), yeniMesajlarAyiriciId, 0)
        If okunmamisMesajId = 0 AndAlso okunmamisSayisi > 0 AndAlso String.IsNullOrWhiteSpace(aramaMetni) Then
            ' Messages are newest first, so Take keeps the newest N incoming messages; re-sorting
            ' them ascending makes the first one the oldest unread. For example, a count of 3 with
            ' incoming ids 10, 11, 12 and 13 takes 13, 12 and 11, and the separator goes above 11.
            Dim okunmamisKarsiMesajlar = gosterilecekMesajlar _
                .Where(Function(m) Not m.gonderen.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase)) _
                .Take(okunmamisSayisi) _
                .OrderBy(Function(m) m.tarih) _
                .ThenBy(Function(m) m.mesajid) _
                .ToList()

            If okunmamisKarsiMesajlar.Count > 0 Then
                okunmamisMesajId = okunmamisKarsiMesajlar(0).mesajid
                ' Found once the first page is in, it stays put while new messages arrive.
                If historyPage.Initialized Then yeniMesajlarAyiriciId = okunmamisMesajId
            End If
        End If

        Dim renderedMessages = gosterilecekMesajlar _
            .Skip(If(String.IsNullOrWhiteSpace(aramaMetni), historyPage.RenderSkip, 0)) _
            .Take(MaximumRenderedMessages)
        Dim gorunenSohbetMesajIdleri = New HashSet(Of Integer)(renderedMessages.Select(Function(m) m.mesajid))

        ' The oldest message is taken from all in-memory messages of the conversation, not from
        ' the search result. The start notice appears only when the server reports no more pages
        ' and that message is inside the rendered window.
        Dim enEskiGosterilenMesaj = bellektekiSohbetMesajlari.
            OrderBy(Function(m) m.tarih).
            ThenBy(Function(m) m.mesajid).
            FirstOrDefault()

        Dim enEskiGosterilenMesajId = If(enEskiGosterilenMesaj Is Nothing, 0, enEskiGosterilenMesaj.mesajid)

        Dim ilkSayfaGorunuyor = String.IsNullOrWhiteSpace(aramaMetni) AndAlso
                                historyPage.Initialized AndAlso
                                Not historyPage.HasMore AndAlso
                                enEskiGosterilenMesajId > 0 AndAlso
                                gorunenSohbetMesajIdleri.Contains(enEskiGosterilenMesajId)

        Dim sohbetBaslangiciEklendi = False
        Dim secilenSohbetMesajiYok = String.IsNullOrWhiteSpace(aramaMetni) AndAlso
                                     historyPage.Initialized AndAlso
                                     Not historyPage.HasMore AndAlso
                                     bellektekiSohbetMesajlari.Count = 0
        ' With no anchor message, the panel is hidden while it is filled and shown again after one
        ' layout pass further down.
        Dim preserveViewportForInitialRender = historyPage.AnchorMessageId = 0
        Dim flowWasVisible = flowMessage.Visible

        If preserveViewportForInitialRender Then
            ' İlk sayfa düzenlenirken panel geçici olarak gizlenir, tüm çocuklar eklenir,
            ' SuspendLayout/ResumeLayout ile düzen tek kez yapılır.
            flowMessage.Visible = False
        End If
        flowMessage.SuspendLayout()
        bulkRenderingMessages = True
        Dim toplanmaBekleyenOkuduId As New List(Of Integer)()
        Dim sonCizilenGonderen As String = Nothing
        Try
            ' The start card for an empty conversation is shown only when the server has confirmed
            ' there is no more history and no search is active.
            If secilenSohbetMesajiYok Then
                ' Sohbette hiç mesaj yoksa sohbet başlangıcı kartını göster.
                flowMessage.Controls.Add(CreateConversationStartNotice())
                sohbetBaslangiciEklendi = True
            End If

            ' The window chosen newest-first is drawn oldest-first, so the latest message ends up
            ' at the bottom.
            For Each m As Mesaj In bellektekiSohbetMesajlari _
            .Where(Function(message) IsMessageInConversation(message, hedefKodu) AndAlso gorunenSohbetMesajIdleri.Contains(message.mesajid)) _
            .OrderBy(Function(message) message.tarih) _
            .ThenBy(Function(message) message.mesajid)

                Try
                    Dim aramaEslesti As Boolean = True
                    If Not String.IsNullOrEmpty(aramaMetni) Then
                        Dim icerik As String = m.mesaj
                        If Not String.IsNullOrEmpty(m.duzenlenmismesaj) Then icerik = m.duzenlenmismesaj
                        aramaEslesti = (icerik.IndexOf(aramaMetni, StringComparison.OrdinalIgnoreCase) >= 0 _
                               OrElse m.gonderen.IndexOf(aramaMetni, StringComparison.OrdinalIgnoreCase) >= 0)
                    End If
                    If Not aramaEslesti Then Continue For

                    ' Telegram-tarzı tarih ayıracı: yalnızca konuşmanın tarihi değişince bir kez ekle.
                    If Not sonMesajKonusmaTarihi.HasValue OrElse
                        sonMesajKonusmaTarihi.Value.Date <> m.tarih.Date Then
                        labeltarihekle(m.tarih)
                        sonMesajKonusmaTarihi = m.tarih.Date
                    End If

                    If ilkSayfaGorunuyor AndAlso Not sohbetBaslangiciEklendi AndAlso m.mesajid = enEskiGosterilenMesajId Then
                        flowMessage.Controls.Add(CreateConversationStartNotice())
                        sohbetBaslangiciEklendi = True
                    End If

                    If okunmamisMesajId > 0 AndAlso m.mesajid = okunmamisMesajId Then

                        flowMessage.Controls.Add(CreateNewMessagesSeparator())
                    End If

                    Dim benimMesajim As Boolean = (m.gonderen = kullaniciAdim)

                    If m.mesajtipi = "file" Then

                        ' Dosya mesajları özel arayüz
                        AddFileMessage(m.mesajid, m.mesaj, m.tarih, benimMesajim, m.dosyayolu)
                        ' File and poll bubbles break a run of messages from one sender, so the
                        ' next group text message shows its sender as the first of a new run.
                        sonCizilenGonderen = Nothing
                    ElseIf String.Equals(m.mesajtipi, "poll", StringComparison.OrdinalIgnoreCase) Then

                        AddPollMessage(m)
                        sonCizilenGonderen = Nothing
                    Else

                        ' Normal metin
                        Dim icerik As String = m.mesaj


                        If Not String.IsNullOrEmpty(m.duzenlenmismesaj) Then
                            icerik = m.duzenlenmismesaj
                        End If

                        If m.duzenlendi Then
                            icerik &= " (düzenlendi)"
                        End If

                        If m.silindi Then icerik = "Bu mesaj silindi"

                        ' Grup sohbetlerinde mesajın başına gönderenin adı eklenir; başka bir üyenin
                        ' ardışık mesaj dizisinin ilk mesajı ayrıca işaretlenir.
                        Dim baloncukIcerigi As String = If(grupSohbeti, GetDisplayName(m.gonderen) & ": " & icerik, icerik)
                        Dim ilkDiziMesajiMi As Boolean = grupSohbeti AndAlso
                                                         Not benimMesajim AndAlso
                                                         Not String.Equals(sonCizilenGonderen, m.gonderen, StringComparison.OrdinalIgnoreCase)

                        AddMessage(m.mesajid, baloncukIcerigi, m.tarih, benimMesajim, m.okundu, m.okunmatarihi, m.okuyanlar, grupSohbeti, ilkDiziMesajiMi)
                        If grupSohbeti Then
                            sonCizilenGonderen = m.gonderen
                        End If

                        ' Sadece kendi mesajlarımız değilse okundu bilgisini topla;
                        ' tek toplu okundu sinyali döngüden sonra gönderilir.
                        If Not benimMesajim Then
                            If m.okuyanlar Is Nothing Then m.okuyanlar = New List(Of String)()

                            If Not m.okuyanlar.Contains(kullaniciAdim) Then
                                toplanmaBekleyenOkuduId.Add(m.mesajid)
                                m.okuyanlar.Add(kullaniciAdim)

                                If Not m.okundu Then
                                    m.okundu = True
                                    m.okunmatarihi = DateTime.Now
                                End If
                            End If

                        End If

                    End If

                Catch ex As Exception

                    Console.WriteLine("[MESAJ RENDER ATLANDI] " & m.mesajid.ToString() & " - " & ex.Message)

                End Try

            Next
        Finally
            ' Finally restores layout and clears the bulk flag even if adding a control throws, so
            ' the panel is not left suspended.
            flowMessage.ResumeLayout(True)
            bulkRenderingMessages = False
        End Try

        ' Kimlerin okuduğunu sunucuya iletmek için tek toplu okundu sinyali gönder.
        If toplanmaBekleyenOkuduId.Count > 0 AndAlso writer IsNot Nothing Then
            ' Ids are de-duplicated and at most 100 go into one READ_BATCH line. For example, 130
            ' collected ids send the first 100.
            QueueProtocolWrite("READ_BATCH|" & String.Join(",", toplanmaBekleyenOkuduId.Distinct().Take(100)), False, Nothing, Nothing)

        End If

        Dim konusmaAltinaKaydirilacak = False

        ' The flag is true only while the viewport is being restored or scrolled here; Finally
        ' clears it before the deferred scroll is scheduled.
        historyViewportRestoring = True
        Try
            If preserveViewportForInitialRender Then
                flowMessage.PerformLayout()
                flowMessage.Visible = flowWasVisible
            End If

            Dim ayniSohbetGorunumuKorunuyor = preserveViewport _
                AndAlso String.Equals(oncekiAktifSohbet, hedefKodu, StringComparison.OrdinalIgnoreCase)
            ' The saved anchor is restored only when a refresh with no sender redraws the same
            ' conversation and an anchor was captured. Every other path scrolls to the bottom now
            ' and asks for another scroll after layout.
            If ayniSohbetGorunumuKorunuyor AndAlso anchorMessageId > 0 Then
                RestoreConversationViewportAnchor(anchorMessageId, anchorOffset)
            ElseIf Not (ayniSohbetGorunumuKorunuyor AndAlso Not isNearBottom) OrElse anchorMessageId <= 0 Then
                ScrollConversationToBottomNow()
                konusmaAltinaKaydirilacak = True
            End If
        Finally
            historyViewportRestoring = False
        End Try
        If konusmaAltinaKaydirilacak Then
            ScheduleConversationScrollToBottom()
        End If

        UpdatePinnedMessageBar()
    End Sub

    Private Sub labeltarihekle(tarih As Date)
        ' The modern layout uses its own separator control. Otherwise a label is added whose Tag
        ' is "DATE_SEPARATOR|" followed by the date in yyyy-MM-dd form.
        If modernRoot IsNot Nothing Then
            flowMessage.Controls.Add(CreateDateSeparator(tarih))
            Return
        End If

        Dim labeltarih As New DevExpress.XtraEditors.LabelControl With {
            .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical,
            .BackColor = Color.FromArgb(238, 242, 247),
            .ForeColor = Color.FromArgb(102, 117, 138),
            .Padding = New Padding(12, 5, 12, 5),
            .Margin = New Padding(0, 7, 0, 10),
            .Text = GetDateSeparatorLabel(tarih),
            .Tag = "DATE_SEPARATOR|" & tarih.ToString("yyyy-MM-dd")
        }
        labeltarih.Appearance.TextOptions.HAlignment = HorzAlignment.Center

        flowMessage.Controls.Add(labeltarih)
    End Sub

    ''' <summary>
    ''' The bar is created hidden inside panel1. Its position is left to UpdateComposerLayout, which
    ''' runs now and again on each panel resize.
    ''' </summary>
    Private Sub BuildPendingAttachmentBar()
        pendingAttachmentBar = New DevExpress.XtraEditors.PanelControl With {
            .Parent = panel1,
            .Visible = False,
            .Height = 44,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        }
        pendingAttachmentBar.Appearance.BackColor = ArayuzTemasi.PrimarySoft
        pendingAttachmentBar.Appearance.Options.UseBackColor = True

        pendingAttachmentIcon = New DevExpress.XtraEditors.LabelControl With {
            .Parent = pendingAttachmentBar,
            .Location = New Point(12, 10),
            .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None,
            .Size = New Size(28, 24),
            .Text = "📎"
        }
        pendingAttachmentIcon.Appearance.Font = New Font("Segoe UI Emoji", 14.0!)
        pendingAttachmentIcon.Appearance.Options.UseFont = True

        pendingAttachmentName = New DevExpress.XtraEditors.LabelControl With {
            .Parent = pendingAttachmentBar,
            .Location = New Point(46, 6),
            .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None,
            .Size = New Size(420, 19)
        }
        pendingAttachmentName.Appearance.Font = New Font("Segoe UI Semibold", 9.3!, FontStyle.Bold)
        pendingAttachmentName.Appearance.ForeColor = ArayuzTemasi.TextStrong
        pendingAttachmentName.Appearance.Options.UseFont = True
        pendingAttachmentName.Appearance.Options.UseForeColor = True

        pendingAttachmentMeta = New DevExpress.XtraEditors.LabelControl With {
            .Parent = pendingAttachmentBar,
            .Location = New Point(46, 24),
            .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None,
            .Size = New Size(420, 16),
            .Text = "Göndermek için gönder düğmesine basın"
        }
        pendingAttachmentMeta.Appearance.Font = New Font("Segoe UI", 8.2!)
        pendingAttachmentMeta.Appearance.ForeColor = ArayuzTemasi.TextMuted
        pendingAttachmentMeta.Appearance.Options.UseFont = True
        pendingAttachmentMeta.Appearance.Options.UseForeColor = True

        pendingAttachmentRemoveButton = New DevExpress.XtraEditors.SimpleButton With {
            .Parent = pendingAttachmentBar,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .Size = New Size(34, 32),
            .Text = "×",
            .ToolTip = "Seçili dosyayı kaldır",
            .PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light
        }
        pendingAttachmentRemoveButton.Appearance.Font = New Font("Segoe UI", 15.0!, FontStyle.Regular)
        pendingAttachmentRemoveButton.Appearance.ForeColor = Color.FromArgb(100, 116, 139)
        pendingAttachmentRemoveButton.Appearance.Options.UseFont = True
        pendingAttachmentRemoveButton.Appearance.Options.UseForeColor = True
        ' While a send is in progress, the button only cancels that send; the attachment is
        ' cleared only when nothing is being sent.
        AddHandler pendingAttachmentRemoveButton.Click, Sub(sender, args)
                                                            If sendingAttachment AndAlso attachmentCancellation IsNot Nothing Then
                                                                attachmentCancellation.Cancel()
                                                            Else
                                                                ClearPendingAttachment()
                                                            End If
                                                        End Sub

        pendingAttachmentProgress = New DevExpress.XtraEditors.ProgressBarControl With {
            .Parent = pendingAttachmentBar,
            .Location = New Point(46, 37),
            .Size = New Size(420, 4),
            .Visible = False
        }
        pendingAttachmentProgress.Properties.Minimum = 0
        ' The progress range is 0 to 100.
        pendingAttachmentProgress.Properties.Maximum = 100
        pendingAttachmentProgress.Properties.ShowTitle = False
        pendingAttachmentProgress.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder

        ' Komposer alanı yeniden boyutlandıkça bekleyen ek barının düzenini güncelle.
        AddHandler panel1.Resize, Sub(sender, args) UpdateComposerLayout()
        UpdateComposerLayout()
    End Sub

End Class
