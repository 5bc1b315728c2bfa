' Drives the chat window's group menu, the empty and active conversation layouts, the composer's
' send permissions, the generated header avatar, the in-conversation search box, message drafts
' and typing signals. Group commands read permissions from grupYetkiServisi and send
' pipe-separated protocol lines through QueueProtocolWrite. Those lines use the group code that
' GetSelectedGroupId resolves from the selected roster entry. The empty and active layouts each
' set the same header, search and composer controls, so whichever runs last decides what is shown.
' UpdateComposerAccessPresentation only acts once BuildAnnouncementRestrictionNotice has created
' the notice control. Typing starts in TxtMessage_TextChanged, and typingTimer sends the matching
' stop signal after a pause.
Imports System.Math
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Drawing.Printing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Navigation
Imports DevExpress.Utils
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Creates each menu and item only when its field is still Nothing, so repeated calls never add
    ''' duplicate items. Items are appended in creation order, which fixes their order in the menu.
    ''' Manager is reassigned on every call, so menus created earlier are also bound to barManager1.
    ''' </summary>
    Private Sub EnsureContextMenusInitialized()
        If Me.mesajMenusu Is Nothing Then
            Me.mesajMenusu = New DxAcilirMenu()
        End If
        Me.mesajMenusu.Manager = barManager1
        If Me.kopyalaToolStripMenuItem Is Nothing Then
            Me.kopyalaToolStripMenuItem = New DxMenuOgesi("Kopyala")
            Me.mesajMenusu.Items.Add(Me.kopyalaToolStripMenuItem)
        End If
        If Me.duzenleToolStripMenuItem Is Nothing Then
            Me.duzenleToolStripMenuItem = New DxMenuOgesi("Düzenle")
            Me.mesajMenusu.Items.Add(Me.duzenleToolStripMenuItem)
        End If
        If Me.silToolStripMenuItem Is Nothing Then
            Me.silToolStripMenuItem = New DxMenuOgesi("Sil")
            Me.mesajMenusu.Items.Add(Me.silToolStripMenuItem)
        End If

        If Me.grupMenusu Is Nothing Then
            Me.grupMenusu = New DxAcilirMenu()
        End If
        Me.grupMenusu.Manager = barManager1
        If Me.grupDetaylarıToolStripMenuItem Is Nothing Then
            Me.grupDetaylarıToolStripMenuItem = New DxMenuOgesi("Grup Bilgileri")
            Me.grupMenusu.Items.Add(Me.grupDetaylarıToolStripMenuItem)
        End If
        If Me.uyeEkleToolStripMenuItem Is Nothing Then
            Me.uyeEkleToolStripMenuItem = New DxMenuOgesi("Üye Ekle")
            Me.grupMenusu.Items.Add(Me.uyeEkleToolStripMenuItem)
        End If
        If Me.uyeCikarToolStripMenuItem Is Nothing Then
            Me.uyeCikarToolStripMenuItem = New DxMenuOgesi("Üye Çıkar")
            Me.grupMenusu.Items.Add(Me.uyeCikarToolStripMenuItem)
        End If
        If Me.gruptanAyrılToolStripMenuItem Is Nothing Then
            Me.gruptanAyrılToolStripMenuItem = New DxMenuOgesi("Gruptan Ayrıl")
            Me.grupMenusu.Items.Add(Me.gruptanAyrılToolStripMenuItem)
        End If
        If Me.grubuSilToolStripMenuItem Is Nothing Then
            Me.grubuSilToolStripMenuItem = New DxMenuOgesi("Grubu Sil")
            Me.grupMenusu.Items.Add(Me.grubuSilToolStripMenuItem)
        End If
    End Sub

    ''' <summary>
    ''' Both guards show a message and return before anything is shown. ConfigureGroupMenu runs
    ''' right before ShowPopup, so item visibility reflects the permissions at the moment the menu
    ''' opens, not when the group was selected. The popup appears at the current cursor position.
    ''' </summary>
    Private Sub btnGrupMenu_Click(sender As Object, e As EventArgs)
        If popupMenu1 Is Nothing Then
            XtraMessageBox.Show("Hata: popupMenu1 nesnesi oluşturulmamış!")
            Return
        End If

        If popupMenu1.Manager Is Nothing Then
            XtraMessageBox.Show("Hata: popupMenu1'in bir BarManager'a ihtiyacı var!")
            Return
        End If

        ConfigureGroupMenu()
        popupMenu1.ShowPopup(Control.MousePosition)
    End Sub

    ''' <summary>
    ''' The three permission queries all use the group resolved from the roster selection, which is
    ''' an empty string when no group is selected. The details item is always hidden and the leave
    ''' item always shown. Adding and removing members and the admin-only toggle need admin or
    ''' founder rights. Promoting, demoting and deleting the group need founder rights.
    ''' </summary>
    Private Sub ConfigureGroupMenu()
        Dim selectedGroupId = GetSelectedGroupId()
        Dim isGroupFounder = grupYetkiServisi.KurucuMu(selectedGroupId, kullaniciAdim)
        Dim canManageMembers = grupYetkiServisi.YoneticiVeyaKurucuMu(selectedGroupId, kullaniciAdim)
        Dim onlyAdminsCanSend = grupYetkiServisi.YalnizcaYoneticilerMesajAtabilir(selectedGroupId)

        menuGrupDetay.Visibility = BarItemVisibility.Never
        menuGruptanAyril.Visibility = BarItemVisibility.Always

        menuUyeEkle.Visibility = If(canManageMembers, BarItemVisibility.Always, BarItemVisibility.Never)
        menuUyeCikar.Visibility = If(canManageMembers, BarItemVisibility.Always, BarItemVisibility.Never)
        menuYoneticiMesajIzni.Visibility = If(canManageMembers, BarItemVisibility.Always, BarItemVisibility.Never)
        ' The pressed state and the check mark in the caption both show the current admin-only
        ' setting, which is the value BtnAdminOnly_ItemClick inverts.
        menuYoneticiMesajIzni.Down = onlyAdminsCanSend
        menuYoneticiMesajIzni.Caption = If(onlyAdminsCanSend, "Sadece yöneticiler mesaj atabilir  ✓", "Sadece yöneticiler mesaj atabilir")

        menuYoneticiYap.Visibility = If(isGroupFounder, BarItemVisibility.Always, BarItemVisibility.Never)
        menuYoneticiligiKaldir.Visibility = If(isGroupFounder, BarItemVisibility.Always, BarItemVisibility.Never)

        menuGrupSil.Visibility = If(isGroupFounder, BarItemVisibility.Always, BarItemVisibility.Never)
    End Sub

    ''' <summary>
    ''' These bar-item handlers forward to the older click handlers with Nothing for sender and
    ''' arguments, so those handlers must not read either parameter.
    ''' </summary>
    Private Sub BtnMenuDetay_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        grupDetaylarıToolStripMenuItem_Click(Nothing, Nothing)
    End Sub

    Private Sub BtnMenuUyeEkle_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        uyeEkleToolStripMenuItem_Click(Nothing, Nothing)
    End Sub

    Private Sub BtnMenuUyeCikar_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        uyeCikarToolStripMenuItem_Click(Nothing, Nothing)
    End Sub

    Private Sub BtnMenuAyril_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        gruptanAyrılToolStripMenuItem_Click(Nothing, Nothing)
    End Sub

    Private Sub BtnMenuSil_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        grubuSilToolStripMenuItem_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Promote and demote share one flow, and the Boolean picks the role list, the dialog texts and
    ''' the protocol command.
    ''' </summary>
    Private Sub BtnPromote_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        ChangeSelectedMemberRole(True)
    End Sub

    Private Sub BtnDemote_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        ChangeSelectedMemberRole(False)
    End Sub

    ''' <summary>
    ''' Sends the inverse of the locally known setting. For example, when the service reports True,
    ''' the queued line is "SET_ADMIN_ONLY|&lt;group&gt;|False", because a Boolean interpolates as
    ''' True or False. This method only queues the request and does not change the local setting
    ''' itself.
    ''' </summary>
    Private Sub BtnAdminOnly_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Dim selectedGroupId = GetSelectedGroupId()
        If String.IsNullOrEmpty(selectedGroupId) Then Return
        Dim onlyAdminsCanSend = grupYetkiServisi.YalnizcaYoneticilerMesajAtabilir(selectedGroupId)
        QueueProtocolWrite($"SET_ADMIN_ONLY|{selectedGroupId}|{Not onlyAdminsCanSend}")
    End Sub

    ''' <summary>
    ''' Promoting offers members whose role is "UYE", and demoting offers those whose role is
    ''' "YONETICI". The chosen member code is sent as "PROMOTE_ADMIN|group|member" or
    ''' "DEMOTE_ADMIN|group|member". Returns without doing anything when no group is selected.
    ''' </summary>
    Private Sub ChangeSelectedMemberRole(promote As Boolean)
        Dim selectedGroupId = GetSelectedGroupId()
        If String.IsNullOrEmpty(selectedGroupId) Then Return

        Dim targets = grupYetkiServisi.BelirliRoldekiUyeler(selectedGroupId, If(promote, "UYE", "YONETICI"))
        ' Members with no cached profile still appear, because a fallback profile is built that
        ' uses the member code as both code and display name.
        Dim displayList = targets.Select(Function(code)
                                             Dim profile As KullaniciProfilBilgisi
                                             If Not kullaniciProfilleri.TryGetValue(code, profile) Then
                                                 profile = New KullaniciProfilBilgisi With {.Code = code, .DisplayName = code}
                                             End If
                                             Return profile
                                         End Function).ToList()

        ' An empty candidate list shows an explanatory message instead of opening an empty picker.
        If displayList.Count = 0 Then
            XtraMessageBox.Show(If(promote, "Yönetici yapılabilecek üye yok.", "Yöneticiliği kaldırılabilecek üye yok."))
            Return
        End If

        ' The member-removal form is reused as a generic picker with custom title and button
        ' texts. SeciliUye is read inside the Using block, before the form is disposed, and
        ' nothing is sent unless the dialog returns OK.
        Using secimForm As New FrmUyeCikar(displayList, "Grup", If(promote, "Yönetici yapılacak üyeyi seçin", "Yöneticiliği kaldırılacak üyeyi seçin"), If(promote, "Yönetici Yap", "Yetkiyi Kaldır"))
            If secimForm.ShowDialog(Me) = DialogResult.OK Then
                QueueProtocolWrite(If(promote, "PROMOTE_ADMIN|", "DEMOTE_ADMIN|") & selectedGroupId & "|" & secimForm.SeciliUye)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Resolves the selected roster text through SohbetHedefCozumleyicisi. Only a valid target that
    ''' is a group yields its code, and a direct chat, an invalid target or no selection yields an
    ''' empty string, which callers check with IsNullOrEmpty.
    ''' </summary>
    Private Function GetSelectedGroupId() As String
        Dim selectedValue = lstusers.SelectedItem?.ToString()
        Dim hedef = SohbetHedefCozumleyicisi.Coz(selectedValue)
        Return If(hedef.Gecerli AndAlso hedef.GrupMu, hedef.HedefKodu, String.Empty)
    End Function

    ''' <summary>
    ''' Dispatches on the clicked item's caption, so these strings must match the captions exactly.
    ''' Any other caption, such as the promote, demote or admin-only items, falls through and does
    ''' nothing here.
    ''' </summary>
    Private Sub PopupMenu1_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs)
        Dim selectedText = e.Item.Caption

        If selectedText = "Grup Bilgileri" Then
            grupDetaylarıToolStripMenuItem_Click(Nothing, Nothing)
        ElseIf selectedText = "Üye Ekle" Then
            uyeEkleToolStripMenuItem_Click(Nothing, Nothing)
        ElseIf selectedText = "Üye Çıkar" Then
            uyeCikarToolStripMenuItem_Click(Nothing, Nothing)
        ElseIf selectedText = "Gruptan Ayrıl" Then
            gruptanAyrılToolStripMenuItem_Click(Nothing, Nothing)
        ElseIf selectedText = "Grubu Sil" Then
            grubuSilToolStripMenuItem_Click(Nothing, Nothing)
        End If

    End Sub


    ''' <summary>
    ''' Clips the avatar control to the ellipse inscribed in its current size. The -1 keeps the edge
    ''' inside the last pixel row and column. The Region is fixed at call time, so a later resize
    ''' needs another call.
    ''' </summary>
    Private Sub AvatarYuvarlat()
        Dim gp As New GraphicsPath()
        gp.AddEllipse(0, 0, pictureAvatar.Width - 1, pictureAvatar.Height - 1)
        pictureAvatar.Region = New Region(gp)
    End Sub

    ''' <summary>
    ''' Turns the button into a 42×42 icon-only control that never takes focus or a tab stop. It is
    ''' transparent at rest, gets a light fill on hover and a darker fill when pressed. Each Use*
    ''' flag must be set, or the matching appearance colour is ignored. A Nothing button is ignored.
    ''' </summary>
    Private Sub ConfigureChatIconButton(button As DevExpress.XtraEditors.SimpleButton)
        If button Is Nothing Then Return

        button.Text = String.Empty
        button.Size = New Size(42, 42)
        button.Padding = Padding.Empty
        button.AllowFocus = False
        button.TabStop = False
        button.Cursor = Cursors.Hand
        button.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light
        button.LookAndFeel.UseDefaultLookAndFeel = True
        button.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        button.ImageOptions.ImageToTextIndent = 0

        button.Appearance.BackColor = Color.Transparent
        button.Appearance.BackColor2 = Color.Transparent
        button.Appearance.ForeColor = Color.FromArgb(51, 65, 85)
        button.Appearance.Options.UseBackColor = True
        button.Appearance.Options.UseForeColor = True

        button.AppearanceHovered.BackColor = Color.FromArgb(241, 245, 249)
        button.AppearanceHovered.ForeColor = Color.FromArgb(30, 64, 175)
        button.AppearanceHovered.Options.UseBackColor = True
        button.AppearanceHovered.Options.UseForeColor = True

        button.AppearancePressed.BackColor = Color.FromArgb(226, 232, 240)
        button.AppearancePressed.ForeColor = Color.FromArgb(30, 64, 175)
        button.AppearancePressed.Options.UseBackColor = True
        button.AppearancePressed.Options.UseForeColor = True
    End Sub

    ''' <summary>
    ''' Ends local typing before the active conversation is cleared, so STOP_TYPING is sent to
    ''' whatever target EndLocalTyping reports.
    ''' </summary>
    Private Sub ShowEmptyConversationState()
        If yazmaDurumServisi IsNot Nothing Then
            SendTypingSignal("STOP_TYPING", yazmaDurumServisi.EndLocalTyping())
        End If

        aktifsohbetkullanicisi = String.Empty

        ' The suppression flag is restored to its previous value rather than to False, so a
        ' suppression set by an outer caller survives. The Finally block also stops an exception
        ' from leaving the flag stuck at True.
        Dim wasSuppressed = sohbetSecimOlayiniBastir
        sohbetSecimOlayiniBastir = True
        Try
            If lstusers IsNot Nothing Then
                lstusers.SelectedIndex = -1
            End If
        Finally
            sohbetSecimOlayiniBastir = wasSuppressed
        End Try

        ' Rendered messages are removed before the placeholder is added to flowMessage, so the
        ' placeholder is the only content left.
        ClearRenderedMessageControls()

        ' Scrolling and padding are switched off so the placeholder can fill the area.
        ' ShowActiveConversationState restores the padding to 30, 22, 30, 36 and turns AutoScroll
        ' back on.
        If flowMessage IsNot Nothing Then
            flowMessage.AutoScroll = False
            flowMessage.Padding = New Padding(0)
            flowMessage.AutoScrollMinSize = Size.Empty
        End If

        If panel1 IsNot Nothing Then panel1.Visible = False
        If announcementRestrictionContent IsNot Nothing Then announcementRestrictionContent.Visible = False
        If selectionActionBar IsNot Nothing Then selectionActionBar.Visible = False
        If pinnedMessageBar IsNot Nothing Then pinnedMessageBar.Visible = False
        If pendingAttachmentBar IsNot Nothing Then pendingAttachmentBar.Visible = False
        If replyComposerBar IsNot Nothing Then replyComposerBar.Visible = False

        If txtAra IsNot Nothing Then
            txtAra.Text = String.Empty
            txtAra.Visible = False
        End If

        If emptyConversationContent IsNot Nothing Then
            emptyConversationContent.Visible = True
            ' Sized to the client area minus 2, with a floor of 300×280. A 900×600 client gives
            ' 898×598, while a client 250 wide still gives a width of 300.
            emptyConversationContent.Width = Math.Max(300, flowMessage.ClientSize.Width - 2)
            emptyConversationContent.Height = Math.Max(280, flowMessage.ClientSize.Height - 2)
            flowMessage.Controls.Add(emptyConversationContent)
        End If

        If pictureAvatar IsNot Nothing Then
            pictureAvatar.Visible = False
            pictureAvatar.Cursor = Cursors.Default
        End If

        If btnGrupMenu IsNot Nothing Then btnGrupMenu.Visible = False
        If conversationTitle IsNot Nothing Then
            conversationTitle.Cursor = Cursors.Default
            ' With the avatar hidden, the title moves left to x=24, where the active layout places
            ' it at 76. Its width runs up to the group-menu button less a 16-pixel gap, but never
            ' below 180.
            conversationTitle.Location = New Point(24, 13)
            conversationTitle.Width = Math.Max(180, btnGrupMenu.Left - conversationTitle.Left - 16)
            conversationTitle.DataContext = New HeaderViewModel() With {
                .Title = "Bir sohbet seçiniz",
                .Subtitle = "Yeni bir kişiyle mesajlaşmak için soldan kişi ekleyebilir veya yeni bir grup oluşturabilirsiniz."
            }
            conversationTitle.RefreshDataContext()
        End If
    End Sub


    ''' <summary>
    ''' Shows the composer panel unconditionally. If UpdateComposerAccessPresentation ran before
    ''' this, its decision to hide panel1 for an announcement group is overridden. Here the title
    ''' width is bounded by the search box instead of the group-menu button.
    ''' </summary>
    Private Sub ShowActiveConversationState()
        If emptyConversationContent IsNot Nothing Then emptyConversationContent.Visible = False
        If announcementRestrictionContent IsNot Nothing Then announcementRestrictionContent.Visible = False
        flowMessage.Padding = New Padding(30, 22, 30, 36)
        flowMessage.AutoScroll = True
        panel1.Visible = True
        txtAra.Visible = True
        pictureAvatar.Visible = True
        pictureAvatar.Cursor = Cursors.Hand
        conversationTitle.Cursor = Cursors.Hand
        conversationTitle.Location = New Point(76, 13)
        conversationTitle.Width = Math.Max(180, txtAra.Left - conversationTitle.Left - 16)
    End Sub


    ''' <summary>
    ''' Each call creates a new bottom-docked, 76-pixel-high notice inside the conversation panel
    ''' and replaces the field's reference. The notice starts hidden.
    ''' UpdateComposerAccessPresentation returns early until this field is set.
    ''' </summary>
    Private Sub BuildAnnouncementRestrictionNotice()
        announcementRestrictionContent = New HtmlContentControl With {
            .Parent = conversation,
            .Dock = DockStyle.Bottom,
            .Height = 76,
            .Visible = False,
            .BackColor = Color.White,
            .AllowFocus = False,
            .TabStop = False
        }

        ' The first argument is the HTML markup and the second is its CSS. A centred 54-pixel card
        ' holds a round icon badge and two lines of text.
        announcementRestrictionContent.HtmlTemplate.Set(
            "<div class='wrap'>" &
            "<div class='card'>" &
            "<div class='icon'>i</div>" &
            "<div class='copy'>" &
            "<div class='title'>Bu grup duyuru grubudur</div>" &
            "<div class='text'>Burada sadece yöneticiler yazabilir.</div>" &
            "</div>" &
            "</div>" &
            "</div>",
            ".wrap{" &
            "display:flex;" &
            "align-items:center;" &
            "justify-content:center;" &
            "height:100%;" &
            "padding:10px 22px;" &
            "background-color:#ffffff;" &
            "}" &
            ".card{" &
            "display:flex;" &
            "align-items:center;" &
            "width:100%;" &
            "height:54px;" &
            "padding:0 16px;" &
            "border-radius:12px;" &
            "background-color:#eff6ff;" &
            "border:1px solid #bfdbfe;" &
            "}" &
            ".icon{" &
            "display:flex;" &
            "align-items:center;" &
            "justify-content:center;" &
            "width:28px;" &
            "height:28px;" &
            "border-radius:14px;" &
            "background-color:#2563eb;" &
            "color:#ffffff;" &
            "font-size:14px;" &
            "font-weight:800;" &
            "margin-right:12px;" &
            "}" &
            ".copy{display:flex;flex-direction:column;} " &
            ".title{font-size:12px;font-weight:750;color:#1e3a8a;} " &
            ".text{font-size:10px;color:#475569;margin-top:3px;}")

        ' Z-order decides both overlap and the order in which docked siblings claim space along
        ' the bottom edge.
        announcementRestrictionContent.BringToFront()
    End Sub

    ''' <summary>
    ''' True only when the id is non-blank, grupTipleri has an entry for it and that type equals
    ''' "DUYURU" ignoring case. A group missing from grupTipleri counts as not an announcement
    ''' group.
    ''' </summary>
    Private Function IsAnnouncementGroup(groupId As String) As Boolean
        Dim groupType As String = Nothing
        Return Not String.IsNullOrWhiteSpace(groupId) AndAlso
               grupTipleri.TryGetValue(groupId, groupType) AndAlso
               String.Equals(groupType, "DUYURU", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A conversation counts as a group when its code starts with "GRP_", and direct chats can
    ''' always send. The restriction notice replaces the composer only in an announcement group
    ''' where the user may not send. In any other group where sending is not allowed, the composer
    ''' stays visible but disabled, with a different prompt.
    ''' </summary>
    Private Sub UpdateComposerAccessPresentation()
        If panel1 Is Nothing OrElse announcementRestrictionContent Is Nothing Then Return

        If String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            panel1.Visible = False
            announcementRestrictionContent.Visible = False
            Return
        End If

        Dim isGroup = aktifsohbetkullanicisi.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase)
        Dim canSend = Not isGroup OrElse grupYetkiServisi.MesajGonderebilir(aktifsohbetkullanicisi, kullaniciAdim)
        Dim isAnnouncementOnly = isGroup AndAlso Not canSend AndAlso IsAnnouncementGroup(aktifsohbetkullanicisi)

        ' Selection mode hides both the composer and the notice. For example, a plain member of a
        ' "DUYURU" group that blocks them gets isGroup=True, canSend=False and
        ' isAnnouncementOnly=True. As a result, panel1 is hidden and the notice is shown.
        panel1.Visible = Not isSelectionMode AndAlso Not isAnnouncementOnly
        announcementRestrictionContent.Visible = If(isSelectionMode, False, isAnnouncementOnly)

        txtMessage.Enabled = canSend
        buttonsend.Enabled = canSend
        dosyabtn.Enabled = canSend
        calendarButton.Enabled = canSend
        ' The poll button exists only in group chats. In a blocked group that is not an
        ' announcement group it stays visible but disabled.
        anketbtn.Visible = isGroup AndAlso Not isAnnouncementOnly
        anketbtn.Enabled = If(isGroup, canSend, False)

        txtMessage.Properties.NullValuePrompt =
            If(canSend, "Mesajınızı yazın...", "Bu grupta yalnızca yöneticiler mesaj gönderebilir")

        If announcementRestrictionContent.Visible Then
            announcementRestrictionContent.BringToFront()
        End If

        ' Layout runs last, so it measures the final visibility of the composer and the notice.
        UpdateComposerLayout()
    End Sub

    ''' <summary>
    ''' The colour is the absolute string hash modulo the 8 palette entries, so a name gets the same
    ''' colour for as long as its hash is stable. The circle is filled with a diagonal gradient from
    ''' that colour to a slightly darker shade, and the initials are drawn on top.
    ''' </summary>
    Private Sub OlusturAvatar(kullaniciAdi As String)
        Dim avatarColors As Color() = {
            Color.FromArgb(0, 168, 132),
            Color.FromArgb(83, 189, 235),
            Color.FromArgb(142, 68, 173),
            Color.FromArgb(243, 156, 18),
            Color.FromArgb(231, 76, 60),
            Color.FromArgb(46, 204, 113),
            Color.FromArgb(52, 152, 219),
            Color.FromArgb(241, 196, 15)
        }
        Dim colorIndex As Integer = Math.Abs(kullaniciAdi.GetHashCode()) Mod avatarColors.Length
        Dim avatarColor As Color = avatarColors(colorIndex)

        Dim w As Integer = pictureAvatar.Width
        Dim h As Integer = pictureAvatar.Height

        Dim bmp As New Bitmap(w, h)
        Using graphic As Graphics = Graphics.FromImage(bmp)
            graphic.SmoothingMode = SmoothingMode.AntiAlias
            graphic.InterpolationMode = InterpolationMode.HighQualityBicubic
            graphic.PixelOffsetMode = PixelOffsetMode.HighQuality
            graphic.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            graphic.Clear(Color.Transparent)

            Using brush As New LinearGradientBrush(New Rectangle(0, 0, w, h), avatarColor, ControlPaint.Dark(avatarColor, 0.1F), LinearGradientMode.ForwardDiagonal)
                graphic.FillEllipse(brush, 0, 0, w - 1, h - 1)
            End Using

            ' Splitting on space, dot and underscore gives initials for multi-part names, such as
            ' "first.last" becoming "FL". A single part falls back to its first two characters,
            ' such as "guest" becoming "GU". One character is used alone, and an empty name shows
            ' "?".
            Dim nameParts() As String = kullaniciAdi.Split({" "c, "."c, "_"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim shortName As String = ""

            If nameParts.Length >= 2 Then
                shortName = $"{nameParts(0)(0)}{nameParts(1)(0)}".ToUpperInvariant()
            ElseIf kullaniciAdi.Length >= 2 Then
                shortName = kullaniciAdi.Substring(0, 2).ToUpperInvariant()
            ElseIf kullaniciAdi.Length = 1 Then
                shortName = kullaniciAdi.ToUpperInvariant()
            Else
                shortName = "?"
            End If

            ' The font size scales with the avatar width, so a 40-pixel avatar uses 16-point text.
            Dim fontSize As Single = w * 0.4F
            Using drawFont As New Font("Segoe UI", fontSize, FontStyle.Bold)
                Using sf As New StringFormat()
                    sf.Alignment = StringAlignment.Center
                    sf.LineAlignment = StringAlignment.Center

                    Dim rect As New RectangleF(0, 0, w, h)

                    Using shadowBrush As New SolidBrush(Color.FromArgb(40, Color.Black))
                        graphic.DrawString(shortName, drawFont, shadowBrush, rect, sf)
                    End Using

                    Using textBrush As New SolidBrush(Color.White)
                        graphic.DrawString(shortName, drawFont, textBrush, rect, sf)
                    End Using
                End Using
            End Using
        End Using

        ' The previous avatar is disposed once replaced, so switching conversations does not pile up bitmaps.
        Dim previousAvatar = pictureAvatar.Image
        ' The new image is assigned before the old one is disposed, so the control never holds a
        ' disposed bitmap.
        pictureAvatar.Image = bmp
        If previousAvatar IsNot Nothing Then previousAvatar.Dispose()

        pictureAvatar.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        pictureAvatar.Properties.Appearance.BackColor = Color.Transparent

        pictureAvatar.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Ignored while no conversation is selected. Each keystroke restarts the search timer, which
    ''' runs again only for at least two trimmed characters. For example, "a" cancels a pending
    ''' search and "ab" schedules one. The selection handler is then re-run to refresh the view.
    ''' </summary>
    Private Sub TxtAra_TextChanged(sender As Object, e As EventArgs)
        If lstusers.SelectedItem Is Nothing Then Exit Sub

        If conversationSearchTimer IsNot Nothing Then
            conversationSearchTimer.Stop()
            If txtAra.Text.Trim().Length >= 2 Then
                conversationSearchTimer.Start()
            End If
        End If

        If String.IsNullOrWhiteSpace(txtAra.Text) Then
            ' Temizlenince eski arama sonuçları kalmasın.
            conversationSearchResults.Clear()
        End If

        lstusers_SelectedIndexChanged(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Shared so it can style any search editor. The normal, focused, read-only and disabled
    ''' appearances all use explicit colours, and the prompt also shows for an empty value. Each
    ''' call attaches four more event handlers, so it belongs once per editor.
    ''' </summary>
    Private Shared Sub ConfigureSearchEditor(searchEditor As DevExpress.XtraEditors.TextEdit, prompt As String)
        If searchEditor Is Nothing Then Return

        Dim textColor As Color = Color.FromArgb(30, 41, 59)
        Dim promptColor As Color = Color.FromArgb(100, 116, 139)
        Dim backgroundColor As Color = Color.FromArgb(248, 250, 252)

        searchEditor.ForeColor = textColor
        searchEditor.BackColor = backgroundColor
        searchEditor.Properties.NullValuePrompt = prompt
        searchEditor.Properties.NullValuePromptShowForEmptyValue = True

        searchEditor.Properties.Appearance.ForeColor = textColor
        searchEditor.Properties.Appearance.BackColor = backgroundColor
        searchEditor.Properties.Appearance.Options.UseForeColor = True
        searchEditor.Properties.Appearance.Options.UseBackColor = True

        searchEditor.Properties.AppearanceFocused.ForeColor = textColor
        searchEditor.Properties.AppearanceFocused.BackColor = Color.White
        searchEditor.Properties.AppearanceFocused.Options.UseForeColor = True
        searchEditor.Properties.AppearanceFocused.Options.UseBackColor = True

        searchEditor.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        searchEditor.Properties.AppearanceFocused.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center

        searchEditor.Properties.AppearanceReadOnly.ForeColor = textColor
        searchEditor.Properties.AppearanceReadOnly.Options.UseForeColor = True
        searchEditor.Properties.AppearanceDisabled.ForeColor = promptColor
        searchEditor.Properties.AppearanceDisabled.Options.UseForeColor = True

        ' The lambda captures the editor and colours, and the handlers below reapply them whenever
        ' the editor's handle is created, focus enters or leaves, or its value changes.
        Dim applyInputColors As Action = Sub()
                                             searchEditor.ForeColor = textColor
                                             searchEditor.BackColor = backgroundColor
                                         End Sub

        applyInputColors.Invoke()

        AddHandler searchEditor.HandleCreated, Sub(s, args) applyInputColors()
        AddHandler searchEditor.Enter, Sub(s, args) applyInputColors()
        AddHandler searchEditor.Leave, Sub(s, args) applyInputColors()
        AddHandler searchEditor.EditValueChanged, Sub(s, args) applyInputColors()
    End Sub

    ''' <summary>
    ''' While taslakYukleniyor is set, neither the draft store nor typing signals are touched. A
    ''' blank message removes the conversation's draft, other text replaces it, and the roster state
    ''' is saved on every such change.
    ''' </summary>
    Private Sub TxtMessage_TextChanged(sender As Object, e As EventArgs)
        If Not taslakYukleniyor AndAlso Not String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            If String.IsNullOrWhiteSpace(txtMessage.Text) Then
                sohbetTaslaklari.Remove(aktifsohbetkullanicisi)
            Else
                sohbetTaslaklari(aktifsohbetkullanicisi) = txtMessage.Text
            End If

            SaveRosterState()
        End If

        If taslakYukleniyor Then
            Return
        End If

        ' Signals are sent only when BeginLocalTyping returns True. If the earlier local target
        ' differs from the current chat, ignoring case, that target first gets STOP_TYPING and the
        ' current chat then gets TYPING.
        If Not String.IsNullOrWhiteSpace(txtMessage.Text) AndAlso Not String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            Dim oncekiYazanSohbet As String = yazmaDurumServisi.GetLocalTarget()

            If yazmaDurumServisi.BeginLocalTyping(aktifsohbetkullanicisi) Then
                If Not String.IsNullOrWhiteSpace(oncekiYazanSohbet) AndAlso
                   Not oncekiYazanSohbet.Equals(aktifsohbetkullanicisi, StringComparison.OrdinalIgnoreCase) Then
                    SendTypingSignal("STOP_TYPING", oncekiYazanSohbet)
                End If

                SendTypingSignal("TYPING", aktifsohbetkullanicisi)
            End If
        End If

        ' The timer restarts on every change outside draft loading, even when the text became
        ' blank, so the stop signal follows each pause in typing.
        typingTimer.Stop()
        typingTimer.Start()
        UpdateComposerLayout()
    End Sub

    Private Sub TxtMessage_KeyPress(sender As Object, e As KeyPressEventArgs)

    End Sub

    ''' <summary>
    ''' Stopping the timer makes each pause produce exactly one tick, which sends STOP_TYPING to the
    ''' target that EndLocalTyping returns.
    ''' </summary>
    Private Sub TypingTimer_Tick(sender As Object, e As EventArgs)
        typingTimer.Stop()
        SendTypingSignal("STOP_TYPING", yazmaDurumServisi.EndLocalTyping())
    End Sub

End Class
