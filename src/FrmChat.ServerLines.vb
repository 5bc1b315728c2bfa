' Routes each line received from the chat server to the matching update of the form's state,
' choosing the handler by an exact match on the line or by its leading keyword. Two other form
' handlers, TemelSunucuPaketiniIsle and GonderimSonucuPaketiniIsle, see the line first at their
' points in the chain, and processing ends when either returns True. Fields are pipe-separated and
' often decoded with DecodeProtocolField or Base64. Most branches write into the form's shared
' lists and dictionaries (message history, id index, group members, roles and photos), then
' refresh the list or re-run the selection handler to redraw the open chat. Lines that match no
' keyword are read as message records, stored once per id, and drive read receipts, activity
' ordering and notifications.
Option Strict On
Option Explicit On

Imports System.Text
Imports DevExpress.XtraEditors

Partial Public Class FrmChat
    Inherits XtraForm

    Partial Friend NotInheritable Class ServerLineClosure
        ''' <summary>
        ''' Handles one server line. Order matters: the base handler runs first, then the exact and
        ''' prefix checks below in sequence, with the send-result handler tried only after all
        ''' keywords in the first chain fail. Some updates are packed into small closure objects
        ''' whose Apply method runs on the form's thread. Invoke blocks until Apply has finished,
        ''' while BeginInvoke only queues it. The remaining branches change the form's state
        ''' directly from whatever thread calls this method.
        ''' </summary>
        Friend Sub ProcessLine()
            ' When the base packet handler reports the line as consumed, no other branch may act
            ' on it.
            If outerScope.form.TemelSunucuPaketiniIsle(line) Then Return

            ' The roster markers bracket a batch. Later branches check initialRosterBatching so
            ' that messages arriving during the batch raise no notifications.
            If Equals(line, "INITIAL_ROSTER_BEGIN") Then
                outerScope.form.BeginInitialRosterBatch()
            ElseIf Equals(line, "INITIAL_ROSTER_END") Then
                outerScope.form.CompleteInitialRosterBatch()
            ElseIf line.StartsWith("Kullanıcılar:") Then
                ' The prefix "Kullanıcılar:" is 13 characters long, so this takes the comma list
                ' after it. For example, "Kullanıcılar: ali, ,veli" yields "ali" and "veli" after
                ' trimming, and the blank entry is skipped.
                Dim userList As String = line.Substring(13)
                ' The list is replaced, not merged, so users missing from this line drop out of
                ' kayitliKullanicilar.
                outerScope.form.kayitliKullanicilar.Clear()
                For Each userName As String In userList.Split(","c)
                    If Not String.IsNullOrWhiteSpace(userName) Then outerScope.form.kayitliKullanicilar.Add(userName.Trim())
                Next
                ' Invoke waits until the list refresh has run on the form's thread before the next
                ' line is handled.
                outerScope.form.Invoke(New Action(Sub() outerScope.form.KullaniciListesiniYenile()))
            ElseIf line.StartsWith("REGISTERED_USERS:") Then
                ' Same rebuild as the previous branch, but with the "REGISTERED_USERS:" prefix
                ' length taken from the literal rather than a fixed count.
                outerScope.form.kayitliKullanicilar.Clear()
                Dim userList As String = line.Substring("REGISTERED_USERS:".Length)
                For Each userName As String In userList.Split(","c)
                    If Not String.IsNullOrWhiteSpace(userName) Then outerScope.form.kayitliKullanicilar.Add(userName.Trim())
                Next
                outerScope.form.Invoke(New Action(Sub() outerScope.form.KullaniciListesiniYenile()))
            ElseIf line.StartsWith("REGISTERED_USERS_V2|") Then
                outerScope.form.ApplyUserDirectoryPayload(line.Substring("REGISTERED_USERS_V2|".Length))
            ElseIf line.StartsWith("USER_PROFILE|") Then
                outerScope.form.ApplyUserProfilePayload(line)
            ElseIf line.StartsWith("USER_PHOTO_CHANGED|") Then
                ' A fresh closure object is created for each line, so a queued Apply still sees
                ' this line's user name even if later lines arrive before it runs.
                Dim photoState As New UserPhotoClosure(Nothing)
                photoState.parent = Me
                photoState.userName = DecodeProtocolField(line.Substring("USER_PHOTO_CHANGED|".Length))
                ' BeginInvoke returns at once, so the photo update may run after the lines that
                ' follow this one.
                outerScope.form.BeginInvoke(New Action(AddressOf photoState.Apply))
            ElseIf Equals(line, "SEARCH_BEGIN") Then
                ' The BEGIN marker must precede the results because it empties the list that the
                ' SEARCH_RESULT lines append to.
                outerScope.form.serverSearchResults.Clear()
            ElseIf line.StartsWith("SEARCH_RESULT|", StringComparison.Ordinal) Then
                Dim payload As String = DecodeProtocolField(line.Substring("SEARCH_RESULT|".Length))
                ' The field is decoded before parsing. A payload that ParseServerMessagePayload
                ' cannot read comes back as Nothing and is dropped silently.
                Dim result As Mesaj = ParseServerMessagePayload(payload)
                If result IsNot Nothing Then outerScope.form.serverSearchResults.Add(result)
            ElseIf Equals(line, "SEARCH_END") Then
                ' Results are shown only while the search box still holds text, and the trimmed
                ' box text is passed as the query.
                If Not String.IsNullOrWhiteSpace(outerScope.form.txtKullaniciAra.Text) Then outerScope.form.ShowGlobalMessageSearchResults(outerScope.form.txtKullaniciAra.Text.Trim())
            ElseIf Equals(line, "CHAT_SEARCH_BEGIN") Then
                ' Starts a new per-conversation search, kept apart from the global search results.
                outerScope.form.conversationSearchResults.Clear()
            ElseIf line.StartsWith("CHAT_SEARCH_RESULT|", StringComparison.Ordinal) Then
                Dim payload As String = DecodeProtocolField(line.Substring("CHAT_SEARCH_RESULT|".Length))
                Dim result As Mesaj = ParseServerMessagePayload(payload)
                If result IsNot Nothing Then outerScope.form.conversationSearchResults.Add(result)
            ElseIf Equals(line, "CHAT_SEARCH_END") Then
                ' Each iteration builds a new closure linked to the previous one, so IsSameMessage
                ' compares the history against the current result only.
                Dim searchState As SearchResultClosure = Nothing
                For Each current As Mesaj In outerScope.form.conversationSearchResults
                    searchState = New SearchResultClosure(searchState)
                    searchState.result = current
                    ' Results already in the history are not added again. An added one is known by
                    ' its id too, so a later history page does not store it twice.
                    If Not outerScope.form.tumMesajgecmisi.Any(New Func(Of Mesaj, Boolean)(AddressOf searchState.IsSameMessage)) Then
                        outerScope.form.tumMesajgecmisi.Add(searchState.result)
                        outerScope.form.knownMessageIds.Add(searchState.result.mesajid)
                        outerScope.form.messagesById(searchState.result.mesajid) = searchState.result
                    End If
                Next
                ' After the merge, the open chat is redrawn through the selection handler, but
                ' only when a search text and an active conversation both exist.
                If Not String.IsNullOrWhiteSpace(outerScope.form.txtAra.Text) AndAlso Not String.IsNullOrWhiteSpace(outerScope.form.aktifsohbetkullanicisi) Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)
            ElseIf line.StartsWith("CONVERSATION_CLEARED|", StringComparison.Ordinal) Then
                Dim clearedState As New ConversationClearedClosure(Nothing)
                clearedState.parent = Me
                ' The field layout is keyword, decoded conversation name, then an optional numeric
                ' message id.
                Dim parts As String() = line.Split("|"c)
                clearedState.conversation = If(parts.Length > 1, DecodeProtocolField(parts(1)), String.Empty)
                ' clearUntilMessageId stays 0 when the id is missing or non-numeric.
                If parts.Length > 2 Then Integer.TryParse(parts(2), clearedState.clearUntilMessageId)
                ' Invoke runs the clearing on the form's thread and waits for it before the next
                ' line is read.
                outerScope.form.Invoke(New Action(AddressOf clearedState.Apply))
            ElseIf line.StartsWith("CONVERSATION_CLEAR_FAILED|", StringComparison.Ordinal) Then
                Dim failedState As New ClearFailedClosure(Nothing)
                failedState.parent = Me
                ' Splitting into at most 3 parts keeps pipes inside the error text. For example,
                ' "CONVERSATION_CLEAR_FAILED|x|a|b" gives the error "a|b" before decoding.
                Dim parts As String() = line.Split(New Char() {"|"c}, 3)
                failedState.conversation = If(parts.Length > 1, DecodeProtocolField(parts(1)), String.Empty)
                ' A missing error field falls back to a fixed Turkish text, so Apply always gets a
                ' message to show.
                failedState.errorMessage = If(parts.Length > 2, DecodeProtocolField(parts(2)), "Sohbet temizlenemedi.")
                outerScope.form.Invoke(New Action(AddressOf failedState.Apply))
            ElseIf line.StartsWith("NOTIFICATION_SETTINGS|", StringComparison.Ordinal) Then
                outerScope.form.ApplyNotificationSettings(line.Substring("NOTIFICATION_SETTINGS|".Length))
            ElseIf Equals(line, "CONVERSATION_ACTIVITY_BEGIN") Then
                ' The BEGIN marker resets the ordering service's server list before the
                ' CONVERSATION_ACTIVITY entries are added.
                outerScope.form.sohbetSiralamasiServisi.SunucuListesiniBaslat()
            ElseIf line.StartsWith("CONVERSATION_ACTIVITY|", StringComparison.Ordinal) Then
                ' The layout is keyword, conversation, timestamp ticks and an optional count. For
                ' example, "CONVERSATION_ACTIVITY|ali|638000000000000000|3" adds ali with those
                ' ticks as local time and a count of 3.
                Dim parts As String() = line.Split("|"c)
                Dim ticks As Long
                Dim activityCount As Integer
                ' An entry is skipped entirely when fewer than three fields arrive or the ticks
                ' are not a valid Long.
                If parts.Length >= 3 AndAlso Long.TryParse(parts(2), ticks) Then
                    Dim conversation As String = DecodeProtocolField(parts(1))
                    If Not String.IsNullOrWhiteSpace(conversation) Then
                        ' A missing or non-numeric count leaves activityCount at 0.
                        If parts.Length >= 4 Then Integer.TryParse(parts(3), activityCount)
                        outerScope.form.sohbetSiralamasiServisi.SunucuEtkinligiEkle(conversation, New DateTime(ticks, DateTimeKind.Local), activityCount)
                    End If
                End If
            ElseIf Equals(line, "CONVERSATION_ACTIVITY_END") Then
                ' The END marker re-sorts the conversations, persists the roster state and
                ' schedules one list refresh for the whole batch.
                outerScope.form.sohbetSiralamasiServisi.SiralamayiYenile()
                outerScope.form.SaveRosterState()
                outerScope.form.ScheduleConversationListRefresh()
            ElseIf line.StartsWith("ADMIN_ACCESS|", StringComparison.Ordinal) Then
                ' TryParse writes False when parsing fails, so a malformed value clears
                ' hasAdminAccess instead of keeping its old value.
                Boolean.TryParse(line.Substring("ADMIN_ACCESS|".Length), outerScope.form.hasAdminAccess)
            ElseIf line.StartsWith("ADMIN_SUMMARY|", StringComparison.Ordinal) Then
                outerScope.form.ShowAdminSummary(line)
            ElseIf line.StartsWith("HISTORY_PAGE_BEGIN|", StringComparison.Ordinal) Then
                ' The rest of the line is handed over unparsed as the target whose page is now
                ' being received. While receiving, message lines skip live refreshes and activity
                ' updates.
                outerScope.form.gecmisDurumServisi.BeginReceiving(line.Substring("HISTORY_PAGE_BEGIN|".Length))
            ElseIf line.StartsWith("HISTORY_PAGE_ERROR|", StringComparison.Ordinal) Then
                Dim parts As String() = line.Split(New Char() {"|"c}, 3)
                ' Without a target field, the error is attributed to the target currently being
                ' received. The target itself is not decoded, but the error text is.
                Dim target As String = If(parts.Length > 1, parts(1), outerScope.form.gecmisDurumServisi.ReceivingTarget)
                Dim errorText As String = If(parts.Length > 2, DecodeProtocolField(parts(2)), "Mesaj geçmişi yüklenemedi.")
                outerScope.form.FailHistoryPage(target, errorText)
            ElseIf line.StartsWith("HISTORY_PAGE_END|", StringComparison.Ordinal) Then
                ' The layout is keyword, target, hasMore and pageCount. For example,
                ' "HISTORY_PAGE_END|ali|true|50" completes ali's page with more pages left and a
                ' count of 50.
                Dim parts As String() = line.Split("|"c)
                Dim target As String = If(parts.Length > 1, parts(1), outerScope.form.gecmisDurumServisi.ReceivingTarget)
                Dim hasMore As Boolean
                Dim pageCount As Integer
                ' Missing fields default to "false" and "0", and unparseable ones also end up
                ' False and 0.
                Boolean.TryParse(If(parts.Length > 2, parts(2), "false"), hasMore)
                Integer.TryParse(If(parts.Length > 3, parts(3), "0"), pageCount)
                outerScope.form.CompleteHistoryPage(target, hasMore, pageCount)
            ElseIf Equals(line, "HISTORY_END") Then
                ' Clearing this flag re-enables the notifications that arrival of messages
                ' suppresses while history is loading.
                outerScope.form.mesajGecmisiYukleniyor = False
                outerScope.form.SaveRosterState()
                outerScope.form.KullaniciListesiniYenile()
                ' The flag is reset before the request so that only one fresh history load follows
                ' a reconnect.
                If outerScope.form.refreshHistoryAfterReconnect Then
                    outerScope.form.refreshHistoryAfterReconnect = False
                    Dim activeUser As String = outerScope.form.aktifsohbetkullanicisi
                    If Not String.IsNullOrWhiteSpace(activeUser) Then
                        ' The active chat's paging state is reset to uninitialised and not
                        ' loading, so the request below starts again from a clean state.
                        Dim pageState As GecmisSayfaDurumu = outerScope.form.GetGecmisSayfaDurumu(activeUser)
                        pageState.Initialized = False
                        pageState.Loading = False
                        pageState.RequestStartedUtc = Nothing
                        outerScope.form.RequestHistoryPage(activeUser, False)
                    End If
                End If
            Else
                ' Send-result packets are checked only after all keywords above have failed to
                ' match. A consumed line ends here.
                If outerScope.form.GonderimSonucuPaketiniIsle(line) Then
                    Return
                End If

                If line.StartsWith("PIN_CHANGED|", StringComparison.Ordinal) Then
                    Dim parts As String() = line.Split("|"c)
                    Dim messageId As Integer
                    Dim pinned As Boolean
                    ' The pin update applies only when both the message id and the pinned flag
                    ' parse. Otherwise the line is ignored.
                    If parts.Length >= 3 AndAlso Integer.TryParse(parts(1), messageId) AndAlso Boolean.TryParse(parts(2), pinned) Then
                        Dim cached As Mesaj = outerScope.form.GetCachedMessage(messageId)
                        ' The pin bar is refreshed even when the message is not cached, but a full
                        ' redraw happens only when the message is currently rendered.
                        If cached IsNot Nothing Then cached.sabitlenmis = pinned
                        outerScope.form.UpdatePinnedMessageBar()
                        If outerScope.form.IsActiveMessageRendered(messageId) Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                    End If
                ElseIf line.StartsWith("UNREAD_COUNTS|", StringComparison.Ordinal) Then
                    Dim unreadState As New UnreadCountsClosure(Nothing)
                    unreadState.parent = Me
                    unreadState.payload = line.Substring("UNREAD_COUNTS|".Length)
                    ' The raw payload is passed to Apply unparsed, and Invoke waits until it has
                    ' run.
                    outerScope.form.Invoke(New Action(AddressOf unreadState.Apply))
                ElseIf line.StartsWith("EDITED_B64|") Then
                    ' Layout: keyword, message id, then the new text as UTF-8 Base64, which allows
                    ' the text to contain pipes.
                    Dim parts As String() = line.Split("|"c)
                    If parts.Length >= 3 Then
                        Dim messageId As Integer = Integer.Parse(parts(1))
                        Dim newText As String = Encoding.UTF8.GetString(Convert.FromBase64String(parts(2)))
                        Dim cached As Mesaj = outerScope.form.GetCachedMessage(messageId)
                        If cached IsNot Nothing Then
                            cached.duzenlenmismesaj = newText
                            cached.duzenlendi = True
                            ' The edit time is the local clock when the line arrives, not a time
                            ' taken from the server.
                            cached.duzenlenmetarihi = DateTime.Now
                        End If
                        ' Redrawing goes through the selection handler and is skipped when no chat
                        ' is selected.
                        If outerScope.form.lstusers.SelectedItem IsNot Nothing Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                    End If
                ElseIf line.StartsWith("EDIT|") Then
                    Dim parts As String() = line.Split("|"c)
                    Dim messageId As Integer = Integer.Parse(parts(1))
                    ' In this plain form, the new text is the raw third field, with no decoding.
                    Dim newText As String = parts(2)
                    Dim cached As Mesaj = outerScope.form.GetCachedMessage(messageId)
                    If cached IsNot Nothing Then
                        cached.duzenlenmismesaj = newText
                        cached.duzenlendi = True
                        cached.duzenlenmetarihi = DateTime.Now
                    End If
                    If outerScope.form.lstusers.SelectedItem IsNot Nothing Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                ElseIf line.StartsWith("DELETE|") Then
                    Dim parts As String() = line.Split("|"c)
                    Dim messageId As Integer = Integer.Parse(parts(1))
                    Dim cached As Mesaj = outerScope.form.GetCachedMessage(messageId)
                    If cached IsNot Nothing Then
                        cached.silindi = True
                        cached.silinmetarihi = DateTime.Now
                        ' The cached message keeps its entry but its text is replaced with the
                        ' deleted-message placeholder.
                        cached.mesaj = "Bu mesaj silindi."
                    End If
                    If outerScope.form.lstusers.SelectedItem IsNot Nothing Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                ElseIf line.StartsWith("REMOVED_GROUP|", StringComparison.Ordinal) Then
                    Dim parts As String() = line.Split("|"c)
                    ' Layout: keyword, group id, then the decoded group name. Lines with fewer
                    ' fields are ignored.
                    If parts.Length >= 3 Then
                        Dim groupId As String = parts(1)
                        Dim groupName As String = DecodeProtocolField(parts(2))
                        ' The name is stored only when KullanilabilirGrupAdiMi accepts it, so an
                        ' unusable name keeps the previously known one.
                        If KullanilabilirGrupAdiMi(groupName) Then outerScope.form.grupAdlari(groupId) = groupName.Trim()
                        ' The group stays in the list but is marked as one the user was removed
                        ' from, with members and roles emptied and admin-only messaging switched
                        ' on.
                        outerScope.form.cikarildigimGruplar.Add(groupId)
                        outerScope.form.grupUyeBilgileri(groupId) = String.Empty
                        outerScope.form.grupRolBilgileri(groupId) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        outerScope.form.grupYalnizcaYoneticiMesaj(groupId) = True
                        outerScope.form.GrupListeKaydiniGuncelle(groupId, groupName)
                        outerScope.form.ScheduleConversationListRefresh()
                    End If
                ElseIf line.StartsWith("GROUP_CREATED") Then
                    Dim parts As String() = line.Split("|"c)
                    ' Layout: id, name, creator, creation date, comma-separated members, then
                    ' optional admin-only flag, roles, Base64 photo and group type in fields 6 to
                    ' 9.
                    If parts.Length >= 6 Then
                        Dim groupId As String = parts(1)
                        Dim groupName As String = parts(2)
                        If KullanilabilirGrupAdiMi(groupName) Then outerScope.form.grupAdlari(groupId) = groupName.Trim()
                        Dim creator As String = parts(3)
                        Dim createdAt As DateTime = DateTime.Parse(parts(4))
                        Dim members As String = parts(5)
                        ' A group re-sent after the user was removed from it leaves the removed
                        ' state here.
                        outerScope.form.cikarildigimGruplar.Remove(groupId)
                        Dim adminOnly As Boolean = False
                        If parts.Length > 6 Then Boolean.TryParse(parts(6), adminOnly)
                        Dim roles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        If parts.Length > 7 Then
                            ' Role entries look like "veli:YONETICI". An entry without a colon, or
                            ' with the colon first, is skipped.
                            For Each entry As String In parts(7).Split(","c)
                                Dim separatorIndex As Integer = entry.IndexOf(":"c)
                                If separatorIndex > 0 Then roles(entry.Substring(0, separatorIndex)) = entry.Substring(separatorIndex + 1)
                            Next
                        End If
                        ' Members without an explicit role get a default. For example, with
                        ' members "ali,veli", creator "ali" and roles "veli:YONETICI", ali becomes
                        ' KURUCU and veli keeps YONETICI. The case-insensitive dictionary makes
                        ' "Veli" count as the same key.
                        For Each memberName As String In members.Split(","c)
                            If Not roles.ContainsKey(memberName) Then roles(memberName) = If(Equals(memberName, creator), "KURUCU", "UYE")
                        Next
                        outerScope.form.grupRolBilgileri(groupId) = roles
                        outerScope.form.grupYalnizcaYoneticiMesaj(groupId) = adminOnly
                        ' An empty photo field keeps any photo already stored, while an invalid
                        ' Base64 value removes it.
                        If parts.Length > 8 AndAlso Not String.IsNullOrWhiteSpace(parts(8)) Then
                            Try
                                outerScope.form.grupFotograflari(groupId) = Convert.FromBase64String(parts(8))
                            Catch ex As FormatException
                                outerScope.form.grupFotograflari.Remove(groupId)
                            End Try
                        End If
                        ' Only the exact value "DUYURU" marks an announcement group. Anything
                        ' else, or a missing field, gives "SOHBET".
                        outerScope.form.grupTipleri(groupId) = If(parts.Length > 9 AndAlso parts(9) = "DUYURU", "DUYURU", "SOHBET")
                        If Not outerScope.form.grupMetaBilgileri.ContainsKey(groupId) Then
                            outerScope.form.grupMetaBilgileri.Add(groupId, New Tuple(Of String, DateTime)(creator, createdAt))
                        Else
                            outerScope.form.grupMetaBilgileri(groupId) = New Tuple(Of String, DateTime)(creator, createdAt)
                        End If
                        If Not outerScope.form.grupUyeBilgileri.ContainsKey(groupId) Then
                            outerScope.form.grupUyeBilgileri.Add(groupId, members)
                        Else
                            outerScope.form.grupUyeBilgileri(groupId) = members
                        End If
                        outerScope.form.GrupListeKaydiniGuncelle(groupId, groupName)
                        ' When this user created the group, the creator's one-to-one chats with
                        ' the members are restored.
                        If String.Equals(outerScope.form.kullaniciAdim, creator, StringComparison.OrdinalIgnoreCase) Then outerScope.form.GrupOlusturmaKisiSohbetleriniGeriYukle(members)
                        ' wasViewed is read before the refresh is scheduled, so a group first seen
                        ' now is added to the viewed set only afterwards, and never for its own
                        ' creator.
                        Dim wasViewed As Boolean = outerScope.form.dahaOnceGoruntulenenGruplar.Contains(groupId)
                        ' While history is loading, the new group gets no activity entry.
                        If Not outerScope.form.mesajGecmisiYukleniyor Then outerScope.form.sohbetSiralamasiServisi.EtkinlikKaydet(groupId, Nothing, 0)
                        outerScope.form.ScheduleConversationListRefresh()
                        If Not wasViewed AndAlso Not Equals(outerScope.form.kullaniciAdim, creator) Then outerScope.form.dahaOnceGoruntulenenGruplar.Add(groupId)
                    End If
                ElseIf line.StartsWith("GROUP_ROLE_CHANGED|") Then
                    Dim parts As String() = line.Split("|"c)
                    ' Layout: keyword, group id, user, new role. A group with no role map yet gets
                    ' a new case-insensitive one.
                    If parts.Length >= 4 Then
                        Dim roles As Dictionary(Of String, String) = Nothing
                        If Not outerScope.form.grupRolBilgileri.TryGetValue(parts(1), roles) Then
                            roles = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            outerScope.form.grupRolBilgileri(parts(1)) = roles
                        End If
                        roles(parts(2)) = parts(3)
                        ' Only "YONETICI" is shown as yönetici. Any other role value is reported
                        ' as üye.
                        XtraMessageBox.Show(outerScope.form.GetDisplayName(parts(2)) & " rolü " & If(Equals(parts(3), "YONETICI"), "yönetici", "üye") & " olarak güncellendi.")
                    End If
                ElseIf line.StartsWith("GROUP_PHOTO_CHANGED|") Then
                    Dim parts As String() = line.Split("|"c)
                    If parts.Length >= 3 Then
                        Try
                            ' Invalid Base64 removes the stored photo instead of keeping the old
                            ' one.
                            outerScope.form.grupFotograflari(parts(1)) = Convert.FromBase64String(parts(2))
                        Catch ex As FormatException
                            outerScope.form.grupFotograflari.Remove(parts(1))
                        End Try
                        outerScope.form.KullaniciListesiniYenile()
                        ' The header photo is updated only for the open group, keeping the
                        ' header's current title when its DataContext is a HeaderViewModel and
                        ' using "Grup" otherwise.
                        If String.Equals(outerScope.form.aktifsohbetkullanicisi, parts(1), StringComparison.OrdinalIgnoreCase) Then outerScope.form.ApplyGroupPhotoToHeader(parts(1), If(TypeOf outerScope.form.conversationTitle.DataContext Is HeaderViewModel, DirectCast(outerScope.form.conversationTitle.DataContext, HeaderViewModel).Title, "Grup"))
                    End If
                ElseIf line.StartsWith("GROUP_SETTINGS_CHANGED|") Then
                    Dim parts As String() = line.Split("|"c)
                    Dim adminOnly As Boolean
                    ' Nothing changes, and no message is shown, when the flag does not parse as a
                    ' Boolean.
                    If parts.Length >= 3 AndAlso Boolean.TryParse(parts(2), adminOnly) Then
                        outerScope.form.grupYalnizcaYoneticiMesaj(parts(1)) = adminOnly
                        If Equals(outerScope.form.aktifsohbetkullanicisi, parts(1)) AndAlso outerScope.form.lstusers.SelectedItem IsNot Nothing Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                        XtraMessageBox.Show(If(adminOnly, "Bu grupta artık yalnızca yöneticiler mesaj gönderebilir.", "Bu grupta tüm üyeler mesaj gönderebilir."))
                    End If
                ElseIf line.StartsWith("GROUP_DELETED") Then
                    Dim deletedState As New GroupDeletedClosure(Nothing)
                    Dim parts As String() = line.Split("|"c)
                    deletedState.groupId = parts(1)
                    ' The closure holds the group id for the predicate that removes the matching
                    ' entries from gruplistesi.
                    outerScope.form.gruplistesi.RemoveAll(New Predicate(Of String)(AddressOf deletedState.IsGroupEntry))
                    outerScope.form.grupUyeBilgileri.Remove(deletedState.groupId)
                    outerScope.form.grupYetkiServisi.GrubuTemizle(deletedState.groupId)
                    ' The loop walks backwards so that each RemoveAt leaves the indexes still to
                    ' visit unchanged. It tests lstusers.Items but removes from chatItems at the
                    ' same index, so the two must stay aligned.
                    For i As Integer = outerScope.form.lstusers.Items.Count - 1 To 0 Step -1
                        If outerScope.form.lstusers.Items(i).ToString().Contains("[" & deletedState.groupId & "]") Then outerScope.form.chatItems.RemoveAt(i)
                    Next
                    XtraMessageBox.Show("Grup silindi.")
                ElseIf line.StartsWith("GROUP_LEFT|") Then
                    Dim leftState As New GroupLeftClosure(Nothing)
                    Dim parts As String() = line.Split("|"c)
                    leftState.groupId = parts(1)
                    outerScope.form.gruplistesi.RemoveAll(New Predicate(Of String)(AddressOf leftState.IsGroupEntry))
                    outerScope.form.grupUyeBilgileri.Remove(leftState.groupId)
                    For i As Integer = outerScope.form.lstusers.Items.Count - 1 To 0 Step -1
                        If outerScope.form.lstusers.Items(i).ToString().Contains("[" & leftState.groupId & "]") Then outerScope.form.chatItems.RemoveAt(i)
                    Next
                    ' Unlike deletion, leaving also clears the rendered message controls and does
                    ' not call the permission service.
                    outerScope.form.ClearRenderedMessageControls()
                    XtraMessageBox.Show("Gruptan başarıyla ayrıldınız.")
                ElseIf line.StartsWith("MEMBER_LEFT|") Then
                    Dim parts As String() = line.Split("|"c)
                    Dim groupId As String = parts(1)
                    Dim memberName As String = parts(2)
                    If outerScope.form.grupUyeBilgileri.ContainsKey(groupId) Then
                        ' The member string is split, the first exact match is removed and the
                        ' string is joined again. For example, "ali,veli,can" without veli becomes
                        ' "ali,can".
                        Dim members As List(Of String) = outerScope.form.grupUyeBilgileri(groupId).Split(","c).ToList()
                        members.Remove(memberName)
                        outerScope.form.grupUyeBilgileri(groupId) = String.Join(",", members)
                    End If
                    If outerScope.form.lstusers.SelectedItem IsNot Nothing AndAlso outerScope.form.lstusers.SelectedItem.ToString().Contains("[" & groupId & "]") Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                ElseIf line.StartsWith("MEMBER_ADDED") Then
                    Dim parts As String() = line.Split("|"c)
                    Dim groupId As String = parts(1)
                    Dim memberName As String = parts(2)
                    Dim roles As Dictionary(Of String, String) = Nothing
                    If Not outerScope.form.grupRolBilgileri.TryGetValue(groupId, roles) Then
                        roles = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        outerScope.form.grupRolBilgileri(groupId) = roles
                    End If
                    ' An added member always gets UYE, overwriting any earlier role.
                    roles(memberName) = "UYE"
                    ' A name is appended only when the group already has a member entry and the
                    ' name is not already listed.
                    If outerScope.form.grupUyeBilgileri.ContainsKey(groupId) Then
                        Dim members As List(Of String) = outerScope.form.grupUyeBilgileri(groupId).Split(","c).ToList()
                        If Not members.Contains(memberName) Then
                            members.Add(memberName)
                            outerScope.form.grupUyeBilgileri(groupId) = String.Join(",", members)
                        End If
                    End If
                    If outerScope.form.lstusers.SelectedItem IsNot Nothing AndAlso outerScope.form.lstusers.SelectedItem.ToString().Contains("[" & groupId & "]") Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                ElseIf line.StartsWith("MEMBER_REMOVED") Then
                    Dim parts As String() = line.Split("|"c)
                    Dim groupId As String = parts(1)
                    Dim memberName As String = parts(2)
                    Dim roles As Dictionary(Of String, String) = Nothing
                    ' The removed member's role is dropped before the branch decides whether the
                    ' removed member is this user.
                    If outerScope.form.grupRolBilgileri.TryGetValue(groupId, roles) Then roles.Remove(memberName)
                    ' If this user was removed, the group is kept as a removed group, unhidden,
                    ' persisted and redrawn if it is the open chat.
                    If Equals(memberName, outerScope.form.kullaniciAdim) Then
                        outerScope.form.cikarildigimGruplar.Add(groupId)
                        outerScope.form.grupUyeBilgileri(groupId) = String.Empty
                        Dim ownRoles As Dictionary(Of String, String) = Nothing
                        If outerScope.form.grupRolBilgileri.TryGetValue(groupId, ownRoles) Then ownRoles.Remove(outerScope.form.kullaniciAdim)
                        outerScope.form.grupYalnizcaYoneticiMesaj(groupId) = True
                        outerScope.form.gizlenenSohbetler.Remove(groupId)
                        outerScope.form.SaveRosterState()
                        outerScope.form.KullaniciListesiniYenile()
                        If String.Equals(outerScope.form.aktifsohbetkullanicisi, groupId, StringComparison.OrdinalIgnoreCase) Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                    Else
                        If outerScope.form.grupUyeBilgileri.ContainsKey(groupId) Then
                            Dim members As List(Of String) = outerScope.form.grupUyeBilgileri(groupId).Split(","c).ToList()
                            members.Remove(memberName)
                            outerScope.form.grupUyeBilgileri(groupId) = String.Join(",", members)
                        End If
                        If outerScope.form.lstusers.SelectedItem IsNot Nothing AndAlso outerScope.form.lstusers.SelectedItem.ToString().Contains("[" & groupId & "]") Then outerScope.form.lstusers_SelectedIndexChanged(Nothing, Nothing)
                    End If
                ElseIf line.StartsWith("STATUS|") Then
                    Dim statusState As New StatusClosure(Nothing)
                    statusState.parent = Me
                    Dim parts As String() = line.Split("|"c)
                    ' Status lines with fewer than three fields are dropped before anything is
                    ' queued.
                    If parts.Length < 3 Then Return
                    statusState.userName = parts(1)
                    ' The status is trimmed and upper-cased, so "online " and "ONLINE" are treated
                    ' the same.
                    statusState.status = parts(2).Trim().ToUpperInvariant()
                    statusState.statusMessage = String.Empty
                    statusState.lastSeen = Nothing
                    If parts.Length > 3 AndAlso Not String.IsNullOrWhiteSpace(parts(3)) Then
                        Try
                            ' The status message is UTF-8 in Base64. If decoding fails, the
                            ' message stays empty instead of aborting the line.
                            statusState.statusMessage = Encoding.UTF8.GetString(Convert.FromBase64String(parts(3)))
                        Catch ex As Exception
                        End Try
                    End If
                    Dim lastSeenValue As DateTime
                    ' lastSeen stays Nothing when the fifth field is missing or not a parseable
                    ' date.
                    If parts.Length > 4 AndAlso DateTime.TryParse(parts(4), lastSeenValue) Then statusState.lastSeen = lastSeenValue
                    outerScope.form.Invoke(New Action(AddressOf statusState.Apply))
                ElseIf line.StartsWith("TYPING|") Then
                    Dim parts As String() = line.Split("|"c)
                    If parts.Length >= 3 Then
                        Dim typingState As New TypingClosure(Nothing)
                        typingState.parent = Me
                        ' Layout: keyword, sender, target. Lines with fewer fields are ignored.
                        typingState.sender = parts(1)
                        typingState.target = parts(2)
                        outerScope.form.Invoke(New Action(AddressOf typingState.Apply))
                    End If
                ElseIf line.StartsWith("STOP_TYPING|") Then
                    Dim parts As String() = line.Split("|"c)
                    If parts.Length >= 3 Then
                        Dim stopState As New StopTypingClosure(Nothing)
                        stopState.parent = Me
                        stopState.sender = parts(1)
                        stopState.target = parts(2)
                        outerScope.form.Invoke(New Action(AddressOf stopState.Apply))
                    End If
                ElseIf line.StartsWith("READ_RECEIPT|") Then
                    Dim parts As String() = line.Split("|"c)
                    ' Layout: keyword, message id, reader. Apply runs on the form's thread with
                    ' both values.
                    If parts.Length >= 3 Then
                        Dim receiptState As New ReadReceiptClosure(Nothing)
                        receiptState.parent = Me
                        receiptState.messageId = Integer.Parse(parts(1))
                        receiptState.reader = parts(2)
                        outerScope.form.Invoke(New Action(AddressOf receiptState.Apply))
                    End If
                ElseIf line.StartsWith("RATE_LIMIT|") Then
                    Dim rateState As New RateLimitClosure(Nothing)
                    rateState.parent = Me
                    Dim parts As String() = line.Split("|"c)
                    ' A missing or non-numeric seconds field falls back to 5. BeginInvoke does not
                    ' wait for Apply.
                    If Not Integer.TryParse(If(parts.Length > 1, parts(1), ""), rateState.seconds) Then rateState.seconds = 5
                    outerScope.form.BeginInvoke(New Action(AddressOf rateState.Apply))
                Else
                    ' Lines with no keyword are message records: id, sender, receiver, content,
                    ' date, deleted, edited, edited text, read, read date, readers, type and file
                    ' path in fields 0 to 12.
                    Dim fields As String() = line.Split("|"c)
                    Dim parsedId As Integer
                    Dim parsedDate As DateTime
                    ' The file branch needs all 13 fields, the type "file" and non-blank content
                    ' and path. A "file" line with an empty path falls to the next branch and is
                    ' stored as "text".
                    If fields.Length >= 13 AndAlso Integer.TryParse(fields(0), parsedId) AndAlso DateTime.TryParse(fields(4), parsedDate) AndAlso Equals(fields(11), "file") AndAlso Not String.IsNullOrWhiteSpace(fields(3)) AndAlso Not String.IsNullOrWhiteSpace(fields(12)) Then
                        Dim messageId As Integer = parsedId
                        Dim sender As String = fields(1)
                        Dim receiver As String = fields(2)
                        Dim content As String = fields(3)
                        Dim timestamp As DateTime = parsedDate
                        Dim filePath As String = fields(12)
                        Dim isNew As Boolean = False
                        ' Add returns True only on the first sight of an id, so a repeated line
                        ' neither duplicates the history nor triggers activity or notifications
                        ' again.
                        If outerScope.form.knownMessageIds.Add(messageId) Then
                            isNew = True
                            outerScope.form.tumMesajgecmisi.Add(New Mesaj() With {.mesajid = messageId, .gonderen = sender, .alici = receiver, .mesaj = content, .mesajtipi = "file", .dosyayolu = filePath, .tarih = timestamp, .yanitmesajid = ExtractReplyMessageId(fields)})
                            ' The id index points at the object just appended, the last item of
                            ' tumMesajgecmisi.
                            outerScope.form.messagesById(messageId) = outerScope.form.tumMesajgecmisi(outerScope.form.tumMesajgecmisi.Count - 1)
                        End If
                        ' The live refresh runs for the open chat even for known ids, but never
                        ' while a history page is being received.
                        If outerScope.form.IsActiveConversation(sender, receiver) AndAlso Not outerScope.form.gecmisDurumServisi.IsReceiving Then outerScope.form.AktifSohbetCanliYenilemesiniPlanla(sender, receiver)
                        If isNew AndAlso Not outerScope.form.gecmisDurumServisi.IsReceiving Then
                            outerScope.form.RegisterConversationActivity(sender, receiver, False, timestamp, messageId)
                            ' A notification is shown only for new files from other users that
                            ' arrive outside history loading and roster batching and whose chat
                            ' the user cannot currently see.
                            If Not outerScope.form.mesajGecmisiYukleniyor AndAlso Not outerScope.form.initialRosterBatching AndAlso Not String.Equals(sender, outerScope.form.kullaniciAdim, StringComparison.OrdinalIgnoreCase) AndAlso Not outerScope.form.IsConversationVisibleToUser(sender, receiver) Then outerScope.form.BildirimGoster(sender, "Dosya: " & content, receiver)
                        End If
                    ElseIf fields.Length >= 5 AndAlso Integer.TryParse(fields(0), parsedId) AndAlso DateTime.TryParse(fields(4), parsedDate) Then
                        Dim messageId As Integer = parsedId
                        Dim sender As String = fields(1)
                        Dim receiver As String = fields(2)
                        Dim content As String = fields(3)
                        Dim timestamp As DateTime = parsedDate
                        Dim isDeleted As Boolean = False
                        Dim isEdited As Boolean = False
                        ' Missing optional fields keep their defaults: not deleted, not edited,
                        ' empty edited text and not read.
                        If fields.Length > 5 Then Boolean.TryParse(fields(5), isDeleted)
                        If fields.Length > 6 Then Boolean.TryParse(fields(6), isEdited)
                        Dim editedText As String = If(fields.Length > 7, fields(7), "")
                        ' Only "poll" (in any case) in field 11 keeps its type. Everything else
                        ' becomes "text".
                        Dim messageType As String = If(fields.Length > 11 AndAlso String.Equals(fields(11), "poll", StringComparison.OrdinalIgnoreCase), "poll", "text")
                        Dim isNew As Boolean = False
                        Dim isRead As Boolean = False
                        Dim readDate As DateTime? = Nothing
                        Dim readers As New List(Of String)()
                        If fields.Length > 8 Then Boolean.TryParse(fields(8), isRead)
                        If fields.Length > 9 AndAlso Not String.IsNullOrWhiteSpace(fields(9)) Then
                            ' The read date is parsed into the shared readDateValue field and
                            ' copied only when parsing succeeds.
                            If DateTime.TryParse(fields(9), outerScope.readDateValue) Then readDate = outerScope.readDateValue
                        End If
                        If fields.Length > 10 AndAlso Not String.IsNullOrWhiteSpace(fields(10)) Then
                            ' Readers are a comma list with each name trimmed. For example, " ali,
                            ' veli" becomes "ali" and "veli".
                            readers = fields(10).Split(","c).Select(Function(x) x.Trim()).ToList()
                        End If
                        If outerScope.form.knownMessageIds.Add(messageId) Then
                            isNew = True
                            ' The delivered and read flags are both set from the single read
                            ' field.
                            outerScope.form.tumMesajgecmisi.Add(New Mesaj() With {.mesajid = messageId, .gonderen = sender, .alici = receiver, .mesaj = content, .mesajtipi = messageType, .tarih = timestamp, .silindi = isDeleted, .duzenlendi = isEdited, .duzenlenmismesaj = editedText, .okundu = isRead, .teslimedildi = isRead, .okunmatarihi = readDate, .okuyanlar = readers, .yanitmesajid = ExtractReplyMessageId(fields)})
                            outerScope.form.messagesById(messageId) = outerScope.form.tumMesajgecmisi(outerScope.form.tumMesajgecmisi.Count - 1)
                        End If
                        Dim isActive As Boolean = outerScope.form.IsActiveConversation(sender, receiver)
                        Dim isVisible As Boolean = outerScope.form.IsConversationVisibleToUser(sender, receiver)
                        ' This writes a diagnostic trace of the activity check to the console.
                        Console.WriteLine(String.Format("[SOHBET EKRANI] {0}|{1}|{2}|Hedef {3}", isActive, sender, receiver, outerScope.form.aktifsohbetkullanicisi))
                        If isNew AndAlso Not outerScope.form.gecmisDurumServisi.IsReceiving Then
                            outerScope.form.RegisterConversationActivity(sender, receiver, False, timestamp, messageId)
                        End If
                        If isActive AndAlso Not outerScope.form.gecmisDurumServisi.IsReceiving Then
                            Dim cached As Mesaj = outerScope.form.GetCachedMessage(messageId)
                            outerScope.form.AktifSohbetCanliYenilemesiniPlanla(sender, receiver)
                            ' When the open chat is visible and the sender is someone else, one
                            ' READ packet is queued per message. Adding this user to okuyanlar
                            ' keeps a repeated line from sending it again.
                            If isVisible AndAlso Not Equals(sender, outerScope.form.kullaniciAdim) Then
                                If cached IsNot Nothing Then
                                    If cached.okuyanlar Is Nothing Then cached.okuyanlar = New List(Of String)()
                                    If Not cached.okuyanlar.Contains(outerScope.form.kullaniciAdim) Then
                                        outerScope.form.QueueProtocolWrite("READ|" & messageId.ToString(), False, Nothing, Nothing)
                                        cached.okuyanlar.Add(outerScope.form.kullaniciAdim)
                                        ' The read time is set only the first time, so an earlier
                                        ' read date is kept.
                                        If Not cached.okundu Then
                                            cached.okundu = True
                                            cached.okunmatarihi = DateTime.Now
                                        End If
                                    End If
                                End If
                            End If
                            If isVisible Then outerScope.form.KeepActiveConversationRead(sender, receiver)
                        End If
                        ' A notification needs a new message from another user, no history or
                        ' roster batch in progress, and a chat that is not visible to the user.
                        If isNew AndAlso Not outerScope.form.gecmisDurumServisi.IsReceiving AndAlso Not outerScope.form.mesajGecmisiYukleniyor AndAlso Not outerScope.form.initialRosterBatching AndAlso Not String.Equals(sender, outerScope.form.kullaniciAdim, StringComparison.OrdinalIgnoreCase) AndAlso Not isVisible Then outerScope.form.BildirimGoster(sender, content, receiver)
                    End If
                End If
            End If
        End Sub
    End Class
End Class
