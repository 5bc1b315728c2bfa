' Implements the chat form's multi-message selection mode, the forwarding and deletion of messages
' by sending text commands on writer, the pinned-message bar for the active conversation, and the
' conversation-list filter buttons. BuildMessageInteractionBars creates the selection bar and the
' pinned bar once. After that, EnterSelectionMode and ExitSelectionMode switch between them,
' hiding the pinned bar while selecting and recomputing it on exit. The methods share
' isSelectionMode, the selectedMessageIds set, pinnedMessages and activePinnedMessageIndex.
' Selection visuals only work on message rows in flowMessage whose Tag holds the message id as an
' Integer.
Imports System.IO
Imports System.Media
Imports System.Net.Sockets
Imports Obredex.IO
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports DevExpress.Data
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Serves both the message under the cursor (seciliMesajId) and the multi-selection. It sends
    ''' one command per message, and the user picks the target conversation in a modal dialog.
    ''' </summary>
    Private Sub ForwardMessage_Click(sender As Object, e As EventArgs)
        ' Forwarding needs an open writer and either a message under the cursor or a non-empty
        ' multi-selection; in selection mode only the selection counts.
        If writer Is Nothing OrElse (seciliMesajId <= 0 AndAlso selectedMessageIds.Count = 0) OrElse (isSelectionMode AndAlso selectedMessageIds.Count = 0) Then Return

        ' Group targets come from gruplistesi through HedefKoduAl, and only codes starting with
        ' "GRP_" (any case) are kept. Blank or non-group codes are dropped.
        Dim forwardTargets As List(Of KeyValuePair(Of String, String)) =
            gruplistesi.Select(Function(item)
                                   Dim code As String = HedefKoduAl(item)
                                   Return New KeyValuePair(Of String, String)(code, GetConversationDisplayName(code))
                               End Function).Where(Function(item) Not String.IsNullOrWhiteSpace(item.Key) AndAlso item.Key.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase)).ToList()
        ' Direct-chat targets are the added users, except the current user and any conversation
        ' listed in gizlenenSohbetler.
        forwardTargets.AddRange(eklenenKullanicilar.
                                Where(Function(code) Not code.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) AndAlso Not gizlenenSohbetler.Contains(code)).
                                Select(Function(code) New KeyValuePair(Of String, String)(code, GetDisplayName(code))))

        ' With no possible target, an information box is shown and the dialog is never opened.
        If forwardTargets.Count = 0 Then
            XtraMessageBox.Show("Mesajı iletebileceğiniz bir sohbet bulunamadı.", "Mesajı İlet", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim selectedTargetCode As String
        ' The dialog is disposed when the Using block ends. Cancelling or returning a blank target
        ' code exits before anything is written.
        Using selectorForm As New FrmIletimHedefiSecimi(forwardTargets)
            If selectorForm.ShowDialog(Me) <> DialogResult.OK Then Return
            selectedTargetCode = selectorForm.SelectedTargetCode

            If String.IsNullOrWhiteSpace(selectedTargetCode) Then Return

            ' A non-empty selection wins over the cursor message and is sent in ascending id
            ' order. For example, a selection of {7, 3} sends 3 first, then 7.
            Dim messagesToForward As List(Of Integer) =
                If(selectedMessageIds.Count > 0,
                   selectedMessageIds.OrderBy(Function(id) id).ToList(),
                   New List(Of Integer) From {seciliMesajId})

            ' Holding the writer lock for the whole loop keeps these lines together relative to
            ' other code that locks on writer.
            SyncLock writer
                For Each messageId As Integer In messagesToForward
                    ' Each line has the form FORWARD_MESSAGE|id|target, for example
                    ' "FORWARD_MESSAGE|3|" followed by the chosen code.
                    writer.WriteLine("FORWARD_MESSAGE|" & messageId.ToString & "|" & selectedTargetCode)
                Next
            End SyncLock
        End Using
        ' Selection mode is left and cleared after a send. Outside selection mode, any leftover
        ' ids are dropped, so the next forward uses only the cursor message.
        If isSelectionMode Then
            ExitSelectionMode(True)
        Else
            selectedMessageIds.Clear()
        End If
        lblyaziyor.Visible = False
    End Sub

    ''' <summary>
    ''' The first use enters selection mode seeded with the message under the cursor. Later uses
    ''' toggle that message in or out of the selection.
    ''' </summary>
    Private Sub MultiSelectMessage_Click(sender As Object, e As EventArgs)
        If seciliMesajId <= 0 Then Return

        If Not isSelectionMode Then
            EnterSelectionMode(seciliMesajId)
        Else
            ToggleMessageSelection(seciliMesajId)
        End If
    End Sub

    ''' <summary>
    ''' Builds the selection action bar and the pinned-message bar and stores the parts that later
    ''' methods update in fields. Both bars start hidden.
    ''' </summary>
    Private Sub BuildMessageInteractionBars()
        selectionActionBar = New PanelControl With {
            .Dock = DockStyle.Top,
            .Height = 58,
            .Visible = False,
            .BorderStyle = BorderStyles.NoBorder,
            .BackColor = Color.White
        }

        Dim selectionCloseButton As New SimpleButton With {
            .Name = "buttonSelectionClose",
            .Text = "×",
            .Location = New Point(18, 10),
            .Size = New Size(38, 38),
            .ToolTip = "Seçim modundan çık"
        }

        selectionCountLabel = New LabelControl With {
            .Text = "0 mesaj seçildi",
            .Location = New Point(70, 20)
        }
        selectionCountLabel.Appearance.Font = New Font("Segoe UI Semibold", 10.5F, FontStyle.Bold)

        Dim selectionForwardButton As New SimpleButton With {
            .Name = "buttonSelectionForward",
            .Text = "İlet",
            .Size = New Size(88, 38)
        }
        ' Kept in a field because UpdateSelectionUi enables or disables it and sets its tooltip
        ' from the ownership rule.
        selectionDeleteButton = New SimpleButton With {
            .Name = "buttonSelectionDelete",
            .Text = "Sil",
            .Size = New Size(88, 38)
        }

        selectionActionBar.Controls.AddRange(New Control() {selectionCloseButton, selectionCountLabel, selectionForwardButton, selectionDeleteButton})
        AddHandler selectionCloseButton.Click, Sub() ExitSelectionMode(True)
        AddHandler selectionForwardButton.Click, AddressOf ForwardMessage_Click
        AddHandler selectionDeleteButton.Click, AddressOf DeleteSelectedMessages_Click
        ' Pins the two 88-pixel buttons to the right edge. At a width of 800, Forward sits at x
        ' 600 and Delete at x 696, leaving an 8-pixel gap and a 16-pixel right margin.
        AddHandler selectionActionBar.Resize, Sub()
                                                  selectionForwardButton.Location = New Point(selectionActionBar.Width - 200, 10)
                                                  selectionDeleteButton.Location = New Point(selectionActionBar.Width - 104, 10)
                                              End Sub

        ' The whole bar is clickable (hand cursor) and scrolls to the active pinned message, like
        ' the "Mesaja git" button.
        pinnedMessageBar = New PanelControl With {
            .Dock = DockStyle.Top,
            .Height = 66,
            .Visible = False,
            .BorderStyle = BorderStyles.NoBorder,
            .BackColor = Color.FromArgb(247, 250, 253),
            .Cursor = Cursors.Hand
        }

        ' Its image is replaced on every UpdatePinnedMessageBar call, which also disposes the
        ' previous image.
        pinnedAvatar = New PictureEdit With {
            .Location = New Point(18, 13),
            .Size = New Size(40, 40)
        }
        pinnedAvatar.Properties.BorderStyle = BorderStyles.NoBorder
        pinnedAvatar.Properties.SizeMode = PictureSizeMode.Zoom
        pinnedAvatar.Properties.ShowMenu = False

        pinnedSenderLabel = New LabelControl With {
            .Text = "Sabitlenmiş mesaj",
            .Location = New Point(72, 12)
        }
        pinnedSenderLabel.Appearance.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        pinnedSenderLabel.Appearance.ForeColor = ArayuzTemasi.Primary

        pinnedPreviewLabel = New LabelControl With {
            .Location = New Point(72, 36),
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Size = New Size(420, 20)
        }
        pinnedPreviewLabel.Appearance.ForeColor = ArayuzTemasi.TextMuted

        Dim previousPinnedButton As New SimpleButton With {
            .Text = "‹",
            .Size = New Size(34, 34),
            .ToolTip = "Önceki sabit mesaj"
        }
        Dim nextPinnedButton As New SimpleButton With {
            .Text = "›",
            .Size = New Size(34, 34),
            .ToolTip = "Sonraki sabit mesaj"
        }
        Dim goToPinnedButton As New SimpleButton With {
            .Text = "Mesaja git",
            .Size = New Size(92, 34)
        }
        pinnedCounterLabel = New LabelControl With {
            .Text = "1 / 1",
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Size = New Size(48, 24)
        }
        pinnedCounterLabel.Appearance.TextOptions.HAlignment = HorzAlignment.Center

        pinnedMessageBar.Controls.AddRange(New Control() {pinnedAvatar, pinnedSenderLabel, pinnedPreviewLabel, previousPinnedButton, nextPinnedButton, goToPinnedButton, pinnedCounterLabel})
        ' Previous and next wrap around the ends of the list through MovePinnedMessage.
        AddHandler previousPinnedButton.Click, Sub() MovePinnedMessage(-1)
        AddHandler nextPinnedButton.Click, Sub() MovePinnedMessage(1)
        AddHandler goToPinnedButton.Click, Sub() GoToActivePinnedMessage()
        AddHandler pinnedMessageBar.Click, Sub() GoToActivePinnedMessage()
        ' Lays out from the right edge. At a width of 800, the counter spans 564–612, previous
        ' 616–650, next 656–690 and go-to 700–792. The preview is 348 pixels wide, and never
        ' narrower than 180 on small widths.
        AddHandler pinnedMessageBar.Resize, Sub()
                                                pinnedPreviewLabel.Size = New Size(Math.Max(180, pinnedMessageBar.Width - 452), 18)
                                                previousPinnedButton.Location = New Point(pinnedMessageBar.Width - 184, 16)
                                                nextPinnedButton.Location = New Point(pinnedMessageBar.Width - 144, 16)
                                                goToPinnedButton.Location = New Point(pinnedMessageBar.Width - 100, 16)
                                                pinnedCounterLabel.Location = New Point(pinnedMessageBar.Width - 236, 21)
                                            End Sub

        conversation.Controls.Add(pinnedMessageBar)
        conversation.Controls.Add(selectionActionBar)
        ' These calls set the bars' child order relative to the header. Docked controls are laid
        ' out from the last child index to the first, so the header stacks on top, then the
        ' selection bar and the pinned bar, and the message flow, brought to the front last,
        ' fills what is left.
        conversation.Controls.SetChildIndex(panelChatHeader, 0)
        conversation.Controls.SetChildIndex(selectionActionBar, 0)
        conversation.Controls.SetChildIndex(pinnedMessageBar, 0)
        conversation.Controls.SetChildIndex(flowMessage, 0)
    End Sub

    ''' <summary>
    ''' Any earlier selection is discarded, and a non-positive id starts an empty selection. The
    ''' pinned bar is hidden so the two bars are never shown together.
    ''' </summary>
    Private Sub EnterSelectionMode(initialMessageId As Integer)
        isSelectionMode = True
        selectedMessageIds.Clear()
        If initialMessageId > 0 Then selectedMessageIds.Add(initialMessageId)
        selectionActionBar.Visible = True
        pinnedMessageBar.Visible = False
        UpdateComposerAccessPresentation()
        UpdateSelectionUi()
    End Sub

    ''' <summary>
    ''' isSelectionMode is cleared first. Otherwise UpdateMessageSelectionVisuals would keep the
    ''' check marks and UpdatePinnedMessageBar would keep the pinned bar hidden. Passing False keeps
    ''' the ids.
    ''' </summary>
    Private Sub ExitSelectionMode(clearSelection As Boolean)
        isSelectionMode = False
        If clearSelection Then selectedMessageIds.Clear()
        selectionActionBar.Visible = False
        UpdateComposerAccessPresentation()
        UpdateMessageSelectionVisuals()
        UpdatePinnedMessageBar()
    End Sub

    Private Sub ToggleMessageSelection(messageId As Integer)
        ' The set's Add returns False when the id is already present, and in that case the id is
        ' removed instead, so each call flips membership.
        If Not selectedMessageIds.Add(messageId) Then selectedMessageIds.Remove(messageId)
        UpdateSelectionUi()
    End Sub

    Private Sub UpdateSelectionUi()
        selectionCountLabel.Text = selectedMessageIds.Count.ToString() & " mesaj seçildi"
        ' Ids are resolved through GetCachedMessage. Ids with no cached message, or whose message
        ' is deleted, are left out of the ownership check but still count in the label above.
        Dim selectedMessages As List(Of Mesaj) =
            selectedMessageIds.Select(Function(id) GetCachedMessage(id)).
            Where(Function(message) message IsNot Nothing AndAlso Not message.silindi).ToList()
        ' Deleting is allowed only if at least one resolved message exists and every resolved one
        ' was sent by the current user, compared case-insensitively. Selecting one of your own
        ' messages and one from someone else disables the button.
        Dim canDeleteSelection As Boolean =
            selectedMessages.Count > 0 AndAlso
            selectedMessages.All(Function(message) String.Equals(message.gonderen, kullaniciAdim, StringComparison.OrdinalIgnoreCase))
        selectionDeleteButton.Enabled = canDeleteSelection
        selectionDeleteButton.ToolTip = If(canDeleteSelection, "Seçilen mesajları sil", "Yalnızca kendi gönderdiğiniz mesajları silebilirsiniz.")
        UpdateMessageSelectionVisuals()
    End Sub

    Private Sub UpdateMessageSelectionVisuals()
        ' Only controls whose Tag is an Integer count as message rows. Other children of
        ' flowMessage are skipped.
        For Each rowControl As Control In flowMessage.Controls.Cast(Of Control)().Where(Function(item) TypeOf item.Tag Is Integer)
            ' Outside selection mode no row counts as selected, so calling this after leaving the
            ' mode resets every row and removes its marker.
            Dim isSelected As Boolean = isSelectionMode AndAlso selectedMessageIds.Contains(CInt(rowControl.Tag))
            rowControl.BackColor = If(isSelected, Color.FromArgb(226, 239, 254), Color.FromArgb(245, 247, 251))

            Dim markerLabel As Control = rowControl.Controls.Cast(Of Control)().FirstOrDefault(Function(item) item.Name = "selectionMarker")
            ' The marker is found by the name "selectionMarker", so a row never gets a second one.
            If isSelected AndAlso markerLabel Is Nothing Then
                Dim checkMark As New LabelControl With {
                    .Name = "selectionMarker",
                    .Text = "✓",
                    .Size = New Size(26, 26),
                    .Location = New Point(4, 8),
                    .AutoSizeMode = LabelAutoSizeMode.None,
                    .BackColor = ArayuzTemasi.Primary
                }
                checkMark.ForeColor = Color.White
                checkMark.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
                checkMark.Appearance.TextOptions.HAlignment = HorzAlignment.Center
                checkMark.Appearance.TextOptions.VAlignment = VertAlignment.Center
                markerLabel = checkMark
                rowControl.Controls.Add(markerLabel)
                ' Brought to the front so it draws above the row's other children.
                markerLabel.BringToFront()
            ElseIf Not isSelected AndAlso markerLabel IsNot Nothing Then
                ' Removed markers are disposed, not just detached, so they do not build up with
                ' repeated toggling.
                rowControl.Controls.Remove(markerLabel)
                markerLabel.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Ignored outside selection mode. The sender must carry the message id in its Tag for the
    ''' click to toggle anything.
    ''' </summary>
    Private Sub MessageControl_Click(sender As Object, e As EventArgs)
        If Not isSelectionMode Then Return
        Dim clickedControl As Control = TryCast(sender, Control)
        If clickedControl IsNot Nothing AndAlso TypeOf clickedControl.Tag Is Integer Then
            ToggleMessageSelection(CInt(clickedControl.Tag))
        End If
    End Sub

    Private Sub DeleteSelectedMessages_Click(sender As Object, e As EventArgs)
        ' Checking Enabled applies the ownership rule set by UpdateSelectionUi even if this
        ' handler is reached another way.
        If selectedMessageIds.Count = 0 OrElse Not selectionDeleteButton.Enabled OrElse writer Is Nothing Then Return

        ' The count is taken before ExitSelectionMode clears the set, because the final message
        ' needs it.
        Dim messageCount As Integer = selectedMessageIds.Count
        If XtraMessageBox.Show(messageCount.ToString() & " mesajı silmek istediğinize emin misiniz?" & Environment.NewLine & Environment.NewLine &
                               "Bu işlem geri alınamayabilir.",
                               "Mesajları Sil", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return
        End If

        ' One delete command per selected id, in ascending order, built by
        ' MesajGonderimDenetleyicisi.SilmeKomutuOlustur and written under the writer lock.
        SyncLock writer
            For Each messageId As Integer In selectedMessageIds.OrderBy(Function(value) value)
                writer.WriteLine(MesajGonderimDenetleyicisi.SilmeKomutuOlustur(messageId))
            Next
        End SyncLock

        ExitSelectionMode(True)
        ' The number reported is how many commands were sent. This code does not wait for any
        ' reply before showing it.
        XtraMessageBox.Show(messageCount.ToString() & " mesaj silindi.", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Escape leaves selection mode. Handled and SuppressKeyPress stop the key from being processed
    ''' further.
    ''' </summary>
    Private Sub FrmChat_SelectionKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape AndAlso isSelectionMode Then
            ExitSelectionMode(True)
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the pinned list from the whole history on every call. It keeps pinned, non-deleted
    ''' messages of the active conversation, oldest first, and returns early until the bar has been
    ''' built.
    ''' </summary>
    Private Sub UpdatePinnedMessageBar()
        If pinnedMessageBar Is Nothing Then Return

        pinnedMessages.Clear()
        If Not String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            pinnedMessages.AddRange(tumMesajgecmisi.
                                    Where(Function(message) message.sabitlenmis AndAlso Not message.silindi AndAlso
                                          IsMessageInConversation(message, aktifsohbetkullanicisi)).
                                    OrderBy(Function(message) message.tarih))
        End If

        ' The bar stays hidden while selecting even when pins exist. ExitSelectionMode calls this
        ' again to bring it back.
        If pinnedMessages.Count = 0 OrElse isSelectionMode Then
            pinnedMessageBar.Visible = False
            Return
        End If

        ' Clamps the index when the list has shrunk. For example, index 4 with three pins becomes
        ' 2, and an empty list has already returned above.
        activePinnedMessageIndex = Math.Max(0, Math.Min(activePinnedMessageIndex, pinnedMessages.Count - 1))
        Dim activePinnedMessage As Mesaj = pinnedMessages(activePinnedMessageIndex)
        Dim senderProfile As KullaniciProfilBilgisi = Nothing
        kullaniciProfilleri.TryGetValue(activePinnedMessage.gonderen, senderProfile)
        ' The old avatar is disposed only after the new one is assigned, so the control never
        ' holds a disposed image.
        Dim previousImage As Image = pinnedAvatar.Image
        pinnedAvatar.Image = CreateProfileImage(senderProfile, GetDisplayName(activePinnedMessage.gonderen), 40, 40)
        If previousImage IsNot Nothing Then previousImage.Dispose()

        ' Only "file" and "poll" (any case) are named specially. Every other type is shown as
        ' text.
        Dim messageKind As String = If(String.Equals(activePinnedMessage.mesajtipi, "file", StringComparison.OrdinalIgnoreCase), "Dosya",
                                       If(String.Equals(activePinnedMessage.mesajtipi, "poll", StringComparison.OrdinalIgnoreCase), "Anket", "Metin"))
        pinnedSenderLabel.Text = "Sabitlenmiş  ·  " & GetDisplayName(activePinnedMessage.gonderen) & "  ·  " & messageKind

        ' Files show just their file name. Edited messages show the edited text in place of the
        ' original.
        Dim preview As String = If(String.Equals(activePinnedMessage.mesajtipi, "file", StringComparison.OrdinalIgnoreCase),
                                   Path.GetFileName(activePinnedMessage.dosyayolu),
                                   If(activePinnedMessage.duzenlendi, activePinnedMessage.duzenlenmismesaj, activePinnedMessage.mesaj))
        ' Appending "" turns a Nothing preview into an empty string. Line breaks become spaces so
        ' the preview fits on one line.
        preview = (preview & "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        ' Caps the preview at 110 characters. A 120-character text keeps its first 107 characters
        ' plus "...".
        If preview.Length > 110 Then preview = preview.Substring(0, 107) & "..."
        pinnedPreviewLabel.Text = preview & "  ·  " & activePinnedMessage.tarih.ToString("dd.MM.yyyy HH:mm")
        ' The counter is one-based, so the first of three pins shows "1 / 3".
        pinnedCounterLabel.Text = (activePinnedMessageIndex + 1).ToString() & " / " & pinnedMessages.Count.ToString()
        pinnedMessageBar.Visible = True
    End Sub

    Private Sub MovePinnedMessage(offset As Integer)
        If pinnedMessages.Count = 0 Then Return
        ' Adding Count keeps the left side non-negative before Mod. From index 0 with three pins,
        ' an offset of -1 gives (0 - 1 + 3) Mod 3 = 2, the last pin.
        activePinnedMessageIndex = (activePinnedMessageIndex + offset + pinnedMessages.Count) Mod pinnedMessages.Count
        UpdatePinnedMessageBar()
    End Sub

    ''' <summary>
    ''' Jumps to the active pin by its message id through ScrollToSearchedMessage. Does nothing when
    ''' there are no pins.
    ''' </summary>
    Private Sub GoToActivePinnedMessage()
        If pinnedMessages.Count > 0 Then
            ScrollToSearchedMessage(pinnedMessages(activePinnedMessageIndex).mesajid)
        End If
    End Sub

    ''' <summary>
    ''' Choosing the filter that is already active does not refresh the list.
    ''' </summary>
    Private Sub SetConversationFilter(filter As ConversationListFilter)
        If activeConversationFilter = filter Then Return
        activeConversationFilter = filter
        KullaniciListesiniYenile()
    End Sub

    ''' <summary>
    ''' Returns before the filter buttons exist. "Tümü" and "Okunmamış" both show the overall unread
    ''' count, and zero counts show the bare label.
    ''' </summary>
    Private Sub UpdateConversationFilterButtons(unreadCount As Integer, favoriteUnreadCount As Integer, groupUnreadCount As Integer)
        If btnFilterAll Is Nothing Then Return

        btnFilterAll.Text = If(unreadCount > 0, "Tümü " & unreadCount.ToString(), "Tümü")
        btnFilterUnread.Text = If(unreadCount > 0, "Okunmamış " & unreadCount.ToString(), "Okunmamış")
        btnFilterFavorites.Text = If(favoriteUnreadCount > 0, "Favoriler " & favoriteUnreadCount.ToString(), "Favoriler")
        btnFilterGroups.Text = If(groupUnreadCount > 0, "Gruplar " & groupUnreadCount.ToString(), "Gruplar")
        If btnFilterFolders IsNot Nothing Then
            ' The folder button shows the chosen folder name only while the folder filter is
            ' active and a folder is set. Otherwise it shows "Klasörler".
            Dim activeFolderLabel As String =
                If(activeConversationFilter = ConversationListFilter.Folders AndAlso
                   Not String.IsNullOrWhiteSpace(activeConversationFolder), activeConversationFolder, "Klasörler")
            ' Names longer than ten characters keep nine and gain "…", so "Projeler-Arşiv" becomes
            ' "Projeler-…".
            If activeFolderLabel.Length > 10 Then activeFolderLabel = activeFolderLabel.Substring(0, 9) & "…"
            btnFilterFolders.Text = activeFolderLabel
        End If

        ' Exactly one button, the one matching activeConversationFilter, gets the blue background
        ' and white text. The rest get the neutral colors.
        For Each item In {
            Tuple.Create(btnFilterAll, ConversationListFilter.All),
            Tuple.Create(btnFilterUnread, ConversationListFilter.Unread),
            Tuple.Create(btnFilterFavorites, ConversationListFilter.Favorites),
            Tuple.Create(btnFilterGroups, ConversationListFilter.Groups),
            Tuple.Create(btnFilterFolders, ConversationListFilter.Folders)
        }
            Dim isActive As Boolean = item.Item2 = activeConversationFilter
            item.Item1.Appearance.BackColor = If(isActive, Color.FromArgb(37, 99, 235), Color.FromArgb(248, 250, 252))
            item.Item1.Appearance.ForeColor = If(isActive, Color.White, Color.FromArgb(71, 85, 105))
            item.Item1.Appearance.Options.UseBackColor = True
            item.Item1.Appearance.Options.UseForeColor = True
        Next
    End Sub

    ''' <summary>
    ''' Each edit stops the message-search timer and restarts it only for non-blank text, so rapid
    ''' typing delays it. Clearing the box leaves it stopped. The conversation list is filtered at
    ''' once on every edit.
    ''' </summary>
    Private Sub TxtKullaniciAra_EditValueChanged(sender As Object, e As EventArgs)
        If messageSearchTimer IsNot Nothing Then
            messageSearchTimer.Stop()
            If Not String.IsNullOrWhiteSpace(txtKullaniciAra.Text) Then
                messageSearchTimer.Start()
            End If
        End If

        KullaniciListesiniFiltrele(txtKullaniciAra.Text)
    End Sub

End Class
