Imports System.ComponentModel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    Private grupFotoServisi As GrupFotoServisi

#Region "Sohbet Görünümü"

    ''' <summary>
    ''' Styles the conversation header, the empty state and the composer, which the designer only
    ''' creates. The header's search box and menu button are placed from the right edge on every
    ''' resize; the composer is placed by UpdateComposerLayout.
    ''' </summary>
    Private Sub BuildConversation()
        panelChatHeader.Height = 78
        panelChatHeader.BorderStyle = BorderStyles.NoBorder
        panelChatHeader.BackColor = Color.White
        conversationTitle.BackColor = Color.White
        conversationTitle.AllowFocus = False
        conversationTitle.TabStop = False
        ' ${Title} and ${Subtitle} come from the HeaderViewModel set by UpdateConversationHeader and
        ' ShowEmptyConversationState.
        conversationTitle.HtmlTemplate.Set(
            "<div class='head'><div class='title'>${Title}</div><div class='subtitle'>${Subtitle}</div></div>",
            ".head{display:flex;flex-direction:column;justify-content:center;height:50px;min-width:0;}" &
            ".title{font-size:15px;font-weight:750;color:#142337;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;}" &
            ".subtitle{font-size:10px;color:#708096;margin-top:4px;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;}")

        ' The designer creates the in-conversation search box without a parent.
        txtAra.Parent = panelChatHeader
        txtAra.Properties.AutoHeight = False
        txtAra.Size = New Size(220, 40)
        ConfigureChatIconButton(btnGrupMenu)
        btnGrupMenu.Text = "⋮"
        btnGrupMenu.ToolTip = "Grup işlemleri"
        btnGrupMenu.Appearance.Font = New Font("Segoe UI", 15.0!, FontStyle.Bold)
        btnGrupMenu.Appearance.Options.UseFont = True
        Dim setHeaderLayout As Action =
            Sub()
                btnGrupMenu.Location = New Point(panelChatHeader.Width - btnGrupMenu.Width - 18, 18)
                txtAra.Location = New Point(btnGrupMenu.Left - txtAra.Width - 12, 19)
            End Sub
        AddHandler panelChatHeader.Resize, Sub(sender, args) setHeaderLayout()
        setHeaderLayout()

        ' Right-clicking a group's avatar or title opens the group menu, whose items PopupMenu1_ItemClick
        ' dispatches by caption.
        Dim grupMenusunuAc As MouseEventHandler =
            Sub(sender, args)
                If args.Button = MouseButtons.Right AndAlso Not String.IsNullOrEmpty(GetSelectedGroupId()) Then grupMenusu.Show(CType(sender, Control), args.Location)
            End Sub
        AddHandler pictureAvatar.MouseUp, grupMenusunuAc
        AddHandler conversationTitle.MouseUp, grupMenusunuAc
        AddHandler grupMenusu.Opening, AddressOf GrupMenusu_Opening
        For Each grupOgesi In grupMenusu.Items.OfType(Of DxMenuOgesi)()
            AddHandler grupOgesi.Click, Sub(sender, args) PopupMenu1_ItemClick(sender, DirectCast(args, DevExpress.XtraBars.ItemClickEventArgs))
        Next

        ' ShowEmptyConversationState sizes this card to the message area and adds it there.
        emptyConversationContent = New HtmlContentControl With {
            .BackColor = ArayuzTemasi.Canvas,
            .Margin = New Padding(0),
            .AllowFocus = False,
            .TabStop = False,
            .Tag = "EMPTY_CONVERSATION"
        }
        emptyConversationContent.HtmlTemplate.Set(
            "<div class='empty'><div class='card'><div class='icon'>💬</div><div class='title'>Obredex Tech Chat</div><div class='text'>Mesajlaşmaya başlamak için soldan bir sohbet seçin.</div></div></div>",
            ".empty{display:flex;align-items:center;justify-content:center;height:100%;}" &
            ".card{display:flex;flex-direction:column;align-items:center;padding:28px 40px;border-radius:16px;background-color:#ffffff;border:1px solid #e2e8f0;}" &
            ".icon{font-size:34px;} .title{font-size:15px;font-weight:750;color:#142337;margin-top:10px;} .text{font-size:11px;color:#64748b;margin-top:6px;}")

        panel1.BorderStyle = BorderStyles.NoBorder
        panel1.BackColor = Color.White
        txtMessage.Properties.NullValuePrompt = "Mesajınızı yazın..."
        txtMessage.Properties.Appearance.Font = New Font("Segoe UI", 10.0!)
        txtMessage.Properties.Appearance.Options.UseFont = True
        ' The composer parts are placed by UpdateComposerLayout, so they keep no anchors of their
        ' own.
        For Each composerControl As Control In New Control() {txtMessage, anketbtn, dosyabtn, buttonsend}
            composerControl.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Next
        anketbtn.ImageOptions.Image = ArayuzVarliklari.LoadChatPollIcon()
        anketbtn.ToolTip = "Anket oluştur"
        dosyabtn.ImageOptions.Image = ArayuzVarliklari.LoadChatAttachmentIcon()
        dosyabtn.ToolTip = "Dosya ekle"
        buttonsend.ImageOptions.Image = ArayuzVarliklari.LoadChatSendIcon()
        AddHandler anketbtn.Click, AddressOf anketbtn_Click
    End Sub

    ''' <summary>
    ''' Member items follow the same ranks as the ⋮ menu: adding and removing need a manager or
    ''' founder, deleting needs the founder.
    ''' </summary>
    Private Sub GrupMenusu_Opening(sender As Object, e As CancelEventArgs)
        Dim grupKimligi = GetSelectedGroupId()
        uyeEkleToolStripMenuItem.Visible = grupYetkiServisi.YoneticiVeyaKurucuMu(grupKimligi, kullaniciAdim)
        uyeCikarToolStripMenuItem.Visible = uyeEkleToolStripMenuItem.Visible
        grubuSilToolStripMenuItem.Visible = grupYetkiServisi.KurucuMu(grupKimligi, kullaniciAdim)
    End Sub

    ''' <summary>
    ''' The reply bar sits in the composer above the text box while replyToMessageId is set.
    ''' </summary>
    Private Sub BuildReplyComposerBar()
        replyComposerBar = New PanelControl With {
            .Parent = panel1,
            .Visible = False,
            .Height = 48,
            .BorderStyle = BorderStyles.NoBorder
        }
        replyComposerBar.Appearance.BackColor = ArayuzTemasi.PrimarySoft
        replyComposerBar.Appearance.Options.UseBackColor = True

        replyComposerSender = New LabelControl With {
            .Parent = replyComposerBar,
            .Location = New Point(14, 6),
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Size = New Size(420, 18)
        }
        replyComposerSender.Appearance.Font = New Font("Segoe UI Semibold", 9.0!, FontStyle.Bold)
        replyComposerSender.Appearance.ForeColor = ArayuzTemasi.Primary
        replyComposerSender.Appearance.Options.UseFont = True
        replyComposerSender.Appearance.Options.UseForeColor = True

        replyComposerPreview = New LabelControl With {
            .Parent = replyComposerBar,
            .Location = New Point(14, 25),
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Size = New Size(420, 17)
        }
        replyComposerPreview.Appearance.Font = New Font("Segoe UI", 8.5!)
        replyComposerPreview.Appearance.ForeColor = ArayuzTemasi.TextMuted
        replyComposerPreview.Appearance.Options.UseFont = True
        replyComposerPreview.Appearance.Options.UseForeColor = True

        replyComposerClose = New SimpleButton With {
            .Parent = replyComposerBar,
            .Size = New Size(34, 32),
            .Text = "×",
            .ToolTip = "Yanıtı iptal et",
            .PaintStyle = PaintStyles.Light
        }
        replyComposerClose.Appearance.Font = New Font("Segoe UI", 15.0!)
        replyComposerClose.Appearance.Options.UseFont = True
        AddHandler replyComposerClose.Click, Sub(sender, args) CancelReplyComposer()
    End Sub

    Private Sub ShowReplyComposer(m As Mesaj)
        Dim tur = If(String.Equals(m.mesajtipi, "file", StringComparison.OrdinalIgnoreCase), "Belge · ",
                     If(String.Equals(m.mesajtipi, "poll", StringComparison.OrdinalIgnoreCase), "Anket · ", String.Empty))
        replyComposerSender.Text = "Yanıtlanıyor · " & GetDisplayName(m.gonderen)
        replyComposerPreview.Text = MesajSunumServisi.YanitOnizlemesiniBicimlendir(tur & GorunenMetin(m), 105)
        replyComposerBar.Visible = True
        replyComposerBar.BringToFront()
        UpdateComposerLayout()
    End Sub

    Private Sub CancelReplyComposer()
        replyToMessageId = Nothing
        replyComposerBar.Visible = False
        UpdateComposerLayout()
    End Sub

    ''' <summary>
    ''' Stacks, top to bottom, the reply bar (while a reply is set), the pending-file bar (while a
    ''' file waits or uploads) and the text box, whose height follows its line count up to
    ''' five lines. The buttons line up right of the text box from the right edge, the poll button
    ''' only in groups. panel1 is then resized to fit, and the guard stops that resize from
    ''' re-entering.
    ''' </summary>
    Private Sub UpdateComposerLayout()
        If updatingComposerLayout Then Return
        updatingComposerLayout = True
        Try
            Dim width = Math.Max(320, panel1.ClientSize.Width)
            ' The typing label sits above the first row, at y 3.
            Dim top = 22
            If replyToMessageId.HasValue Then
                replyComposerBar.SetBounds(18, top, width - 36, replyComposerBar.Height)
                replyComposerPreview.Width = replyComposerBar.Width - 66
                replyComposerClose.Location = New Point(replyComposerBar.Width - 42, 8)
                top += replyComposerBar.Height + 6
            End If
            If Not String.IsNullOrWhiteSpace(pendingAttachmentPath) Then
                pendingAttachmentBar.SetBounds(18, top, width - 36, pendingAttachmentBar.Height)
                pendingAttachmentName.Width = pendingAttachmentBar.Width - 98
                pendingAttachmentMeta.Width = pendingAttachmentName.Width
                pendingAttachmentRemoveButton.Location = New Point(pendingAttachmentBar.Width - 42, 6)
                top += pendingAttachmentBar.Height + 6
            End If

            Dim lineCount = Math.Min(5, If(txtMessage.Text, String.Empty).Split(ControlChars.Lf).Length)
            Dim textHeight = 36 + lineCount * 20
            Dim isGroup = If(aktifsohbetkullanicisi, String.Empty).StartsWith("GRP_", StringComparison.OrdinalIgnoreCase)
            Dim right = width - 18
            ' Buttons are bottom-aligned with the text box, so a growing text box pushes only
            ' itself upwards.
            For Each button In New SimpleButton() {buttonsend, dosyabtn, calendarButton, If(isGroup, anketbtn, Nothing)}
                If button Is Nothing Then Continue For
                right -= button.Width
                button.Location = New Point(right, top + textHeight - button.Height - 7)
                right -= 8
            Next
            txtMessage.SetBounds(18, top, Math.Max(120, right - 22), textHeight)
            panel1.Height = top + textHeight + 16
        Finally
            updatingComposerLayout = False
        End Try
    End Sub

#End Region

#Region "Mesaj Menüsü"

    ''' <summary>
    ''' Kopyala copies the shown text; Düzenle and Sil act on the user's own messages that are not
    ''' deleted, Düzenle only on text messages. The Opening handler hides them elsewhere.
    ''' </summary>
    Private Sub WireBaseMessageMenuEvents()
        AddHandler kopyalaToolStripMenuItem.Click, AddressOf KopyalaMesaj_Click
        AddHandler duzenleToolStripMenuItem.Click, AddressOf DuzenleMesaj_Click
        AddHandler silToolStripMenuItem.Click, AddressOf SilMesaj_Click
        AddHandler mesajMenusu.Opening, AddressOf TemelMesajMenusu_Opening
    End Sub

    Private Sub TemelMesajMenusu_Opening(sender As Object, e As CancelEventArgs)
        Dim secili = GetCachedMessage(seciliMesajId)
        silToolStripMenuItem.Visible = KendiSilinmemisMesajMi(secili)
        duzenleToolStripMenuItem.Visible = silToolStripMenuItem.Visible AndAlso String.Equals(secili.mesajtipi, "text", StringComparison.OrdinalIgnoreCase)
    End Sub

    Private Sub KopyalaMesaj_Click(sender As Object, e As EventArgs)
        Dim secili = GetCachedMessage(seciliMesajId)
        If secili Is Nothing Then Return
        ' Clipboard.SetText rejects an empty string.
        Dim metin = GorunenMetin(secili)
        If Not String.IsNullOrEmpty(metin) Then Clipboard.SetText(metin)
    End Sub

    Private Sub DuzenleMesaj_Click(sender As Object, e As EventArgs)
        Dim secili = GetCachedMessage(seciliMesajId)
        If Not KendiSilinmemisMesajMi(secili) Then Return
        ' Vazgeç returns no text, and a blank text is not sent.
        Dim yeniMetin = XtraInputBox.Show(Me, "Mesajın yeni metni:", "Mesajı düzenle", GorunenMetin(secili))
        If String.IsNullOrWhiteSpace(yeniMetin) Then Return
        ' The change is shown when the server echoes EDITED_B64.
        QueueProtocolWrite(MesajGonderimDenetleyicisi.DuzenlemeKomutuOlustur(secili.mesajid, yeniMetin), True)
    End Sub

    Private Sub SilMesaj_Click(sender As Object, e As EventArgs)
        Dim secili = GetCachedMessage(seciliMesajId)
        If Not KendiSilinmemisMesajMi(secili) Then Return
        If XtraMessageBox.Show("Bu mesajı silmek istediğinize emin misiniz?", "Mesajı Sil", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
        ' The server's DELETE echo turns the bubble into "Bu mesaj silindi".
        QueueProtocolWrite(MesajGonderimDenetleyicisi.SilmeKomutuOlustur(secili.mesajid), True)
    End Sub

    Private Function KendiSilinmemisMesajMi(m As Mesaj) As Boolean
        Return m IsNot Nothing AndAlso Not m.silindi AndAlso String.Equals(m.gonderen, kullaniciAdim, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A non-blank edited text wins over the original.
    ''' </summary>
    Private Shared Function GorunenMetin(m As Mesaj) As String
        Return If(m.duzenlendi AndAlso Not String.IsNullOrWhiteSpace(m.duzenlenmismesaj), m.duzenlenmismesaj, m.mesaj)
    End Function

    ''' <summary>
    ''' A right click on a message row, or on a child of one, selects that message and opens the
    ''' message menu at the pointer. Child labels of the older bubbles carry a file name or nothing
    ''' in Tag, so the nearest parent with an Integer Tag is the row.
    ''' </summary>
    Private Sub MessageContext_MouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then Return
        Dim clicked = TryCast(sender, Control)
        Dim row = clicked
        Do While row IsNot Nothing AndAlso Not TypeOf row.Tag Is Integer
            row = row.Parent
        Loop
        If row Is Nothing Then Return

        seciliMesajId = CInt(row.Tag)
        mesajMenusu.Show(clicked, e.Location)
    End Sub

#End Region

#Region "Kaydırma"

    Private Function IsConversationNearBottom() As Boolean
        ' Within HistoryLoadThreshold pixels of the end counts as the bottom, the same distance
        ' TryShowNewerCachedHistory uses.
        Return CurrentConversationMaximumScroll() - CurrentConversationScrollValue() <= HistoryLoadThreshold
    End Function

    Private Sub ScrollConversationToBottomNow()
        If flowMessage Is Nothing OrElse flowMessage.IsDisposed Then Return
        ' Layout first, so rows added just now count towards the bottom.
        flowMessage.PerformLayout()
        flowMessage.AutoScrollPosition = New Point(0, CurrentConversationMaximumScroll())
    End Sub

    ''' <summary>
    ''' The posted step of ScheduleConversationScrollToBottom: it keeps the open conversation's
    ''' newest message in view, unless a render, restore or history shift started meanwhile and owns
    ''' the position. The flag keeps this programmatic scroll out of history paging.
    ''' </summary>
    Private Sub EnsureSelectedMessageVisibleImmediate()
        If bulkRenderingMessages OrElse historyViewportRestoring OrElse historyWindowShiftInProgress OrElse String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then Return
        historyViewportRestoring = True
        Try
            ScrollConversationToBottomNow()
        Finally
            historyViewportRestoring = False
        End Try
    End Sub

    ''' <summary>
    ''' A message not on screen is brought in by the reply navigation, which moves the render window
    ''' or pages history until it is found and then scrolls to it.
    ''' </summary>
    Private Sub ScrollToSearchedMessage(messageId As Integer)
        If Not IsActiveMessageRendered(messageId) Then
            pendingReplyNavigationMessageId = messageId
            pendingReplyNavigationTarget = aktifsohbetkullanicisi
            pendingReplyNavigationPageCount = 0
            ContinueReplyMessageNavigation()
        End If
        If IsActiveMessageRendered(messageId) Then ScheduleScrollToReplyMessage(messageId)
    End Sub

    ''' <summary>
    ''' The version bump stops the bottom scrolls still pending from the render, and the scroll is
    ''' posted so it runs after the render's layout.
    ''' </summary>
    Private Sub ScheduleScrollToReplyMessage(messageId As Integer)
        conversationScrollRequestVersion += 1
        BeginInvoke(New Action(Sub() ScrollMessageIntoView(messageId)))
    End Sub

    ''' <summary>
    ''' Centres the message row in the view and marks its bubble with the "focus" highlight, taking
    ''' the highlight off any other row.
    ''' </summary>
    Private Sub ScrollMessageIntoView(messageId As Integer)
        If flowMessage Is Nothing OrElse flowMessage.IsDisposed Then Return
        Dim target = flowMessage.Controls.OfType(Of Control)().FirstOrDefault(Function(control) Object.Equals(control.Tag, messageId))
        If target Is Nothing Then Return

        For Each row In flowMessage.Controls.OfType(Of HtmlContentControl)()
            Dim model = TryCast(row.DataContext, MessageBubbleViewModel)
            Dim highlight = If(row Is target, "focus", String.Empty)
            If model Is Nothing OrElse model.HighlightClass = highlight Then Continue For
            model.HighlightClass = highlight
            row.RefreshDataContext()
        Next

        historyViewportRestoring = True
        Try
            flowMessage.PerformLayout()
            Dim rowTop = flowMessage.PointToClient(target.PointToScreen(Point.Empty)).Y
            Dim targetScroll = CurrentConversationScrollValue() + rowTop - Math.Max(0, (flowMessage.ClientSize.Height - target.Height) \ 2)
            flowMessage.AutoScrollPosition = New Point(0, Math.Max(0, Math.Min(targetScroll, CurrentConversationMaximumScroll())))
        Finally
            historyViewportRestoring = False
        End Try
    End Sub

#End Region

#Region "Dosya Ekleri"

    ''' <summary>
    ''' The file is first shown in FrmDosyaOnizleme; only its Gönder makes it the pending attachment,
    ''' which the send button then uploads. Vazgeç leaves any earlier pending file as it was.
    ''' </summary>
    Private Sub SelectPendingAttachment(path As String)
        Using onizleme As New FrmDosyaOnizleme(path)
            If onizleme.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using

        pendingAttachmentPath = path
        pendingAttachmentName.Text = IO.Path.GetFileName(path)
        pendingAttachmentMeta.Text = "Göndermek için gönder düğmesine basın"
        pendingAttachmentBar.Visible = True
        pendingAttachmentBar.BringToFront()
        UpdateComposerLayout()
    End Sub

    Private Sub ClearPendingAttachment()
        pendingAttachmentPath = Nothing
        pendingAttachmentBar.Visible = False
        UpdateComposerLayout()
    End Sub

    ''' <summary>
    ''' A file message's text is its file name; PreviewAttachment fetches the file by message id.
    ''' </summary>
    Private Sub OpenMessageAttachment(m As Mesaj)
        PreviewAttachment(New AttachmentActionInfo With {.MessageId = m.mesajid, .FileName = m.mesaj})
    End Sub

    Private Sub OpenCachedMessageAttachment(messageId As Integer)
        Dim m = GetCachedMessage(messageId)
        If m IsNot Nothing Then OpenMessageAttachment(m)
    End Sub

#End Region

#Region "Grup İşlemleri"

    ''' <summary>
    ''' The group leaves the list when the server answers GROUP_LEFT.
    ''' </summary>
    Private Sub gruptanAyrılToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim grupKimligi = GetSelectedGroupId()
        If String.IsNullOrEmpty(grupKimligi) Then Return
        If Not ShowConversationActionConfirmDialog("Gruptan ayrıl", "Gruptan ayrılmak istiyor musunuz?", "Grup sohbet listenizden kaldırılır ve grubun yeni mesajlarını almazsınız.", "Ayrıl", True) Then Return
        QueueProtocolWrite(GrupIslemServisi.GruptanAyrilmaKomutu(grupKimligi), True)
    End Sub

    ''' <summary>
    ''' The group is removed for every member when the server answers GROUP_DELETED.
    ''' </summary>
    Private Sub grubuSilToolStripMenuItem_Click(sender As Object, e As EventArgs)
        Dim grupKimligi = GetSelectedGroupId()
        If String.IsNullOrEmpty(grupKimligi) Then Return
        If Not ShowConversationActionConfirmDialog("Grubu sil", "Grup silinsin mi?", "Grup tüm üyeler için kaldırılır. Bu işlem geri alınamaz.", "Grubu sil", True) Then Return
        QueueProtocolWrite(GrupIslemServisi.GrupSilmeKomutu(grupKimligi), True)
    End Sub

#End Region

End Class
