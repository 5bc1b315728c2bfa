' Manages the window of chat messages rendered in flowMessage and the paging of conversation
' history. Message bubbles are found by an Integer Tag holding the message id, while other
' controls carry non-Integer tags. Wheel, scroll and mouse-up events all go through
' ScheduleHistoryScrollEvaluation, which posts one deferred check. That check either shifts the
' per-conversation RenderSkip held by gecmisDurumServisi and re-renders through
' lstusers_SelectedIndexChanged, or sends an older-page request through RequestHistoryPage.
' CompleteHistoryPage then records the page outcome and re-renders the active conversation. The
' flags historyViewportRestoring, historyWindowShiftInProgress and bulkRenderingMessages block
' these checks while the view is being rebuilt or repositioned, so a re-render cannot start
' another one.
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices
Imports DevExpress.Utils
Imports DevExpress.Utils.HtmlImages
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraPdfViewer
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraSpreadsheet.API.Native
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.Spreadsheet
Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Removes message controls in control order until no more than MaximumRenderedMessages remain,
    ''' and recounts on every pass. For example, with a limit of 200 and 203 Integer-tagged
    ''' controls, three passes each remove the first tagged control.
    ''' </summary>
    Private Sub TrimRenderedMessageControls()
        If flowMessage Is Nothing Then
            Return
        End If
        Do While flowMessage.Controls.OfType(Of Control)().Count(Function(control) TypeOf control.Tag Is Integer) > MaximumRenderedMessages
            Dim controlToRemove = flowMessage.Controls.OfType(Of Control)().FirstOrDefault(Function(control) TypeOf control.Tag Is Integer)
            If controlToRemove Is Nothing Then
                Return
            End If
            flowMessage.Controls.Remove(controlToRemove)
            controlToRemove.Dispose()

            ' After each removal, disposes any controls without an Integer Tag at the head of the
            ' panel, so that the panel starts with a message control again.
            Do While flowMessage.Controls.Count > 0 AndAlso Not (TypeOf flowMessage.Controls(0).Tag Is Integer)
                Dim leading = flowMessage.Controls(0)
                flowMessage.Controls.RemoveAt(0)
                leading.Dispose()
            Loop
        Loop
    End Sub

    ''' <summary>
    ''' Copies the controls to an array before Clear so they can still be disposed after detaching.
    ''' emptyConversationContent is detached but not disposed, because the form keeps it in a field.
    ''' </summary>
    Private Sub ClearRenderedMessageControls()
        If flowMessage Is Nothing OrElse flowMessage.IsDisposed Then
            Return
        End If

        Dim removedControls = flowMessage.Controls.OfType(Of Control)().ToArray()
        flowMessage.Controls.Clear()
        For Each control In removedControls
            If Not Object.ReferenceEquals(control, emptyConversationContent) Then
                control.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces everything in the panel with a single centred placeholder label. Its width is the
    ''' client width minus 80 but never below 260, so a 500 px panel gives 420 and a 300 px panel
    ''' gives 260. Its string Tag keeps it out of every Integer-Tag message count and lookup in this
    ''' file.
    ''' </summary>
    Private Sub ShowHistoryLoadingState()
        ClearRenderedMessageControls()
        Dim loadingLabel As New LabelControl With {
            .Text = "Mesajlar yükleniyor...",
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Height = 42,
            .Width = Math.Max(260, flowMessage.ClientSize.Width - 80),
            .Margin = New Padding(10, 28, 10, 0),
            .Tag = "HISTORY_LOADING"
        }
        loadingLabel.Appearance.TextOptions.HAlignment = HorzAlignment.Center
        loadingLabel.Appearance.TextOptions.VAlignment = VertAlignment.Center
        loadingLabel.Appearance.ForeColor = Color.FromArgb(100, 116, 139)
        loadingLabel.Appearance.Font = New Font("Segoe UI", 9.5!, FontStyle.Regular)
        loadingLabel.Appearance.Options.UseForeColor = True
        loadingLabel.Appearance.Options.UseFont = True
        flowMessage.Controls.Add(loadingLabel)
    End Sub

    ''' <summary>
    ''' Only updates messages that the current user (kullaniciAdim) sent, and only when their bubble
    ''' is rendered and bound to a MessageBubbleViewModel. Read status wins over delivered, and
    ''' delivered wins over sent. A group message (alici starting with GRP_) counts as read as soon
    ''' as okuyanlar has any entry, even when okundu is False. RefreshDataContext makes the HTML
    ''' bubble redraw with the new text and CSS class.
    ''' </summary>
    Private Sub UpdateRenderedReadReceipt(message As Mesaj)
        If message Is Nothing OrElse flowMessage Is Nothing OrElse Not message.gonderen.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        Dim htmlControl = flowMessage.Controls.OfType(Of HtmlContentControl)().FirstOrDefault(Function(control) Object.Equals(control.Tag, message.mesajid))
        If htmlControl Is Nothing Then
            Return
        End If

        Dim viewModel = TryCast(htmlControl.DataContext, MessageBubbleViewModel)
        If viewModel Is Nothing Then
            Return
        End If

        Dim isGroupMessage = Not String.IsNullOrEmpty(message.alici) AndAlso message.alici.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase)
        Dim isSeen = message.okundu OrElse (isGroupMessage AndAlso message.okuyanlar IsNot Nothing AndAlso message.okuyanlar.Count > 0)
        viewModel.Status = If(isSeen, "✓✓ Okundu", If(message.teslimedildi, "✓✓ Teslim edildi", "✓ Gönderildi"))
        viewModel.StatusClass = If(isSeen, "seen", If(message.teslimedildi, "delivered", "sent"))
        htmlControl.RefreshDataContext()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the id is not in messagesById.
    ''' </summary>
    Private Function GetCachedMessage(messageId As Integer) As Mesaj
        Dim message As Mesaj = Nothing
        Return If(messagesById.TryGetValue(messageId, message), message, Nothing)
    End Function

    Private Function GetGecmisSayfaDurumu(target As String) As GecmisSayfaDurumu
        Return gecmisDurumServisi.GetState(target)
    End Function

    ''' <summary>
    ''' For a GRP_ target, any message addressed to that group belongs to it. For a direct target,
    ''' the message must go in either direction between the target and kullaniciAdim. All
    ''' comparisons ignore case, and a null message or an empty target never matches.
    ''' </summary>
    Private Function IsMessageInConversation(message As Mesaj, target As String) As Boolean
        If message Is Nothing OrElse String.IsNullOrEmpty(target) Then
            Return False
        End If

        If target.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
            Return String.Equals(message.alici, target, StringComparison.OrdinalIgnoreCase)
        End If

        Return (String.Equals(message.gonderen, target, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(message.alici, kullaniciAdim, StringComparison.OrdinalIgnoreCase)) OrElse
            (String.Equals(message.gonderen, kullaniciAdim, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(message.alici, target, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function IsActiveMessageRendered(messageId As Integer) As Boolean
        Return flowMessage IsNot Nothing AndAlso flowMessage.Controls.OfType(Of Control)().Any(Function(control) Object.Equals(control.Tag, messageId))
    End Function

    ''' <summary>
    ''' Applies the same membership rule as IsMessageInConversation to raw sender and recipient
    ''' codes, checked against aktifsohbetkullanicisi. A blank active target means no conversation
    ''' is active.
    ''' </summary>
    Private Function IsActiveConversation(senderCode As String, recipientCode As String) As Boolean
        Dim activeConversationTarget = aktifsohbetkullanicisi
        If String.IsNullOrWhiteSpace(activeConversationTarget) Then
            Return False
        End If

        If activeConversationTarget.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
            Return String.Equals(recipientCode, activeConversationTarget, StringComparison.OrdinalIgnoreCase)
        End If

        Return (String.Equals(senderCode, kullaniciAdim, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(recipientCode, activeConversationTarget, StringComparison.OrdinalIgnoreCase)) OrElse
            (String.Equals(senderCode, activeConversationTarget, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(recipientCode, kullaniciAdim, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Besides being the active conversation, the form must be shown and not minimized. As an MDI
    ''' child, the parent must hold focus and have this form as its active child. Otherwise this
    ''' form itself must be the application's active form.
    ''' </summary>
    Private Function IsConversationVisibleToUser(senderCode As String, recipientCode As String) As Boolean
        If Not IsActiveConversation(senderCode, recipientCode) OrElse Not Visible OrElse WindowState = FormWindowState.Minimized Then
            Return False
        End If

        If MdiParent IsNot Nothing Then
            Return Not MdiParent.IsDisposed AndAlso MdiParent.ContainsFocus AndAlso Object.ReferenceEquals(MdiParent.ActiveMdiChild, Me)
        End If

        Return ContainsFocus AndAlso Object.ReferenceEquals(Form.ActiveForm, Me)
    End Function

    ''' <summary>
    ''' Builds a hidden overlay panel inside conversation that is shown while older pages load.
    ''' Relaxed delegate conversion lets the parameterless PositionHistoryLoadingIndicator serve as
    ''' the Resize handler for both conversation and flowMessage.
    ''' </summary>
    Private Sub BuildHistoryLoadingIndicator()
        If conversation Is Nothing OrElse flowMessage Is Nothing Then
            Return
        End If

        historyLoadingIndicator = New PanelControl With {
            .Size = New Size(230, 34),
            .Visible = False,
            .BorderStyle = BorderStyles.Simple,
            .BackColor = Color.White
        }
        historyLoadingIndicator.Appearance.BorderColor = Color.FromArgb(218, 226, 236)
        historyLoadingIndicator.Appearance.Options.UseBorderColor = True
        historyLoadingIndicator.Appearance.BackColor = Color.White
        historyLoadingIndicator.Appearance.Options.UseBackColor = True

        historyLoadingIndicatorLabel = New LabelControl With {
            .Text = "Eski mesajlar yükleniyor...",
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Dock = DockStyle.Fill
        }
        historyLoadingIndicatorLabel.Appearance.Font = New Font("Segoe UI Semibold", 8.8!, FontStyle.Regular)
        historyLoadingIndicatorLabel.Appearance.ForeColor = Color.FromArgb(71, 85, 105)
        historyLoadingIndicatorLabel.Appearance.Options.UseFont = True
        historyLoadingIndicatorLabel.Appearance.Options.UseForeColor = True
        historyLoadingIndicatorLabel.Appearance.TextOptions.HAlignment = HorzAlignment.Center
        historyLoadingIndicatorLabel.Appearance.TextOptions.VAlignment = VertAlignment.Center

        historyLoadingIndicator.Controls.Add(historyLoadingIndicatorLabel)
        conversation.Controls.Add(historyLoadingIndicator)
        historyLoadingIndicator.BringToFront()
        PositionHistoryLoadingIndicator()

        AddHandler conversation.Resize, AddressOf PositionHistoryLoadingIndicator
        AddHandler flowMessage.Resize, AddressOf PositionHistoryLoadingIndicator
    End Sub

    ''' <summary>
    ''' Centres the indicator over flowMessage with at least 8 px from its left edge, and places it
    ''' 10 px below its top. For example, a client width of 500 and an indicator width of 230 give a
    ''' left offset of 135. A client width of 200 gives -15, which is raised to 8.
    ''' </summary>
    Private Sub PositionHistoryLoadingIndicator()
        If historyLoadingIndicator Is Nothing OrElse historyLoadingIndicator.IsDisposed OrElse flowMessage Is Nothing OrElse flowMessage.IsDisposed Then
            Return
        End If

        historyLoadingIndicator.Left = flowMessage.Left + Math.Max(8, (flowMessage.ClientSize.Width - historyLoadingIndicator.Width) \ 2)
        historyLoadingIndicator.Top = flowMessage.Top + 10
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread. Showing the indicator records which target it belongs to. A hide
    ''' request only takes effect when its target matches the recorded one, ignoring case, or when
    ''' either is blank. So a late reply for conversation X leaves visible an indicator that was
    ''' shown for conversation Y.
    ''' </summary>
    Private Sub SetHistoryLoadingIndicator(visible As Boolean, Optional target As String = Nothing)
        If historyLoadingIndicator Is Nothing OrElse historyLoadingIndicator.IsDisposed Then
            Return
        End If

        If InvokeRequired Then
            BeginInvoke(New Action(Of Boolean, String)(AddressOf SetHistoryLoadingIndicator), visible, target)
            Return
        End If

        If visible Then
            historyLoadingIndicatorTarget = If(target, String.Empty).Trim()
            PositionHistoryLoadingIndicator()
            historyLoadingIndicator.Visible = True
            historyLoadingIndicator.BringToFront()
            Return
        End If

        If Not String.IsNullOrWhiteSpace(target) AndAlso
           Not String.IsNullOrWhiteSpace(historyLoadingIndicatorTarget) AndAlso
           Not String.Equals(target, historyLoadingIndicatorTarget, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        historyLoadingIndicator.Visible = False
        historyLoadingIndicatorTarget = Nothing
    End Sub

    ''' <summary>
    ''' Falls back to AutoScrollPosition if reading VerticalScroll throws. WinForms reports that
    ''' position's Y as negative, so it is negated. The result is never below 0.
    ''' </summary>
    Private Function CurrentConversationScrollValue() As Integer
        If flowMessage Is Nothing OrElse flowMessage.IsDisposed Then
            Return 0
        End If

        Try
            Return Math.Max(0, flowMessage.VerticalScroll.Value)
        Catch
            Return Math.Max(0, -flowMessage.AutoScrollPosition.Y)
        End Try
    End Function

    ''' <summary>
    ''' Takes the larger of two estimates of the furthest reachable scroll value. For example,
    ''' Maximum 1000 and LargeChange 300 give 701, while a content height of 1200 in a 400 px
    ''' viewport gives 800, so 800 is returned.
    ''' </summary>
    Private Function CurrentConversationMaximumScroll() As Integer
        If flowMessage Is Nothing OrElse flowMessage.IsDisposed Then
            Return 0
        End If

        Try
            Dim scrollbarMaximum As Integer = Math.Max(0, flowMessage.VerticalScroll.Maximum - flowMessage.VerticalScroll.LargeChange + 1)
            Dim layoutMaximum As Integer = Math.Max(0, flowMessage.AutoScrollMinSize.Height - flowMessage.ClientSize.Height)
            Return Math.Max(scrollbarMaximum, layoutMaximum)
        Catch
            Return Math.Max(0, flowMessage.AutoScrollMinSize.Height - flowMessage.ClientSize.Height)
        End Try
    End Function

    ''' <summary>
    ''' Picks the message control with the smallest Y among those at least partly inside the
    ''' viewport, which is the topmost visible bubble. Its Y may be negative when the bubble is cut
    ''' off at the top. Positions are converted through screen coordinates into flowMessage client
    ''' coordinates. Both outputs stay 0 when nothing is visible.
    ''' </summary>
    Private Sub CaptureConversationViewportAnchor(ByRef messageId As Integer, ByRef viewportTop As Integer)
        messageId = 0
        viewportTop = 0
        If flowMessage Is Nothing OrElse flowMessage.IsDisposed OrElse Not flowMessage.IsHandleCreated Then
            Return
        End If

        Dim viewportBottom As Integer = flowMessage.ClientSize.Height
        Dim bestControl As Control = Nothing
        Dim bestOffset As Integer = Integer.MaxValue
        For Each candidate In flowMessage.Controls.OfType(Of Control)().Where(Function(item) TypeOf item.Tag Is Integer)
            Try
                Dim clientLocation = flowMessage.PointToClient(candidate.PointToScreen(Point.Empty))
                ' Skips controls that lie wholly above the viewport (bottom at or above 0) or
                ' wholly below it.
                If clientLocation.Y + candidate.Height <= 0 OrElse clientLocation.Y >= viewportBottom Then
                    Continue For
                End If

                If clientLocation.Y < bestOffset Then
                    bestOffset = clientLocation.Y
                    bestControl = candidate
                End If
            Catch
            End Try
        Next

        If bestControl Is Nothing Then
            Return
        End If

        messageId = CInt(bestControl.Tag)
        viewportTop = bestOffset
    End Sub

    ''' <summary>
    ''' Scrolls so that the anchored message returns to the same client offset it had when captured.
    ''' For example, an anchor captured at -20 that now sits at 1480 with scroll 0 gives a target of
    ''' 1500, which is then clamped to the maximum scroll. A messageId of 0 means no anchor was
    ''' captured. Layout is forced first so that positions are current, and any failure leaves the
    ''' scroll untouched.
    ''' </summary>
    Private Sub RestoreConversationViewportAnchor(messageId As Integer, viewportTop As Integer)
        If messageId <= 0 OrElse flowMessage Is Nothing OrElse flowMessage.IsDisposed OrElse Not flowMessage.IsHandleCreated Then
            Return
        End If

        Try
            flowMessage.PerformLayout()
            Dim targetControl = flowMessage.Controls.OfType(Of Control)().FirstOrDefault(Function(control) Object.Equals(control.Tag, messageId))
            If targetControl Is Nothing Then
                Return
            End If

            Dim newTop As Integer = flowMessage.PointToClient(targetControl.PointToScreen(Point.Empty)).Y
            Dim currentScroll As Integer = CurrentConversationScrollValue()
            Dim targetScroll As Integer = currentScroll + (newTop - viewportTop)
            targetScroll = Math.Max(0, Math.Min(targetScroll, CurrentConversationMaximumScroll()))
            flowMessage.AutoScrollPosition = New Point(0, targetScroll)
            flowMessage.PerformLayout()
            flowMessage.Invalidate()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' For an older page, the request carries the smallest rendered message id as its boundary, or
    ''' 0 when nothing is rendered. gecmisDurumServisi can refuse to start the request, and when it
    ''' accepts it supplies the version that is embedded in the command. The write has an empty
    ''' completion callback, so nothing here waits for the reply.
    ''' </summary>
    Private Sub RequestHistoryPage(target As String, older As Boolean)
        If writer Is Nothing OrElse String.IsNullOrWhiteSpace(target) Then
            Return
        End If

        Dim oldestMessageId As Integer = 0
        If older Then
            oldestMessageId = flowMessage.Controls.OfType(Of Control)().Where(Function(control) TypeOf control.Tag Is Integer).Select(Function(control) CInt(control.Tag)).DefaultIfEmpty(0).Min()
        End If

        Dim requestVersion As Integer
        If Not gecmisDurumServisi.TryBeginRequest(target, older, oldestMessageId, Date.UtcNow, requestVersion) Then
            Return
        End If

        If older Then
            SetHistoryLoadingIndicator(True, target)
        End If

        Dim gecmisKomutu As String = SohbetSecimServisi.GecmisKomutuOlustur(target, requestVersion, HistoryPageSize)
        QueueProtocolWrite(gecmisKomutu, True,
            Sub()
            End Sub, Nothing)
    End Sub

    ''' <summary>
    ''' Runs only when the view is near the top, no re-render is in progress, and the target's state
    ''' is initialized and not already loading. maximumRenderSkip is the number of loaded messages
    ''' beyond the render limit. With 450 loaded messages and a limit of 200, it is 250.
    ''' </summary>
    Private Sub TryShowOlderHistory()
        If historyViewportRestoring OrElse historyWindowShiftInProgress OrElse bulkRenderingMessages OrElse flowMessage Is Nothing OrElse flowMessage.IsDisposed OrElse String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) OrElse CurrentConversationScrollValue() > HistoryLoadThreshold Then
            Return
        End If

        Dim target = aktifsohbetkullanicisi
        Dim state = GetGecmisSayfaDurumu(target)
        If Not state.Initialized OrElse state.Loading Then
            Return
        End If

        Dim loadedMessageCount As Integer = tumMesajgecmisi.Where(Function(message) IsMessageInConversation(message, target)).Count()
        Dim maximumRenderSkip As Integer = Math.Max(0, loadedMessageCount - MaximumRenderedMessages)

        ' With nothing left on the server and the window already at its oldest position, only the
        ' view is pinned to the top.
        If Not state.HasMore AndAlso state.RenderSkip >= maximumRenderSkip Then
            SnapConversationToAbsoluteTop()
            Return
        End If

        ' Cached older messages exist, so the window shifts by one page without a request. For
        ' example, with skip 230, page size 50 and a maximum of 250, the new skip is 250. At the
        ' next check the skip equals the maximum, so the server request below is used instead.
        ' Try/Finally clears the shift flag even if the re-render throws.
        If state.RenderSkip < maximumRenderSkip Then
            historyWindowShiftInProgress = True
            preserveViewportOnNextRefresh = True
            Try
                state.RenderSkip = Math.Min(maximumRenderSkip, state.RenderSkip + HistoryPageSize)
                lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)
            Finally
                historyWindowShiftInProgress = False
            End Try
            Return
        End If

        If state.HasMore Then
            RequestHistoryPage(target, True)
        End If
    End Sub

    ''' <summary>
    ''' historyViewportRestoring is held during the snap so that the scroll events it raises are
    ''' ignored by FlowMessage_Scroll and do not schedule further loads.
    ''' </summary>
    Private Sub SnapConversationToAbsoluteTop()
        If flowMessage Is Nothing OrElse flowMessage.IsDisposed Then
            Return
        End If

        conversationScrollRequestVersion += 1
        historyViewportRestoring = True
        Try
            flowMessage.SnapToLogicalTop()
        Finally
            historyViewportRestoring = False
        End Try
    End Sub

    ''' <summary>
    ''' The newer-side counterpart of TryShowOlderHistory. Lowering RenderSkip moves the window back
    ''' toward the newest messages, but only when the view is within HistoryLoadThreshold of the
    ''' bottom. It uses loaded messages only and sends no request. For example, skip 30 with page
    ''' size 50 becomes 0.
    ''' </summary>
    Private Sub TryShowNewerCachedHistory()
        If historyViewportRestoring OrElse historyWindowShiftInProgress OrElse bulkRenderingMessages OrElse flowMessage Is Nothing OrElse flowMessage.IsDisposed OrElse String.IsNullOrWhiteSpace(aktifsohbetkullanicisi) Then
            Return
        End If

        Dim target = aktifsohbetkullanicisi
        Dim state = GetGecmisSayfaDurumu(target)
        If state.RenderSkip <= 0 Then
            Return
        End If

        Dim distanceFromBottom As Integer = CurrentConversationMaximumScroll() - CurrentConversationScrollValue()
        If distanceFromBottom > HistoryLoadThreshold Then
            Return
        End If

        historyWindowShiftInProgress = True
        preserveViewportOnNextRefresh = True
        Try
            state.RenderSkip = Math.Max(0, state.RenderSkip - HistoryPageSize)
            lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)
        Finally
            historyWindowShiftInProgress = False
        End Try
    End Sub

    ''' <summary>
    ''' A positive wheel delta means scrolling up toward older messages. A zero delta schedules
    ''' nothing.
    ''' </summary>
    Private Sub FlowMessage_MouseWheel(sender As Object, e As MouseEventArgs)
        If e.Delta > 0 Then
            ScheduleHistoryScrollEvaluation(True)
        ElseIf e.Delta < 0 Then
            ScheduleHistoryScrollEvaluation(False)
        End If
    End Sub

    ''' <summary>
    ''' Decides by position rather than direction, for example after a drag of the scrollbar ends.
    ''' Near the top it checks for older history. Anywhere else it runs the newer check, which
    ''' returns early unless the view is near the bottom.
    ''' </summary>
    Private Sub FlowMessage_MouseUp(sender As Object, e As MouseEventArgs)
        If CurrentConversationScrollValue() <= HistoryLoadThreshold Then
            ScheduleHistoryScrollEvaluation(True)
        Else
            ScheduleHistoryScrollEvaluation(False)
        End If
    End Sub

    ''' <summary>
    ''' Direction comes from the value change or from the scroll event type. An upward scroll only
    ''' counts once it reaches HistoryLoadThreshold or less. A downward scroll always schedules a
    ''' check, because TryShowNewerCachedHistory measures the distance from the bottom itself.
    ''' </summary>
    Private Sub FlowMessage_Scroll(sender As Object, e As XtraScrollEventArgs)
        If historyViewportRestoring OrElse historyWindowShiftInProgress OrElse bulkRenderingMessages OrElse flowMessage Is Nothing OrElse flowMessage.IsDisposed OrElse Not flowMessage.Visible Then
            Return
        End If

        Dim isScrollingUp = e.NewValue < e.OldValue OrElse e.Type = ScrollEventType.First OrElse e.Type = ScrollEventType.SmallDecrement OrElse e.Type = ScrollEventType.LargeDecrement
        Dim isScrollingDown = e.NewValue > e.OldValue OrElse e.Type = ScrollEventType.Last OrElse e.Type = ScrollEventType.SmallIncrement OrElse e.Type = ScrollEventType.LargeIncrement
        If isScrollingUp AndAlso e.NewValue <= HistoryLoadThreshold Then
            ScheduleHistoryScrollEvaluation(True)
            Return
        End If

        If isScrollingDown Then
            ScheduleHistoryScrollEvaluation(False)
        End If
    End Sub

    ''' <summary>
    ''' Coalesces bursts of events: while a check is pending, later calls are dropped, so the first
    ''' call's direction wins. BeginInvoke runs the check after the current message handling, and it
    ''' needs a live window handle.
    ''' </summary>
    Private Sub ScheduleHistoryScrollEvaluation(loadOlder As Boolean)
        If historyScrollEvaluationPending OrElse IsDisposed OrElse Not IsHandleCreated Then
            Return
        End If

        historyScrollEvaluationPending = True
        BeginInvoke(New Action(
            Sub()
                historyScrollEvaluationPending = False
                If loadOlder Then
                    TryShowOlderHistory()
                Else
                    TryShowNewerCachedHistory()
                End If
            End Sub))
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread, then hides the indicator only if it belongs to this target. The
    ''' page outcome is recorded even when the user has switched to another conversation, but only
    ''' the active conversation is re-rendered. A positive renderSkipAdjustment from CompletePage
    ''' marks the refresh as needing to preserve the viewport.
    ''' </summary>
    Private Sub CompleteHistoryPage(target As String, hasMore As Boolean, oldestMessageId As Integer)
        If InvokeRequired Then
            BeginInvoke(New Action(Of String, Boolean, Integer)(AddressOf CompleteHistoryPage), target, hasMore, oldestMessageId)
            Return
        End If

        SetHistoryLoadingIndicator(False, target)

        Dim existingMessageCount As Integer = tumMesajgecmisi.Where(Function(message) IsMessageInConversation(message, target)).Count()
        Dim renderSkipAdjustment As Integer = gecmisDurumServisi.CompletePage(
            target,
            hasMore,
            oldestMessageId,
            existingMessageCount,
            MaximumRenderedMessages)

        If Not String.Equals(aktifsohbetkullanicisi, target, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        If renderSkipAdjustment > 0 Then
            preserveViewportOnNextRefresh = True
        End If
        lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)

        ' A reply navigation that was waiting on this conversation's history continues after the
        ' re-render, posted so that it runs once the current handling completes.
        If pendingReplyNavigationMessageId > 0 AndAlso String.Equals(pendingReplyNavigationTarget, target, StringComparison.OrdinalIgnoreCase) Then
            BeginInvoke(New Action(AddressOf ContinueReplyMessageNavigation))
        End If
    End Sub
End Class
