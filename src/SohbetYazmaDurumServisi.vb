''' <summary>
''' Tracks typing indicators: the one conversation the local user is typing in, and the set of
''' remote users typing in each conversation. Group targets starting with "GRP_" are keyed by the
''' group, and direct messages are keyed by the sender, so a peer typing to us appears under the
''' conversation with that peer. BeginLocalTyping reports True only when the target changes, and
''' EndLocalTyping hands back the previous target. Remote entries are added and removed per sender,
''' and empty sets are dropped. No locking is used.
''' </summary>
Friend NotInheritable Class SohbetYazmaDurumServisi
    Private ReadOnly writersByConversation As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' An empty value means the local user is not typing anywhere.
    ''' </summary>
    Private localTarget As String = String.Empty

    Public Function BeginLocalTyping(target As String) As Boolean
        Dim value = Normalize(target)
        ' Begin("GRP_1") returns True, then Begin(" GRP_1 ") returns False. Begin("GRP_2") returns
        ' True and replaces the target without an end step.
        If value.Length = 0 OrElse value.Equals(localTarget, StringComparison.OrdinalIgnoreCase) Then Return False
        localTarget = value
        Return True
    End Function

    Public Function EndLocalTyping() As String
        ' Returns empty when nothing was being typed.
        Dim target = localTarget
        localTarget = String.Empty
        Return target
    End Function

    Public Function GetLocalTarget() As String
        Return localTarget
    End Function

    Public Function AddRemoteWriter(senderCode As String, target As String) As String
        Dim conversationKey = ResolveConversationKey(senderCode, target)
        ' A blank sender still gets its conversation key back, but nothing is recorded.
        If conversationKey.Length = 0 OrElse String.IsNullOrWhiteSpace(senderCode) Then Return conversationKey
        Dim writers As HashSet(Of String) = Nothing
        If Not writersByConversation.TryGetValue(conversationKey, writers) Then
            writers = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            writersByConversation(conversationKey) = writers
        End If
        ' Senders are trimmed and compared case-insensitively, so repeated start notices collapse
        ' into one entry.
        writers.Add(senderCode.Trim())
        Return conversationKey
    End Function

    Public Function RemoveRemoteWriter(senderCode As String, target As String) As String
        Dim conversationKey = ResolveConversationKey(senderCode, target)
        Dim writers As HashSet(Of String) = Nothing
        If writersByConversation.TryGetValue(conversationKey, writers) Then
            writers.Remove((If(senderCode, String.Empty)).Trim())
            ' Dropping empty sets lets GetWriters report an idle conversation as having no
            ' writers.
            If writers.Count = 0 Then writersByConversation.Remove(conversationKey)
        End If
        Return conversationKey
    End Function

    Public Function GetWriters(conversationKey As String) As IReadOnlyList(Of String)
        Dim writers As HashSet(Of String) = Nothing
        If Not writersByConversation.TryGetValue(Normalize(conversationKey), writers) Then Return Array.Empty(Of String)()
        ' A copy is returned, so callers can keep it while the set changes.
        Return writers.ToList()
    End Function

    Public Function GetDisplayText(conversationKey As String, displayNameResolver As Func(Of String, String)) As String
        Dim writers = GetWriters(conversationKey)
        If writers.Count = 0 Then Return String.Empty
        ' At most two names are resolved. A missing resolver, or a blank resolved name, falls back
        ' to the user code.
        Dim names = writers.Take(2).Select(Function(code)
                                               Dim value = If(displayNameResolver Is Nothing, code, displayNameResolver(code))
                                               Return If(String.IsNullOrWhiteSpace(value), code, value)
                                           End Function).ToList()
        If writers.Count = 1 Then Return names(0) & " yazıyor..."
        ' Four writers give "A, B ve 2 kişi yazıyor...", and two give "A, B yazıyor...". Which two
        ' are named follows the set's enumeration order.
        Dim rest = If(writers.Count > 2, " ve " & (writers.Count - 2).ToString() & " kişi", String.Empty)
        Return String.Join(", ", names) & rest & " yazıyor..."
    End Function

    Public Sub Clear()
        localTarget = String.Empty
        writersByConversation.Clear()
    End Sub

    Public Shared Function ResolveConversationKey(senderCode As String, target As String) As String
        Dim normalizedTarget = Normalize(target)
        ' Target "GRP_7" gives "GRP_7". Target "bob" from sender "ali" gives "ali".
        If normalizedTarget.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then Return normalizedTarget
        Return Normalize(senderCode)
    End Function

    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function
End Class
