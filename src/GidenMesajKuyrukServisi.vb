''' <summary>
''' Keeps a per-user outbox of outgoing chat messages in two stages: a FIFO queue of messages
''' waiting to be sent, and a map of sent messages awaiting acknowledgement, keyed by request id
''' without regard to letter case. A sender takes a message with TryDequeue, turns it into a wire
''' line with BuildSendCommand and records it with MarkAwaitingAcknowledgement. Acknowledge then
''' drops it, while Retry, RequeueTimedOut and RequeueAllPendingAcknowledgements move it back to the
''' queue's tail with SentAt cleared. Save writes both stages to a per-user file, and Load restores
''' every saved entry into the queue. In-memory state is guarded by stateSync; file work holds
''' fileSync and takes stateSync inside it, so the two locks are taken in that order wherever both
''' are held.
''' </summary>
Friend NotInheritable Class GidenMesajKuyrukServisi
    ''' <summary>
    ''' Messages waiting to be sent, in send order; retried and timed-out messages rejoin at the
    ''' tail.
    ''' </summary>
    Private ReadOnly queuedMessages As New Queue(Of BekleyenGidenMesaj)()
    ''' <summary>
    ''' Sent messages awaiting acknowledgement; ids match regardless of letter case, so "ab" and
    ''' "AB" share one entry.
    ''' </summary>
    Private ReadOnly pendingAcknowledgements As New Dictionary(Of String, BekleyenGidenMesaj)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly stateSync As New Object()
    ''' <summary>
    ''' Serializes Load and Save so only one of them touches the state file or its .tmp copy at a
    ''' time.
    ''' </summary>
    Private ReadOnly fileSync As New Object()
    Private ReadOnly statePath As String
    Public Sub New(userCode As String)
        ' The path is fixed per instance, and its folder is created here, before any Load or Save.
        statePath = BuildStatePath(userCode)
    End Sub

    Public ReadOnly Property QueuedCount As Integer
        Get
            SyncLock stateSync
                Return queuedMessages.Count
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property PendingAcknowledgementCount As Integer
        Get
            SyncLock stateSync
                Return pendingAcknowledgements.Count
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property TotalCount As Integer
        Get
            SyncLock stateSync
                ' Both counts are read under one lock, so the sum never mixes states from before
                ' and after a message moves between the stages.
                Return queuedMessages.Count + pendingAcknowledgements.Count
            End SyncLock
        End Get
    End Property

    Public Sub Enqueue(message As BekleyenGidenMesaj)
        If message Is Nothing Then
            Throw New ArgumentNullException(NameOf(message))
        End If

        SyncLock stateSync
            queuedMessages.Enqueue(message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' A dequeued message is tracked nowhere until the caller passes it to
    ''' MarkAwaitingAcknowledgement or Enqueue, so until then it is absent from any Save.
    ''' </summary>
    Public Function TryDequeue(ByRef message As BekleyenGidenMesaj) As Boolean
        SyncLock stateSync
            If queuedMessages.Count = 0 Then
                message = Nothing
                Return False
            End If

            message = queuedMessages.Dequeue()
            Return True
        End SyncLock
    End Function

    Public Sub MarkAwaitingAcknowledgement(message As BekleyenGidenMesaj)
        ' A message with a blank request id is not tracked, so it can never be acknowledged,
        ' retried or timed out.
        If message Is Nothing OrElse String.IsNullOrWhiteSpace(message.RequestId) Then
            Return
        End If

        SyncLock stateSync
            ' Assignment replaces any entry with the same id instead of throwing, so marking a
            ' message twice keeps one entry.
            pendingAcknowledgements(message.RequestId) = message
        End SyncLock
    End Sub

    Public Function Acknowledge(requestId As String) As Boolean
        If String.IsNullOrWhiteSpace(requestId) Then
            Return False
        End If

        SyncLock stateSync
            ' True only when the id was pending; unknown or already acknowledged ids return False.
            Return pendingAcknowledgements.Remove(requestId)
        End SyncLock
    End Function

    Public Function Retry(requestId As String) As Boolean
        If String.IsNullOrWhiteSpace(requestId) Then
            Return False
        End If

        SyncLock stateSync
            Dim message As BekleyenGidenMesaj = Nothing
            If Not pendingAcknowledgements.TryGetValue(requestId, message) Then
                Return False
            End If

            ' Clearing SentAt keeps the message out of RequeueTimedOut until it is stamped again.
            pendingAcknowledgements.Remove(requestId)
            message.SentAt = Nothing
            queuedMessages.Enqueue(message)
            Return True
        End SyncLock
    End Function

    Public Function RequeueTimedOut(timeout As TimeSpan, utcNow As DateTime) As Integer
        SyncLock stateSync
            ' Entries without SentAt never time out. With a 30-second timeout, an entry stamped 45
            ' seconds before utcNow is requeued and one stamped 10 seconds before stays. The list
            ' is materialized first because removing from the dictionary while enumerating its
            ' Values would throw.
            Dim timedOutMessages = pendingAcknowledgements.Values _
                .Where(Function(item) item.SentAt.HasValue AndAlso utcNow - item.SentAt.Value >= timeout) _
                .ToList()

            For Each item In timedOutMessages
                pendingAcknowledgements.Remove(item.RequestId)
                item.SentAt = Nothing
                queuedMessages.Enqueue(item)
            Next

            ' The count of messages moved, zero when none expired.
            Return timedOutMessages.Count
        End SyncLock
    End Function

    Public Function RequeueAllPendingAcknowledgements() As Integer
        SyncLock stateSync
            ' Copied to a list before Clear so the loop enqueues a stable set; the order follows
            ' dictionary enumeration, not send order.
            Dim pendingMessages = pendingAcknowledgements.Values.ToList()

            For Each item In pendingMessages
                item.SentAt = Nothing
                queuedMessages.Enqueue(item)
            Next

            pendingAcknowledgements.Clear()
            Return pendingMessages.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Rewrites each queued recipient into a target code using the resolver and the given profiles
    ''' and groups. Queue order is kept, while null entries and messages whose recipient resolves to
    ''' blank are dropped. Pending acknowledgements are left untouched, and recipients are changed
    ''' on the message objects themselves.
    ''' </summary>
    Public Sub RepairLegacyRecipients(knownProfiles As IEnumerable(Of KullaniciProfilBilgisi), knownGroups As IEnumerable(Of String))
        SyncLock stateSync
            Dim repairedMessages As New Queue(Of BekleyenGidenMesaj)()
            Console.WriteLine($"[DEBUG] RepairLegacyRecipients başladı: {queuedMessages.Count} mesaj")

            For Each item In queuedMessages
                If item Is Nothing Then
                    Continue For
                End If

                Dim originalRecipient As String = item.Recipient
                Dim normalizedRecipient As String = NormalizeLegacyRecipient(item.Recipient, knownProfiles, knownGroups)
                Console.WriteLine($"[DEBUG] Recipient: '{originalRecipient}' -> '{normalizedRecipient}'")
                If String.IsNullOrWhiteSpace(normalizedRecipient) Then
                    Console.WriteLine("[DEBUG] Boş normalized, mesaj atılıyor")
                    Continue For
                End If

                item.Recipient = normalizedRecipient
                repairedMessages.Enqueue(item)
            Next

            ' The queue is rebuilt only after the loop, since a Queue cannot be changed while it
            ' is being enumerated.
            queuedMessages.Clear()
            While repairedMessages.Count > 0
                queuedMessages.Enqueue(repairedMessages.Dequeue())
            End While
            Console.WriteLine($"[DEBUG] RepairLegacyRecipients tamamlandı: {queuedMessages.Count} mesaj kaldı")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tries the following in order: the resolver's code for the text, a profile whose code or
    ''' display name matches, a matching group label, and finally the trimmed text itself. Example:
    ''' "🟢 ali" resolves directly to "ali".
    ''' </summary>
    Private Shared Function NormalizeLegacyRecipient(recipient As String,
                                                     knownProfiles As IEnumerable(Of KullaniciProfilBilgisi),
                                                     knownGroups As IEnumerable(Of String)) As String
        Dim normalizedRecipient As String = If(recipient, String.Empty).Trim()
        If String.IsNullOrWhiteSpace(normalizedRecipient) Then
            Return String.Empty
        End If

        Dim directCode As String = SohbetHedefCozumleyicisi.ListeMetnindenHedefKodu(normalizedRecipient)
        ' The resolver returns plain text as its own code, so the lookups below run only when its
        ' code is blank or starts with the section marker in any letter case.
        If Not String.IsNullOrWhiteSpace(directCode) AndAlso
           Not directCode.StartsWith("__SECTION__", StringComparison.OrdinalIgnoreCase) Then
            Return directCode
        End If

        If knownProfiles IsNot Nothing Then
            For Each profile In knownProfiles
                If profile Is Nothing Then
                    Continue For
                End If

                If String.Equals(profile.Code, normalizedRecipient, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(profile.DisplayName, normalizedRecipient, StringComparison.OrdinalIgnoreCase) Then
                    ' Returns the profile's code even when the display name matched; a profile
                    ' without a code yields blank, which makes the caller drop the message.
                    Return If(profile.Code, String.Empty).Trim()
                End If
            Next
        End If

        If knownGroups IsNot Nothing Then
            For Each groupLabel In knownGroups
                If String.IsNullOrWhiteSpace(groupLabel) Then
                    Continue For
                End If

                If String.Equals(groupLabel, normalizedRecipient, StringComparison.OrdinalIgnoreCase) Then
                    Dim groupCode As String = SohbetHedefCozumleyicisi.ListeMetnindenHedefKodu(groupLabel)
                    If Not String.IsNullOrWhiteSpace(groupCode) Then
                        Return groupCode
                    End If
                End If
            Next
        End If

        ' With no match the trimmed text is kept, so unknown recipients are preserved rather than
        ' dropped.
        Return normalizedRecipient
    End Function

    ''' <summary>
    ''' Builds a SEND_B64 line: request id, recipient, reply id or 0, the Base64 of the UTF-8 text,
    ''' and the text's UTF-8 byte count (not the Base64 length). Example: text "hi" with no reply
    ''' ends in |0|aGk=|2. Request id and recipient are inserted as they are.
    ''' </summary>
    Public Function BuildSendCommand(message As BekleyenGidenMesaj) As String
        If message Is Nothing Then
            Throw New ArgumentNullException(NameOf(message))
        End If

        Dim chatText As String = If(message.Text, String.Empty)
        Dim encodedText As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(chatText))
        Dim byteCount As Integer = System.Text.Encoding.UTF8.GetByteCount(chatText)

        Return $"SEND_B64|{message.RequestId}|{message.Recipient}|{If(message.ReplyMessageId.HasValue, message.ReplyMessageId.Value.ToString(), "0")}|{encodedText}|{byteCount.ToString()}"
    End Function

    ''' <summary>
    ''' Appends messages from the state file to the queue; entries saved while awaiting
    ''' acknowledgement come back as queued, since SentAt is not stored. Any exception, such as
    ''' malformed Base64, is logged and ends the load before anything from the file is enqueued.
    ''' </summary>
    Public Sub Load()
        Try
            SyncLock fileSync
                If Not IO.File.Exists(statePath) Then
                    Return
                End If

                Dim restoredKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim restoredMessages As New List(Of BekleyenGidenMesaj)()
                For Each line In IO.File.ReadAllLines(statePath)
                    Dim parts = line.Split("|"c)
                    ' Skips lines with fewer than five fields or a blank request id; a repeated id
                    ' in any letter case keeps only its first line.
                    If parts.Length < 5 OrElse String.IsNullOrWhiteSpace(parts(0)) OrElse Not restoredKeys.Add(parts(0)) Then
                        Continue For
                    End If

                    Dim replyMessageId As Integer
                    ' TryParse leaves 0 on failure, which the initializer below treats as no
                    ' reply.
                    Integer.TryParse(parts(3), replyMessageId)

                    ' Attempts is clamped to 0..3, so a stored "7" becomes 3 and "-2" becomes 0.
                    Dim attempts As Integer
                    Integer.TryParse(parts(4), attempts)

                    restoredMessages.Add(New BekleyenGidenMesaj With {
                        .RequestId = parts(0),
                        .Recipient = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts(1))),
                        .Text = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(parts(2))),
                        .ReplyMessageId = If(replyMessageId > 0, CType(replyMessageId, Integer?), Nothing),
                        .Attempts = Math.Min(Math.Max(0, attempts), 3)
                    })
                Next

                ' The whole file is parsed before stateSync is taken, so the state lock is held
                ' only for the enqueue.
                SyncLock stateSync
                    For Each message In restoredMessages
                        queuedMessages.Enqueue(message)
                    Next
                End SyncLock
            End SyncLock
        Catch ex As Exception
            IstemciTanilamaKaydi.Write("OUTBOX_LOAD", ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the queue, then the pending map, one line per message: request id, Base64 recipient,
    ''' Base64 text, reply id or 0, attempts. The snapshot is taken under stateSync and written
    ''' outside it; failures are logged, not thrown.
    ''' </summary>
    Public Sub Save()
        Try
            SyncLock fileSync
                Dim persistedMessages As List(Of BekleyenGidenMesaj)
                SyncLock stateSync
                    ' GroupBy with First keeps the first occurrence of an id, so a message both
                    ' queued and pending is written once, from the queue.
                    persistedMessages = queuedMessages.
                        Concat(pendingAcknowledgements.Values).
                        GroupBy(Function(item) item.RequestId, StringComparer.OrdinalIgnoreCase).
                        Select(Function(group) group.First()).
                        ToList()
                End SyncLock

                ' An empty outbox deletes the file instead of writing an empty one.
                If persistedMessages.Count = 0 Then
                    If IO.File.Exists(statePath) Then
                        IO.File.Delete(statePath)
                    End If
                    Return
                End If

                Dim lines = persistedMessages.Select(Function(item)
                                                         Return String.Join("|",
                                                            item.RequestId,
                                                            Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(If(item.Recipient, String.Empty))),
                                                            Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(If(item.Text, String.Empty))),
                                                            If(item.ReplyMessageId.HasValue, item.ReplyMessageId.Value.ToString(), "0"),
                                                            item.Attempts.ToString())
                                                     End Function)

                ' Writes to a .tmp sibling first, without a byte order mark, then moves it over
                ' the old file, so a failed write leaves the previous file untouched.
                Dim tempPath = statePath & ".tmp"
                IO.File.WriteAllLines(tempPath, lines, New System.Text.UTF8Encoding(False))
                If IO.File.Exists(statePath) Then
                    IO.File.Delete(statePath)
                End If
                IO.File.Move(tempPath, statePath)
            End SyncLock
        Catch ex As Exception
            IstemciTanilamaKaydi.Write("OUTBOX_SAVE", ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the per-user .queue path under the local application data folder. A null code becomes
    ''' "user" and any character invalid in file names becomes '_', so "a/b" maps to a_b.queue.
    ''' </summary>
    Private Shared Function BuildStatePath(userCode As String) As String
        Dim rootPath = IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "ObredexTech",
            "Chat",
            "Outbox")

        IO.Directory.CreateDirectory(rootPath)
        Dim safeUserCode = If(userCode, "user")
        Dim safeFileName = New String(safeUserCode.Select(Function(ch) If(IO.Path.GetInvalidFileNameChars().Contains(ch), "_"c, ch)).ToArray())
        Return IO.Path.Combine(rootPath, safeFileName & ".queue")
    End Function
End Class
