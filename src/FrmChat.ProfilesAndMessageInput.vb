' Keeps per-user profiles and avatars, applies conversation-clear notices, and handles the message
' composer's keyboard, drag-drop and paste input. Protocol payloads are decoded into
' kullaniciProfilleri, either by ApplyUserDirectoryPayload or by ApplyUserProfilePayload through
' ApplyLoadedProfile, and then rendered with SetProfileImage and KullaniciListesiniYenile. Roster
' refreshes are held back while initialRosterBatching is set, between BeginInitialRosterBatch and
' CompleteInitialRosterBatch. ApplyConversationCleared edits the shared message caches
' (tumMesajgecmisi, messagesById, knownMessageIds and the search lists) and the per-conversation
' paging state, and it must run before the list refresh and selection restore that follow it.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Selects the conversation's list item while sohbetSecimOlayiniBastir is set True, and
    ''' restores the flag's previous value in Finally so an outer caller that had already raised it
    ''' keeps it raised. Does nothing if the list is missing or no item in chatItems matches the
    ''' key, ignoring case.
    ''' </summary>
    Private Sub RestoreConversationSelectionWithoutOpening(target As String)
        If lstusers Is Nothing OrElse String.IsNullOrWhiteSpace(target) Then
            Return
        End If

        Dim targetItem = chatItems _
            .FirstOrDefault(Function(item) String.Equals(item.ConversationKey, target, StringComparison.OrdinalIgnoreCase))

        If targetItem Is Nothing Then
            Return
        End If

        Dim previousSuppressState = sohbetSecimOlayiniBastir
        sohbetSecimOlayiniBastir = True
        Try
            lstusers.SelectedItem = targetItem
        Finally
            sohbetSecimOlayiniBastir = previousSuppressState
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when target is the open conversation. It replaces the rendered messages with a
    ''' single start notice, resets scrolling to the top, hides the pinned and selection bars, and
    ''' drops any message selection.
    ''' </summary>
    Private Sub ShowClearedActiveConversation(target As String)
        If Not String.Equals(aktifsohbetkullanicisi, target, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ClearRenderedMessageControls()
        If flowMessage IsNot Nothing Then
            flowMessage.AutoScroll = False
            flowMessage.Padding = New Padding(0)
            flowMessage.AutoScrollMinSize = Size.Empty
            flowMessage.Controls.Add(CreateConversationStartNotice())
            flowMessage.PerformLayout()
            flowMessage.AutoScrollPosition = New Point(0, 0)
        End If

        If pinnedMessageBar IsNot Nothing Then pinnedMessageBar.Visible = False
        If selectionActionBar IsNot Nothing Then selectionActionBar.Visible = False
        selectedMessageIds.Clear()
        seciliMesajId = -1
    End Sub

    ''' <summary>
    ''' Removes the conversation's messages from every local cache. A clearUntilMessageId of zero or
    ''' less removes all of them; otherwise only ids up to and including it are removed. For
    ''' example, with a limit of 120, message 121 stays.
    ''' </summary>
    Private Sub ApplyConversationCleared(target As String, clearUntilMessageId As Integer)
        If String.IsNullOrWhiteSpace(target) Then
            Return
        End If

        target = target.Trim()
        Dim wasDeleteForAll = False
        ' The pending mode for this key is read once and then removed, so a second clear notice
        ' for the same key is treated as a plain clear.
        If bekleyenSohbetTemizlemeSilmeModu.ContainsKey(target) Then
            wasDeleteForAll = bekleyenSohbetTemizlemeSilmeModu(target)
            bekleyenSohbetTemizlemeSilmeModu.Remove(target)
        End If
        Dim isActiveConversation = String.Equals(aktifsohbetkullanicisi, target, StringComparison.OrdinalIgnoreCase)

        Dim removedMessageIds = tumMesajgecmisi _
            .Where(Function(message) message IsNot Nothing _
                AndAlso IsMessageInConversation(message, target) _
                AndAlso (clearUntilMessageId <= 0 OrElse message.mesajid <= clearUntilMessageId)) _
            .Select(Function(message) message.mesajid) _
            .ToList()

        If removedMessageIds.Count > 0 Then
            ' The ids are copied into a HashSet so that RemoveAll checks each message's id in
            ' constant time.
            Dim removedIds = New HashSet(Of Integer)(removedMessageIds)
            tumMesajgecmisi.RemoveAll(Function(message) message IsNot Nothing AndAlso removedIds.Contains(message.mesajid))

            For Each messageId In removedMessageIds
                knownMessageIds.Remove(messageId)
                messagesById.Remove(messageId)
            Next

            serverSearchResults.RemoveAll(Function(message) IsMessageInConversation(message, target))
            conversationSearchResults.RemoveAll(Function(message) IsMessageInConversation(message, target))
        End If

        okunmamisMesajServisi.Temizle(target)
        ' A delete-for-all erases the conversation's draft, roster entry, favorite, hidden and
        ' folder membership, and recency data, then re-sorts. A plain clear instead adds the key
        ' to eklenenKullanicilar so the emptied conversation stays listed.
        If wasDeleteForAll Then
            sohbetTaslaklari.Remove(target)
            eklenenKullanicilar.Remove(target)
            favoriSohbetler.Remove(target)
            gizlenenSohbetler.Remove(target)
            RemoveConversationFromCustomFolders(target)
            sonKonusmaZamanlari.Remove(target)
            sonKonusmaMesajIdleri.Remove(target)
            sohbetSiralamasiServisi.SiralamayiYenile()
        Else
            eklenenKullanicilar.Add(target)
        End If

        ' Marks history paging as initialized with HasMore False and zeroed anchors, so nothing
        ' older is requested for the cleared range.
        Dim state = GetGecmisSayfaDurumu(target)
        state.Initialized = True
        state.Loading = False
        state.HasMore = False
        state.OldestMessageId = 0
        state.RenderSkip = 0
        state.AnchorMessageId = 0
        state.RequestStartedUtc = Nothing
        state.RetryCount = 0

        ' A conversation deleted for all that was open is closed: the selection is cleared and the
        ' empty-state view is shown.
        If wasDeleteForAll AndAlso isActiveConversation Then
            lstusers.SelectedIndex = -1
            aktifsohbetkullanicisi = String.Empty
            ClearRenderedMessageControls()
            ShowEmptyConversationState()
        End If

        SaveRosterState()
        KullaniciListesiniYenile()
        ' Selection is restored only after the roster is saved and the list refreshed, so it uses
        ' the item present in chatItems after the refresh.
        If Not wasDeleteForAll AndAlso isActiveConversation Then
            RestoreConversationSelectionWithoutOpening(target)
            ShowClearedActiveConversation(target)
        End If
    End Sub
    ''' <summary>
    ''' Resolution order: blank input gives an empty string, the technical support user gives its
    ''' fixed name, then a non-blank profile DisplayName, and finally the trimmed code itself.
    ''' </summary>
    Private Function GetDisplayName(userCode As String) As String
        If String.IsNullOrWhiteSpace(userCode) Then
            Return String.Empty
        End If

        If IsTechnicalSupportUser(userCode) Then
            Return TECHNICAL_SUPPORT_DISPLAY_NAME
        End If

        Dim profile As KullaniciProfilBilgisi = Nothing
        If kullaniciProfilleri.TryGetValue(userCode.Trim(), profile) _
            AndAlso Not String.IsNullOrWhiteSpace(profile.DisplayName) Then
            Return profile.DisplayName
        End If

        Return userCode.Trim()
    End Function

    Private Shared Function DecodeProtocolField(value As String) As String
        Return SohbetProtokolCozumleyicisi.DecodeField(value)
    End Function

    ''' <summary>
    ''' Parses records separated by ";" with fields separated by ",": code, display name,
    ''' department, job title and an optional Base64 photo. A record with fewer than four fields or
    ''' a blank code is skipped.
    ''' </summary>
    Private Sub ApplyUserDirectoryPayload(payload As String)
        ' Only the registered-code set is rebuilt from this payload. Existing profiles are updated
        ' in place, so values this payload does not carry, such as Email and Description, are
        ' kept.
        kayitliKullanicilar.Clear()
        Dim userParts = (If(payload, String.Empty)).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
        For Each userPart In userParts
            Dim userFields = userPart.Split(","c)
            If userFields.Length < 4 Then Continue For

            Dim code = DecodeProtocolField(userFields(0))
            If String.IsNullOrWhiteSpace(code) Then Continue For

            Dim profile As KullaniciProfilBilgisi = Nothing
            If Not kullaniciProfilleri.TryGetValue(code, profile) Then
                profile = New KullaniciProfilBilgisi() With {.Code = code}
            End If

            profile.DisplayName = DecodeProtocolField(userFields(1))
            profile.Department = DecodeProtocolField(userFields(2))
            profile.JobTitle = DecodeProtocolField(userFields(3))
            ' Without a fifth field the stored photo is left unchanged. An empty field or invalid
            ' Base64 gives an empty array, not an exception.
            If userFields.Length >= 5 Then
                Try
                    profile.Photo = If(String.IsNullOrEmpty(userFields(4)), New Byte() {}, Convert.FromBase64String(userFields(4)))
                Catch ex As FormatException
                    profile.Photo = New Byte() {}
                End Try
            End If
            kullaniciProfilleri(code) = profile
            kayitliKullanicilar.Add(code)
        Next

        SohbetKullaniciRehberServisi.RehberFotograflariniDuzelt(kullaniciProfilleri.Values)
        KullaniciListesiniYenile()
    End Sub

    ''' <summary>
    ''' Expects at least eight "|"-separated fields. Field 0 is not read; fields 1 to 7 hold code,
    ''' display name, department, email, job title, description and Base64 photo.
    ''' </summary>
    Private Sub ApplyUserProfilePayload(payload As String)
        Dim fields = payload.Split("|"c)
        If fields.Length < 8 Then Return

        Dim code = DecodeProtocolField(fields(1))
        If String.IsNullOrWhiteSpace(code) Then Return

        Dim profile As KullaniciProfilBilgisi = Nothing
        If Not kullaniciProfilleri.TryGetValue(code, profile) Then
            profile = New KullaniciProfilBilgisi() With {.Code = code}
        End If

        profile.DisplayName = DecodeProtocolField(fields(2))
        profile.Department = DecodeProtocolField(fields(3))
        profile.Email = DecodeProtocolField(fields(4))
        profile.JobTitle = DecodeProtocolField(fields(5))
        profile.Description = DecodeProtocolField(fields(6))
        ' The photo field is Base64 and is not passed through DecodeProtocolField. Malformed data
        ' leaves an empty photo.
        Try
            profile.Photo = If(String.IsNullOrEmpty(fields(7)), New Byte() {}, Convert.FromBase64String(fields(7)))
        Catch ex As FormatException
            profile.Photo = New Byte() {}
        End Try
        ApplyLoadedProfile(profile)
    End Sub

    ''' <summary>
    ''' Stores the profile, records the code as fully loaded, and refreshes only the views that show
    ''' it: the current user's layout and logo, and the header avatar and title when it is the open
    ''' conversation.
    ''' </summary>
    Private Sub ApplyLoadedProfile(profile As KullaniciProfilBilgisi)
        If profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.Code) Then Return

        Dim code = profile.Code

        kullaniciProfilleri(code) = profile
        tamProfiliYuklenenKullanicilar.Add(code)

        If code.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) Then
            ApplyCurrentUserToLayout()
            SetProfileImage(pictureBrandLogo, profile, currentDisplayName)
        End If

        If code.Equals(aktifsohbetkullanicisi, StringComparison.OrdinalIgnoreCase) Then
            SetProfileImage(pictureAvatar, profile, profile.DisplayName)
            If lstusers.SelectedItem IsNot Nothing Then UpdateConversationHeader(lstusers.SelectedItem.ToString(), False)
        End If
    End Sub

    ''' <summary>
    ''' Copies the photo with ToArray before storing it, so later changes to the caller's array do
    ''' not reach the profile. The current user's profile is created with their display name if none
    ''' exists yet.
    ''' </summary>
    Private Sub MevcutKullaniciFotografiniUygula(photo As Byte())
        Dim profile As KullaniciProfilBilgisi = Nothing
        If Not kullaniciProfilleri.TryGetValue(kullaniciAdim, profile) Then
            profile = New KullaniciProfilBilgisi() With {.Code = kullaniciAdim, .DisplayName = currentDisplayName}
        End If

        profile.Photo = photo.ToArray()
        ApplyLoadedProfile(profile)
        KullaniciListesiniYenile()
    End Sub

    ''' <summary>
    ''' The old image is disposed only after the new one is assigned, and only when it is a
    ''' different object, so the control never holds a disposed image.
    ''' </summary>
    Private Sub SetProfileImage(target As PictureEdit, profile As KullaniciProfilBilgisi, fallbackName As String)
        Dim image = CreateProfileImage(profile, fallbackName, target.Width, target.Height)
        Dim oldImage = target.Image
        target.Image = image
        target.Properties.SizeMode = PictureSizeMode.Zoom
        If oldImage IsNot Nothing AndAlso Not Object.ReferenceEquals(oldImage, image) Then
            oldImage.Dispose()
        End If
        ApplyCircularRegion(target)
    End Sub

    ''' <summary>
    ''' Without a stored non-empty group photo the profile stays Nothing, so the header falls back
    ''' to an initials avatar made from the group name.
    ''' </summary>
    Private Sub ApplyGroupPhotoToHeader(groupId As String, groupName As String)
        Dim photo() As Byte = Nothing
        Dim profile As KullaniciProfilBilgisi = Nothing
        If grupFotograflari.TryGetValue(groupId, photo) AndAlso photo IsNot Nothing AndAlso photo.Length > 0 Then
            profile = New KullaniciProfilBilgisi() With {.Code = groupId, .DisplayName = groupName, .Photo = photo}
        End If
        SetProfileImage(pictureAvatar, profile, groupName)
    End Sub

    ''' <summary>
    ''' Scales the photo to cover the target box, using the larger of the two ratios, and centers it
    ''' so the overflow is cropped equally. For example, an 80x40 photo in a 40x40 box gets scale 1,
    ''' is drawn 80x40 at x = -20, and loses 20 pixels on each side.
    ''' </summary>
    Private Shared Function CreateProfileImage(profile As KullaniciProfilBilgisi, fallbackName As String, width As Integer, height As Integer) As Image
        Dim result As Image = Nothing
        If profile IsNot Nothing AndAlso profile.HasPhoto Then
            Try
                Using stream As New MemoryStream(profile.Photo)
                    Using original = Image.FromStream(stream)
                        Dim target As New Bitmap(Math.Max(1, width), Math.Max(1, height))
                        Using graphicsContext = Graphics.FromImage(target)
                            graphicsContext.Clear(Color.Transparent)
                            graphicsContext.SmoothingMode = SmoothingMode.HighQuality
                            graphicsContext.InterpolationMode = InterpolationMode.HighQualityBicubic
                            graphicsContext.PixelOffsetMode = PixelOffsetMode.HighQuality

                            Dim scale = Math.Max(CSng(target.Width) / original.Width, CSng(target.Height) / original.Height)
                            Dim sourceWidth As Integer = Math.Max(1, CInt(Math.Ceiling(original.Width * scale)))
                            Dim sourceHeight As Integer = Math.Max(1, CInt(Math.Ceiling(original.Height * scale)))
                            Dim targetX As Integer = CInt((target.Width - sourceWidth) / 2)
                            Dim targetY As Integer = CInt((target.Height - sourceHeight) / 2)

                            graphicsContext.DrawImage(original, New Rectangle(targetX, targetY, sourceWidth, sourceHeight))
                        End Using
                        result = target
                    End Using
                End Using
            Catch ex As Exception
                result = Nothing
            End Try
        End If

        If result Is Nothing Then
            result = CreateInitialsAvatar(fallbackName, width, height)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Blank names become "?". Initials are the first letters of up to two parts split on space,
    ''' dot, underscore or hyphen, so "ab.cd" gives "AC".
    ''' </summary>
    Private Shared Function CreateInitialsAvatar(name As String, width As Integer, height As Integer) As Bitmap
        Dim displayName = If(String.IsNullOrWhiteSpace(name), "?", name.Trim())
        Dim avatarBitmap As New Bitmap(Math.Max(1, width), Math.Max(1, height))
        Dim colors = {
            Color.FromArgb(37, 99, 235),
            Color.FromArgb(14, 165, 164),
            Color.FromArgb(124, 58, 237),
            Color.FromArgb(234, 88, 12)
        }
        ' A deterministic hash picks one of the four colors, so a name always gets the same color.
        ' For example, "A" hashes to 17*31+65 = 592, and 592 Mod 4 = 0 picks the first color.
        Dim hash = displayName.Aggregate(17, Function(current, ch) CInt((current * 31L + Convert.ToInt32(ch)) Mod 2147483647L))
        Dim avatarColor = colors(Math.Abs(hash Mod colors.Length))
        Dim initialsText = String.Concat(displayName.Split(New Char() {" "c, "."c, "_"c, "-"c}, StringSplitOptions.RemoveEmptyEntries).Take(2).Select(Function(part) Char.ToUpperInvariant(part(0))))
        If String.IsNullOrEmpty(initialsText) Then initialsText = "?"

        Using graphicsContext = Graphics.FromImage(avatarBitmap)
            Using backgroundBrush = New SolidBrush(avatarColor)
                Using textBrush = New SolidBrush(Color.White)
                    ' The font size follows the width, 30 percent of it, but never goes below 9
                    ' points.
                    Using font As New Font("Segoe UI", Math.Max(9.0F, width * 0.3F), FontStyle.Bold)
                        Using format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                            graphicsContext.SmoothingMode = SmoothingMode.AntiAlias
                            graphicsContext.Clear(Color.Transparent)
                            graphicsContext.FillEllipse(backgroundBrush, 0, 0, avatarBitmap.Width - 1, avatarBitmap.Height - 1)
                            graphicsContext.DrawString(initialsText, font, textBrush, New RectangleF(0, 0, avatarBitmap.Width, avatarBitmap.Height), format)
                        End Using
                    End Using
                End Using
            End Using
        End Using

        Return avatarBitmap
    End Function

    ''' <summary>
    ''' Clips the control to an ellipse inscribed in its bounds. A zero-sized control is skipped,
    ''' and the previous region is disposed after it is replaced.
    ''' </summary>
    Private Shared Sub ApplyCircularRegion(control As Control)
        If control.Width <= 0 OrElse control.Height <= 0 Then Return

        Using path As New GraphicsPath()
            path.AddEllipse(0, 0, control.Width - 1, control.Height - 1)
            Dim oldRegion = control.Region
            control.Region = New Region(path)
            If oldRegion IsNot Nothing Then oldRegion.Dispose()
        End Using
    End Sub
    ''' <summary>
    ''' During the initial roster batch, refreshes are skipped; CompleteInitialRosterBatch performs
    ''' a single refresh at the end. Otherwise the list is re-filtered with the current search text.
    ''' </summary>
    Private Sub KullaniciListesiniYenile()
        If initialRosterBatching Then
            Return
        End If

        KullaniciListesiniFiltrele(If(txtKullaniciAra IsNot Nothing, txtKullaniciAra.Text, ""))
    End Sub

    ''' <summary>
    ''' Each call restarts the five-second fallback timer, so the timeout is counted from the latest
    ''' batch start.
    ''' </summary>
    Private Sub BeginInitialRosterBatch()
        initialRosterBatching = True

        If initialRosterFallbackTimer IsNot Nothing Then
            initialRosterFallbackTimer.Stop()
            initialRosterFallbackTimer.Interval = 5000
            initialRosterFallbackTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Returns at once when no batch is active, so a second completion, for example from the timer,
    ''' does nothing.
    ''' </summary>
    Private Sub CompleteInitialRosterBatch()
        If Not initialRosterBatching Then
            Return
        End If

        initialRosterBatching = False

        If initialRosterFallbackTimer IsNot Nothing Then
            initialRosterFallbackTimer.Stop()
        End If

        Console.WriteLine($"[DEBUG] CompleteInitialRosterBatch: {kullaniciProfilleri.Count} profil, {gruplistesi.Count} grup, {gidenMesajKuyrugu.QueuedCount} mesaj var")

        ' Queued outgoing messages have their recipients repaired only here, once profiles and
        ' groups have arrived.
        If gidenMesajKuyrugu.QueuedCount > 0 Then
            Console.WriteLine("[DEBUG] Queue onarma başlıyor...")
            gidenMesajKuyrugu.RepairLegacyRecipients(kullaniciProfilleri.Values, gruplistesi)
        End If

        KullaniciListesiniYenile()
    End Sub
    Private Sub ShowConversationFiles()
        Dim target = GetConversationMenuTargetKey()
        If String.IsNullOrWhiteSpace(target) Then Return

        ' Lists the conversation's file messages, newest first.
        Dim sharedFiles = tumMesajgecmisi _
            .Where(Function(message) IsMessageInConversation(message, target) AndAlso message.mesajtipi = "file") _
            .OrderByDescending(Function(message) message.tarih) _
            .ToList()

        Using form As New XtraForm() With {
        .Text = "Paylaşılan Dosyalar",
        .StartPosition = FormStartPosition.CenterParent,
        .Size = New Size(620, 460),
        .MinimizeBox = False,
        .MaximizeBox = False
    }
            Dim list As New ListBoxControl() With {.Dock = DockStyle.Fill}
            For Each message In sharedFiles
                list.Items.Add($"{message.tarih:dd.MM.yyyy HH:mm}  ·  {GetDisplayName(message.gonderen)}  ·  {message.mesaj}")
            Next
            ' The placeholder item is never opened, because the handler below requires the index
            ' to be below sharedFiles.Count, which is zero in that case.
            If sharedFiles.Count = 0 Then list.Items.Add("Bu sohbette yüklenmiş dosya bulunmuyor.")
            ' List indexes match sharedFiles indexes because the items were added in the same
            ' order.
            AddHandler list.DoubleClick, Sub(sender, e)
                                             If list.SelectedIndex >= 0 AndAlso list.SelectedIndex < sharedFiles.Count Then
                                                 OpenMessageAttachment(sharedFiles(list.SelectedIndex))
                                             End If
                                         End Sub
            form.Controls.Add(list)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Chat_DragEnter(sender As Object, e As DragEventArgs)
        e.Effect = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
    End Sub

    ''' <summary>
    ''' Only the first dropped file becomes the pending attachment.
    ''' </summary>
    Private Sub Chat_DragDrop(sender As Object, e As DragEventArgs)
        If Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return
        Dim files() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
        If files Is Nothing OrElse files.Length = 0 Then Return
        SelectPendingAttachment(files(0))
    End Sub


    Private Sub TxtMessage_KeyDown(sender As Object, e As KeyEventArgs)
        ' A plain Enter while the mention popup is open, or already taken by it (its handler runs
        ' first and closes it), is left unhandled, so it does not send the message. Ctrl+Enter
        ' still inserts a newline.
        If e.KeyCode = Keys.Enter AndAlso Not e.Control AndAlso (e.Handled OrElse mentionPopup IsNot Nothing AndAlso mentionPopup.Visible) Then
            Return
        End If
        ' Ctrl+Enter either continues a list line or replaces the current selection with a
        ' newline. For example, "abc" with "b" selected becomes "a", newline, "c", with the caret
        ' placed just after the newline.
        If e.KeyCode = Keys.Enter Then
            If e.Control Then
                e.Handled = True
                e.SuppressKeyPress = True
                If TryHandleSmartListEnter() Then
                    Return
                End If
                Dim currentText As String = If(txtMessage.Text, String.Empty)
                Dim selectionStart As Integer = Math.Max(0, Math.Min(txtMessage.SelectionStart, currentText.Length))
                Dim selectionLength As Integer = Math.Max(0, Math.Min(txtMessage.SelectionLength, currentText.Length - selectionStart))
                Dim newLineText As String = Environment.NewLine
                txtMessage.Text = currentText.Substring(0, selectionStart) & newLineText & currentText.Substring(selectionStart + selectionLength)
                txtMessage.SelectionStart = selectionStart + newLineText.Length
                txtMessage.SelectionLength = 0
                UpdateComposerLayout()
                txtMessage.Focus()
            Else
                ' A plain Enter stops the typing timer before sending, and suppresses the key
                ' press so no newline is added to the text.
                typingTimer.Stop()
                e.Handled = True
                e.SuppressKeyPress = True
                buttonsend_Click(buttonsend, EventArgs.Empty)
            End If
        Else
            ' A pasted image is saved as a uniquely named PNG in the temp folder and attached.
            ' SuppressKeyPress keeps the text box from handling the paste itself.
            If e.Control AndAlso e.KeyCode = Keys.V AndAlso Clipboard.ContainsImage() Then
                Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "evravik_" & Guid.NewGuid().ToString("N") & ".png")
                Using pastedImage = Clipboard.GetImage()
                    pastedImage.Save(path, System.Drawing.Imaging.ImageFormat.Png)
                End Using
                e.SuppressKeyPress = True
                SelectPendingAttachment(path)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks at the text from the start of the caret's line up to the caret. A "- " bullet or an
    ''' "N. " numbered line continues on a new line with the same indent, and the number is
    ''' increased by one. A list line with no content instead has its prefix removed, which ends the
    ''' list. Returns False when the line is not a list line.
    ''' </summary>
    Private Function TryHandleSmartListEnter() As Boolean
        If txtMessage Is Nothing Then
            Return False
        End If

        Dim currentText As String = If(txtMessage.Text, String.Empty)
        Dim selectionStart As Integer = Math.Max(0, Math.Min(txtMessage.SelectionStart, currentText.Length))
        ' The search starts just before the caret, so a line feed directly at the caret is
        ' ignored. A result of -1 means the caret is on the first line.
        Dim lineStart As Integer = currentText.LastIndexOf(ControlChars.Lf, Math.Max(0, selectionStart - 1))
        lineStart = If(lineStart < 0, 0, lineStart + 1)

        Dim currentLine As String = currentText.Substring(lineStart, selectionStart - lineStart).Replace(vbCr, String.Empty)
        ' A space must follow the dash, so a bare "-" is not treated as a bullet.
        Dim bulletMatch = Regex.Match(currentLine, "^(\s*)-\s(.*)$")
        If bulletMatch.Success Then
            Dim indent As String = bulletMatch.Groups(1).Value
            Dim content As String = bulletMatch.Groups(2).Value
            If String.IsNullOrWhiteSpace(content) Then
                ' The prefix is the indent plus "- ", which is two characters. For example, "  - "
                ' removes four characters.
                Dim prefixLength As Integer = indent.Length + 2
                txtMessage.Text = currentText.Remove(lineStart, Math.Min(prefixLength, currentText.Length - lineStart))
                txtMessage.SelectionStart = lineStart
                txtMessage.SelectionLength = 0
                UpdateComposerLayout()
                Return True
            End If

            Dim nextPrefix As String = Environment.NewLine & indent & "- "
            txtMessage.Text = currentText.Insert(selectionStart, nextPrefix)
            txtMessage.SelectionStart = selectionStart + nextPrefix.Length
            txtMessage.SelectionLength = 0
            UpdateComposerLayout()
            Return True
        End If

        Dim numberMatch = Regex.Match(currentLine, "^(\s*)(\d+)\.\s(.*)$")
        If numberMatch.Success Then
            Dim indent As String = numberMatch.Groups(1).Value
            Dim content As String = numberMatch.Groups(3).Value
            Dim currentNumber As Integer
            Integer.TryParse(numberMatch.Groups(2).Value, currentNumber)

            If String.IsNullOrWhiteSpace(content) Then
                Dim prefixText As String = indent & numberMatch.Groups(2).Value & ". "
                txtMessage.Text = currentText.Remove(lineStart, Math.Min(prefixText.Length, currentText.Length - lineStart))
                txtMessage.SelectionStart = lineStart
                txtMessage.SelectionLength = 0
                UpdateComposerLayout()
                Return True
            End If

            ' For example, "3. milk" continues with "4. ". Math.Max keeps the number at 1 or more
            ' if parsing fails.
            Dim nextPrefix As String = Environment.NewLine & indent & Math.Max(1, currentNumber + 1).ToString() & ". "
            txtMessage.Text = currentText.Insert(selectionStart, nextPrefix)
            txtMessage.SelectionStart = selectionStart + nextPrefix.Length
            txtMessage.SelectionLength = 0
            UpdateComposerLayout()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Inserts the reply, pin, forward and select items plus a separator at positions 0 to 4,
    ''' pushing existing items down. Each call inserts a new set.
    ''' </summary>
    Private Sub BuildMessageActionsMenu()
        replyMenuItem = New DxMenuOgesi("Yanıtla")
        pinMenuItem = New DxMenuOgesi("Mesajı sabitle")
        forwardMenuItem = New DxMenuOgesi("İlet")
        multiSelectMenuItem = New DxMenuOgesi("Seç")
        AddHandler replyMenuItem.Click, AddressOf ReplyMessage_Click
        AddHandler pinMenuItem.Click, AddressOf PinMessage_Click
        AddHandler forwardMenuItem.Click, AddressOf ForwardMessage_Click
        AddHandler multiSelectMenuItem.Click, AddressOf MultiSelectMessage_Click

        mesajMenusu.Items.Insert(0, replyMenuItem)
        mesajMenusu.Items.Insert(1, pinMenuItem)
        mesajMenusu.Items.Insert(2, forwardMenuItem)
        mesajMenusu.Items.Insert(3, multiSelectMenuItem)
        mesajMenusu.Items.Insert(4, New DxMenuAyirici())
    End Sub

    Private Shared Function EncodeClientField(value As String) As String
        Return SohbetProtokolCozumleyicisi.EncodeField(value)
    End Function

    Private Sub ReplyMessage_Click(sender As Object, e As EventArgs)
        Dim message = GetCachedMessage(seciliMesajId)

        ' Deleted messages cannot be replied to.
        If message Is Nothing OrElse message.silindi Then Return

        replyToMessageId = message.mesajid
        ShowReplyComposer(message)
        txtMessage.Focus()
    End Sub

    ''' <summary>
    ''' Sends the opposite of the message's current pin state, for example "PIN_MESSAGE|42|True" for
    ''' an unpinned message 42. The local flag is not changed here. The lock on writer stops this
    ''' line from interleaving with writes from other threads.
    ''' </summary>
    Private Sub PinMessage_Click(sender As Object, e As EventArgs)
        Dim message = GetCachedMessage(seciliMesajId)

        If writer Is Nothing OrElse message Is Nothing Then Return

        SyncLock writer
            writer.WriteLine("PIN_MESSAGE|" & message.mesajid.ToString() & "|" & (Not message.sabitlenmis).ToString())
        End SyncLock
    End Sub


End Class
