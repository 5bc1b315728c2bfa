''' <summary>
''' Batches incoming chat notifications so a burst of messages produces one summary instead of one
''' per message. ApplySettings loads per-conversation preferences, and Queue filters each message
''' against them. Queue then stores the count, the set of conversations, and the last sender,
''' preview and key, and re-arms a one-shot timer. When the timer fires, Flush copies that state
''' into a BildirimToplamSonucu, clears it under syncRoot, and raises BatchReady after releasing the
''' lock. Dispose stops the timer and drops pending state and preferences, and after that Queue and
''' Flush do nothing.
''' </summary>
Friend NotInheritable Class BildirimToplamSonucu
    Public Property MessageCount As Integer
    Public Property ConversationCount As Integer
    Public Property SenderCode As String
    Public Property Preview As String
    Public Property ConversationKey As String

    ''' <summary>
    ''' One message is titled with its sender; a batch with its message count.
    ''' </summary>
    Public ReadOnly Property Baslik As String
        Get
            ' A batch of 3 gives "3 yeni mesaj". A count of 0 or 1 falls through to the sender
            ' code, or to the generic title when no sender is known.
            If MessageCount > 1 Then Return MessageCount.ToString() & " yeni mesaj"
            Return If(String.IsNullOrWhiteSpace(SenderCode), "Yeni mesaj", SenderCode)
        End Get
    End Property

    ''' <summary>
    ''' The last preview, prefixed with its sender in a batch; a batch over several conversations
    ''' gives only the conversation count.
    ''' </summary>
    Public ReadOnly Property Icerik As String
        Get
            ' Two distinct conversations give "2 sohbette yeni mesaj var". With one conversation,
            ' 3 messages from "X" give "X: " plus the last preview, and a single message gives the
            ' bare preview.
            If ConversationCount > 1 Then Return ConversationCount.ToString() & " sohbette yeni mesaj var"
            Return If(MessageCount > 1 AndAlso Not String.IsNullOrWhiteSpace(SenderCode), SenderCode & ": " & Preview, Preview)
        End Get
    End Property
End Class

