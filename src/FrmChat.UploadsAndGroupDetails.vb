' Sends a chosen file to the current chat target, shows a group's details, and lets group managers
' change the group photo. SendPendingAttachment locks the attachment card and send button and
' hands the path to DosyaGonder. DosyaGonder resolves the recipient, checks the size and uploads
' on a background thread while reporting progress back to the card. On success the composer is
' restored and ScheduleConversationScrollToBottom re-anchors the message flow several times. The
' group-details handler builds presence-grouped member lines for FrmGrupDetay and, when that
' dialog asks for a new photo, calls UploadGroupPhotoAsync.
Imports System.IO
Imports System.Threading
Imports DevExpress.XtraEditors
Imports ObredexResources

Partial Public Class FrmChat
    Inherits XtraForm

    ''' <summary>
    ''' Async Sub, so callers never await it; each call starts its own delayed loop and the version
    ''' counter decides which loop keeps running.
    ''' </summary>
    Private Async Sub ScheduleConversationScrollToBottom()

        If flowMessage Is Nothing OrElse flowMessage.IsDisposed OrElse IsDisposed Then
            Return
        End If
        If Not IsHandleCreated Then
            Return
        End If

        ' With no active conversation there is no flow to pin to the bottom.
        If String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            Return
        End If

        ' No request is queued while any of these flags is set.
        If bulkRenderingMessages OrElse historyViewportRestoring OrElse historyWindowShiftInProgress Then
            Return
        End If

        ' Bumping the version makes older loops stop: if call A holds version 3 and call B raises
        ' it to 4, A's next check sees 3 <> 4 and exits.
        conversationScrollRequestVersion += 1
        Dim requestVersion As Integer = conversationScrollRequestVersion
        Dim requestedUser As String = aktifsohbetkullanicisi
        If IsHandleCreated Then
            ' BeginInvoke queues the scroll on the UI thread, behind the layout messages already
            ' pending.
            BeginInvoke(Sub() EnsureSelectedMessageVisibleImmediate()) ' Yeni açış veya kendi mesajı için akışı hemen aşağı kabul et.
        End If

        ' Galeri ve belge RichEdit kartlarının yüksekliği geç çözülebildiği için bir kaç akıllı onay yapıyoruz;
        ' ilk kısa gecikme yeni açışı hızlı hissettirir, son gecikme ise geç ölçümde akışı yeniden sabitler.
        For Each delayMs As Integer In {50, 100, 150, 250, 400}
            ' Delays add up, so the checks run about 50, 150, 300, 550 and 950 ms after the
            ' request.
            Await Task.Delay(delayMs)
            ' Stops if a newer request replaced this one, the form or flow was disposed, or the
            ' user switched to another conversation (names compared case-insensitively).
            If requestVersion <> conversationScrollRequestVersion OrElse IsDisposed OrElse
               flowMessage Is Nothing OrElse flowMessage.IsDisposed OrElse
               Not String.Equals(aktifsohbetkullanicisi, requestedUser, StringComparison.OrdinalIgnoreCase) Then
                Exit Sub
            End If
            If IsHandleCreated Then
                BeginInvoke(Sub() EnsureSelectedMessageVisibleImmediate()) ' Her gecikmeden sonra akış yeniden sabitlenir.
            End If
        Next
    End Sub

    Private Async Sub SendPendingAttachment()

        ' Re-entry guard: sendingAttachment stays True until the Finally block, so a second send
        ' press during an upload does nothing.
        If sendingAttachment OrElse String.IsNullOrWhiteSpace(pendingAttachmentPath) Then
            Exit Sub
        End If

        ' The path is copied first so the upload keeps the file that was pending when it started.
        Dim filePath As String = pendingAttachmentPath
        Dim uploadAccepted As Boolean = False

        sendingAttachment = True
        ' Its token reaches DosyaGonder and the upload service; cancelling it ends the await with
        ' OperationCanceledException.
        attachmentCancellation = New CancellationTokenSource()  ' Kullanıcının iptal edebileceği gönderim kimliği
        pendingAttachmentRemoveButton.Text = "■"  ' Gönderim sürerken kart üzerindeki düğme iptal sembolüne dönüşür
        pendingAttachmentRemoveButton.ToolTip = "Gönderimi iptal et"
        pendingAttachmentProgress.Position = 0
        pendingAttachmentProgress.Visible = True
        buttonsend.Enabled = False
        UpdateComposerLayout()

        Try
            ' False means DosyaGonder found no target, rejected the size or already reported an
            ' upload error; cancellation arrives as an exception instead.
            uploadAccepted = Await DosyaGonder(filePath, attachmentCancellation.Token)
            If uploadAccepted Then
                pendingAttachmentPath = Nothing
                pendingAttachmentBar.Visible = False
            End If
        Catch ex As OperationCanceledException
            ' pendingAttachmentPath is left set here, so the card reappears in Finally and the
            ' same file can be sent again.
            pendingAttachmentMeta.Text = "Gönderim iptal edildi · Tekrar göndermek için gönder düğmesine basın"
        Catch ex As IOException
            ' The pending file was moved or deleted before send, so its size could not be read.
            XtraMessageBox.Show("Dosya okunamadı: " & ex.Message, "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs on success, cancel and error alike, so the button, progress bar and send button
            ' are always restored and the token source is released.
            sendingAttachment = False
            attachmentCancellation.Dispose()
            attachmentCancellation = Nothing
            pendingAttachmentRemoveButton.Text = "×"
            pendingAttachmentRemoveButton.ToolTip = "Seçili dosyayı kaldır"
            pendingAttachmentProgress.Visible = False
            buttonsend.Enabled = True
            ' The card is shown again only when the upload was not accepted and a file is still
            ' pending.
            If Not uploadAccepted AndAlso Not String.IsNullOrWhiteSpace(pendingAttachmentPath) Then
                pendingAttachmentBar.Visible = True
                pendingAttachmentBar.BringToFront()
            End If
            UpdateComposerLayout()
            If uploadAccepted Then
                ' Runs only after a successful upload, once the composer layout has been updated.
                ScheduleConversationScrollToBottom() ' Dosya önizleme kartı eklenirken oluşan layout değişimleri bittikten sonra son mesaja otur.
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only after Yukle finishes without throwing; cancellation is rethrown, other
    ''' failures are logged and give False.
    ''' </summary>
    Private Async Function DosyaGonder(dosyayolu As String, cancellationToken As CancellationToken) As Task(Of Boolean)

        Dim aliciKodu As String = (If(aktifsohbetkullanicisi, String.Empty)).Trim()

        ' With no active conversation, the selected list item is resolved to a target code; an
        ' empty selection or an invalid target aborts without a message.
        If String.IsNullOrWhiteSpace(aliciKodu) Then
            Dim targetName As String = lstusers.SelectedItem?.ToString()
            If String.IsNullOrEmpty(targetName) Then
                Return False
            End If
            Dim targetInfo As SohbetHedefBilgisi = SohbetHedefCozumleyicisi.Coz(targetName)
            If Not targetInfo.Gecerli Then
                Return False
            End If
            aliciKodu = targetInfo.HedefKodu
        End If

        Dim dosyaAdi As String = Path.GetFileName(dosyayolu)
        Dim dosyaBoyutu As Long = New FileInfo(dosyayolu).Length  ' Dosya boyutu diskten bir kez okunur

        ' 250 * 1024 * 1024 = 262,144,000 bytes, which fits in Integer; zero-length files are
        ' rejected too.
        If dosyaBoyutu <= 0 OrElse dosyaBoyutu > 250 * 1024 * 1024 Then
            XtraMessageBox.Show("Dosya boş olamaz ve en fazla 250 MB olabilir.", "Obredex Tech Chat",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        Try
            dosyabtn.Enabled = False  ' Gönderim sırasında yeni dosya seçimi kapatılır
            ' Progress(Of Integer) is created on the UI thread, so the callback runs there and can
            ' update the card controls directly.
            Dim progressHandler As New Progress(Of Integer)(
                Sub(percent)
                    pendingAttachmentProgress.Position = percent
                    pendingAttachmentMeta.Text = "Gönderiliyor… %" & percent.ToString()
                End Sub)
            ' The token is also passed to Task.Run, so a cancel before the work starts also ends
            ' in OperationCanceledException.
            Await Task.Run(Sub() DosyaAktarimServisi.Yukle(sessionToken, dosyayolu, aliciKodu, dosyaAdi, dosyaBoyutu, cancellationToken, progressHandler), cancellationToken)
            Return True
        Catch ex As OperationCanceledException
            ' Kullanıcı iptali çağırana iletilir
            Throw
        Catch ex As Exception
            ' Any non-cancel failure is logged with the file name, reported, and leaves a retry
            ' hint on the card.
            IstemciTanilamaKaydi.Write("FILE_UPLOAD", ex, dosyaAdi)
            XtraMessageBox.Show("Dosya gönderilemedi. Bağlantınızı kontrol edip tekrar deneyin.", "Obredex Tech Chat",
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            pendingAttachmentMeta.Text = "Gönderilemedi · Tekrar denemek için gönder düğmesine basın"
            Return False
        Finally
            dosyabtn.Enabled = True  ' Arayüz kilidi her durumda serbest bırakılır
        End Try
    End Function

    Private Async Sub grupDetaylarıToolStripMenuItem_Click(sender As Object, e As EventArgs)

        Dim selectedCardText As String = lstusers.SelectedItem?.ToString()

        ' Only a valid group target continues; a person or an unresolved selection exits silently.
        Dim targetInfo As SohbetHedefBilgisi = SohbetHedefCozumleyicisi.Coz(selectedCardText)

        If Not targetInfo.Gecerli OrElse Not targetInfo.GrupMu Then
            Exit Sub
        End If

        Dim groupId As String = targetInfo.HedefKodu
        Dim groupName As String = targetInfo.GrupAdi

        ' Without stored metadata the dialog shows the current user as founder and the current
        ' time as creation date.
        Dim kurucuKodu As String = kullaniciAdim
        Dim kurulusTarihi As DateTime = DateTime.Now
        Dim initialMembers As String = ""

        If grupMetaBilgileri.ContainsKey(groupId) Then
            Dim meta = grupMetaBilgileri(groupId)
            kurucuKodu = meta.Item1
            kurulusTarihi = meta.Item2

            Console.WriteLine($"[GRUP DETAY] ID: {groupId}, Kurucu: {kurucuKodu}, Tarih: {kurulusTarihi}")
        Else
            Console.WriteLine($"[HATA] Grup meta bilgisi bulunamadı: {groupId}")
        End If

        If grupUyeBilgileri.ContainsKey(groupId) Then
            initialMembers = grupUyeBilgileri(groupId)
        End If

        Dim roleMap As Dictionary(Of String, String)
        Dim currentRoleText As String = Nothing
        If grupRolBilgileri.TryGetValue(groupId, roleMap) Then
            roleMap.TryGetValue(kullaniciAdim, currentRoleText)
        End If

        ' Üye kodları virgülle ayrılmış listeden ayıklanır; tekrar edenler atılır.
        ' Üyeler durumlarına göre başlıklar altında listelenir: çevrimiçi, çevrimdışı, meşgul, dışarıda.
        Dim memberCodes As List(Of String) = initialMembers.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(code) code.Trim()).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        Dim memberLines As New List(Of String)
        ' statusOrder and statusTitles are parallel arrays, both indexed by i.
        Dim statusOrder As String() = {SohbetDurumServisi.Online, SohbetDurumServisi.Offline, SohbetDurumServisi.Busy, SohbetDurumServisi.Away}
        Dim statusTitles As String() = {
            "🟢  ÇEVRİMİÇİLER",
            "🔵  ÇEVRİMDIŞILAR",
            "🔴  MEŞGULLER",
            "🟡  DIŞARIDAKİLER"
        }

        For i As Integer = 0 To statusOrder.Length - 1
            Dim statusCode As String = statusOrder(i)
            ' A member whose presence status is not one of the four listed values does not appear in
            ' the list.
            Dim statusMemberCodes = memberCodes.Where(Function(code) durumServisi.GetStatus(code) = statusCode).
                OrderBy(Function(code) Me.GetPresenceSortPriority(code)).
                ThenBy(Function(code) Me.GetDisplayName(code)).
                ToList()

            ' A status with no members gets no header.
            If statusMemberCodes.Count = 0 Then Continue For

            ' Header lines carry the "#BASLIK#" prefix and the count, e.g. three online members
            ' give "#BASLIK#🟢  ÇEVRİMİÇİLER  (3)".
            memberLines.Add("#BASLIK#" & statusTitles(i) & "  (" & statusMemberCodes.Count.ToString() & ")")
            For Each memberCode As String In statusMemberCodes
                Dim roleText As String
                ' A member missing from the role map, or a group with no role map, counts as UYE;
                ' KURUCU and YONETICI get their own labels, anything else shows as Üye.
                If roleMap Is Nothing OrElse Not roleMap.TryGetValue(memberCode, roleText) Then roleText = "UYE"
                Dim roleLabel As String = If(Object.Equals(roleText, "KURUCU"), "Kurucu",
                                             If(Object.Equals(roleText, "YONETICI"), "Yönetici", "Üye"))
                Dim memberProfile As KullaniciProfilBilgisi
                Me.kullaniciProfilleri.TryGetValue(memberCode, memberProfile)
                ' The department is followed by " · " when present and left out when missing or
                ' blank.
                Dim memberDepartment As String = If(memberProfile Is Nothing OrElse String.IsNullOrWhiteSpace(memberProfile.Department), String.Empty, memberProfile.Department & " · ")
                memberLines.Add("    " & Me.GetPresenceIcon(memberCode) & "  " & Me.GetDisplayName(memberCode) & "  —  " & roleLabel & "  ·  " & memberDepartment & Me.GetPresenceText(memberCode))
            Next
        Next

        ' Member and header lines go to FrmGrupDetay as one comma-joined string.
        Dim membersString As String = String.Join(",", memberLines)

        Dim isAdmin As Boolean = Me.grupYetkiServisi.YoneticiVeyaKurucuMu(groupId, Me.kullaniciAdim)
        Dim groupAvatarProfile As KullaniciProfilBilgisi = Nothing
        Dim groupPhoto As Byte()
        ' A profile is built only for a non-empty stored photo; otherwise Nothing is passed and
        ' CreateProfileImage works from the group name at 104x104.
        If grupFotograflari.TryGetValue(groupId, groupPhoto) AndAlso groupPhoto IsNot Nothing AndAlso groupPhoto.Length > 0 Then
            groupAvatarProfile = New KullaniciProfilBilgisi() With {
                .Code = groupId,
                .DisplayName = groupName,
                .Photo = groupPhoto
            }
        End If
        Dim detailPhoto As Image = FrmChat.CreateProfileImage(groupAvatarProfile, groupName, 104, 104)

        ' Using disposes the dialog only after any requested photo upload has finished.
        Using detailForm As New FrmGrupDetay(groupName, membersString, Me.GetDisplayName(kurucuKodu), kurulusTarihi, detailPhoto, isAdmin)

            detailForm.ShowDialog(Me)

            If detailForm.FotografDegistirmeIstendi Then
                Await UploadGroupPhotoAsync(groupId)
            End If

        End Using

    End Sub

    Private Async Function UploadGroupPhotoAsync(groupId As String) As Task
        ' Permission is checked again here, separately from the isAdmin flag given to the dialog.
        If Not Me.grupYetkiServisi.YoneticiVeyaKurucuMu(groupId, Me.kullaniciAdim) Then
            XtraMessageBox.Show(
                "Grup fotoğrafını yalnızca grup yöneticileri değiştirebilir.",
                "Obredex Tech Chat",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
            Return
        End If

        ' Grup fotoğrafı seçilir, boyutunun 5 MB limitini aşmadığı doğrulanır.
        Using ofd As New XtraOpenFileDialog()
            ofd.Title = "Grup profil fotoğrafı seçin"
            ofd.Filter = "Görsel dosyaları|*.png;*.jpg;*.jpeg;*.bmp;*.gif"

            If ofd.ShowDialog(Me) <> DialogResult.OK Then
                Exit Function
            End If
            Dim photoInfo As New FileInfo(ofd.FileName)
            ' 5 * 1024 * 1024 = 5,242,880 bytes is the upper limit; empty files are rejected with
            ' the same message.
            If photoInfo.Length <= 0 OrElse photoInfo.Length > 5 * 1024 * 1024 Then
                XtraMessageBox.Show(
                    "Grup fotoğrafı en fazla 5 MB olabilir.",
                    "Obredex Tech Chat")
                Return
            End If

            ' The wait cursor is cleared in Finally, whether PreparePhoto succeeds or throws.
            Me.UseWaitCursor = True
            Try
                ' Fotoğraf dosyasını okumak ve göndermek arayüzü meşgul edebileceğinden Task.Run ile arka plana alınır.
                Await Task.Run(Sub() grupFotoServisi.PreparePhoto(groupId, photoInfo))
            Catch ex As Exception
                ' Any exception from PreparePhoto is shown with its message and not rethrown.
                XtraMessageBox.Show("Grup fotoğrafı yüklenemedi: " & ex.Message, "Obredex Tech Chat",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.UseWaitCursor = False
            End Try
        End Using
    End Function

End Class
