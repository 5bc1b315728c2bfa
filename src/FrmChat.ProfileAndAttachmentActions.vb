' Partial form code for viewing user profiles, retrying failed history loads, reconnecting after a
' dropped connection, and saving or previewing file attachments. Each async handler turns on the
' wait cursor while it awaits services and turns it off in Finally, so an exception cannot leave
' the form looking busy. Reconnection replaces client, reader and writer together, starts a new
' listener thread and requeues outgoing messages that are still waiting for acknowledgement.
' Saving and previewing both run DownloadAttachmentToFile on a worker thread; they differ only in
' where the file goes and what happens after it arrives.
Imports DevExpress.XtraEditors
Imports System.IO
Imports System.Threading

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    Private Async Function ShowUserProfileAsync(userCode As String) As Task
        Me.UseWaitCursor = True
        Try
            Dim userProfile As KullaniciProfilBilgisi = Await LoadFullUserProfileAsync(userCode)
            If userProfile Is Nothing Then Return
            ' The wait cursor is cleared before the modal dialog opens, so the user works in the
            ' dialog with a normal cursor; a Nothing profile returns early and Finally clears it
            ' instead.
            Me.UseWaitCursor = False

            ' The own-profile check ignores case, so "Ali" and "ali" count as the same user.
            Dim isOwnProfile As Boolean = userCode.Equals(Me.kullaniciAdim, StringComparison.OrdinalIgnoreCase)
            Using frm As New FrmKullaniciProfili(userProfile, isOwnProfile)
                frm.ShowDialog(Me)
                ' The upload runs only after the dialog closes. The local photo is applied only if
                ' the upload succeeds; a failed upload goes to Catch and leaves the current photo
                ' unchanged.
                If isOwnProfile AndAlso frm.PhotoChanged AndAlso frm.SelectedPhoto IsNot Nothing Then
                    Me.UseWaitCursor = True
                    Await SohbetKullaniciRehberServisi.ProfilFotografiYukleAsync(Me.sessionToken, frm.SelectedPhoto)
                    MevcutKullaniciFotografiniUygula(frm.SelectedPhoto)
                    ShowBrandedAlert("Obredex Tech Chat", "Profil fotoğrafınız güncellendi.", "Bilgilendirme", Nothing)
                End If
            End Using
        Catch ex As Exception
            XtraMessageBox.Show("Profil işlemi tamamlanamadı: " & ex.Message, "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            Me.UseWaitCursor = False
        End Try
    End Function

#Region "Profil Fotoğrafı, Yeniden Bağlanma ve Dosya Ekleri"


    Private Async Function RefreshChangedUserPhotoAsync(userCode As String) As Task
        If String.IsNullOrWhiteSpace(userCode) Then Return

        Try
            ' The user is removed from this collection before the reload. Any error below is
            ' swallowed, so a failed refresh leaves the entry removed and the list as it was.
            tamProfiliYuklenenKullanicilar.Remove(userCode)
            Dim updatedProfile As KullaniciProfilBilgisi = Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(sessionToken, userCode)
            ApplyLoadedProfile(updatedProfile)
            KullaniciListesiniYenile()
        Catch
        End Try
    End Function

    Private Async Sub FailHistoryPage(target As String, errorMessage As String)
        If Me.InvokeRequired Then
            ' History failures can come from a non-UI thread, so the call is posted back to the UI
            ' thread before any control is touched.
            Me.BeginInvoke(New Action(Of String, String)(AddressOf FailHistoryPage), target, errorMessage)
            Return
        End If

        ' An empty target falls back to the chat that is open now.
        If String.IsNullOrWhiteSpace(target) Then target = Me.aktifsohbetkullanicisi
        SetHistoryLoadingIndicator(False, target)

        Dim state = Me.gecmisDurumServisi.FailRequest(target, Me.aktifsohbetkullanicisi)
        Dim message As String = If(String.IsNullOrWhiteSpace(errorMessage), "Mesaj geçmişi yüklenemedi.", errorMessage.Trim())
        Me.lblyaziyor.ForeColor = Color.Firebrick
        Me.lblyaziyor.Text = message
        Me.lblyaziyor.Visible = True
        ShowBrandedAlert("Mesaj geçmişi", message, "Bilgilendirme", Nothing)

        ' A retry happens only while RetryCount is 2 or less; at 3 the error stays on screen and
        ' no further request is made.
        If state Is Nothing OrElse state.RetryCount > 2 Then Return
        Await Task.Delay(1500)
        ' After the delay the state is checked again: no retry if the app is closing, there is no
        ' writer, or the user has switched to another chat.
        If Me.applicationClosing OrElse Me.writer Is Nothing Then Return
        If Not String.Equals(Me.aktifsohbetkullanicisi, target, StringComparison.OrdinalIgnoreCase) Then Return
        RequestHistoryPage(target, False)
    End Sub


    Private Async Function AttemptReconnectAsync() As Task
        ' This guard and the flag stop overlapping attempts. Stopping the timer means no tick can
        ' start another attempt while this one is running.
        If Me.reconnecting OrElse Me.applicationClosing OrElse String.IsNullOrWhiteSpace(Me.sessionToken) Then Return

        Me.reconnecting = True
        Me.reconnectTimer.Stop()
        Try
            ' The blocking authenticated open runs on a pool thread so the UI stays responsive.
            Dim connection = Await Task.Run(Function() SohbetBaglantiServisi.OpenAuthenticated(Me.kullaniciAdim, Me.sessionToken, ProtocolVersion, Me.clientInstanceId, 5000))
            Try
                ' Errors while closing the old client are ignored so the new connection is always
                ' installed.
                If Me.client IsNot Nothing Then Me.client.Close()
            Catch
            End Try
            Me.client = connection.Client
            Me.reader = connection.Reader
            Me.writer = connection.Writer
            Me.reconnectAttempt = 0
            Me.lblyaziyor.Visible = False
            Me.refreshHistoryAfterReconnect = True
            ' A new background listener reads from the new reader; because it is a background
            ' thread, it does not keep the process alive on exit.
            Dim listenerThread As New Thread(AddressOf SunucudanMesajlariDinle) With {.IsBackground = True}
            listenerThread.Start()
            ' Pending acknowledgements go back into the queue and are saved. The send timer starts
            ' only if something is queued.
            Me.gidenMesajKuyrugu.RequeueAllPendingAcknowledgements()
            Me.gidenMesajKuyrugu.Save()
            If Me.gidenMesajKuyrugu.QueuedCount > 0 Then Me.outgoingMessageTimer.Start()
        Catch ex As Exception
            IstemciTanilamaKaydi.Write("RECONNECT", ex, Nothing)
            ' Each failure raises the attempt count, which sets the next timer delay through
            ' GetReconnectDelay.
            Me.reconnectAttempt += 1
            If Not Me.applicationClosing Then
                Me.reconnectTimer.Interval = SohbetBaglantiServisi.GetReconnectDelay(Me.reconnectAttempt)
                Me.reconnectTimer.Start()
            End If
        Finally
            Me.reconnecting = False
        End Try
    End Function

    Private Async Sub DosyaIndir_Click(sender As Object, e As EventArgs)
        Dim clickedControl = TryCast(sender, Control)
        Dim info As AttachmentActionInfo = If(clickedControl IsNot Nothing, TryCast(clickedControl.Tag, AttachmentActionInfo), Nothing)
        ' If Tag holds a plain file name instead of an AttachmentActionInfo, the last message
        ' whose path ends in that name supplies the id, or 0 if none matches.
        If info Is Nothing AndAlso clickedControl IsNot Nothing AndAlso clickedControl.Tag IsNot Nothing Then
            Dim tagFileName As String = clickedControl.Tag.ToString()
            Dim matchingMessage As Mesaj = tumMesajgecmisi.LastOrDefault(Function(m) Path.GetFileName(m.dosyayolu) = tagFileName)
            info = New AttachmentActionInfo With {
                .MessageId = If(matchingMessage IsNot Nothing, matchingMessage.mesajid, 0),
                .FileName = tagFileName
            }
        End If
        If info Is Nothing OrElse String.IsNullOrWhiteSpace(info.FileName) Then Return

        Using sfd As New DevExpress.XtraEditors.XtraSaveFileDialog With {
            .FileName = info.FileName,
            .Filter = "Tüm Dosyalar|*.*"
        }

            If sfd.ShowDialog(Me) = DialogResult.OK Then
                Try
                    Me.UseWaitCursor = True
                    ' The chosen path is read from the dialog on the UI thread before the worker
                    ' runs.
                    Dim savePath As String = sfd.FileName
                    Await Task.Run(Sub()
                                       DownloadAttachmentToFile(info, savePath)
                                   End Sub)

                    If XtraMessageBox.Show("Dosya başarıyla indirildi. Şimdi açmak ister misiniz?", "Obredex Tech Chat", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk) = DialogResult.Yes Then
                        Try
                            ' UseShellExecute opens the file with the program associated with its
                            ' extension.
                            Dim psi As New ProcessStartInfo(savePath) With {
                                .UseShellExecute = True
                            }
                            Process.Start(psi)
                        Catch ex As Exception
                            XtraMessageBox.Show("Dosya açılamadı: " & ex.Message)
                        End Try
                    End If
                Catch ex As Exception
                    XtraMessageBox.Show("Dosya indirilemedi: " & ex.Message, "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    Me.UseWaitCursor = False
                End Try
            End If
        End Using
    End Sub

    Private Async Sub PreviewAttachment(info As AttachmentActionInfo)
        If info Is Nothing OrElse String.IsNullOrWhiteSpace(info.FileName) Then Return

        Try
            Me.UseWaitCursor = True
            Dim previewDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ObredexTech", "Chat", "Preview")
            ' CreateDirectory does nothing if the folder already exists.
            Directory.CreateDirectory(previewDirectory)
            Dim previewFileName As String = Path.GetFileName(info.FileName)
            ' For MessageId 42 and "report.pdf" the file is "42_report.pdf", so previewing the
            ' same message again overwrites it; an id of 0 gets a new 32-hex-digit GUID prefix
            ' each time.
            Dim previewTempPath As String = Path.Combine(previewDirectory, (If(info.MessageId > 0, info.MessageId.ToString(), Guid.NewGuid().ToString("N")) & "_" & previewFileName))
            Await Task.Run(Sub()
                               DownloadAttachmentToFile(info, previewTempPath)
                           End Sub)
            ' The cursor is reset before the preview opens, because the preview may keep the form
            ' waiting.
            Me.UseWaitCursor = False
            DosyaOnizlemeServisi.ShowPreview(Me, previewTempPath, info.FileName)
        Catch ex As Exception
            XtraMessageBox.Show("Önizleme açılamadı: " & ex.Message, "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.UseWaitCursor = False
        End Try
    End Sub

#End Region

End Class
