' Startup logic for the chat form. The Load handler wires UI events, creates the periodic timers
' and the typing label, and then, outside the designer and preview mode, opens an authenticated
' connection on a worker task and starts a background listener thread. A failed first connection
' is logged and handed to the reconnect path instead of stopping the form. After a successful
' connect with no registered users, the directory and the current user's profile are fetched into
' the shared kullaniciProfilleri cache, which single-user profile lookups reuse. Clicks on the
' header pictures lead to group details or a user profile.
Imports DevExpress.XtraEditors
Imports System.Net.Sockets
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports DevExpress.XtraBars
Imports DevExpress.Utils
Imports DevExpress.Utils.Menu
Imports DevExpress.XtraEditors.Drawing
Imports System.ComponentModel
Imports EvraVik.ObredexServices

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    Private Async Sub FrmChat_Load(sender As Object, e As EventArgs)
        ' The flag is set before the first Await, so a second Load raised while the connection is
        ' still opening exits here and nothing is wired twice.
        If yuklemeBaslatildi Then Exit Sub
        yuklemeBaslatildi = True
        If btnGrupMenu IsNot Nothing Then btnGrupMenu.Visible = False
        ' The popup menu keeps a manager it already has and only gets barManager1 when it has
        ' none, unlike the two menus below, which are always reassigned.
        If popupMenu1.Manager Is Nothing AndAlso barManager1 IsNot Nothing Then popupMenu1.Manager = barManager1
        mesajMenusu.Manager = barManager1
        grupMenusu.Manager = barManager1
        If txtKullaniciAra IsNot Nothing Then AddHandler txtKullaniciAra.EditValueChanged, AddressOf TxtKullaniciAra_EditValueChanged
        Me.Text = "Obredex Tech Chat"
        AddHandler lstusers.MouseClick, AddressOf Lstusers_MouseClick
        AddHandler lstusers.MouseDown, AddressOf Lstusers_MouseDown

        ' Yazıyor kontrol çubuğu
        typingTimer = New System.Windows.Forms.Timer()
        typingTimer.Interval = 1000
        AddHandler typingTimer.Tick, AddressOf TypingTimer_Tick
        conversationListRefreshTimer = New System.Windows.Forms.Timer With {.Interval = 180}
        AddHandler conversationListRefreshTimer.Tick, AddressOf ConversationListRefreshTimer_Tick
        initialRosterFallbackTimer = New System.Windows.Forms.Timer With {.Interval = 2500}
        AddHandler initialRosterFallbackTimer.Tick, AddressOf InitialRosterFallbackTimer_Tick
        ' The fallback timer starts right away, before and regardless of the connection attempt,
        ' and fires every 2500 ms.
        initialRosterFallbackTimer.Start()
        messageSearchTimer = New System.Windows.Forms.Timer With {.Interval = 350}
        AddHandler messageSearchTimer.Tick, AddressOf MessageSearchTimer_Tick
        conversationSearchTimer = New System.Windows.Forms.Timer With {.Interval = 350}
        AddHandler conversationSearchTimer.Tick, AddressOf ConversationSearchTimer_Tick
        ' The first reconnect interval is the service's delay for attempt 0.
        reconnectTimer = New System.Windows.Forms.Timer With {.Interval = SohbetBaglantiServisi.GetReconnectDelay(0)}
        AddHandler reconnectTimer.Tick, AddressOf ReconnectTimer_Tick
        historyWatchdogTimer = New System.Windows.Forms.Timer With {.Interval = 3000}
        AddHandler historyWatchdogTimer.Tick, AddressOf HistoryWatchdogTimer_Tick
        historyWatchdogTimer.Start()
        AddHandler Me.FormClosing, AddressOf FrmChat_FormClosing
        AddHandler Me.FormClosed, AddressOf FrmChat_FormClosed
        ' This timer is only created here; it is started after a successful connect, and only if
        ' queued outgoing messages exist.
        outgoingMessageTimer = New System.Windows.Forms.Timer With {.Interval = 750}
        AddHandler outgoingMessageTimer.Tick, AddressOf OutgoingMessageTimer_Tick

        ' lblyazıyor
        lblyaziyor = New DevExpress.XtraEditors.LabelControl
        lblyaziyor.ForeColor = System.Drawing.Color.FromArgb(100, 116, 139)
        lblyaziyor.Font = New Font("Segoe UI", 8.75!, System.Drawing.FontStyle.Italic)
        lblyaziyor.Visible = False
        lblyaziyor.BackColor = Color.FromArgb(245, 247, 250)
        lblyaziyor.Text = ""
        lblyaziyor.Name = "lblyaziyor"
        lblyaziyor.Location = New Point(22, 3)
        panel1.Controls.Add(lblyaziyor)
        lblyaziyor.BringToFront()
        ShowEmptyConversationState()

        ' "Yazıyor" bilgisi
        AddHandler txtMessage.TextChanged, AddressOf TxtMessage_TextChanged
        AddHandler txtMessage.KeyPress, AddressOf TxtMessage_KeyPress
        AddHandler txtAra.TextChanged, AddressOf TxtAra_TextChanged
        AddHandler flowMessage.MouseWheel, AddressOf FlowMessage_MouseWheel
        AddHandler flowMessage.Scroll, AddressOf FlowMessage_Scroll
        AddHandler flowMessage.MouseUp, AddressOf FlowMessage_MouseUp

        ' Networking is skipped in the designer and when OBREDEX_UI_PREVIEW is exactly "1" (ordinal
        ' comparison), so the form can open with no server.
        If LicenseManager.UsageMode <> LicenseUsageMode.Designtime AndAlso _
           Not String.Equals(Environment.GetEnvironmentVariable("OBREDEX_UI_PREVIEW"), "1", StringComparison.Ordinal) Then
            Try
                ' Task.Run keeps the blocking connect and authentication off the UI thread, and
                ' the code after the Await resumes on the UI thread, so assigning fields and
                ' creating timers there is done on the form's thread.
                Dim aktarimBaglantisi = Await Task.Run(Function() SohbetBaglantiServisi.OpenAuthenticated(kullaniciAdim, sessionToken, ProtocolVersion, clientInstanceId))
                client = aktarimBaglantisi.Client
                reader = aktarimBaglantisi.Reader
                writer = aktarimBaglantisi.Writer
                ' The presence timer exists only after a successful connection and ticks every 30
                ' seconds.
                presenceTimer = New System.Windows.Forms.Timer()
                presenceTimer.Interval = 30000
                AddHandler presenceTimer.Tick, AddressOf PresenceTimer_Tick
                presenceTimer.Start()
                ' As a background thread, the listener does not keep the process alive after the
                ' form closes.
                Dim listenThread As New Thread(AddressOf SunucudanMesajlariDinle)
                listenThread.IsBackground = True
                listenThread.Start()
                If gidenMesajKuyrugu.QueuedCount > 0 Then outgoingMessageTimer.Start()
                If kayitliKullanicilar.Count = 0 Then
                    ' Called without Await as an Async Sub, so loading continues at once and any
                    ' failure is reported inside that method.
                    LoadDirectoryAndCurrentProfileAsync()
                End If
            Catch ex As Exception
                ' On failure client, reader and writer are not assigned; the queue indicator is
                ' refreshed and a reconnect is scheduled.
                IstemciTanilamaKaydi.Write("INITIAL_CONNECT", ex, Nothing)
                UpdateOutgoingQueueIndicator()
                ScheduleReconnect()
            End Try
        End If
        ' These handlers are attached only after the connection attempt finishes, so resize and
        ' drag-drop are not handled while connecting.
        AddHandler Me.Resize, AddressOf FrmChat_Resize
        flowMessage.AutoScroll = True     ' Form üzerinden erişiyoruz
        flowMessage.BackColor = Color.FromArgb(245, 247, 251)
        ' Sürükle-bırak trafiğini etkinleştir
        flowMessage.AllowDrop = True
        AddHandler flowMessage.DragEnter, AddressOf Chat_DragEnter
        AddHandler flowMessage.DragDrop, AddressOf Chat_DragDrop
        AddHandler txtMessage.KeyDown, AddressOf TxtMessage_KeyDown
        AvatarYuvarlat()

    End Sub

    Private Async Sub LoadDirectoryAndCurrentProfileAsync()
        Try
            ' Without a session token nothing is fetched and the current user list stays as it is.
            If String.IsNullOrWhiteSpace(sessionToken) Then Exit Sub

            Dim rehber = Await SohbetKullaniciRehberServisi.RehberiYukleAsync(sessionToken)

            ' The list is cleared only after the directory arrived, so a failed fetch leaves the
            ' old entries in place.
            kayitliKullanicilar.Clear()

            For Each item As KullaniciProfilBilgisi In rehber
                Dim existing As KullaniciProfilBilgisi
                ' A photo already cached for the same code is carried over only when the cached
                ' entry reports one, e.g. a cached entry with HasPhoto true passes its Photo to
                ' the freshly loaded entry.
                If kullaniciProfilleri.TryGetValue(item.Code, existing) Then
                    If existing.HasPhoto Then
                        item.Photo = existing.Photo
                    End If
                End If

                kullaniciProfilleri(item.Code) = item
                kayitliKullanicilar.Add(item.Code)
            Next

            ' The list is refreshed before the current user's profile request, so users show up
            ' without waiting for it.
            KullaniciListesiniYenile()

            Dim profil = Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(sessionToken, kullaniciAdim)
            ApplyLoadedProfile(profil)
        Catch ex As Exception
            XtraMessageBox.Show("Kullanıcı dizini yüklenemedi: " & ex.Message, "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Function LoadFullUserProfileAsync(ByVal userCode As String) As Task(Of KullaniciProfilBilgisi)
        If String.IsNullOrWhiteSpace(userCode) Then Return Nothing

        Dim mevcut As KullaniciProfilBilgisi = Nothing
        ' The cache answers only when the code is both marked as fully loaded and present in the
        ' map; otherwise the server is asked.
        If tamProfiliYuklenenKullanicilar.Contains(userCode) AndAlso Me.kullaniciProfilleri.TryGetValue(userCode, mevcut) Then
            Return mevcut
        End If

        ' Without a token the cached partial entry is returned, or Nothing when the code is
        ' unknown.
        If String.IsNullOrWhiteSpace(sessionToken) Then
            kullaniciProfilleri.TryGetValue(userCode, mevcut)
            Return mevcut
        End If

        Dim profil = Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(sessionToken, userCode.Trim())
        ApplyLoadedProfile(profil)
        Return profil
    End Function

    Private Async Sub PictureCurrentUser_Click(sender As Object, e As EventArgs)
        Await ShowUserProfileAsync(kullaniciAdim)
    End Sub

    Private Async Sub PictureConversationUser_Click(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then Exit Sub
        ' Codes starting with GRP_, in any letter case, open group details; technical support
        ' users get no profile window.
        If aktifsohbetkullanicisi.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
            grupDetaylarıToolStripMenuItem_Click(Nothing, Nothing)
        ElseIf Not IsTechnicalSupportUser(aktifsohbetkullanicisi) Then
            Await ShowUserProfileAsync(aktifsohbetkullanicisi)
        End If
    End Sub

End Class