Friend NotInheritable Class SohbetBildirimToplamaServisi
    Implements IDisposable

    ''' <summary>
    ''' Keys are conversation codes compared case-insensitively. ApplySettings replaces the whole
    ''' map, and a conversation with no entry is always allowed.
    ''' </summary>
    Private ReadOnly preferences As New Dictionary(Of String, BildirimTercihi)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Holds the distinct conversation keys in the current batch, with a null key stored as empty.
    ''' Its count decides whether the result names one conversation or several.
    ''' </summary>
    Private ReadOnly pendingConversations As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly syncRoot As New Object()
    Private ReadOnly debounceMilliseconds As Integer
    Private ReadOnly maximumWaitMilliseconds As Integer
    Private batchTimer As Threading.Timer
    Private pendingMessageCount As Integer
    ''' <summary>
    ''' The sender, preview and key fields are overwritten by every queued message, so a batch
    ''' reports only the last one.
    ''' </summary>
    Private pendingSender As String
    Private pendingPreview As String
    Private pendingConversationKey As String
    ''' <summary>
    ''' Set only when a batch starts, and used to cap how long repeated debouncing can postpone a
    ''' flush.
    ''' </summary>
    Private batchStartedUtc As DateTime?
    Private disposed As Boolean

    Public Sub New(debounceMilliseconds As Integer, maximumWaitMilliseconds As Integer)
        ' Clamped so the timer always gets a positive delay, and the maximum wait is never shorter
        ' than the debounce. For example, New(0, 0) yields 1 and 1.
        Me.debounceMilliseconds = Math.Max(1, debounceMilliseconds)
        Me.maximumWaitMilliseconds = Math.Max(Me.debounceMilliseconds, maximumWaitMilliseconds)
    End Sub

    Public Event BatchReady(result As BildirimToplamSonucu)

    ''' <summary>
    ''' Payload entries are separated by ";", and each needs four comma fields: encoded conversation
    ''' code, encoded mute-until date, mentions-only flag and desktop flag. Clearing first means
    ''' conversations missing from a new payload revert to always-allowed.
    ''' </summary>
    Public Sub ApplySettings(payload As String)
        SyncLock syncRoot
            preferences.Clear()
            For Each item In (If(payload, String.Empty)).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim parts = item.Split(","c)
                ' Entries with fewer than four fields are skipped, and fields beyond the fourth
                ' are ignored.
                If parts.Length < 4 Then Continue For
                Dim code = SohbetProtokolCozumleyicisi.DecodeField(parts(0))
                If String.IsNullOrWhiteSpace(code) Then Continue For

                Dim mutedUntil As DateTime
                Dim mentionsOnly As Boolean
                Dim desktopEnabled As Boolean = True
                ' An unparseable mentions-only flag becomes False, while an unparseable desktop
                ' flag stays True on the next line.
                Boolean.TryParse(parts(2), mentionsOnly)
                If Not Boolean.TryParse(parts(3), desktopEnabled) Then desktopEnabled = True
                ' A duplicate code overwrites the earlier entry. An unparseable date means no
                ' mute.
                preferences(code) = New BildirimTercihi With {
                    .MutedUntil = If(DateTime.TryParse(SohbetProtokolCozumleyicisi.DecodeField(parts(1)), mutedUntil), CType(mutedUntil, DateTime?), Nothing),
                    .MentionsOnly = mentionsOnly,
                    .DesktopEnabled = desktopEnabled
                }
            Next
        End SyncLock
    End Sub

    Public Function Queue(conversationKey As String, senderCode As String, messageSummary As String, currentUserCode As String) As Boolean
        ' A 60-character summary becomes its first 47 characters plus "...", which is 50 in total.
        ' Filtering below still uses the raw summary, not this preview.
        Dim preview = If(String.IsNullOrEmpty(messageSummary), "Yeni bir mesaj aldınız", messageSummary)
        If preview.Length > 50 Then preview = preview.Substring(0, 47) & "..."
        SyncLock syncRoot
            ' A rejected message changes nothing and leaves any running timer as it was.
            If disposed OrElse Not IsAllowed(conversationKey, messageSummary, currentUserCode, Date.Now) Then Return False
            ' Only the first message of a batch stamps the start time, so later messages measure
            ' their wait from it.
            If pendingMessageCount = 0 Then batchStartedUtc = DateTime.UtcNow
            pendingMessageCount += 1
            pendingConversations.Add(If(conversationKey, String.Empty))
            pendingSender = senderCode
            pendingPreview = preview
            pendingConversationKey = conversationKey

            ' With debounce 500 and maximum 3000, messages every 400 ms keep pushing the flush 500
            ' ms out. Once 3000 ms have passed since the first one, the next Queue arms the timer
            ' for 100 ms instead. The cap is checked only when a message arrives.
            Dim waitedMilliseconds = If(batchStartedUtc.HasValue, (DateTime.UtcNow - batchStartedUtc.Value).TotalMilliseconds, 0)
            Dim dueMilliseconds = If(waitedMilliseconds >= maximumWaitMilliseconds, 100, debounceMilliseconds)
            If batchTimer Is Nothing Then
                ' The period is Infinite, so the timer fires once per arming, and its callback
                ' runs on a thread-pool thread.
                batchTimer = New Threading.Timer(AddressOf FlushTimer, Nothing, dueMilliseconds, Threading.Timeout.Infinite)
            Else
                ' One timer is reused across batches, and Change restarts its countdown instead of
                ' adding a second firing.
                batchTimer.Change(dueMilliseconds, Threading.Timeout.Infinite)
            End If
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Called by the timer and also callable directly. An empty batch raises nothing, so a timer
    ''' firing after a manual flush is harmless.
    ''' </summary>
    Public Sub Flush()
        Dim result As BildirimToplamSonucu = Nothing
        SyncLock syncRoot
            If disposed OrElse pendingMessageCount = 0 Then Return
            result = New BildirimToplamSonucu With {
                .MessageCount = pendingMessageCount,
                .ConversationCount = pendingConversations.Count,
                .SenderCode = pendingSender,
                .Preview = pendingPreview,
                .ConversationKey = If(pendingConversations.Count = 1, pendingConversationKey, String.Empty)
            }
            ClearPending()
        End SyncLock
        ' Raised outside the lock, so other threads can queue into the next batch while handlers
        ' run. When the timer triggered the flush, handlers run on the timer thread.
        RaiseEvent BatchReady(result)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock syncRoot
            ' A repeated Dispose returns here without touching anything.
            If disposed Then Return
            disposed = True
            If batchTimer IsNot Nothing Then
                batchTimer.Dispose()
                batchTimer = Nothing
            End If
            ClearPending()
            preferences.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Checks run in order: desktop disabled, then active mute, then mentions-only. The first rule
    ''' that fails rejects the message.
    ''' </summary>
    Private Function IsAllowed(conversationKey As String, messageSummary As String, currentUserCode As String, now As DateTime) As Boolean
        Dim preference As BildirimTercihi = Nothing
        If Not preferences.TryGetValue(If(conversationKey, String.Empty), preference) Then Return True
        If Not preference.DesktopEnabled Then Return False
        ' The mute ends once the local time passed from Queue reaches the stored value.
        If preference.MutedUntil.HasValue AndAlso preference.MutedUntil.Value > now Then Return False
        If preference.MentionsOnly Then
            Dim text = If(messageSummary, String.Empty)
            ' Uses case-insensitive substring search, so either the current user's "@" code or
            ' "@herkes" anywhere in the summary lets the message through.
            Dim mentioned = text.IndexOf("@" & currentUserCode, StringComparison.OrdinalIgnoreCase) >= 0
            Dim everyoneMentioned = text.IndexOf("@herkes", StringComparison.OrdinalIgnoreCase) >= 0
            If Not mentioned AndAlso Not everyoneMentioned Then Return False
        End If
        Return True
    End Function

    Private Sub FlushTimer(state As Object)
        Flush()
    End Sub

    ''' <summary>
    ''' Callers hold syncRoot, and the timer itself is left alone.
    ''' </summary>
    Private Sub ClearPending()
        pendingMessageCount = 0
        pendingConversations.Clear()
        pendingSender = Nothing
        pendingPreview = Nothing
        pendingConversationKey = Nothing
        batchStartedUtc = Nothing
    End Sub
End Class
