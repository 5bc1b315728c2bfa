Imports System.Collections.Generic

''' <summary>
''' Bir sohbet hedefinin geçmiş sayfalama durumunu tutar.
''' </summary>
Friend NotInheritable Class GecmisSayfaDurumu

    Public Property Initialized As Boolean
    Public Property Loading As Boolean
    Public Property HasMore As Boolean
    Public Property OldestMessageId As Integer
    Public Property RenderSkip As Integer
    Public Property AnchorMessageId As Integer
    Public Property RequestStartedUtc As Date?
    Public Property RetryCount As Integer
End Class

''' <summary>
''' UI'den bağımsız olan geçmiş yükleme kurallarını test edilebilir şekilde yönetir.
''' </summary>
Friend NotInheritable Class SohbetGecmisDurumServisi

    ''' <summary>
    ''' Keys ignore case, so "Genel" and "genel" share one state. Entries are created on first use
    ''' and never removed.
    ''' </summary>
    Private ReadOnly states As New Dictionary(Of String, GecmisSayfaDurumu)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly requestTimeout As TimeSpan
    Private currentReceivingTarget As String

    Public Sub New(ByVal requestTimeoutSeconds As Integer)
        ' The timeout is clamped to at least one second, so 0 or a negative value becomes 1 s.
        requestTimeout = TimeSpan.FromSeconds(Math.Max(1, requestTimeoutSeconds))
    End Sub

    Public ReadOnly Property IsReceiving As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(currentReceivingTarget)
        End Get
    End Property

    Public ReadOnly Property ReceivingTarget As String
        Get
            Return currentReceivingTarget
        End Get
    End Property

    ''' <summary>
    ''' Creates and stores an empty state the first time a target is seen, so later calls for that
    ''' target get the same shared object to mutate. A blank target throws.
    ''' </summary>
    Public Function GetState(ByVal target As String) As GecmisSayfaDurumu
        If String.IsNullOrWhiteSpace(target) Then Throw New ArgumentException("Sohbet hedefi boş olamaz.", NameOf(target))

        Dim state As GecmisSayfaDurumu = Nothing
        If Not states.TryGetValue(target, state) Then
            state = New GecmisSayfaDurumu()
            states(target) = state
        End If

        Return state
    End Function

    ''' <summary>
    ''' Because the target is trimmed, a blank or null target leaves IsReceiving false, the same as
    ''' after EndReceiving.
    ''' </summary>
    Public Sub BeginReceiving(ByVal target As String)
        currentReceivingTarget = If(target, String.Empty).Trim()
    End Sub

    Public Sub EndReceiving()
        currentReceivingTarget = Nothing
    End Sub

    ''' <summary>
    ''' Clears paging for every known target so history is reloaded from scratch after reconnecting.
    ''' The final line also creates a state for the active target if it had none.
    ''' </summary>
    Public Sub ResetForReconnect(ByVal activeTarget As String)
        EndReceiving()
        For Each state In states.Values
            state.Loading = False
            state.Initialized = False
            state.HasMore = False
            state.OldestMessageId = 0
            state.RenderSkip = 0
            state.AnchorMessageId = 0
            state.RequestStartedUtc = Nothing
            state.RetryCount = 0
        Next

        If Not String.IsNullOrWhiteSpace(activeTarget) Then GetState(activeTarget).Initialized = False
    End Sub

    ''' <summary>
    ''' With a 30 s timeout and a request stamped at t, a call at t+31 s cancels the request and
    ''' returns True, while t+29 s returns False. Idle or unstamped states are left alone.
    ''' </summary>
    Public Function ResetTimedOutRequest(ByVal target As String, ByVal utcNow As Date) As Boolean
        If String.IsNullOrWhiteSpace(target) Then Return False

        Dim state = GetState(target)
        If Not state.Loading OrElse Not state.RequestStartedUtc.HasValue Then Return False
        If utcNow - state.RequestStartedUtc.Value < requestTimeout Then Return False

        CancelRequest(target)
        Return True
    End Function

    Public Function TryBeginRequest(ByVal target As String, ByVal older As Boolean,
                                    ByVal anchorMessageId As Integer, ByVal utcNow As Date,
                                    ByRef beforeMessageId As Integer) As Boolean
        beforeMessageId = 0
        If String.IsNullOrWhiteSpace(target) Then Return False

        Dim state = GetState(target)
        If state.Loading Then
            ' A loading state with no start time counts as infinitely old, so it is always
            ' cancelled and replaced.
            Dim elapsed = If(state.RequestStartedUtc.HasValue, utcNow - state.RequestStartedUtc.Value, TimeSpan.MaxValue)
            If elapsed < requestTimeout Then Return False
            CancelRequest(target)
        End If

        ' Older pages need a completed first page with more messages remaining. Since
        ' CancelRequest clears Initialized, a request timed out just above can only be replaced by
        ' a first-page request, not an older-page one.
        If older AndAlso (Not state.Initialized OrElse Not state.HasMore) Then Return False

        state.Loading = True
        state.RequestStartedUtc = utcNow
        state.AnchorMessageId = If(older, Math.Max(0, anchorMessageId), 0)
        ' A first page asks with 0. An older page asks for messages before the oldest one already
        ' loaded.
        beforeMessageId = If(older, state.OldestMessageId, 0)
        Return True
    End Function

    ''' <summary>
    ''' Clearing Initialized forces the next load for this target to start again with a first page.
    ''' </summary>
    Public Sub CancelRequest(ByVal target As String)
        If String.IsNullOrWhiteSpace(target) Then Return

        Dim state = GetState(target)
        state.Loading = False
        state.Initialized = False
        state.RequestStartedUtc = Nothing
    End Sub

    ''' <summary>
    ''' Uses fallbackTarget when target is blank, and returns Nothing if both are blank. RetryCount
    ''' grows by one per failure and is reset only in CompletePage and ResetForReconnect.
    ''' </summary>
    Public Function FailRequest(ByVal target As String, ByVal fallbackTarget As String) As GecmisSayfaDurumu
        EndReceiving()
        Dim effectiveTarget = If(String.IsNullOrWhiteSpace(target), fallbackTarget, target)
        If String.IsNullOrWhiteSpace(effectiveTarget) Then Return Nothing

        Dim state = GetState(effectiveTarget)
        CancelRequest(effectiveTarget)
        state.RetryCount += 1
        Return state
    End Function

    Public Function CompletePage(ByVal target As String, ByVal hasMore As Boolean, ByVal oldestMessageId As Integer,
                                 ByVal loadedMessageCount As Integer, ByVal maximumRenderedMessages As Integer) As Integer
        EndReceiving()

        Dim state = GetState(target)
        state.Loading = False
        state.Initialized = True
        state.RequestStartedUtc = Nothing
        state.RetryCount = 0
        state.HasMore = hasMore

        ' A non-positive oldestMessageId keeps the previous boundary, so an empty page does not
        ' lose the paging position.
        If oldestMessageId > 0 Then state.OldestMessageId = oldestMessageId
        Dim anchorMessageId = state.AnchorMessageId
        If anchorMessageId > 0 Then
            ' Only an older-page load sets RenderSkip. Loading 250 messages with a limit of 200
            ' skips 50; a limit of 0 or less is treated as 1, which skips 249.
            state.RenderSkip = Math.Max(0, loadedMessageCount - Math.Max(1, maximumRenderedMessages))
        End If

        state.AnchorMessageId = 0
        ' The anchor set by TryBeginRequest is returned once and then cleared. A first-page
        ' completion returns 0.
        Return anchorMessageId
    End Function
End Class
