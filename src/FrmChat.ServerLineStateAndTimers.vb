Imports DevExpress.XtraEditors

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Sunucu Satırları"
    ''' <summary>
    ''' Runs on the listener thread. A MESSAGE_B64 line is unwrapped first, then the line is
    ''' dispatched on the UI thread. Invoke returns only after ProcessLine, so lines are handled in
    ''' the order they arrive, and an exception from a malformed line still ends the receive loop.
    ''' </summary>
    Private Sub HandleServerMessage(rawMessage As String, ByRef lastPresenceRequestUtc As DateTime)
        Dim lineState As New ServerLineClosure With {
            .outerScope = New ServerMessageScope With {.form = Me},
            .line = SohbetProtokolCozumleyicisi.UnwrapWirePacket(rawMessage)
        }
        Invoke(New Action(AddressOf lineState.ProcessLine))
    End Sub

    Friend NotInheritable Class ServerMessageScope
        Friend form As FrmChat
        ' A field, because ProcessLine passes it ByRef to DateTime.TryParse.
        Friend readDateValue As DateTime
    End Class

    Partial Friend NotInheritable Class ServerLineClosure
        Friend outerScope As ServerMessageScope
        Friend line As String

        Friend NotInheritable Class UserPhotoClosure
            Friend parent As ServerLineClosure
            Friend userName As String

            Sub New(other As UserPhotoClosure)
                If other IsNot Nothing Then parent = other.parent : userName = other.userName
            End Sub

            Friend Async Sub Apply()
                Await parent.outerScope.form.RefreshChangedUserPhotoAsync(userName)
            End Sub
        End Class

        Friend NotInheritable Class SearchResultClosure
            Friend result As Mesaj

            Sub New(other As SearchResultClosure)
                If other IsNot Nothing Then result = other.result
            End Sub

            Friend Function IsSameMessage(m As Mesaj) As Boolean
                Return m.mesajid = result.mesajid
            End Function
        End Class

        Friend NotInheritable Class ConversationClearedClosure
            Friend parent As ServerLineClosure
            Friend conversation As String
            ' The server sends the id of the last cleared message; 0 clears everything.
            Friend clearUntilMessageId As Integer

            Sub New(other As ConversationClearedClosure)
                If other IsNot Nothing Then parent = other.parent : conversation = other.conversation : clearUntilMessageId = other.clearUntilMessageId
            End Sub

            Friend Sub Apply()
                parent.outerScope.form.ApplyConversationCleared(conversation, clearUntilMessageId)
            End Sub
        End Class

        Friend NotInheritable Class ClearFailedClosure
            Friend parent As ServerLineClosure
            Friend conversation As String
            Friend errorMessage As String

            Sub New(other As ClearFailedClosure)
                If other IsNot Nothing Then parent = other.parent : conversation = other.conversation : errorMessage = other.errorMessage
            End Sub

            ''' <summary>
            ''' The pending clear/delete mode is dropped, so a later clear of the same conversation
            ''' starts fresh. The title follows the mode that was requested.
            ''' </summary>
            Friend Sub Apply()
                Dim form = parent.outerScope.form
                Dim removing As Boolean
                form.bekleyenSohbetTemizlemeSilmeModu.TryGetValue(conversation, removing)
                form.bekleyenSohbetTemizlemeSilmeModu.Remove(conversation)
                XtraMessageBox.Show(errorMessage, If(removing, "Sohbeti sil", "Sohbeti temizle"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Sub
        End Class

        Friend NotInheritable Class UnreadCountsClosure
            Friend parent As ServerLineClosure
            Friend payload As String

            Sub New(other As UnreadCountsClosure)
                If other IsNot Nothing Then parent = other.parent : payload = other.payload
            End Sub

            ''' <summary>
            ''' The payload is "b64(key),count;b64(key),count;..." and replaces every count; an empty
            ''' payload means nothing is unread. Entries whose count does not parse are skipped.
            ''' </summary>
            Friend Sub Apply()
                Dim form = parent.outerScope.form
                Dim counts = form.okunmamisMesajServisi.Sayaclar
                counts.Clear()
                For Each entry As String In payload.Split(";"c)
                    Dim fields = entry.Split(","c)
                    Dim count As Integer
                    If fields.Length > 1 AndAlso Integer.TryParse(fields(1), count) Then counts(DecodeProtocolField(fields(0))) = count
                Next
                form.ScheduleConversationListRefresh()
            End Sub
        End Class

        Friend NotInheritable Class GroupDeletedClosure
            Friend groupId As String

            Sub New(other As GroupDeletedClosure)
                If other IsNot Nothing Then groupId = other.groupId
            End Sub

            Friend Function IsGroupEntry(entry As String) As Boolean
                Return String.Equals(SohbetHedefCozumleyicisi.ListeMetnindenHedefKodu(entry), groupId, StringComparison.OrdinalIgnoreCase)
            End Function
        End Class

        Friend NotInheritable Class GroupLeftClosure
            Friend groupId As String

            Sub New(other As GroupLeftClosure)
                If other IsNot Nothing Then groupId = other.groupId
            End Sub

            Friend Function IsGroupEntry(entry As String) As Boolean
                Return String.Equals(SohbetHedefCozumleyicisi.ListeMetnindenHedefKodu(entry), groupId, StringComparison.OrdinalIgnoreCase)
            End Function
        End Class

        Friend NotInheritable Class StatusClosure
            Friend parent As ServerLineClosure
            Friend userName As String
            Friend status As String
            Friend statusMessage As String
            Friend lastSeen As DateTime?

            Sub New(other As StatusClosure)
                If other IsNot Nothing Then parent = other.parent : userName = other.userName : status = other.status : statusMessage = other.statusMessage : lastSeen = other.lastSeen
            End Sub

            ''' <summary>
            ''' The own status also redraws the sidebar header, and the open conversation's partner
            ''' redraws the conversation header.
            ''' </summary>
            Friend Sub Apply()
                Dim form = parent.outerScope.form
                form.durumServisi.UpdateUser(userName, status, statusMessage, lastSeen)
                If String.Equals(userName, form.kullaniciAdim, StringComparison.OrdinalIgnoreCase) Then form.ApplyCurrentUserToLayout()
                If String.Equals(userName, form.aktifsohbetkullanicisi, StringComparison.OrdinalIgnoreCase) AndAlso form.lstusers.SelectedItem IsNot Nothing Then form.UpdateConversationHeader(form.lstusers.SelectedItem.ToString(), False)
                form.ScheduleConversationListRefresh()
            End Sub
        End Class

        Friend NotInheritable Class TypingClosure
            Friend parent As ServerLineClosure
            Friend sender As String
            Friend target As String

            Sub New(other As TypingClosure)
                If other IsNot Nothing Then parent = other.parent : sender = other.sender : target = other.target
            End Sub

            Friend Sub Apply()
                Dim form = parent.outerScope.form
                form.RefreshTypingIndicator(form.yazmaDurumServisi.AddRemoteWriter(sender, target))
            End Sub
        End Class

        Friend NotInheritable Class StopTypingClosure
            Friend parent As ServerLineClosure
            Friend sender As String
            Friend target As String

            Sub New(other As StopTypingClosure)
                If other IsNot Nothing Then parent = other.parent : sender = other.sender : target = other.target
            End Sub

            Friend Sub Apply()
                Dim form = parent.outerScope.form
                form.RefreshTypingIndicator(form.yazmaDurumServisi.RemoveRemoteWriter(sender, target))
            End Sub
        End Class

        Friend NotInheritable Class ReadReceiptClosure
            Friend parent As ServerLineClosure
            Friend messageId As Integer
            Friend reader As String

            Sub New(other As ReadReceiptClosure)
                If other IsNot Nothing Then parent = other.parent : messageId = other.messageId : reader = other.reader
            End Sub

            ''' <summary>
            ''' A receipt for a message that is not cached is ignored. The first receipt sets the
            ''' read date; later readers are only added to okuyanlar.
            ''' </summary>
            Friend Sub Apply()
                Dim form = parent.outerScope.form
                Dim cached As Mesaj = form.GetCachedMessage(messageId)
                If cached Is Nothing Then Return
                If cached.okuyanlar Is Nothing Then cached.okuyanlar = New List(Of String)()
                If Not cached.okuyanlar.Contains(reader) Then cached.okuyanlar.Add(reader)
                If Not cached.okundu Then
                    cached.okundu = True
                    cached.okunmatarihi = DateTime.Now
                End If
                form.UpdateRenderedReadReceipt(cached)
            End Sub
        End Class

        Friend NotInheritable Class RateLimitClosure
            Friend parent As ServerLineClosure
            Friend seconds As Integer

            Sub New(other As RateLimitClosure)
                If other IsNot Nothing Then parent = other.parent : seconds = other.seconds
            End Sub

            Friend Sub Apply()
                Dim form = parent.outerScope.form
                form.lblyaziyor.ForeColor = Color.Firebrick
                form.lblyaziyor.Text = "Çok sık mesaj gönderiyorsunuz. " & seconds.ToString() & " saniye sonra tekrar deneyin."
                form.lblyaziyor.Visible = True
                form.lblyaziyor.BringToFront()
            End Sub
        End Class
    End Class
#End Region

#Region "Yaşam Döngüsü ve Zamanlayıcılar"
    Private Sub FrmChat_FormClosing(sender As Object, e As FormClosingEventArgs)
        ' EntegrasyonOturumunuKapat has already shut the session down when it closes the form.
        If Not applicationClosing Then ShutdownClientSession()
    End Sub

    Private Sub FrmChat_FormClosed(sender As Object, e As FormClosedEventArgs)
        ' The sign-in form is only hidden, so when this window manages the application lifetime
        ' the program ends with it.
        If uygulamaOmrunuYonetir Then Application.Exit()
    End Sub

    Private Async Sub ReconnectTimer_Tick(sender As Object, e As EventArgs)
        Await AttemptReconnectAsync()
    End Sub

    Private Sub InitialRosterFallbackTimer_Tick(sender As Object, e As EventArgs)
        ' CompleteInitialRosterBatch stops the timer only while a batch is open.
        initialRosterFallbackTimer.Stop()
        CompleteInitialRosterBatch()
    End Sub

    Private Sub ConversationListRefreshTimer_Tick(sender As Object, e As EventArgs)
        conversationListRefreshTimer.Stop()
        KullaniciListesiniYenile()
    End Sub

    ''' <summary>
    ''' The timer runs only while the box holds text. The reply is SEARCH_BEGIN, SEARCH_RESULT
    ''' lines and SEARCH_END.
    ''' </summary>
    Private Sub MessageSearchTimer_Tick(sender As Object, e As EventArgs)
        messageSearchTimer.Stop()
        QueueProtocolWrite("SEARCH|" & EncodeClientField(txtKullaniciAra.Text.Trim()))
    End Sub

    ''' <summary>
    ''' The conversation key goes raw, the query Base64. The reply is CHAT_SEARCH_BEGIN,
    ''' CHAT_SEARCH_RESULT lines and CHAT_SEARCH_END.
    ''' </summary>
    Private Sub ConversationSearchTimer_Tick(sender As Object, e As EventArgs)
        conversationSearchTimer.Stop()
        QueueProtocolWrite("CHAT_SEARCH|" & aktifsohbetkullanicisi & "|" & EncodeClientField(txtAra.Text.Trim()))
    End Sub
#End Region

#Region "Giden Mesaj Kuyruğu"
    ''' <summary>
    ''' Runs on a pool thread after the line was written. The message waits for SEND_ACK; the
    ''' outgoing timer resends it after 6 seconds without one and sends what is still queued.
    ''' </summary>
    Private Sub FinishQueuedOutgoingMessage(item As BekleyenGidenMesaj)
        item.SentAt = DateTime.UtcNow
        item.Attempts += 1
        gidenMesajKuyrugu.MarkAwaitingAcknowledgement(item)
        gidenMesajKuyrugu.Save()
        BeginInvoke(New Action(Sub()
                                   outgoingMessageWriteInProgress = False
                                   outgoingMessageTimer.Start()
                                   UpdateOutgoingQueueIndicator()
                               End Sub))
    End Sub

    ''' <summary>
    ''' Runs on a pool thread when the write failed. The message goes back into the queue and is
    ''' sent again by the outgoing timer or after the reconnect.
    ''' </summary>
    Private Sub FailOutgoingMessage(item As BekleyenGidenMesaj)
        gidenMesajKuyrugu.Enqueue(item)
        gidenMesajKuyrugu.Save()
        BeginInvoke(New Action(Sub()
                                   outgoingMessageWriteInProgress = False
                                   UpdateOutgoingQueueIndicator()
                               End Sub))
    End Sub
#End Region

End Class
