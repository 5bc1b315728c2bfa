' Extends the chat form with two features: a per-message delivery and read report, and '@' mention
' autocomplete in group conversations. For the report, the message context menu gets an extra item
' that is shown only for the user's own undeleted messages. Clicking it records the message id and
' queues a GET_MESSAGE_INFO request. The reply packet is parsed into per-user delivery records and
' shown in a modal FrmMesajBilgisi dialog. For mentions, composer text and key events drive a
' floating list of group members that is filtered by the text typed after the last '@' before the
' caret.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports DevExpress.XtraEditors

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Inserted into mesajMenusu by BuildMessageInfoFeature; its Visible and Enabled flags are
    ''' recomputed every time that menu opens.
    ''' </summary>
    Private mesajBilgisiMenuItem As DxMenuOgesi
    ''' <summary>
    ''' Id of the message whose info request is outstanding; 0 means none. MesajBilgisiPaketiniIsle
    ''' uses it to drop replies for other ids, and clears it once a reply or error is handled.
    ''' </summary>
    Private bekleyenMesajBilgisiId As Integer
    Private mentionPopup As ListBoxControl
    ''' <summary>
    ''' Position of the '@' that starts the current mention in txtMessage.Text, refreshed on every
    ''' qualifying text change.
    ''' </summary>
    Private mentionStartIndex As Integer
    ''' <summary>
    ''' While True, MentionTextChanged returns at once and leaves the popup untouched.
    ''' </summary>
    Private mentionUpdating As Boolean
    Private calendarButton As SimpleButton
    Private folderMenuItem As DxMenuOgesi
    Private activeConversationFolder As String
    Private calendarMenuItem As DxMenuOgesi
    Private openLinkMenuItem As DxMenuOgesi
    Private ReadOnly anketDurumlari As Dictionary(Of Integer, AnketDurumu)
    Private ReadOnly anketDurumuIstenenMesajlar As HashSet(Of Integer)
    Private anketProtokoluKullanilabilir As Boolean
    Private anketSunucuSurumu As String
    Private kullaniciAdim As String
    Dim client As System.Net.Sockets.TcpClient
    Dim reader As System.IO.StreamReader
    Dim writer As System.IO.StreamWriter
    Private ReadOnly protocolWriteQueueLock As Object
    Dim protocolWriteTail As Task

    Dim seciliMesajId As Integer

    Private ReadOnly sessionToken As String
    Private ReadOnly currentDisplayName As String
    Private ReadOnly uygulamaOmrunuYonetir As Boolean
    Private ReadOnly kullaniciProfilleri As Dictionary(Of String, KullaniciProfilBilgisi)
    Private ReadOnly tamProfiliYuklenenKullanicilar As HashSet(Of String)
    Private grupMetaBilgileri As Dictionary(Of String, Tuple(Of String, Date))
    Private grupUyeBilgileri As Dictionary(Of String, String)
    Private grupYetkiServisi As GrupYetkiServisi
    Private ReadOnly grupFotograflari As Dictionary(Of String, Byte())
    Private ReadOnly grupTipleri As Dictionary(Of String, String)
    Private menuGrupDetay As DevExpress.XtraBars.BarButtonItem
    Private menuUyeEkle As DevExpress.XtraBars.BarButtonItem
    Private menuUyeCikar As DevExpress.XtraBars.BarButtonItem
    Private menuGruptanAyril As DevExpress.XtraBars.BarButtonItem
    Private menuGrupSil As DevExpress.XtraBars.BarButtonItem
    Private menuYoneticiYap As DevExpress.XtraBars.BarButtonItem
    Private menuYoneticiligiKaldir As DevExpress.XtraBars.BarButtonItem
    Private menuYoneticiMesajIzni As DevExpress.XtraBars.BarButtonItem
    Dim tumMesajgecmisi As List(Of Mesaj)
    Private ReadOnly knownMessageIds As HashSet(Of Integer)
    Private ReadOnly messagesById As Dictionary(Of Integer, Mesaj)
    Dim kayitliKullanicilar As List(Of String)
    Dim benimgruplarim As List(Of String)
    Private gruplistesi As List(Of String)
    Private ReadOnly grupAdlari As Dictionary(Of String, String)
    Dim durumServisi As SohbetDurumServisi
    Dim presenceTimer As System.Windows.Forms.Timer
    Dim typingTimer As System.Windows.Forms.Timer
    Dim yazmaDurumServisi As SohbetYazmaDurumServisi
    Dim aktifsohbetkullanicisi As String
    Private lblyaziyor As DevExpress.XtraEditors.LabelControl
    Private dahaOnceGoruntulenenGruplar As HashSet(Of String)
    Private ReadOnly cikarildigimGruplar As HashSet(Of String)
    Dim okunmamisMesajServisi As OkunmamisMesajServisi
    Private activeConversationFilter As ConversationListFilter
    Private sohbetDurumDeposu As SohbetDurumDeposu
    Private sohbetSiralamasiServisi As SohbetSiralamasiServisi
    Private taslakYukleniyor As Boolean
    Private ReadOnly bekleyenGrupOlusturmaKisiDurumu As Dictionary(Of String, Tuple(Of Boolean, Boolean, Integer))
    Private sohbetListesiMenu As DxAcilirMenu
    Private yeniSohbetMenu As DxAcilirMenu
    Private kisiEkleMenuItem As DxMenuOgesi
    Private grupOlusturMenuItem As DxMenuOgesi
    Private favoriMenuItem As DxMenuOgesi
    Private muteMenuItem As DxMenuOgesi
    Private mentionsMenuItem As DxMenuOgesi
    Private filesMenuItem As DxMenuOgesi
    Private sohbetSilAyirici As DxMenuAyirici
    Private sohbetiTemizleMenuItem As DxMenuOgesi
    Private sohbetiKaldirMenuItem As DxMenuOgesi
    Private adminSummaryMenuItem As DxMenuOgesi
    Private ReadOnly bekleyenSohbetTemizlemeSilmeModu As Dictionary(Of String, Boolean)
    Dim sagTikSohbetAnahtari As String
    Private sohbetSecimOlayiniBastir As Boolean
    Private conversationListRefreshTimer As System.Windows.Forms.Timer
    Private aktifSohbetCanliYenilemeZamanlayicisi As System.Windows.Forms.Timer
    Private aktifSohbetCanliYenilemeGondereni As String
    Private aktifSohbetCanliYenilemeAlicisi As String
    Private initialRosterFallbackTimer As System.Windows.Forms.Timer
    Private initialRosterBatching As Boolean
    Private mesajGecmisiYukleniyor As Boolean
    Private Const MaximumRenderedMessages As Integer = 120
    Private Const HistoryLoadThreshold As Integer = 140
    Private Const MaximumOutgoingQueueSize As Integer = 100
    Private Const ProtocolVersion As Integer = 2
    Dim gidenMesajKuyrugu As GidenMesajKuyrukServisi
    Dim outgoingMessageWriteInProgress As Boolean
    Dim reconnectAttempt As Integer
    Private ReadOnly clientInstanceId As String
    Dim replyToMessageId As Integer?
    Private ReadOnly selectedMessageIds As HashSet(Of Integer)
    Private isSelectionMode As Boolean
    Private selectionActionBar As DevExpress.XtraEditors.PanelControl
    Private selectionCountLabel As DevExpress.XtraEditors.LabelControl
    Private selectionDeleteButton As DevExpress.XtraEditors.SimpleButton
    Private announcementRestrictionContent As DevExpress.XtraEditors.HtmlContentControl
    Private pinnedMessageBar As DevExpress.XtraEditors.PanelControl
    Private pinnedAvatar As DevExpress.XtraEditors.PictureEdit
    Private pinnedSenderLabel As DevExpress.XtraEditors.LabelControl
    Private pinnedPreviewLabel As DevExpress.XtraEditors.LabelControl
    Private pinnedCounterLabel As DevExpress.XtraEditors.LabelControl
    Private pendingAttachmentBar As DevExpress.XtraEditors.PanelControl
    Private pendingAttachmentIcon As DevExpress.XtraEditors.LabelControl
    Private pendingAttachmentName As DevExpress.XtraEditors.LabelControl
    Private pendingAttachmentMeta As DevExpress.XtraEditors.LabelControl
    Private pendingAttachmentRemoveButton As DevExpress.XtraEditors.SimpleButton
    Private pendingAttachmentProgress As DevExpress.XtraEditors.ProgressBarControl
    Private replyComposerBar As DevExpress.XtraEditors.PanelControl
    Private replyComposerSender As DevExpress.XtraEditors.LabelControl
    Private replyComposerPreview As DevExpress.XtraEditors.LabelControl
    Private replyComposerClose As DevExpress.XtraEditors.SimpleButton
    Dim pendingAttachmentPath As String
    Dim sendingAttachment As Boolean
    Dim updatingComposerLayout As Boolean
    Dim attachmentCancellation As Threading.CancellationTokenSource
    Dim activePinnedMessageIndex As Integer
    Private ReadOnly pinnedMessages As List(Of Mesaj)
    Private ReadOnly serverSearchResults As List(Of Mesaj)
    Private ReadOnly conversationSearchResults As List(Of Mesaj)
    Private messageSearchTimer As System.Windows.Forms.Timer
    Private conversationSearchTimer As System.Windows.Forms.Timer
    Private reconnectTimer As System.Windows.Forms.Timer
    Private historyWatchdogTimer As System.Windows.Forms.Timer
    Private reconnecting As Boolean
    Private applicationClosing As Boolean
    Private yuklemeBaslatildi As Boolean
    Private entegrasyonKapatiliyor As Boolean
    Private refreshHistoryAfterReconnect As Boolean
    Private Const HistoryRequestTimeoutSeconds As Integer = 12
    Private bildirimToplamaServisi As SohbetBildirimToplamaServisi
    Private notificationLogo As Image
    Private notificationSvgImages As DevExpress.Utils.SvgImageCollection
    Private Const NotificationDebounceMilliseconds As Integer = 1400
    Private Const NotificationMaximumWaitMilliseconds As Integer = 4000
    Private hasAdminAccess As Boolean
    Private replyMenuItem As DxMenuOgesi
    Private pinMenuItem As DxMenuOgesi
    Private forwardMenuItem As DxMenuOgesi
    Private multiSelectMenuItem As DxMenuOgesi
    Private outgoingMessageTimer As System.Windows.Forms.Timer
    Private gecmisDurumServisi As SohbetGecmisDurumServisi
    Private pendingReplyNavigationMessageId As Integer
    Private pendingReplyNavigationTarget As String
    Private pendingReplyNavigationPageCount As Integer
    Private bulkRenderingMessages As Boolean
    Private conversationScrollRequestVersion As Integer
    Private historyLoadingIndicator As DevExpress.XtraEditors.PanelControl
    Private historyLoadingIndicatorLabel As DevExpress.XtraEditors.LabelControl
    Private historyLoadingIndicatorTarget As String
    Private historyViewportRestoring As Boolean
    Private preserveViewportOnNextRefresh As Boolean
    Private historyWindowShiftInProgress As Boolean
    Private historyScrollEvaluationPending As Boolean
    Private conversationFilters As DevExpress.XtraEditors.PanelControl
    Private filterLayout As DevExpress.Utils.Layout.TablePanel
    Private btnFilterAll As DevExpress.XtraEditors.SimpleButton
    Private btnFilterUnread As DevExpress.XtraEditors.SimpleButton
    Private btnFilterFavorites As DevExpress.XtraEditors.SimpleButton
    Private btnFilterGroups As DevExpress.XtraEditors.SimpleButton
    Private btnFilterFolders As DevExpress.XtraEditors.SimpleButton
    Private emptyConversationContent As DevExpress.XtraEditors.HtmlContentControl
    Private chatItems As BindingList(Of ChatListItem)
    Private mesajMenusu As DxAcilirMenu
    Private grupMenusu As DxAcilirMenu
    Private kopyalaToolStripMenuItem As DxMenuOgesi
    Private duzenleToolStripMenuItem As DxMenuOgesi
    Private silToolStripMenuItem As DxMenuOgesi
    Private grubuSilToolStripMenuItem As DxMenuOgesi
    Private gruptanAyrılToolStripMenuItem As DxMenuOgesi
    Private grupDetaylarıToolStripMenuItem As DxMenuOgesi
    Private uyeEkleToolStripMenuItem As DxMenuOgesi
    Private uyeCikarToolStripMenuItem As DxMenuOgesi

    ''' <summary>
    ''' Win32 call that flashes the window's caption and taskbar button once; bInvert selects
    ''' between toggling and restoring the flash state.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FlashWindow")>
    Private Shared Function FlashWindow(hWnd As IntPtr, bInvert As Boolean) As Boolean
    End Function

    ''' <summary>
    ''' Win32 call that fills the structure with the tick count of the last keyboard or mouse input.
    ''' The caller must set the structure's size field before the call, and the struct is passed
    ''' ByRef so the result comes back into it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetLastInputInfo")>
    Private Shared Function GetLastInputInfo(ByRef info As LASTINPUTINFO) As Boolean
    End Function

    ''' <summary>
    ''' Shared ReadOnly values are read from configuration once, when the type is first initialized.
    ''' An unset support user code yields an empty string.
    ''' </summary>
    Private Shared ReadOnly TECHNICAL_SUPPORT_USER_CODE As String =
        GetConfiguredText("TechnicalSupportUserCode", String.Empty)

    Private Shared ReadOnly TECHNICAL_SUPPORT_DISPLAY_NAME As String =
        GetConfiguredText("TechnicalSupportDisplayName", "Obredex Tech Destek Ekibi")

    ''' <summary>
    ''' Defaults to False when the setting is absent.
    ''' </summary>
    Private Shared ReadOnly TECHNICAL_SUPPORT_VISIBLE As Boolean =
        GetConfiguredBoolean("TechnicalSupportVisible", False)

    ''' <summary>
    ''' Must run after mesajMenusu is built. The insert position is capped at the current item
    ''' count: with 4 items the new entry lands at index 4, the end; with 10 items it goes in at
    ''' index 6.
    ''' </summary>
    Private Sub BuildMessageInfoFeature()
        mesajBilgisiMenuItem = New DxMenuOgesi("Mesaj bilgisi")
        AddHandler mesajBilgisiMenuItem.Click, AddressOf MesajBilgisiMenu_Click
        Dim menuInsertIndex As Integer = Math.Min(6, mesajMenusu.Items.Count)
        mesajMenusu.Items.Insert(menuInsertIndex, mesajBilgisiMenuItem)
        AddHandler mesajMenusu.Opening, AddressOf MesajBilgisiMenu_Opening
    End Sub

    ''' <summary>
    ''' Recomputes the item's state each time the menu opens, because the selected message and the
    ''' connection can change between openings. The sender comparison ignores case.
    ''' </summary>
    Private Sub MesajBilgisiMenu_Opening(sender As Object, e As CancelEventArgs)
        If mesajBilgisiMenuItem Is Nothing Then Return
        Dim selectedMessage = GetCachedMessage(seciliMesajId)
        ' isOwnMessage is False whenever selectedMessage is Nothing, so the AndAlso on the next
        ' line never reads silindi from a null reference.
        Dim isOwnMessage = selectedMessage IsNot Nothing AndAlso selectedMessage.gonderen.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase)
        mesajBilgisiMenuItem.Visible = isOwnMessage AndAlso Not selectedMessage.silindi
        ' Disabled but still visible when writer is Nothing, meaning there is no server connection
        ' to send the request on.
        mesajBilgisiMenuItem.Enabled = mesajBilgisiMenuItem.Visible AndAlso writer IsNot Nothing
    End Sub

    ''' <summary>
    ''' Repeats the opening checks, since the selection or the message state may have changed after
    ''' the menu was shown.
    ''' </summary>
    Private Sub MesajBilgisiMenu_Click(sender As Object, e As EventArgs)
        Dim selectedMessage = GetCachedMessage(seciliMesajId)
        If selectedMessage Is Nothing OrElse selectedMessage.silindi OrElse Not selectedMessage.gonderen.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) Then Return
        If writer Is Nothing Then
            XtraMessageBox.Show("Sunucu bağlantısı yok. Mesaj bilgisi yüklenemedi.", "Mesaj bilgisi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Set before the request is queued, so the reply handler can match the incoming
        ' MESSAGE_INFO id against it.
        bekleyenMesajBilgisiId = selectedMessage.mesajid
        QueueProtocolWrite("GET_MESSAGE_INFO|" & selectedMessage.mesajid.ToString(), False, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Returns True when the packet belongs to this feature, including malformed or stale info
    ''' packets, which are dropped silently. Returns False for any other packet so the caller can
    ''' pass it to other handlers.
    ''' </summary>
    Private Function MesajBilgisiPaketiniIsle(packet As String) As Boolean
        If packet.StartsWith("MESSAGE_INFO_ERROR|", StringComparison.Ordinal) Then
            ' A split limit of 3 keeps any '|' inside the error text: "MESSAGE_INFO_ERROR|7|a|b"
            ' gives parts(2) = "a|b". An error clears the pending id whatever message it refers
            ' to.
            Dim errorParts = packet.Split({"|"c}, 3)
            Dim errorMessage = If(errorParts.Length > 2, DecodeProtocolField(errorParts(2)), "Mesaj bilgisi yüklenemedi.")
            bekleyenMesajBilgisiId = 0
            XtraMessageBox.Show(errorMessage, "Mesaj bilgisi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return True
        End If

        If Not packet.StartsWith("MESSAGE_INFO|", StringComparison.Ordinal) Then Return False

        ' Expected layout is MESSAGE_INFO|id|ownFlag|sentValue|deliveries. The limit of 5 keeps
        ' the whole delivery list in parts(4) even if it contains '|'.
        Dim parts = packet.Split({"|"c}, 5)
        Dim messageId As Integer
        Dim ownMessage As Boolean
        Dim sentMilliseconds As Long
        ' A packet with too few fields or unparsable numbers is consumed without a dialog, and the
        ' pending id stays set.
        If parts.Length < 4 OrElse Not Integer.TryParse(parts(1), messageId) OrElse Not Boolean.TryParse(parts(2), ownMessage) OrElse Not Long.TryParse(parts(3), sentMilliseconds) Then Return True
        ' A reply for a different message than the one requested is ignored. When nothing is
        ' pending (0), any id is accepted.
        If bekleyenMesajBilgisiId > 0 AndAlso messageId <> bekleyenMesajBilgisiId Then Return True
        bekleyenMesajBilgisiId = 0

        Dim deliveries As New List(Of MesajTeslimBilgisi)
        Dim deliveryField = If(parts.Length > 4, parts(4), String.Empty)
        If Not String.IsNullOrWhiteSpace(deliveryField) Then
            ' Entries are separated by ';' and each has the form user,delivered,read. Blank
            ' entries, entries with fewer than three fields, and entries whose decoded user code
            ' is blank are all skipped.
            For Each item In deliveryField.Split(";"c)
                If String.IsNullOrWhiteSpace(item) Then Continue For
                Dim itemParts = item.Split(","c)
                If itemParts.Length < 3 Then Continue For
                Dim userCode = DecodeProtocolField(itemParts(0))
                If String.IsNullOrWhiteSpace(userCode) Then Continue For
                Dim deliveredRaw As Long
                Dim readRaw As Long
                ' A failed parse leaves the value at 0, which the checks below treat as not yet
                ' delivered or not yet read.
                Long.TryParse(itemParts(1), deliveredRaw)
                Long.TryParse(itemParts(2), readRaw)
                Dim delivery As New MesajTeslimBilgisi With {
                    .KullaniciKodu = userCode,
                    .GorunenAd = GetDisplayName(userCode)
                }
                ' The Date(Long, Kind) constructor reads the number as 100-nanosecond ticks, and
                ' the dates are marked Local. A value of 0 or below leaves the date unset; a value
                ' above Date.MaxValue.Ticks throws.
                If deliveredRaw > 0L Then delivery.TeslimTarihi = New Date(deliveredRaw, DateTimeKind.Local)
                If readRaw > 0L Then delivery.OkunmaTarihi = New Date(readRaw, DateTimeKind.Local)
                deliveries.Add(delivery)
            Next
        End If

        ' The preview text comes from the local message cache only. A message not in the cache is
        ' shown with the generic "Mesaj" label.
        Dim cachedMessage = GetCachedMessage(messageId)
        Dim messageText As String = "Mesaj"
        If cachedMessage IsNot Nothing Then
            If cachedMessage.silindi Then
                messageText = "Mesaj silindi"
            ElseIf String.Equals(cachedMessage.mesajtipi, "file", StringComparison.OrdinalIgnoreCase) Then
                messageText = "Dosya · " & If(String.IsNullOrWhiteSpace(cachedMessage.mesaj), "Ek", cachedMessage.mesaj)
            ElseIf String.Equals(cachedMessage.mesajtipi, "poll", StringComparison.OrdinalIgnoreCase) Then
                messageText = "Anket · " & If(cachedMessage.mesaj, String.Empty)
            Else
                ' For ordinary messages, edited text is preferred only when the edit flag is set
                ' and the edited text is not blank; otherwise the original text is used.
                messageText = If(cachedMessage.duzenlendi AndAlso Not String.IsNullOrWhiteSpace(cachedMessage.duzenlenmismesaj), cachedMessage.duzenlenmismesaj, cachedMessage.mesaj)
            End If
        End If

        ' Read with the same tick interpretation as the delivery dates; a value of 0 gives
        ' Date.MinValue.
        Dim sentAt = New Date(sentMilliseconds, DateTimeKind.Local)
        ' Shown modally over this form; the Using block disposes the dialog once it closes.
        Using infoForm As New FrmMesajBilgisi(ownMessage, messageText, sentAt, deliveries)
            infoForm.ShowDialog(Me)
        End Using
        Return True
    End Function

#Region "Etiket, Klasör, Takvim ve Link"

    ''' <summary>
    ''' Exposes the folder map owned by sohbetDurumDeposu, so sohbetDurumDeposu must already be
    ''' assigned before this property is read.
    ''' </summary>
    Private ReadOnly Property sohbetKlasorleri As Dictionary(Of String, HashSet(Of String))
        Get
            Return sohbetDurumDeposu.Klasorler
        End Get
    End Property

    ''' <summary>
    ''' Runs the four feature builders in a fixed order; each one attaches its own controls and
    ''' handlers to the existing form.
    ''' </summary>
    Private Sub BuildCorporateFeatures()
        BuildMentionAutocomplete()
        BuildCalendarButton()
        BuildFolderFeatures()
        BuildCalendarAndLinkActions()
    End Sub

    ''' <summary>
    ''' The popup is a hidden child of the form rather than of txtMessage, so it can float over
    ''' other controls. PositionMentionPopup places it in the form's client coordinates.
    ''' </summary>
    Private Sub BuildMentionAutocomplete()
        mentionPopup = New ListBoxControl() With {
            .Parent = Me,
            .Visible = False,
            .Size = New Size(330, 190),
            .ItemHeight = 34,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        }

        mentionPopup.Appearance.BackColor = Color.White
        mentionPopup.Appearance.ForeColor = Color.FromArgb(30, 41, 59)
        mentionPopup.Appearance.Font = New Font("Segoe UI", 9.2F)
        mentionPopup.Appearance.Options.UseBackColor = True
        mentionPopup.Appearance.Options.UseForeColor = True
        mentionPopup.Appearance.Options.UseFont = True

        AddHandler mentionPopup.MouseClick, AddressOf MentionPopup_MouseClick
        AddHandler txtMessage.TextChanged, AddressOf MentionTextChanged
        AddHandler txtMessage.KeyDown, AddressOf MentionTextKeyDown
        ' Switching to another conversation hides any open suggestion list.
        AddHandler lstusers.SelectedIndexChanged, Sub() HideMentionPopup()
        ' The check is deferred with BeginInvoke so it runs after focus has settled. Moving focus
        ' from the text box into the popup then keeps the popup open. BeginInvoke needs a window
        ' handle, hence the IsHandleCreated guard.
        AddHandler txtMessage.Leave, Sub()
                                         If IsHandleCreated Then
                                             BeginInvoke(New Action(Sub()
                                                                        If mentionPopup IsNot Nothing AndAlso Not mentionPopup.Focused AndAlso Not txtMessage.Focused Then
                                                                            HideMentionPopup()
                                                                        End If
                                                                    End Sub))
                                         End If
                                     End Sub
    End Sub

    ''' <summary>
    ''' Mentions are offered only when the active conversation key starts with "GRP_"; in any other
    ''' conversation the popup is hidden.
    ''' </summary>
    Private Sub MentionTextChanged(sender As Object, e As EventArgs)
        If mentionUpdating OrElse txtMessage Is Nothing OrElse String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then Return
        If Not aktifsohbetkullanicisi.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
            HideMentionPopup()
            Return
        End If

        ' Clamps the caret into the range 0 to the text length, so the Substring below cannot go
        ' out of range.
        Dim caret = Math.Max(0, Math.Min(txtMessage.SelectionStart, txtMessage.Text.Length))
        Dim beforeCaret = txtMessage.Text.Substring(0, caret)
        ' Only the last '@' before the caret counts. In "hi @a @bo" with the caret at the end,
        ' atIndex is 6 and the query is "bo".
        Dim atIndex = beforeCaret.LastIndexOf("@"c)
        If atIndex < 0 Then
            HideMentionPopup()
            Return
        End If
        ' An '@' directly after a letter, digit or underscore, as in "name@host", is treated as
        ' ordinary text and not as a mention.
        If atIndex > 0 Then
            Dim previous = beforeCaret(atIndex - 1)
            If Char.IsLetterOrDigit(previous) OrElse previous = "_"c Then
                HideMentionPopup()
                Return
            End If
        End If

        Dim query = beforeCaret.Substring(atIndex + 1)
        ' Whitespace, a comma or a semicolon after the '@', or a query longer than 40 characters,
        ' ends the mention. "@ay" keeps the popup open; "@ay b" hides it.
        If query.IndexOfAny({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, ","c, ";"c}) >= 0 OrElse query.Length > 40 Then
            HideMentionPopup()
            Return
        End If

        mentionStartIndex = atIndex
        Dim candidates = GetMentionCandidates(query)
        mentionPopup.BeginUpdate()
        mentionPopup.Items.Clear()
        ' At most eight suggestions are listed, in the order GetMentionCandidates returns them.
        For Each candidate In candidates.Take(8)
            mentionPopup.Items.Add(candidate)
        Next
        mentionPopup.EndUpdate()

        If mentionPopup.ItemCount = 0 Then
            HideMentionPopup()
            Return
        End If

        ' The first suggestion is preselected, so Tab or Enter inserts it without any arrow
        ' navigation.
        mentionPopup.SelectedIndex = 0
        PositionMentionPopup()
        mentionPopup.Visible = True
        mentionPopup.BringToFront()
    End Sub

    ''' <summary>
    ''' Members come from the comma-separated string stored for the group in grupUyeBilgileri. A
    ''' missing key or an empty string gives no members, and duplicate codes are merged ignoring
    ''' case.
    ''' </summary>
    Private Function GetMentionCandidates(query As String) As List(Of MentionAdayi)
        Dim results As New List(Of MentionAdayi)()
        Dim groupKey As String = aktifsohbetkullanicisi
        Dim members As String = String.Empty
        grupUyeBilgileri.TryGetValue(groupKey, members)

        Dim uniqueMembers = (If(members, String.Empty).Split({","c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(value) value.Trim()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            Distinct(StringComparer.OrdinalIgnoreCase))

        ' The "herkes" entry, which tags all members, is offered only when grupYetkiServisi
        ' reports the current user as an admin or founder of the group.
        If grupYetkiServisi IsNot Nothing AndAlso grupYetkiServisi.YoneticiVeyaKurucuMu(groupKey, kullaniciAdim) Then
            results.Add(New MentionAdayi With {
                .Kod = "herkes",
                .GorunenAd = "Herkes",
                .AltBilgi = "Tüm grup üyelerini etiketle"
            })
        End If

        For Each memberCode In uniqueMembers
            ' The current user is never offered as a mention candidate.
            If memberCode.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim profile As KullaniciProfilBilgisi = Nothing
            kullaniciProfilleri.TryGetValue(memberCode, profile)
            Dim displayName = GetDisplayName(memberCode)
            ' AltBilgi falls back to an empty string rather than Nothing, which the IndexOf call
            ' in the filter below relies on.
            Dim detail = If(profile Is Nothing, String.Empty, If(profile.Department, String.Empty))
            results.Add(New MentionAdayi With {
                .Kod = memberCode,
                .GorunenAd = displayName,
                .AltBilgi = detail
            })
        Next

        query = (If(query, String.Empty)).Trim()
        If query.Length > 0 Then
            ' A candidate is kept if the query appears anywhere in its code, display name or
            ' detail, ignoring case. Query "mu" matches code "mural" and also any member whose
            ' department text contains "mu".
            results = results.Where(Function(item) _
                item.Kod.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 _
                OrElse item.GorunenAd.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0 _
                OrElse item.AltBilgi.IndexOf(query, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
        End If

        ' Places "herkes" first, then sorts the rest by display name.
        Return results.OrderBy(Function(item) If(item.Kod.Equals("herkes", StringComparison.OrdinalIgnoreCase), 0, 1)).ThenBy(Function(item) item.GorunenAd).ToList()
    End Function

    ''' <summary>
    ''' Places the popup 6 pixels above the text box, clamps its top edge to 8, and shifts it left
    ''' if it would overflow the right edge. With a client width of 800, a popup width of 330 and x
    ''' = 600, the right edge 930 exceeds 792, so x becomes 462.
    ''' </summary>
    Private Sub PositionMentionPopup()
        If mentionPopup Is Nothing OrElse txtMessage Is Nothing OrElse Not txtMessage.IsHandleCreated Then Return
        Dim screenPoint = txtMessage.PointToScreen(New Point(0, 0))
        Dim clientPoint = PointToClient(screenPoint)
        Dim x = clientPoint.X
        Dim y = clientPoint.Y - mentionPopup.Height - 6
        If y < 8 Then y = 8
        If x + mentionPopup.Width > ClientSize.Width - 8 Then
            x = Math.Max(8, ClientSize.Width - mentionPopup.Width - 8)
        End If
        mentionPopup.Location = New Point(x, y)
    End Sub

    ''' <summary>
    ''' Acts only while the popup is visible and has items. Ctrl+Enter is passed through untouched
    ''' so other handlers still receive it.
    ''' </summary>
    Private Sub MentionTextKeyDown(sender As Object, e As KeyEventArgs)
        If mentionPopup Is Nothing OrElse Not mentionPopup.Visible OrElse mentionPopup.ItemCount = 0 Then Return
        If e.Control AndAlso e.KeyCode = Keys.Enter Then Return

        Select Case e.KeyCode
            Case Keys.Down
                ' Arrow keys move the selection but clamp at the first and last items instead of
                ' wrapping.
                mentionPopup.SelectedIndex = Math.Min(mentionPopup.ItemCount - 1, mentionPopup.SelectedIndex + 1)
            Case Keys.Up
                mentionPopup.SelectedIndex = Math.Max(0, mentionPopup.SelectedIndex - 1)
            Case Keys.Tab, Keys.Enter
                InsertSelectedMention()
            Case Keys.Escape
                HideMentionPopup()
            ' Any other key returns before the handled flags are set, so normal typing reaches the
            ' text box and re-triggers MentionTextChanged.
            Case Else
                Return
        End Select

        ' SuppressKeyPress keeps Tab and Enter from also inserting a character or moving focus
        ' after the mention is inserted.
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' A left click first selects the clicked row in the list, then inserts that selected
    ''' candidate.
    ''' </summary>
    Private Sub MentionPopup_MouseClick(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            InsertSelectedMention()
        End If
    End Sub

#End Region
End Class
