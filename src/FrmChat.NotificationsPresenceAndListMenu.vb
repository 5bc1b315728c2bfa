' Sends protocol commands, shows desktop alerts, tracks presence and builds the conversation list
' menus for the chat form. Every outgoing command goes through QueueProtocolWrite, which chains
' one write after another on a single task tail so lines reach the writer in call order without
' blocking the UI thread; typing signals, status changes, heartbeats, notification settings and
' conversation clears all use it. Message notifications pass through bildirimToplamaServisi, and
' ShowAggregatedNotification posts them to the UI thread, where ShowBrandedAlert renders them with
' the HTML template that ConfigureProfessionalNotifications installs on alertControl1. A click on
' an alert's detail button reads the conversation key stored in the alert's Tag and opens that
' conversation. Menu actions find their target through GetConversationMenuTargetKey, which prefers
' sagTikSohbetAnahtari over the list selection.
Option Strict On
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Mail
Imports System.Drawing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Alerter
Imports DevExpress.XtraSplashScreen
Imports DevExpress.XtraDialogs
Imports DevExpress.Utils.Html
Imports DevExpress.XtraEditors.Html
Imports DevExpress.XtraPdfViewer
Imports DevExpress.XtraRichEdit
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls
Imports System.Threading.Tasks
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.XtraRichEdit.Utils
Imports DevExpress.Data.Access
Imports System.Drawing.Imaging
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Each call appends one write to protocolWriteTail, so commands run strictly in call order and
    ''' the caller never waits on I/O. successAction and failureAction run on a thread-pool thread,
    ''' not the UI thread.
    ''' </summary>
    Private Sub QueueProtocolWrite(command As String, Optional flush As Boolean = False, Optional failureAction As Action = Nothing, Optional successAction As Action = Nothing)
        ' A blank command, a missing writer or shutdown drops the command silently; nothing is
        ' queued and neither callback runs.
        If String.IsNullOrWhiteSpace(command) OrElse writer Is Nothing OrElse applicationClosing Then Return

        ' The writer is captured now, so a queued write goes to the writer that existed at queue
        ' time even if the field is replaced or cleared before the task runs.
        Dim activeWriter = writer
        ' Reading and replacing the tail under this lock is what keeps the chain single; without
        ' it two callers could continue from the same tail and their writes could run concurrently
        ' or out of order.
        SyncLock protocolWriteQueueLock
            protocolWriteTail = protocolWriteTail.ContinueWith(
                Sub(task)
                    ' Exceptions are caught here, so a failed write never faults the chain and
                    ' later commands still run. The writer's lock is the one that direct writes
                    ' take, so a queued line and a direct line never interleave.
                    Try
                        SyncLock activeWriter
                            activeWriter.WriteLine(command)
                            If flush Then activeWriter.Flush()
                        End SyncLock
                        If successAction IsNot Nothing Then successAction()
                    Catch ex As Exception
                        ' The failure callback runs before the message is logged, and it is not
                        ' given the exception.
                        If failureAction IsNot Nothing Then failureAction()
                        Console.WriteLine("Protocol yazma hatası: " & ex.Message)
                    End Try
                End Sub,
                Threading.CancellationToken.None,
                TaskContinuationOptions.None,
                TaskScheduler.Default)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends command, kullaniciAdim and target joined by pipes; for command "CMD", user "u1" and
    ''' target "u2" the queued line is "CMD|u1|u2". It neither flushes nor passes callbacks.
    ''' </summary>
    Private Sub SendTypingSignal(command As String, target As String)
        If writer Is Nothing OrElse String.IsNullOrWhiteSpace(target) Then Return

        QueueProtocolWrite(command & "|" & kullaniciAdim & "|" & target, failureAction:=Nothing, successAction:=Nothing)
    End Sub

    ''' <summary>
    ''' Only the open conversation's label is touched; a call for any other key returns at once, and
    ''' the key comparison ignores case.
    ''' </summary>
    Private Sub RefreshTypingIndicator(conversationKey As String)
        If Not String.Equals(aktifsohbetkullanicisi, conversationKey, StringComparison.OrdinalIgnoreCase) Then Return

        ' GetDisplayName is passed so the service can turn codes into names; an empty result hides
        ' the label instead of showing blank text.
        Dim typingText = yazmaDurumServisi.GetDisplayText(conversationKey, AddressOf GetDisplayName)

        lblyaziyor.Text = typingText
        lblyaziyor.Visible = typingText.Length > 0
        If lblyaziyor.Visible Then lblyaziyor.BringToFront()
    End Sub

    ''' <summary>
    ''' Returns early when alertControl1 is absent, leaving alerts without the template, images or
    ''' handlers. Each call adds both handlers again, so this is meant to run once.
    ''' </summary>
    Private Sub ConfigureProfessionalNotifications()
        If alertControl1 Is Nothing Then Return

        alertControl1.AllowHotTrack = True
        alertControl1.AllowHtmlText = True
        alertControl1.AutoHeight = True
        ' Alerts close after 7000 ms; ShowAggregatedNotification sets the same value again before
        ' each alert.
        alertControl1.AutoFormDelay = 7000
        alertControl1.FormLocation = AlertFormLocation.BottomRight
        alertControl1.FormDisplaySpeed = CType(0, AlertFormDisplaySpeed)
        alertControl1.FormShowingEffect = CType(6, AlertFormShowingEffect)
        alertControl1.ShowAnimationType = CType(6, AlertFormShowingEffect)
        alertControl1.HideAnimationType = CType(6, AlertFormShowingEffect)
        ' No more than three alert forms are shown at the same time.
        alertControl1.FormMaxCount = 3
        alertControl1.ShowCloseButton = False
        alertControl1.ShowPinButton = False
        alertControl1.ShowToolTips = True
        alertControl1.AlwaysShowOnMainDisplay = False

        ' CreateNotificationLogo disposes the image it is given, so only the resized copy stays
        ' alive in notificationLogo.
        notificationLogo = CreateNotificationLogo(ArayuzVarliklari.LoadNotificationLogo())

        notificationSvgImages = New SvgImageCollection()
        ' The key "BildirimIkonu" must match the img src in CreateNotificationTemplate, because
        ' the template looks the image up in HtmlImages by that name.
        notificationSvgImages.Add("BildirimIkonu", CreateNotificationInfoIcon())

        alertControl1.HtmlImages = notificationSvgImages
        alertControl1.HtmlTemplate.Set(CreateNotificationTemplate(), CreateNotificationStyles())

        AddHandler alertControl1.GetDesiredAlertFormWidth, AddressOf AlertControl_GetDesiredAlertFormWidth
        AddHandler alertControl1.HtmlElementMouseClick, AddressOf AlertControl_HtmlElementMouseClick
    End Sub

    ''' <summary>
    ''' ${Caption}, ${Text} and ${HotTrackedText} are filled from the title, content and
    ''' HotTrackedText that ShowBrandedAlert sets on the AlertInfo. The ids detailButton and
    ''' closeButton are the values AlertControl_HtmlElementMouseClick switches on, so renaming
    ''' either silently breaks its click.
    ''' </summary>
    Private Shared Function CreateNotificationTemplate() As String
        Return "<div class='container'>" &
               "  <div class='popup'>" &
               "    <div class='header'>" &
               "      <div class='brand'>Obredex Tech Chat</div>" &
               "      <div class='severity'>BİLDİRİM</div>" &
               "    </div>" &
               "    <div class='content'>" &
               "      <div class='icon-shell'><img src='BildirimIkonu' class='image'/></div>" &
               "      <div class='copy'>" &
               "        <div class='caption'>${Caption}</div>" &
               "        <div class='text'>${Text}</div>" &
               "        <div class='result'>${HotTrackedText}</div>" &
               "      </div>" &
               "    </div>" &
               "    <div class='actions'>" &
               "      <div id='detailButton' class='detail-button'>Sohbete Git</div>" &
               "      <div id='closeButton' class='close-button'>Kapat</div>" &
               "    </div>" &
               "  </div>" &
               "</div>"
    End Function

    ''' <summary>
    ''' In the content row the icon shell (58px), the copy's left margin (14px) and the copy (228px)
    ''' add up to 300px, which fits inside the popup's 320px width. The caption is one line cut with
    ''' an ellipsis, while the body text wraps.
    ''' </summary>
    Private Shared Function CreateNotificationStyles() As String
        Return ".container{padding:8px 10px 10px 8px;}" &
               ".popup{width:320px;padding:14px 16px 13px 14px;background-color:#ffffff;border-radius:12px;box-shadow:0 8px 24px rgba(15,23,42,0.20);" &
               "display:flex;flex-direction:column;color:#111827;font-family:'Segoe UI';border:1px solid #e2e8f0;border-left:6px solid #2563eb;}" &
               ".header{width:100%;padding-bottom:9px;border-bottom:1px solid #e2e8f0;display:flex;flex-direction:row;align-items:center;justify-content:space-between;}" &
               ".brand{color:#475569;font-size:9.5pt;font-weight:600;}" &
               ".severity{padding:4px 10px;color:#1e40af;background-color:#eff6ff;border-radius:6px;font-size:9pt;font-weight:700;border:1px solid #93c5fd;}" &
               ".content{width:100%;padding:13px 0 11px 0;display:flex;flex-direction:row;align-items:center;}" &
               ".icon-shell{width:58px;height:58px;border-radius:29px;background-color:#eff6ff;display:flex;align-items:center;justify-content:center;flex-shrink:0;}" &
               ".image{width:48px;height:48px;}" &
               ".copy{width:228px;margin-left:14px;display:flex;flex-direction:column;align-items:flex-start;min-width:0;}" &
               ".caption{font-size:13pt;font-weight:650;line-height:1.25;color:#0f172a;text-align:left;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;width:100%;}" &
               ".text{padding-top:4px;font-size:10pt;line-height:1.4;word-wrap:break-word;color:#334155;text-align:left;}" &
               ".result{margin-top:7px;padding:3px 8px;border-radius:5px;font-size:9pt;font-weight:600;color:#1e40af;background-color:#eff6ff;text-align:left;}" &
               ".actions{width:100%;padding-top:11px;border-top:1px solid #e2e8f0;display:flex;flex-direction:row;justify-content:flex-end;}" &
               ".detail-button,.close-button{min-height:32px;padding:8px 15px;border-radius:7px;font-size:10pt;font-weight:600;cursor:pointer;text-align:center;}" &
               ".detail-button{min-width:110px;color:#ffffff;background-color:#2563eb;margin-right:8px;}" &
               ".detail-button:hover{background-color:#1d4ed8;}" &
               ".close-button{min-width:72px;color:#334155;background-color:#ffffff;border:1px solid #cbd5e1;}" &
               ".close-button:hover{background-color:#f1f5f9;}"
    End Function

    ''' <summary>
    ''' The SVG markup is turned into UTF-8 bytes and read from a memory stream. The image is
    ''' returned after the Using block disposes the stream, so the loaded image does not depend on
    ''' that stream.
    ''' </summary>
    Private Shared Function CreateNotificationInfoIcon() As DevExpress.Utils.Svg.SvgImage
        Dim svgMarkup = "<svg xmlns='http://www.w3.org/2000/svg' width='64' height='64' viewBox='0 0 64 64'>" &
                        "<circle cx='32' cy='32' r='25' fill='#DBEAFE' stroke='#2563EB' stroke-width='4'/>" &
                        "<circle cx='32' cy='21' r='3' fill='#1E40AF'/>" &
                        "<path d='M29.5 28h5v17h-5z' fill='#1E40AF'/></svg>"
        Using stream As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(svgMarkup))
            Return DevExpress.Utils.Svg.SvgImage.FromStream(stream)
        End Using
    End Function

    ''' <summary>
    ''' Takes ownership of source: it is disposed in Finally whether drawing succeeds or throws. The
    ''' image is drawn into a 48x48 rectangle at offset 2 on a 52x52 transparent bitmap, which
    ''' leaves a 2-pixel clear margin on every side (2 + 48 + 2 = 52). A null source returns Nothing
    ''' and disposes nothing.
    ''' </summary>
    Private Shared Function CreateNotificationLogo(source As System.Drawing.Image) As System.Drawing.Image
        If source Is Nothing Then Return Nothing

        Try
            Dim logo As New Bitmap(52, 52, PixelFormat.Format32bppArgb)
            Using g = Graphics.FromImage(logo)
                g.Clear(Color.Transparent)
                g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                g.DrawImage(source, New Rectangle(2, 2, 48, 48))
            End Using
            Return logo
        Finally
            source.Dispose()
        End Try
    End Function

    Private Sub AlertControl_GetDesiredAlertFormWidth(sender As Object, e As AlertFormWidthEventArgs)
        ' Every alert form gets the same fixed width, whatever its content.
        e.Width = 382
    End Sub

    ''' <summary>
    ''' Both ids set SuppressOwnerEvent and CancelBubble so the click goes no further than this
    ''' handler. Because ShowBrandedAlert turns off AutoCloseFormOnClick, a popup closes only
    ''' through these Close calls or the auto-close delay. Clicks on other elements fall through the
    ''' Select and do nothing.
    ''' </summary>
    Private Sub AlertControl_HtmlElementMouseClick(sender As Object, e As AlertHtmlElementMouseEventArgs)
        If e Is Nothing Then Return

        Select Case e.ElementId
            Case "detailButton"
                e.SuppressOwnerEvent = True
                e.CancelBubble = True
                Dim conversationKey As String = Nothing

                If e.HtmlPopup IsNot Nothing AndAlso e.HtmlPopup.AlertInfo IsNot Nothing Then
                    ' The key comes from the Tag that ShowBrandedAlert set. A missing popup or a
                    ' non-string Tag leaves it Nothing, which still brings the chat window up but
                    ' selects no conversation.
                    conversationKey = TryCast(e.HtmlPopup.AlertInfo.Tag, String)
                    e.HtmlPopup.Close()
                End If

                OpenNotificationTarget(conversationKey)

            Case "closeButton"
                e.SuppressOwnerEvent = True
                e.CancelBubble = True
                If e.HtmlPopup IsNot Nothing Then
                    e.HtmlPopup.Close()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The chat window is shown first, even when the key is blank. The filter and the search text
    ''' are then reset before the list refresh, so the target row is not hidden by either when
    ''' chatItems is searched.
    ''' </summary>
    Private Sub OpenNotificationTarget(conversationKey As String)
        SohbetEkraniniAc()
        If String.IsNullOrWhiteSpace(conversationKey) Then Return

        activeConversationFilter = ConversationListFilter.All
        If txtKullaniciAra IsNot Nothing AndAlso
           Not String.IsNullOrWhiteSpace(txtKullaniciAra.Text) Then
            txtKullaniciAra.Text = String.Empty
        End If
        KullaniciListesiniYenile()

        ' Keys are matched without regard to case, as in RefreshTypingIndicator; if no item
        ' matches, the window stays open with no conversation selected.
        Dim item = chatItems.FirstOrDefault(Function(chatItem) String.Equals(chatItem.ConversationKey, conversationKey, StringComparison.OrdinalIgnoreCase))
        If item Is Nothing Then Return

        ' sohbetSecimOlayiniBastir is true only while SelectedItem is assigned, and Finally clears
        ' it even if the assignment throws; the selection handler is then called once, directly.
        sohbetSecimOlayiniBastir = True
        Try
            lstusers.SelectedItem = item
        Finally
            sohbetSecimOlayiniBastir = False
        End Try

        lstusers_SelectedIndexChanged(lstusers, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A null title falls back to a fixed caption, and null content or resultText become empty
    ''' strings. The conversation key rides in Tag so the detail button can open it later.
    ''' </summary>
    Private Sub ShowBrandedAlert(title As String, content As String, Optional resultText As String = "Bilgilendirme", Optional conversationKey As String = Nothing)
        If alertControl1 Is Nothing OrElse applicationClosing OrElse IsDisposed Then Return

        Dim info As New AlertInfo(If(title, "Obredex Tech Chat"), If(content, String.Empty)) With {
            .HotTrackedText = If(resultText, String.Empty),
            .Tag = conversationKey,
            .AutoCloseFormOnClick = False
        }
        ' The MDI parent owns the alert when there is a live one; otherwise this form does.
        Dim ownerForm = If(MdiParent IsNot Nothing AndAlso Not MdiParent.IsDisposed, MdiParent, CType(Me, Form))
        alertControl1.Show(ownerForm, info)
    End Sub

    ''' <summary>
    ''' The conversation key is worked out from the sender and the optional recipient, and the
    ''' message is handed to the aggregation service. Flush is called only when Queue returns True;
    ''' on False nothing is shown from here.
    ''' </summary>
    Private Sub BildirimGoster(gonderen As String, mesajozeti As String, Optional alici As String = Nothing)
        Dim messageTarget = SohbetHedefCozumleyicisi.BildirimSohbetAnahtari(gonderen, alici)
        If bildirimToplamaServisi.Queue(messageTarget, gonderen, mesajozeti, kullaniciAdim) Then
            bildirimToplamaServisi.Flush()
        End If
    End Sub

    ''' <summary>
    ''' Safe to call from any thread, because the work is posted with BeginInvoke. If BeginInvoke
    ''' itself throws, for example because the form has no handle, the exception is swallowed, no
    ''' alert appears and the caller is not told.
    ''' </summary>
    Private Sub ShowAggregatedNotification(result As BildirimToplamSonucu)
        Try
            BeginInvoke(
                CType(Sub()
                          ' The check is repeated on the UI thread because the form may start
                          ' closing between the post and the run.
                          If applicationClosing OrElse IsDisposed Then Return

                          alertControl1.AutoFormDelay = 7000
                          ' The alert names the sender as the list does, by display name.
                          result.SenderCode = GetDisplayName(result.SenderCode)
                          ShowBrandedAlert(result.Baslik, result.Icerik, "Bilgilendirme", result.ConversationKey)
                          BildirimSesiCal()
                      End Sub, Action))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Plays on a thread-pool task, so PlaySync never blocks the UI. If loading or playing the
    ''' resource fails, it falls back to two console beeps of 659 Hz and 880 Hz; if those fail too,
    ''' it plays the system beep.
    ''' </summary>
    Private Shared Sub BildirimSesiCal()
        Task.Run(Sub()
                     Try
                         Using soundStream As Stream = My.Resources.Resources.info1
                             ' The stream is moved back to the start so the whole sound plays from
                             ' its first byte.
                             soundStream.Position = 0

                             Using player As New Media.SoundPlayer(soundStream)
                                 player.Load()
                                 player.PlaySync()
                             End Using
                         End Using
                     Catch
                         Try
                             Console.Beep(659, 120)
                             Threading.Thread.Sleep(40)
                             Console.Beep(880, 190)
                         Catch
                             Media.SystemSounds.Beep.Play()
                         End Try
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' CreateHandle gives the form a handle without showing it, which BeginInvoke needs. Load is
    ''' raised only when the form is shown, so its handler is called directly here.
    ''' </summary>
    Public Sub ArkaPlandaBaslat()

        If Not IsHandleCreated Then
            CreateHandle()
        End If

        FrmChat_Load(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Restores a minimized window before showing it, then always maximizes it, so a window the
    ''' user had set to normal size comes back maximized.
    ''' </summary>
    Public Sub SohbetEkraniniAc()
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Show()
        WindowState = FormWindowState.Maximized
        BringToFront()
        Activate()
    End Sub

    ''' <summary>
    ''' Both flags are set before ShutdownClientSession, so QueueProtocolWrite, ShowBrandedAlert and
    ''' the other checks of applicationClosing stop acting during and after the shutdown. Close is
    ''' skipped once the form is disposed.
    ''' </summary>
    Public Sub EntegrasyonOturumunuKapat()
        entegrasyonKapatiliyor = True
        applicationClosing = True
        ShutdownClientSession()

        If Not IsDisposed Then Close()
    End Sub

    ''' <summary>
    ''' Message rows are resized only when the window is not minimized.
    ''' </summary>
    Private Sub FrmChat_Resize(sender As Object, e As EventArgs)

        If Me.WindowState = FormWindowState.Minimized Then

        Else
            ResizeMessageRows()
        End If

    End Sub

    Private Function HedefKoduAl(listemetni As String) As String
        Return SohbetHedefCozumleyicisi.ListeMetnindenHedefKodu(listemetni)
    End Function

    ''' <summary>
    ''' The menu is built once. The favorite, mute, mentions, clear and delete handlers find their
    ''' target at click time through GetConversationMenuTargetKey, so the same items serve whichever
    ''' row was right-clicked.
    ''' </summary>
    Private Sub BuildConversationListMenu()
        sohbetListesiMenu = New DxAcilirMenu With {.Manager = barManager1}
        favoriMenuItem = New DxMenuOgesi("Favorilere ekle")
        muteMenuItem = New DxMenuOgesi("1 saat sessize al")
        mentionsMenuItem = New DxMenuOgesi("Yalnızca etiketlenince bildir")
        adminSummaryMenuItem = New DxMenuOgesi("Yönetim özeti")
        filesMenuItem = New DxMenuOgesi("Paylaşılan dosyalar")
        sohbetSilAyirici = New DxMenuAyirici()
        sohbetiTemizleMenuItem = New DxMenuOgesi("Sohbeti temizle")
        sohbetiKaldirMenuItem = New DxMenuOgesi("Sohbeti sil")

        AddHandler favoriMenuItem.Click, Sub(sender, args) ToggleSelectedFavorite()
        ' Mute sends 60 minutes with mentions-only off; the mentions item sends 0 minutes with
        ' mentions-only on.
        AddHandler muteMenuItem.Click, Sub(sender, args) UpdateSelectedNotificationSettings(60, False)
        AddHandler mentionsMenuItem.Click, Sub(sender, args) UpdateSelectedNotificationSettings(0, True)
        AddHandler adminSummaryMenuItem.Click, Sub(sender, args)
                                                   ' The admin summary request carries no conversation
                                                   ' key and does not depend on the right-clicked row.
                                                   If writer IsNot Nothing Then QueueProtocolWrite("GET_ADMIN_SUMMARY")
                                               End Sub
        AddHandler filesMenuItem.Click, Sub(sender, args) ShowConversationFiles()
        AddHandler sohbetiTemizleMenuItem.Click, Sub(sender, args) ClearSelectedConversation()
        AddHandler sohbetiKaldirMenuItem.Click, Sub(sender, args) RemoveSelectedConversation()

        ' Items appear in the order added, not the order created: clear comes before admin
        ' summary, and the separator sits just above delete.
        sohbetListesiMenu.Items.Add(favoriMenuItem)
        sohbetListesiMenu.Items.Add(muteMenuItem)
        sohbetListesiMenu.Items.Add(mentionsMenuItem)
        sohbetListesiMenu.Items.Add(sohbetiTemizleMenuItem)
        sohbetListesiMenu.Items.Add(adminSummaryMenuItem)
        sohbetListesiMenu.Items.Add(filesMenuItem)
        sohbetListesiMenu.Items.Add(sohbetSilAyirici)
        sohbetListesiMenu.Items.Add(sohbetiKaldirMenuItem)
    End Sub

    ''' <summary>
    ''' The queued line is SET_NOTIFICATION|key|minutes|mentionsOnly|True; for example, mute gives
    ''' "SET_NOTIFICATION|&lt;encoded key&gt;|60|False|True". Only the key goes through
    ''' EncodeClientField, and the Boolean is written as "True" or "False".
    ''' </summary>
    Private Sub UpdateSelectedNotificationSettings(muteMinutes As Integer, mentionsOnly As Boolean)
        Dim target = GetConversationMenuTargetKey()
        If writer Is Nothing OrElse String.IsNullOrWhiteSpace(target) Then Return

        QueueProtocolWrite("SET_NOTIFICATION|" & EncodeClientField(target) & "|" & muteMinutes.ToString() & "|" & mentionsOnly.ToString() & "|True")
    End Sub

    Private Sub BuildNewConversationMenu()
        yeniSohbetMenu = New DxAcilirMenu With {.Manager = barManager1}
        kisiEkleMenuItem = New DxMenuOgesi("Kişi ekle")
        grupOlusturMenuItem = New DxMenuOgesi("Grup oluştur")

        AddHandler kisiEkleMenuItem.Click, AddressOf AddPersonMenuItem_Click
        AddHandler grupOlusturMenuItem.Click, AddressOf buttongrup_Click

        yeniSohbetMenu.Items.Add(kisiEkleMenuItem)
        yeniSohbetMenu.Items.Add(grupOlusturMenuItem)
    End Sub

    Private Sub BuildPresenceMenu()
        brandHeader.Cursor = Cursors.Hand
        AddHandler brandHeader.Click, AddressOf PictureCurrentUser_Click
        If btnDurumGuncelle IsNot Nothing Then
            btnDurumGuncelle.Cursor = Cursors.Hand
            AddHandler btnDurumGuncelle.Click, Sub(sender, args) ShowPresenceDialog()
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens on the current status. Only a non-blank choice confirmed with OK changes
    ''' presence, and it is sent as a manual change (automatic False).
    ''' </summary>
    Private Sub ShowPresenceDialog()
        Using dialog As New FrmDurumSecimi(durumServisi.CurrentStatus)
            If dialog.ShowDialog(Me) = DialogResult.OK AndAlso Not String.IsNullOrWhiteSpace(dialog.SelectedStatus) Then
                SetMyPresence(dialog.SelectedStatus, False)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' With no writer, nothing changes, locally or on the server. Local status, layout and list are
    ''' updated before the command is queued, so they change even if the write later fails. The line
    ''' ends with an empty last field, and statusCode is not encoded.
    ''' </summary>
    Private Sub SetMyPresence(statusCode As String, automatic As Boolean)
        If writer Is Nothing Then Return

        durumServisi.SetCurrentStatus(statusCode, automatic)
        ApplyCurrentUserToLayout()
        KullaniciListesiniYenile()
        QueueProtocolWrite("SET_STATUS|" & statusCode & "|")
    End Sub

    Private Shared Function PresenceDisplayName(code As String) As String
        Return SohbetDurumServisi.DisplayName(code)
    End Function

    Private Function GetPresenceText(userCode As String) As String
        Return durumServisi.GetDisplayText(userCode)
    End Function

    Private Function GetPresenceIcon(userCode As String) As String
        Return durumServisi.GetIcon(userCode)
    End Function

    ''' <summary>
    ''' If GetLastInputInfo fails, the result is zero, which counts as not idle.
    ''' </summary>
    Private Shared Function GetSystemIdleTime() As TimeSpan
        Dim info As New LASTINPUTINFO With {.cbSize = CUInt(Marshal.SizeOf(GetType(LASTINPUTINFO)))}
        If Not GetLastInputInfo(info) Then Return TimeSpan.Zero

        ' Environment.TickCount is a signed Int32 that turns negative after about 24.9 days, so
        ' its bits are reread as unsigned to match the unsigned dwTime.
        Dim tickCount As UInteger = BitConverter.ToUInt32(BitConverter.GetBytes(Environment.TickCount), 0)
        ' The subtraction is done in Long and masked to 32 bits so a counter wraparound still
        ' gives the right gap: a tick of 5 against a dwTime of 4294967290 gives -4294967285, which
        ' the mask turns into 11 ms.
        Dim elapsedMs As UInteger = CUInt((CLng(tickCount) - CLng(info.dwTime)) And &HFFFFFFFFL)
        Return TimeSpan.FromMilliseconds(elapsedMs)
    End Function

    ''' <summary>
    ''' Each tick queues a heartbeat first, then asks durumServisi whether the idle time calls for a
    ''' status change. A non-blank answer goes through SetMyPresence as an automatic change, which
    ''' also queues SET_STATUS.
    ''' </summary>
    Private Sub PresenceTimer_Tick(sender As Object, e As EventArgs)
        If writer Is Nothing Then Return

        QueueProtocolWrite("HEARTBEAT")

        Dim idleTransition = durumServisi.EvaluateIdleTransition(GetSystemIdleTime())
        If Not String.IsNullOrWhiteSpace(idleTransition) Then
            SetMyPresence(idleTransition, True)
        End If
    End Sub

    ''' <summary>
    ''' The ordering is refreshed only after the stored state has been loaded.
    ''' </summary>
    Private Sub LoadRosterState()
        sohbetDurumDeposu.Yukle()
        sohbetSiralamasiServisi.SiralamayiYenile()
    End Sub

    Private Sub SaveRosterState()
        sohbetDurumDeposu.Kaydet()
    End Sub

    ''' <summary>
    ''' A right-clicked key takes precedence over the list selection; the favorite and clear paths
    ''' empty sagTikSohbetAnahtari, so later actions fall back to the selection. A null selected
    ''' item passes Nothing to HedefKoduAl.
    ''' </summary>
    Private Function GetConversationMenuTargetKey() As String
        If Not String.IsNullOrWhiteSpace(sagTikSohbetAnahtari) Then Return sagTikSohbetAnahtari
        Return HedefKoduAl(lstusers.SelectedItem?.ToString())
    End Function

    Private Sub ToggleSelectedFavorite()
        Dim key = GetConversationMenuTargetKey()
        ' Keys starting with "__SECTION__" are skipped, so section header rows are never acted on.
        If String.IsNullOrWhiteSpace(key) OrElse key.StartsWith("__SECTION__", StringComparison.Ordinal) Then Return

        ' Add returns False when the key is already present, so one call toggles the key: an
        ' absent key is added and a present one is removed.
        If Not favoriSohbetler.Add(key) Then favoriSohbetler.Remove(key)
        SaveRosterState()
        sagTikSohbetAnahtari = String.Empty
        KullaniciListesiniYenile()
    End Sub

    ''' <summary>
    ''' Builds a modal confirmation dialog in code; destructive switches the glyph to "!" and tints
    ''' the panel and confirm button red, otherwise it shows "✓" in blue. It returns True only for
    ''' Yes, so cancelling or closing the window gives False.
    ''' </summary>
    Private Function ShowConversationActionConfirmDialog(windowTitle As String, question As String, description As String, confirmText As String, destructive As Boolean) As Boolean
        Using dialog As New XtraForm()
            dialog.Text = windowTitle
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.MaximizeBox = False
            dialog.MinimizeBox = False
            dialog.ShowIcon = False
            dialog.ShowInTaskbar = False
            dialog.ClientSize = New Size(430, 190)
            dialog.Appearance.BackColor = Color.White
            dialog.Appearance.Options.UseBackColor = True

            Dim glyphPanel As New PanelControl With {
                .BorderStyle = BorderStyles.NoBorder
            }
            glyphPanel.Appearance.BackColor = If(destructive, Color.FromArgb(254, 242, 242), Color.FromArgb(239, 246, 255))
            glyphPanel.Appearance.Options.UseBackColor = True
            glyphPanel.Size = New Size(48, 48)
            glyphPanel.Location = New Point(22, 24)
            dialog.Controls.Add(glyphPanel)

            Dim glyphLabel As New LabelControl With {
                .Text = If(destructive, "!", "✓")
            }
            glyphLabel.Appearance.Font = New Font("Segoe UI", 17.0F, FontStyle.Bold)
            glyphLabel.Appearance.ForeColor = If(destructive, Color.FromArgb(220, 38, 38), Color.FromArgb(37, 99, 235))
            glyphLabel.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
            glyphLabel.Size = New Size(48, 48)
            glyphLabel.Appearance.TextOptions.HAlignment = HorzAlignment.Center
            glyphLabel.Appearance.TextOptions.VAlignment = VertAlignment.Center
            glyphPanel.Controls.Add(glyphLabel)

            Dim titleLabel As New LabelControl With {
                .Text = question
            }
            titleLabel.Appearance.Font = New Font("Segoe UI Semibold", 12.0F, FontStyle.Bold)
            titleLabel.Appearance.ForeColor = Color.FromArgb(45, 45, 45)
            titleLabel.Location = New Point(86, 26)
            dialog.Controls.Add(titleLabel)

            Dim bodyLabel As New LabelControl With {
                .Text = description
            }
            bodyLabel.Appearance.Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
            bodyLabel.Appearance.ForeColor = Color.FromArgb(100, 116, 139)
            bodyLabel.Appearance.TextOptions.WordWrap = WordWrap.Wrap
            bodyLabel.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
            bodyLabel.Size = New Size(315, 58)
            bodyLabel.Location = New Point(86, 58)
            dialog.Controls.Add(bodyLabel)

            Dim cancelButton As New SimpleButton With {
                .Text = "Vazgeç",
                .DialogResult = DialogResult.No
            }
            cancelButton.Size = New Size(92, 34)
            cancelButton.Location = New Point(214, 132)
            dialog.Controls.Add(cancelButton)

            Dim confirmButton As New SimpleButton With {
                .Text = confirmText,
                .DialogResult = DialogResult.Yes
            }
            confirmButton.Size = New Size(110, 34)
            confirmButton.Location = New Point(312, 132)
            confirmButton.Appearance.BackColor = If(destructive, Color.FromArgb(220, 38, 38), Color.FromArgb(36, 93, 170))
            confirmButton.Appearance.ForeColor = Color.White
            confirmButton.Appearance.Options.UseBackColor = True
            confirmButton.Appearance.Options.UseForeColor = True
            dialog.Controls.Add(confirmButton)

            ' Enter presses the confirm button and Esc the cancel button, so Enter confirms even
            ' the destructive variant.
            dialog.AcceptButton = confirmButton
            dialog.CancelButton = cancelButton

            Return dialog.ShowDialog(Me) = DialogResult.Yes
        End Using
    End Function

    Private Function ShowConversationClearConfirmDialog() As Boolean
        Return ShowConversationActionConfirmDialog(
            "Sohbeti temizle",
            "Sohbet geçmişi temizlensin mi?",
            "Mesaj geçmişi yalnızca sizin görünümünüzden temizlenir. Diğer kişi veya grup üyelerindeki mesajlar silinmez; yeni mesajlar normal şekilde görünür.",
            "Temizle",
            False)
    End Function

    Private Function ShowConversationDeleteConfirmDialog() As Boolean
        Return ShowConversationActionConfirmDialog(
            "Sohbeti sil",
            "Sohbet silinecek, emin misiniz?",
            "Sohbet geçmişi temizlenir ve kişi sol sohbet listenizden kaldırılır. Sunucu kayıtları fiziksel olarak silinmez; yeni mesaj gelirse sohbet yeniden görünür.",
            "Sohbeti sil",
            True)
    End Function

    ''' <summary>
    ''' Before queueing CLEAR_CONVERSATION, records in bekleyenSohbetTemizlemeSilmeModu whether the
    ''' key should also leave the list once the clear completes. A second request for the same key
    ''' overwrites the earlier mode.
    ''' </summary>
    Private Sub QueueConversationClear(key As String, removeFromListAfterClear As Boolean)
        ' Without a connection the user is warned, with a title that matches the action, and
        ' nothing is recorded or sent.
        If writer Is Nothing Then
            XtraMessageBox.Show("Sunucu bağlantısı yok. İşlem tamamlanamadı.",
                                If(removeFromListAfterClear, "Sohbeti sil", "Sohbeti temizle"),
                                MessageBoxButtons.OK,
                                MessageBoxIcon.Warning)
            Return
        End If

        bekleyenSohbetTemizlemeSilmeModu(key) = removeFromListAfterClear
        sagTikSohbetAnahtari = String.Empty
        QueueProtocolWrite("CLEAR_CONVERSATION|" & EncodeClientField(key))
    End Sub

    Private Sub ClearSelectedConversation()
        Dim key = GetConversationMenuTargetKey()
        If String.IsNullOrWhiteSpace(key) OrElse key.StartsWith("__SECTION__", StringComparison.Ordinal) Then Return
        ' The confirmation comes after the key checks, so header rows and blank keys never open a
        ' dialog.
        If Not ShowConversationClearConfirmDialog() Then Return

        QueueConversationClear(key, False)
    End Sub

    Private Sub RemoveSelectedConversation()
        Dim key = GetConversationMenuTargetKey()
        If String.IsNullOrWhiteSpace(key) OrElse key.StartsWith("__SECTION__", StringComparison.Ordinal) Then Return
        ' Keys starting with "GRP_" (ignoring case) are refused before the dialog appears; group
        ' conversations can only be cleared, not deleted.
        If key.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
            XtraMessageBox.Show("Grup sohbetleri bu menüden silinemez.", "Sohbeti sil", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If Not ShowConversationDeleteConfirmDialog() Then Return

        QueueConversationClear(key, True)
    End Sub

    ''' <summary>
    ''' Removes the target from every folder list in sohbetKlasorleri, skipping null lists. Any
    ''' exception is swallowed, so a removal may be partial without the caller knowing.
    ''' </summary>
    Private Sub RemoveConversationFromCustomFolders(target As String)
        Try
            For Each folderTargets In sohbetKlasorleri.Values
                folderTargets?.Remove(target)
            Next
        Catch
        End Try
    End Sub

End Class
