''' <summary>
''' Keeps presence statuses for chat users and for the current user, with every code normalized to
''' one of four constants and anything unknown mapped to Offline. UpdateUser records reported
''' status, custom text and last-seen time, and mirrors the entry for the current user into
''' CurrentStatus. EvaluateIdleTransition only proposes a status and remembers whether Away came
''' from idleness. The caller applies the proposal with SetCurrentStatus, passing True for automatic
''' changes, because a manual call forgets that the Away was automatic. GetStatus, GetDisplayText
''' and GetIcon read the dictionaries and fall back to Offline for unknown users.
''' </summary>
Friend NotInheritable Class SohbetDurumServisi
    Public Const Online As String = "CEVRIMICI"
    Public Const Offline As String = "CEVRIMDISI"
    Public Const Busy As String = "MESGUL"
    Public Const Away As String = "DISARIDA"

    Private ReadOnly currentUserCode As String
    ''' <summary>
    ''' Set when idleness proposes Away, and cleared by a manual status change or when a return to
    ''' Online is proposed.
    ''' </summary>
    Private automaticAway As Boolean

    Public Sub New(currentUserCode As String)
        Me.currentUserCode = If(currentUserCode, String.Empty)
        CurrentStatus = Online
    End Sub

    Public ReadOnly Property Statuses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property CustomStatuses As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property LastSeenValues As New Dictionary(Of String, DateTime?)(StringComparer.OrdinalIgnoreCase)
    Public Property CurrentStatus As String

    Public Sub UpdateUser(userCode As String, statusCode As String, customStatus As String, lastSeen As DateTime?)
        If String.IsNullOrWhiteSpace(userCode) Then Return
        Dim normalizedStatus = Normalize(statusCode)
        Statuses(userCode) = normalizedStatus
        CustomStatuses(userCode) = If(customStatus, String.Empty)
        LastSeenValues(userCode) = lastSeen
        ' A reported entry for the current user replaces CurrentStatus but leaves automaticAway as
        ' it was.
        If userCode.Equals(currentUserCode, StringComparison.OrdinalIgnoreCase) Then CurrentStatus = normalizedStatus
    End Sub

    Public Sub SetCurrentStatus(statusCode As String, automatic As Boolean)
        Dim normalized = Normalize(statusCode)
        ' An automatic change keeps the flag, so a later idle drop can still restore Online.
        If Not automatic Then automaticAway = False
        CurrentStatus = normalized
        ' With an empty user code, only CurrentStatus changes and no dictionary entry is written.
        If Not String.IsNullOrWhiteSpace(currentUserCode) Then Statuses(currentUserCode) = normalized
    End Sub

    ''' <summary>
    ''' Returns the status to apply, or Nothing. CurrentStatus is not changed here. Away is returned
    ''' only from Online after 5 minutes idle. Online is returned under 45 seconds only if the away
    ''' was automatic and the status is still Away. Between 45 seconds and 5 minutes nothing changes.
    ''' </summary>
    Public Function EvaluateIdleTransition(idleTime As TimeSpan) As String
        ' Six idle minutes while Online propose Away and set the flag. The same idle time while
        ' Busy proposes nothing.
        If idleTime >= TimeSpan.FromMinutes(5) AndAlso CurrentStatus.Equals(Online, StringComparison.OrdinalIgnoreCase) Then
            automaticAway = True
            Return Away
        End If
        ' Ten idle seconds after an automatic Away propose Online. An Away set by hand leaves the
        ' flag False, so it is kept.
        If idleTime < TimeSpan.FromSeconds(45) AndAlso automaticAway AndAlso CurrentStatus.Equals(Away, StringComparison.OrdinalIgnoreCase) Then
            automaticAway = False
            Return Online
        End If
        Return Nothing
    End Function

    Public Function GetStatus(userCode As String) As String
        Dim status As String = Nothing
        ' Unknown users and blank entries read as Offline, and stored values are normalized again
        ' on the way out.
        If Not Statuses.TryGetValue(If(userCode, String.Empty), status) OrElse String.IsNullOrWhiteSpace(status) Then Return Offline
        Return Normalize(status)
    End Function

    Public Function GetDisplayText(userCode As String) As String
        Dim status = GetStatus(userCode)
        Dim text = DisplayName(status)
        Dim custom As String = Nothing
        If CustomStatuses.TryGetValue(If(userCode, String.Empty), custom) AndAlso Not String.IsNullOrWhiteSpace(custom) Then text &= " · " & custom
        Dim lastSeen As DateTime? = Nothing
        ' The last-seen time is shown only for Offline users, as day.month.year and 24-hour time.
        If status = Offline AndAlso LastSeenValues.TryGetValue(If(userCode, String.Empty), lastSeen) AndAlso lastSeen.HasValue Then
            text &= " · Son çevrimdışı " & lastSeen.Value.ToString("dd.MM.yyyy HH:mm")
        End If
        Return text
    End Function

    Public Function GetIcon(userCode As String) As String
        Select Case GetStatus(userCode)
            Case Online
                Return "🟢"
            Case Busy
                Return "🔴"
            Case Away
                Return "🟡"
            Case Else
                ' Every other status after normalization, which means Offline, gets the blue
                ' marker.
                Return "🔵"
        End Select
    End Function

    Public Shared Function DisplayName(statusCode As String) As String
        Select Case Normalize(statusCode)
            Case Online
                Return "Çevrimiçi"
            Case Busy
                Return "Meşgul"
            Case Away
                Return "Dışarıda"
            Case Else
                Return "Çevrimdışı"
        End Select
    End Function

    Private Shared Function Normalize(statusCode As String) As String
        ' Invariant upper-casing keeps "i" mapping to "I" under any culture, so " cevrimici "
        ' still matches CEVRIMICI.
        Dim normalized = (If(statusCode, String.Empty)).Trim().ToUpperInvariant()
        Select Case normalized
            Case Online, Offline, Busy, Away
                Return normalized
            Case Else
                Return Offline
        End Select
    End Function
End Class
