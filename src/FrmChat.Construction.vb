' Builds the chat form and covers its poll traffic, its handling of server packets and its
' technical-support contact. Poll commands (state request, vote, close) are each written as one
' line to the shared `writer` while holding a lock on that writer. A failed write is logged, and
' votes and closes also show a message box. Incoming packets go through two dispatchers. Each
' returns True when it has consumed a packet, so the caller can try other handlers when it gets
' False. Most collections the form reads are reached through setter-less properties that return
' the collections held by the services. The constructor must run in order: set the fields, call
' InitializeComponent, build and theme the UI, create the services using the user identity, then
' load the profiles and wire the menus.
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports System.Runtime.CompilerServices
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports System.Drawing
Imports DevExpress.XtraEditors.Repository
Imports System.Configuration
Imports System.Linq
Imports System.Media

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Returns a placeholder card that is shown for a poll until its options arrive. The card is at
    ''' least 470 wide, otherwise the list's client width minus 72. For example, a client width of
    ''' 600 gives 528. Both the card and the inner bubble carry the message id in Tag.
    ''' </summary>
    Private Function CreatePollLoadingCard(message As Mesaj) As Control
        Dim card = New DevExpress.XtraEditors.PanelControl() With {
            .Width = Math.Max(470, flowMessage.ClientSize.Width - 72),
            .Height = 138,
            .Margin = New Padding(0, 7, 0, 7),
            .BorderStyle = BorderStyles.NoBorder,
            .BackColor = Color.Transparent,
            .Tag = message.mesajid
        }
        ' The 420-wide bubble sits on the right for messages sent by the current user
        ' (case-insensitive match) and on the left at x=10 for others. With a card width of 528,
        ' the right-hand x is 528-430=98. Math.Max keeps x at 10 or more when the card is narrow.
        Dim bubble = New DevExpress.XtraEditors.PanelControl() With {
            .Size = New Size(420, 132),
            .Location = New Point(If(message.gonderen.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase), Math.Max(10, card.Width - 430), 10), 0),
            .BorderStyle = BorderStyles.Simple,
            .BackColor = Color.White,
            .Tag = message.mesajid
        }
        bubble.Appearance.BorderColor = ArayuzTemasi.Border
        bubble.Appearance.Options.UseBorderColor = True
        Dim titleLabel As New DevExpress.XtraEditors.LabelControl With {.Text = "ANKET", .Location = New Point(18, 16)}
        titleLabel.Appearance.Font = New Font("Segoe UI Semibold", 8, FontStyle.Bold)
        titleLabel.Appearance.ForeColor = ArayuzTemasi.Primary
        titleLabel.Appearance.Options.UseFont = True
        titleLabel.Appearance.Options.UseForeColor = True
        ' A blank poll question shows the text "Anket" instead. The label grows only vertically
        ' within its 382 width.
        Dim questionLabel As New DevExpress.XtraEditors.LabelControl With {
            .Text = If(String.IsNullOrWhiteSpace(message.mesaj), "Anket", message.mesaj),
            .Location = New Point(18, 44),
            .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical,
            .Size = New Size(382, 44)
        }
        questionLabel.Appearance.Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)
        questionLabel.Appearance.ForeColor = ArayuzTemasi.TextStrong
        questionLabel.Appearance.Options.UseFont = True
        questionLabel.Appearance.Options.UseForeColor = True
        ' The status line sits at y=100, below the 44-high question area, and tells the user the
        ' options are still loading.
        Dim statusLabel As New DevExpress.XtraEditors.LabelControl With {.Text = "Anket seçenekleri yükleniyor…", .Location = New Point(18, 100)}
        statusLabel.Appearance.Font = New Font("Segoe UI", 8.8F)
        statusLabel.Appearance.ForeColor = ArayuzTemasi.TextMuted
        statusLabel.Appearance.Options.UseFont = True
        statusLabel.Appearance.Options.UseForeColor = True
        bubble.Controls.Add(titleLabel)
        bubble.Controls.Add(questionLabel)
        bubble.Controls.Add(statusLabel)
        card.Controls.Add(bubble)
        Return card
    End Function

    ''' <summary>
    ''' Asks the server for a poll's state. It does nothing without a writer or for ids of zero or
    ''' less. Unless `force` is set, it is also skipped when the poll protocol flag is off or when
    ''' this id was already requested. Forced calls skip both checks but still record the id.
    ''' </summary>
    Private Sub RequestPollState(messageId As Integer, force As Boolean)
        If writer Is Nothing OrElse messageId <= 0 Then Return
        If Not anketProtokoluKullanilabilir AndAlso Not force Then Return
        If Not force AndAlso anketDurumuIstenenMesajlar.Contains(messageId) Then Return

        ' The id is recorded before the write so that repeated calls do not send duplicate
        ' requests while one is in flight.
        anketDurumuIstenenMesajlar.Add(messageId)
        Try
            ' Locking on the writer keeps lines written from different threads from mixing. The
            ' lock covers Flush so each command is sent whole.
            SyncLock writer
                writer.WriteLine(AnketProtokolServisi.DurumIstemeKomutuOlustur(messageId))
                writer.Flush()
            End SyncLock
        Catch ex As Exception
            ' If the write fails, the id is removed again so a later call can retry the request
            ' instead of being treated as already requested.
            anketDurumuIstenenMesajlar.Remove(messageId)
            IstemciTanilamaKaydi.Write("POLL_STATE", ex, messageId.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Sends a vote for the selected option ids. An empty selection sends nothing. A write failure
    ''' is logged under the message id and shown to the user, and nothing is retried.
    ''' </summary>
    Private Sub AnketOyIstendi(sender As Object, e As AnketOyIstegiEventArgs)
        If e Is Nothing OrElse writer Is Nothing OrElse e.SecenekIdleri.Count = 0 Then Return
        Try
            SyncLock writer
                writer.WriteLine(AnketProtokolServisi.OyKomutuOlustur(e.MesajId, e.SecenekIdleri))
                writer.Flush()
            End SyncLock
        Catch ex As Exception
            IstemciTanilamaKaydi.Write("POLL_VOTE", ex, e.MesajId.ToString())
            XtraMessageBox.Show("Oy gönderilemedi. Bağlantınızı kontrol edip tekrar deneyin.", "Anket", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Closes a poll after the user confirms. Any answer other than Yes returns before anything is
    ''' written. Failures are logged and reported the same way as for votes.
    ''' </summary>
    Private Sub AnketKapatIstendi(messageId As Integer)
        If writer Is Nothing Then Return
        If DevExpress.XtraEditors.XtraMessageBox.Show("Bu anketi kapatmak istediğinize emin misiniz? Kapatılan ankette yeni oy kullanılamaz.", "Anketi Kapat", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Try
            SyncLock writer
                writer.WriteLine(AnketProtokolServisi.KapatmaKomutuOlustur(messageId))
                writer.Flush()
            End SyncLock
        Catch ex As Exception
            IstemciTanilamaKaydi.Write("POLL_CLOSE", ex, messageId.ToString())
            XtraMessageBox.Show("Anket kapatılamadı. Bağlantınızı kontrol edip tekrar deneyin.", "Anket", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the open chat when a poll update arrives for a message that is cached and belongs to
    ''' the active conversation. The selection handler is queued with BeginInvoke so it runs on the
    ''' UI thread. Before the window handle exists, nothing is queued.
    ''' </summary>
    Private Sub RefreshActiveConversationForPoll(messageId As Integer)
        Dim message = GetCachedMessage(messageId)
        If message Is Nothing OrElse String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) OrElse Not IsActiveConversation(message.gonderen, message.alici) Then Return
        If IsHandleCreated Then BeginInvoke(New Action(Sub() lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)))
    End Sub

    ''' <summary>
    ''' Handles the general server packets and returns True once one is consumed. PROTOCOL_OK and
    ''' FILE_SIZE are consumed with no action. An unsupported protocol is reported as a server
    ''' error. The checks run in a fixed order: the literal prefixes first, then the
    ''' scheduled-message, poll and message-info handlers, and ERROR last. The first handler that
    ''' accepts a packet wins.
    ''' </summary>
    Private Function TemelSunucuPaketiniIsle(paket As String) As Boolean
        If paket.StartsWith("PROTOCOL_OK|", StringComparison.Ordinal) Then
            Return True
        ElseIf paket.StartsWith("PROTOCOL_UNSUPPORTED|", StringComparison.Ordinal) Then
            HandleServerError("Uygulama protokolü sunucu tarafından desteklenmiyor. Lütfen istemciyi güncelleyin.")
            Return True
        ElseIf paket.StartsWith("FILE_SIZE|", StringComparison.Ordinal) Then
            Return True
        ElseIf PlanliMesajPaketiniIsle(paket) Then
            Return True
        ElseIf AnketSunucuPaketiniIsle(paket) Then
            Return True
        ElseIf MesajBilgisiPaketiniIsle(paket) Then
            Return True
        ElseIf paket.StartsWith("ERROR|", StringComparison.Ordinal) Then
            ' Everything after the prefix becomes the error text, so "ERROR|Yetki yok" shows
            ' "Yetki yok".
            HandleServerError(paket.Substring("ERROR|".Length))
            Return True
        End If

        ' False tells the caller that none of these handlers recognised the packet.
        Return False
    End Function

    ''' <summary>
    ''' Handles the server's replies about outgoing messages. The second '|' field is used as the
    ''' outgoing queue id, and the queue is saved after each change so its stored copy matches.
    ''' </summary>
    Private Function GonderimSonucuPaketiniIsle(paket As String) As Boolean
        If paket.StartsWith("SEND_ACK|", StringComparison.Ordinal) Then
            Dim parcalar = paket.Split("|"c)
            If parcalar.Length >= 2 Then
                gidenMesajKuyrugu.Acknowledge(parcalar(1))
                gidenMesajKuyrugu.Save()
            End If
            ' The queue indicator is refreshed even when the ack carries no id.
            UpdateOutgoingQueueIndicator()
            Return True
        End If

        ' A delivery receipt marks the cached message as delivered and updates its rendered
        ' receipt. A non-numeric id, or one not in the cache, is ignored, but the packet still
        ' counts as handled.
        If paket.StartsWith("DELIVERY_RECEIPT|", StringComparison.Ordinal) Then
            Dim parcalar = paket.Split("|"c)
            Dim receiptMessageId As Integer
            If parcalar.Length >= 2 AndAlso Integer.TryParse(parcalar(1), receiptMessageId) Then
                Dim mesaj = GetCachedMessage(receiptMessageId)
                If mesaj IsNot Nothing Then
                    mesaj.teslimedildi = True
                    UpdateRenderedReadReceipt(mesaj)
                End If
            End If
            Return True
        End If

        ' A retry passes the id to Retry and saves the queue. Unlike an ack, it leaves the
        ' indicator as it is.
        If paket.StartsWith("SEND_RETRY|", StringComparison.Ordinal) Then
            Dim parcalar = paket.Split("|"c)
            If parcalar.Length >= 2 Then
                gidenMesajKuyrugu.Retry(parcalar(1))
                gidenMesajKuyrugu.Save()
            End If
            Return True
        End If

        If paket.StartsWith("SEND_FAILED|", StringComparison.Ordinal) Then
            ' The split is limited to 3 parts so the reason text may itself contain '|'. For
            ' example, "SEND_FAILED|q1|a|b" yields the id "q1" and the reason "a|b".
            Dim parcalar = paket.Split(New Char() {"|"c}, 3)
            If parcalar.Length >= 2 Then
                ' A failed message goes through the same Acknowledge call as a successful send
                ' before the user is told about it.
                gidenMesajKuyrugu.Acknowledge(parcalar(1))
                gidenMesajKuyrugu.Save()
            End If
            ' Shows the server's reason if one was sent, otherwise a default text.
            DevExpress.XtraEditors.XtraMessageBox.Show(If(parcalar.Length > 2, parcalar(2), "Mesaj gönderilemedi."), "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Reads an appSettings value. A missing, empty or whitespace-only value gives the fallback,
    ''' and any other value is trimmed.
    ''' </summary>
    Private Shared Function GetConfiguredText(key As String, fallback As String) As String
        Dim value = ConfigurationManager.AppSettings(key)
        Return If(String.IsNullOrWhiteSpace(value), fallback, value.Trim())
    End Function

    ''' <summary>
    ''' Boolean.TryParse accepts only "true" or "false", ignoring case and surrounding whitespace.
    ''' Anything else, including a missing key or "1", gives the fallback.
    ''' </summary>
    Private Shared Function GetConfiguredBoolean(key As String, fallback As Boolean) As Boolean
        Dim value As Boolean
        Return If(Boolean.TryParse(ConfigurationManager.AppSettings(key), value), value, fallback)
    End Function

    ''' <summary>
    ''' Makes sure the technical-support contact has a profile. It returns False when no support
    ''' code is configured or when the current user is the support account. Otherwise it reuses or
    ''' creates the profile, overwrites its display name, department and title on every call, and
    ''' returns True.
    ''' </summary>
    Private Function EnsureTechnicalSupportProfile() As Boolean
        If String.IsNullOrWhiteSpace(TECHNICAL_SUPPORT_USER_CODE) OrElse TECHNICAL_SUPPORT_USER_CODE.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) Then Return False
        Dim profile As KullaniciProfilBilgisi = Nothing
        If Not kullaniciProfilleri.TryGetValue(TECHNICAL_SUPPORT_USER_CODE, profile) Then
            profile = New KullaniciProfilBilgisi() With {.Code = TECHNICAL_SUPPORT_USER_CODE}
            kullaniciProfilleri(TECHNICAL_SUPPORT_USER_CODE) = profile
        End If

        profile.DisplayName = TECHNICAL_SUPPORT_DISPLAY_NAME
        profile.Department = "Obredex Tech"
        profile.JobTitle = "Teknik Destek"
        Return True
    End Function

    ''' <summary>
    ''' Adds the technical-support entry to the chat list, but only when it is configured to be
    ''' visible. With no support code, the unread count stays 0 and the fixed key
    ''' "__TECHNICAL_SUPPORT__" is used as RawText. The return value of
    ''' EnsureTechnicalSupportProfile is not checked, so the entry is still added when the current
    ''' user is the support account.
    ''' </summary>
    Private Sub AddTechnicalSupportFrontItem()
        If Not TECHNICAL_SUPPORT_VISIBLE Then Return
        Dim unreadCount As Integer
        If Not String.IsNullOrWhiteSpace(TECHNICAL_SUPPORT_USER_CODE) Then
            EnsureTechnicalSupportProfile()
            unreadCount = okunmamisMesajServisi.SayiyiGetir(TECHNICAL_SUPPORT_USER_CODE)
        End If
        chatItems.Add(New ChatListItem() With {
            .RawText = If(String.IsNullOrWhiteSpace(TECHNICAL_SUPPORT_USER_CODE), "__TECHNICAL_SUPPORT__", TECHNICAL_SUPPORT_USER_CODE),
            .DisplayName = TECHNICAL_SUPPORT_DISPLAY_NAME,
            .Subtitle = "Teknik Servis Hattı · Mesaj gönder",
            .Initials = "TD",
            .AvatarImage = CreateSectionIcon("☎"),
            .BadgeImage = CreateUnreadBadgeImage(unreadCount),
            .IsTechnicalSupportEntry = True
        })
    End Sub

    ''' <summary>
    ''' Compares the trimmed code with the support code, ignoring case. A blank input is never the
    ''' support user.
    ''' </summary>
    Private Shared Function IsTechnicalSupportUser(userCode As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(userCode) AndAlso userCode.Trim().Equals(TECHNICAL_SUPPORT_USER_CODE, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' This and the following setter-less properties give the form fixed names for collections held
    ''' by the services and the conversation state store. Reading them before the constructor has
    ''' created those objects would dereference Nothing.
    ''' </summary>
    Private ReadOnly Property grupRolBilgileri As Dictionary(Of String, Dictionary(Of String, String))
        Get
            Return grupYetkiServisi.GrupRolleri
        End Get
    End Property

    Private ReadOnly Property grupYalnizcaYoneticiMesaj As Dictionary(Of String, Boolean)
        Get
            Return grupYetkiServisi.YalnizcaYoneticiMesajAyarlari
        End Get
    End Property

    Private ReadOnly Property kullanicidurumlari As Dictionary(Of String, String)
        Get
            Return durumServisi.Statuses
        End Get
    End Property

    Private ReadOnly Property kullaniciOzelDurumlari As Dictionary(Of String, String)
        Get
            Return durumServisi.CustomStatuses
        End Get
    End Property

    Private ReadOnly Property kullaniciSonGorulmeleri As Dictionary(Of String, DateTime?)
        Get
            Return durumServisi.LastSeenValues
        End Get
    End Property

    Private ReadOnly Property okunmamismesajsayisi As Dictionary(Of String, Integer)
        Get
            Return okunmamisMesajServisi.Sayaclar
        End Get
    End Property

    ''' <summary>
    ''' The ordering service was created over the store's activity-time and message-id maps, so this
    ''' order is built from the same data as sonKonusmaZamanlari and sonKonusmaMesajIdleri.
    ''' </summary>
    Private ReadOnly Property sonKonusmaSirasi As IList(Of String)
        Get
            Return sohbetSiralamasiServisi.SiraliSohbetKodlari
        End Get
    End Property

    Private ReadOnly Property sonKonusmaZamanlari As Dictionary(Of String, Date)
        Get
            Return sohbetDurumDeposu.EtkinlikZamanlari
        End Get
    End Property

    Private ReadOnly Property sonKonusmaMesajIdleri As Dictionary(Of String, Integer)
        Get
            Return sohbetDurumDeposu.EtkinlikMesajKimlikleri
        End Get
    End Property

    Private ReadOnly Property sohbetTaslaklari As Dictionary(Of String, String)
        Get
            Return sohbetDurumDeposu.Taslaklar
        End Get
    End Property

    Private ReadOnly Property eklenenKullanicilar As HashSet(Of String)
        Get
            Return sohbetDurumDeposu.EklenenKullanicilar
        End Get
    End Property

    Private ReadOnly Property favoriSohbetler As HashSet(Of String)
        Get
            Return sohbetDurumDeposu.Favoriler
        End Get
    End Property

    Private ReadOnly Property gizlenenSohbetler As HashSet(Of String)
        Get
            Return sohbetDurumDeposu.GizlenenSohbetler
        End Get
    End Property

    ''' <summary>
    ''' The parameterless constructor uses the designer user "TASARIM" with no token.
    ''' </summary>
    Sub New()
        Me.New("TASARIM", Nothing, "Tasarım Kullanıcısı")
    End Sub

    ''' <summary>
    ''' The shorter constructors use the user code as the display name and pass no token where none
    ''' is given. Through the four-argument constructor they all reach the full one with no
    ''' directory, no initial profile and lifetime management turned on.
    ''' </summary>
    Sub New(ad As String)
        Me.New(ad, Nothing, ad)
    End Sub

    Sub New(ad As String, token As String)
        Me.New(ad, token, ad)
    End Sub

    Sub New(ad As String, token As String, displayName As String)
        Me.New(ad, token, displayName, Nothing, Nothing, True)
    End Sub

    ''' <summary>
    ''' The full constructor. `initialDirectory` seeds known profiles, `initialCurrentProfile`
    ''' replaces the user's own minimal profile, and `uygulamaOmrunuYonet` is stored after the UI is
    ''' built.
    ''' </summary>
    Friend Sub New(ad As String, token As String, displayName As String, initialDirectory As IEnumerable(Of KullaniciProfilBilgisi), initialCurrentProfile As KullaniciProfilBilgisi, Optional uygulamaOmrunuYonet As Boolean = True)

        ' Field setup comes first, before any UI code. The profile, group photo, group type and
        ' group name maps and cikarildigimGruplar ignore case. grupMetaBilgileri, grupUyeBilgileri
        ' and dahaOnceGoruntulenenGruplar use the default comparer, so their keys must match case
        ' exactly.
        bekleyenMesajBilgisiId = 0
        mentionStartIndex = -1
        activeConversationFolder = String.Empty
        anketDurumlari = New Dictionary(Of Integer, AnketDurumu)()
        anketDurumuIstenenMesajlar = New HashSet(Of Integer)()
        anketSunucuSurumu = String.Empty
        protocolWriteQueueLock = New Object()
        protocolWriteTail = Task.CompletedTask
        seciliMesajId = -1
        uygulamaOmrunuYonetir = True
        kullaniciProfilleri = New Dictionary(Of String, KullaniciProfilBilgisi)(StringComparer.OrdinalIgnoreCase)
        tamProfiliYuklenenKullanicilar = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        grupMetaBilgileri = New Dictionary(Of String, Tuple(Of String, DateTime))()
        grupUyeBilgileri = New Dictionary(Of String, String)()
        grupFotograflari = New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
        grupTipleri = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        tumMesajgecmisi = New List(Of Mesaj)()
        knownMessageIds = New HashSet(Of Integer)()
        messagesById = New Dictionary(Of Integer, Mesaj)()
        kayitliKullanicilar = New List(Of String)()
        benimgruplarim = New List(Of String)()
        gruplistesi = New List(Of String)()
        grupAdlari = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        aktifsohbetkullanicisi = ""
        dahaOnceGoruntulenenGruplar = New HashSet(Of String)()
        cikarildigimGruplar = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        activeConversationFilter = ConversationListFilter.All
        bekleyenGrupOlusturmaKisiDurumu = New Dictionary(Of String, Tuple(Of Boolean, Boolean, Integer))(StringComparer.OrdinalIgnoreCase)
        bekleyenSohbetTemizlemeSilmeModu = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        sagTikSohbetAnahtari = String.Empty
        aktifSohbetCanliYenilemeGondereni = String.Empty
        aktifSohbetCanliYenilemeAlicisi = String.Empty
        initialRosterBatching = True
        mesajGecmisiYukleniyor = True
        ' Each form instance gets its own id: a GUID written as 32 hex digits with no hyphens.
        clientInstanceId = Guid.NewGuid().ToString("N")
        selectedMessageIds = New HashSet(Of Integer)()
        pinnedMessages = New List(Of Mesaj)()
        serverSearchResults = New List(Of Mesaj)()
        conversationSearchResults = New List(Of Mesaj)()

        ' Bu çağrı Windows Form Tasarımcısı için gereklidir.
        Me.InitializeComponent()

        ' The handlers and builders come after InitializeComponent because the designer controls
        ' they use are created there.
        EnsureContextMenusInitialized()
        AddHandler Me.Load, AddressOf FrmChat_Load
        AddHandler btnGrupMenu.Click, AddressOf btnGrupMenu_Click
        AddHandler lstusers.SelectedIndexChanged, AddressOf lstusers_SelectedIndexChanged
        AddHandler buttonsend.Click, AddressOf buttonsend_Click
        AddHandler dosyabtn.Click, AddressOf dosyabtn_Click
        AddHandler buttongrup.Click, AddressOf buttongrup_Click
        AddHandler buttonkisi.Click, AddressOf buttonkisi_Click

        ' InitializeComponent() çağrısından sonra eklenir.
        BuildSidebar()
        BuildConversation()
        BuildAnnouncementRestrictionNotice()
        BuildMessageInteractionBars()
        BuildPendingAttachmentBar()
        BuildReplyComposerBar()
        BuildHistoryLoadingIndicator()
        ' Theming runs after all the Build calls, so it runs when the controls those calls add
        ' already exist.
        ArayuzTemasi.Apply(Me)
        ConfigureChatIconButton(buttonkisi)
        ConfigureChatIconButton(anketbtn)
        ConfigureChatIconButton(dosyabtn)
        ConfigureChatIconButton(buttonsend)
        ' These are set after ConfigureChatIconButton, so the send button ends up focusable and in
        ' the tab order whatever that helper set.
        buttonsend.AllowFocus = True
        buttonsend.TabStop = True
        ConfigureProfessionalNotifications()
        ConfigureSearchEditor(txtKullaniciAra, "Tüm mesajlarda ara...")
        ConfigureSearchEditor(txtAra, "Bu sohbette ara...")
        ' KeyPreview lets the form's KeyDown handler see keys before the focused control does.
        Me.KeyPreview = True
        AddHandler Me.KeyDown, AddressOf FrmChat_SelectionKeyDown

        ' The identity is assigned before the services because several of them are built from
        ' kullaniciAdim or sessionToken.
        kullaniciAdim = ad
        sessionToken = token
        currentDisplayName = If(String.IsNullOrWhiteSpace(displayName), ad, displayName)
        uygulamaOmrunuYonetir = uygulamaOmrunuYonet
        grupYetkiServisi = New GrupYetkiServisi()
        okunmamisMesajServisi = New OkunmamisMesajServisi()
        grupFotoServisi = New GrupFotoServisi(sessionToken)
        durumServisi = New SohbetDurumServisi(kullaniciAdim)
        yazmaDurumServisi = New SohbetYazmaDurumServisi()
        gecmisDurumServisi = New SohbetGecmisDurumServisi(HistoryRequestTimeoutSeconds)
        sohbetDurumDeposu = New SohbetDurumDeposu(kullaniciAdim, Nothing)
        ' The state store must exist first, since the ordering service is given the store's own
        ' activity maps.
        sohbetSiralamasiServisi = New SohbetSiralamasiServisi(sohbetDurumDeposu.EtkinlikZamanlari, sohbetDurumDeposu.EtkinlikMesajKimlikleri)
        bildirimToplamaServisi = New SohbetBildirimToplamaServisi(NotificationDebounceMilliseconds, NotificationMaximumWaitMilliseconds)
        AddHandler bildirimToplamaServisi.BatchReady, AddressOf ShowAggregatedNotification
        ' The roster state is loaded only after all the state services above have been created.
        LoadRosterState()
        ' The outgoing queue is built for this user and loaded from storage straight away, before
        ' the menus are built.
        gidenMesajKuyrugu = New GidenMesajKuyrukServisi(kullaniciAdim)
        gidenMesajKuyrugu.Load()
        BuildConversationListMenu()
        BuildNewConversationMenu()
        BuildPresenceMenu()
        BuildMessageActionsMenu()
        WireBaseMessageMenuEvents()
        BuildCorporateFeatures()
        BuildMessageInfoFeature()

        ' Registers a minimal profile for the current user. Entries from the directory or the
        ' initial profile below may replace it.
        kullaniciProfilleri(kullaniciAdim) = New KullaniciProfilBilgisi() With {
            .Code = kullaniciAdim,
            .DisplayName = currentDisplayName
        }

        ' Directory entries that are Nothing or have a blank code are skipped. Since the map
        ' ignores case, a later entry with the same code overwrites an earlier one. The current
        ' user gets a profile but is not added to kayitliKullanicilar.
        If initialDirectory IsNot Nothing Then
            For Each item In initialDirectory
                If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.Code) Then Continue For
                kullaniciProfilleri(item.Code) = item
                If Not item.Code.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) Then kayitliKullanicilar.Add(item.Code)
            Next
        End If

        ' The initial profile is stored under kullaniciAdim even if its own Code differs, and the
        ' user is marked as having a fully loaded profile.
        If initialCurrentProfile IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(initialCurrentProfile.Code) Then
            kullaniciProfilleri(kullaniciAdim) = initialCurrentProfile
            tamProfiliYuklenenKullanicilar.Add(kullaniciAdim)
        End If

        ApplyCurrentUserToLayout()
        ' The brand logo uses whichever current-user profile remains after the replacements above.
        SetProfileImage(pictureBrandLogo, kullaniciProfilleri(kullaniciAdim), currentDisplayName)
        AddHandler pictureBrandLogo.Click, AddressOf PictureCurrentUser_Click
        pictureAvatar.Cursor = Cursors.Hand
        ' The avatar and the conversation title share one click handler, so both open the same
        ' profile view.
        AddHandler pictureAvatar.Click, AddressOf PictureConversationUser_Click
        conversationTitle.Cursor = Cursors.Hand
        AddHandler conversationTitle.Click, AddressOf PictureConversationUser_Click

        ' The group menu items are created here, each with a name and an ItemClick handler. The
        ' items passed to AddItem appear in popupMenu1 in call order: add member, remove member,
        ' leave, delete, promote, demote and the admin-only toggle.
        menuGrupDetay = New DevExpress.XtraBars.BarButtonItem With {.Caption = "Grup Bilgileri"}
        menuGrupDetay.Name = "btnMenuDetay"
        AddHandler menuGrupDetay.ItemClick, AddressOf BtnMenuDetay_ItemClick

        menuUyeEkle = New DevExpress.XtraBars.BarButtonItem With {.Caption = "Üye Ekle"}
        menuUyeEkle.Name = "btnMenuUyeEkle"
        AddHandler menuUyeEkle.ItemClick, AddressOf BtnMenuUyeEkle_ItemClick

        popupMenu1.AddItem(menuUyeEkle)

        menuUyeCikar = New DevExpress.XtraBars.BarButtonItem With {.Caption = "Üye Çıkar"}
        menuUyeCikar.Name = "btnMenuUyeCikar"
        AddHandler menuUyeCikar.ItemClick, AddressOf BtnMenuUyeCikar_ItemClick

        popupMenu1.AddItem(menuUyeCikar)

        menuGruptanAyril = New DevExpress.XtraBars.BarButtonItem With {.Caption = "Gruptan Ayrıl"}
        menuGruptanAyril.Name = "btnMenuAyril"
        AddHandler menuGruptanAyril.ItemClick, AddressOf BtnMenuAyril_ItemClick

        popupMenu1.AddItem(menuGruptanAyril)

        menuGrupSil = New DevExpress.XtraBars.BarButtonItem With {.Caption = "Grubu Sil"}
        menuGrupSil.Name = "btnMenuSil"
        AddHandler menuGrupSil.ItemClick, AddressOf BtnMenuSil_ItemClick

        popupMenu1.AddItem(menuGrupSil)

        menuYoneticiYap = New DevExpress.XtraBars.BarButtonItem With {.Caption = "Yönetici Yap"}
        menuYoneticiYap.Name = "btnMenuPromote"
        AddHandler menuYoneticiYap.ItemClick, AddressOf BtnPromote_ItemClick

        popupMenu1.AddItem(menuYoneticiYap)

        menuYoneticiligiKaldir = New DevExpress.XtraBars.BarButtonItem With {.Caption = "Yöneticiliği Kaldır"}
        menuYoneticiligiKaldir.Name = "btnMenuDemote"
        AddHandler menuYoneticiligiKaldir.ItemClick, AddressOf BtnDemote_ItemClick

        popupMenu1.AddItem(menuYoneticiligiKaldir)

        ' A check-style button, so the item shows an on/off state for the admin-only messaging
        ' setting.
        menuYoneticiMesajIzni = New DevExpress.XtraBars.BarButtonItem With {.Caption = "Sadece yöneticiler mesaj atabilir", .ButtonStyle = BarButtonStyle.Check}
        menuYoneticiMesajIzni.Name = "btnMenuAdminOnly"
        AddHandler menuYoneticiMesajIzni.ItemClick, AddressOf BtnAdminOnly_ItemClick

        popupMenu1.AddItem(menuYoneticiMesajIzni)
    End Sub

End Class
