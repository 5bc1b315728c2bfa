''' <summary>
''' Builds the card a chat row shows for one poll: a header, the question, one clickable row per
''' option with its vote share, a footer with the totals, and, for the poll's owner while it is
''' open, a close button. Option clicks update selectedOptionIds. In a single-choice poll a click
''' raises OyIstendi at once. In a multi-choice poll clicks toggle the set, RefreshLocalSelection
''' repaints the rows, and the vote button then raises OyIstendi with the set. No member writes to
''' durum, so results shown change only when a new card is built from new state.
''' </summary>
Friend NotInheritable Class AnketKartiKontrolu
    Inherits DevExpress.XtraEditors.PanelControl

    Private ReadOnly durum As AnketDurumu
    Private ReadOnly benimAnketim As Boolean
    ''' <summary>
    ''' Seeded from the options whose KullaniciSecti is set. In multi-choice polls clicks toggle ids
    ''' in it; in single-choice polls each click clears it and leaves only the clicked id. The set
    ''' itself is what goes into AnketOyIstegiEventArgs.
    ''' </summary>
    Private ReadOnly selectedOptionIds As New HashSet(Of Integer)()
    Private ReadOnly optionsPanel As DxDikeyAkisPaneli
    Private ReadOnly voteButton As DevExpress.XtraEditors.SimpleButton
    ''' <summary>
    ''' Stays Nothing until the constructor assigns it. Setting Width and Height earlier in the
    ''' constructor fires OnResize while it is still unset, which is why OnResize checks it.
    ''' </summary>
    Private ReadOnly cardPanel As DevExpress.XtraEditors.PanelControl

    Friend Event OyIstendi As EventHandler(Of AnketOyIstegiEventArgs)
    Friend Event KapatIstendi As EventHandler

    Friend Sub New(pollState As AnketDurumu, mine As Boolean, displaySender As String, messageTime As DateTime, rowWidth As Integer)
        durum = pollState
        benimAnketim = mine

        Tag = pollState.MesajId
        ' The outer control is at least 470 pixels wide, even in a narrower row.
        Width = Math.Max(470, rowWidth)
        ' With 3 options on an open poll, CalculateHeight gives 102 + 150 + 90 + 26 = 368. Once
        ' the poll is closed it gives 342, because the close button is no longer added.
        Height = CalculateHeight(pollState)
        Margin = New System.Windows.Forms.Padding(0, 7, 0, 7)
        Padding = New System.Windows.Forms.Padding(0)
        BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        BackColor = System.Drawing.Color.Transparent

        ' This local shadows the field until the next line stores it. The card is 420 wide. For
        ' the user's own poll it is right-aligned: with Width 600, x = 170, the same value
        ' OnResize computes (600 - 420 - 10). Otherwise it sits at x = 10.
        Dim cardPanel = New DevExpress.XtraEditors.PanelControl With {
            .Location = New Point(If(mine, Math.Max(10, Width - 430), 10), 0),
            .Size = New System.Drawing.Size(420, Height - 2),
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple,
            .BackColor = System.Drawing.Color.White,
            .Tag = pollState.MesajId
        }
        Me.cardPanel = cardPanel
        cardPanel.Appearance.BorderColor = ArayuzTemasi.Border
        cardPanel.Appearance.Options.UseBorderColor = True

        Dim tagLabel = New DevExpress.XtraEditors.LabelControl With {
            .Text = "ANKET",
            .Location = New Point(18, 16)
        }
        tagLabel.Appearance.Font = New System.Drawing.Font("Segoe UI Semibold", 8.0!, System.Drawing.FontStyle.Bold)
        tagLabel.Appearance.ForeColor = ArayuzTemasi.Primary
        tagLabel.Appearance.Options.UseFont = True
        tagLabel.Appearance.Options.UseForeColor = True

        Dim senderLabel = New DevExpress.XtraEditors.LabelControl With {
            .Text = If(String.IsNullOrWhiteSpace(displaySender), "Anket", displaySender),
            .Location = New Point(82, 16)
        }
        senderLabel.Appearance.Font = New System.Drawing.Font("Segoe UI Semibold", 8.8!, System.Drawing.FontStyle.Bold)
        senderLabel.Appearance.ForeColor = ArayuzTemasi.TextMuted
        senderLabel.Appearance.Options.UseFont = True
        senderLabel.Appearance.Options.UseForeColor = True

        Dim questionLabel = New DevExpress.XtraEditors.LabelControl With {
            .Text = pollState.Soru,
            .Location = New Point(18, 45),
            .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical,
            .Size = New System.Drawing.Size(382, 48)
        }
        questionLabel.Appearance.Font = New System.Drawing.Font("Segoe UI Semibold", 12.0!, System.Drawing.FontStyle.Bold)
        questionLabel.Appearance.ForeColor = ArayuzTemasi.TextStrong
        questionLabel.Appearance.Options.UseFont = True
        questionLabel.Appearance.Options.UseForeColor = True

        ' Each option row is 44 high plus a 6-pixel bottom margin, so 50 pixels per option. The
        ' panel is never shorter than 70.
        Dim optionsPanel = New DxDikeyAkisPaneli With {
            .Location = New Point(16, 102),
            .Size = New System.Drawing.Size(388, Math.Max(70, pollState.Secenekler.Count * 50)),
            .BackColor = System.Drawing.Color.White,
            .AutoScroll = False
        }
        Me.optionsPanel = optionsPanel

        ' Previously chosen options go into the set before any click, so the multi-choice vote
        ' button can resend them unchanged.
        For Each [option] In pollState.Secenekler
            If [option].KullaniciSecti Then
                selectedOptionIds.Add([option].SecenekId)
            End If
            optionsPanel.Controls.Add(CreateOptionRow([option]))
        Next

        ' The footer follows the options panel. With 3 options the panel ends at 102 + 150 = 252,
        ' so footerTop = 260.
        Dim footerTop = optionsPanel.Bottom + 8
        Dim footerLabel = New DevExpress.XtraEditors.LabelControl With {
            .Text = BuildFooterText(pollState, messageTime),
            .Location = New Point(18, footerTop + 10)
        }
        footerLabel.Appearance.Font = New System.Drawing.Font("Segoe UI", 8.6!)
        footerLabel.Appearance.ForeColor = ArayuzTemasi.TextMuted
        footerLabel.Appearance.Options.UseFont = True
        footerLabel.Appearance.Options.UseForeColor = True

        ' Closed poll: the button is shown but disabled, reading "Anket kapalı". Open multi-choice
        ' poll: it is enabled even with no selection, since VoteButton_Click ignores an empty set.
        ' Open single-choice poll: it is hidden, because clicking a row votes directly.
        voteButton = New DevExpress.XtraEditors.SimpleButton With {
            .Name = "buttonAnketOyVer",
            .Text = If(pollState.Kapali, "Anket kapalı", If(pollState.CokluSecim, "Oy Ver", "Seçeneğe tıklayın")),
            .Location = New Point(286, footerTop + 2),
            .Size = New System.Drawing.Size(116, 34),
            .Enabled = Not pollState.Kapali AndAlso pollState.CokluSecim,
            .Visible = pollState.CokluSecim OrElse pollState.Kapali
        }
        voteButton.Appearance.Font = New System.Drawing.Font("Segoe UI Semibold", 9.0!, System.Drawing.FontStyle.Bold)
        voteButton.Appearance.BackColor = ArayuzTemasi.Primary
        voteButton.Appearance.ForeColor = System.Drawing.Color.White
        voteButton.Appearance.Options.UseFont = True
        voteButton.Appearance.Options.UseBackColor = True
        voteButton.Appearance.Options.UseForeColor = True
        AddHandler voteButton.Click, AddressOf VoteButton_Click

        cardPanel.Controls.Add(tagLabel)
        cardPanel.Controls.Add(senderLabel)
        cardPanel.Controls.Add(questionLabel)
        cardPanel.Controls.Add(optionsPanel)
        cardPanel.Controls.Add(footerLabel)
        cardPanel.Controls.Add(voteButton)

        ' Only the poll's owner gets a close button, and only while the poll is open. This matches
        ' the extra 26 pixels CalculateHeight adds for open polls.
        If benimAnketim AndAlso Not pollState.Kapali Then
            Dim closeButton = New DevExpress.XtraEditors.SimpleButton With {
                .Text = "Anketi kapat",
                .Location = New Point(286, footerTop + 39),
                .Size = New System.Drawing.Size(116, 28),
                .PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light,
                .AllowFocus = False
            }
            closeButton.Appearance.Font = New System.Drawing.Font("Segoe UI", 8.5!)
            closeButton.Appearance.ForeColor = ArayuzTemasi.TextMuted
            closeButton.Appearance.Options.UseFont = True
            closeButton.Appearance.Options.UseForeColor = True
            ' The control only reports the request through KapatIstendi. Closing the poll is left
            ' to whoever handles the event.
            AddHandler closeButton.Click, Sub(senderControl, args) RaiseEvent KapatIstendi(Me, EventArgs.Empty)
            cardPanel.Controls.Add(closeButton)
        End If

        Controls.Add(cardPanel)
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        If cardPanel Is Nothing Then
            Return
        End If
        ' Keeps the owner's card 10 pixels from the right edge as the row resizes, but never left
        ' of x = 10. Other cards stay at x = 10.
        cardPanel.Left = If(benimAnketim, Math.Max(10, ClientSize.Width - cardPanel.Width - 10), 10)
    End Sub

    ''' <summary>
    ''' Reads durum, so it relies on the constructor having set that field first. The option id goes
    ''' into Tag on the row and on every child control, so Option_Click can recover the id from
    ''' whichever one was clicked.
    ''' </summary>
    Private Function CreateOptionRow(optionState As AnketSecenekDurumu) As DevExpress.XtraEditors.PanelControl
        Dim row = New DevExpress.XtraEditors.PanelControl With {
            .Size = New System.Drawing.Size(370, 44),
            .Margin = New System.Windows.Forms.Padding(0, 0, 0, 6),
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple,
            .BackColor = If(optionState.KullaniciSecti, ArayuzTemasi.PrimarySoft, ArayuzTemasi.SurfaceSoft),
            .Tag = optionState.SecenekId,
            .Cursor = If(durum.Kapali, Cursors.Default, Cursors.Hand)
        }
        row.Appearance.BorderColor = If(optionState.KullaniciSecti, System.Drawing.Color.FromArgb(147, 197, 253), ArayuzTemasi.Border)
        row.Appearance.Options.UseBorderColor = True

        Dim markerLabel = New DevExpress.XtraEditors.LabelControl With {
            .Text = If(durum.CokluSecim,
                       If(optionState.KullaniciSecti, "☑", "☐"),
                       If(optionState.KullaniciSecti, "◉", "○")),
            .Location = New Point(11, 12),
            .Tag = optionState.SecenekId
        }
        markerLabel.Appearance.Font = New System.Drawing.Font("Segoe UI Symbol", 12.0!)
        markerLabel.Appearance.ForeColor = If(optionState.KullaniciSecti, ArayuzTemasi.Primary, ArayuzTemasi.TextMuted)
        markerLabel.Appearance.Options.UseFont = True
        markerLabel.Appearance.Options.UseForeColor = True

        Dim textLabel = New DevExpress.XtraEditors.LabelControl With {
            .Text = optionState.Metin,
            .Location = New Point(39, 12),
            .Tag = optionState.SecenekId
        }
        textLabel.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.6!)
        textLabel.Appearance.ForeColor = ArayuzTemasi.TextStrong
        textLabel.Appearance.Options.UseFont = True
        textLabel.Appearance.Options.UseForeColor = True

        ' Shares are computed against ToplamOy. For example, 3 of 7 votes gives 42.857, which CInt
        ' rounds to 43. With no votes every option shows 0 and the division is skipped. Because
        ' each share is rounded separately, the shares need not add up to 100.
        Dim percentage = If(durum.ToplamOy <= 0, 0, CInt(optionState.OySayisi * 100.0 / durum.ToplamOy))
        Dim countLabel = New DevExpress.XtraEditors.LabelControl With {
            .Text = percentage.ToString() & "%  ·  " & optionState.OySayisi.ToString(),
            .Location = New Point(286, 12),
            .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Horizontal,
            .Size = New System.Drawing.Size(70, 20),
            .Tag = optionState.SecenekId
        }
        countLabel.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        countLabel.Appearance.Font = New System.Drawing.Font("Segoe UI", 8.6!)
        countLabel.Appearance.ForeColor = ArayuzTemasi.TextMuted
        countLabel.Appearance.Options.UseFont = True
        countLabel.Appearance.Options.UseForeColor = True

        Dim progressBar = New DevExpress.XtraEditors.ProgressBarControl With {
            .Location = New Point(39, 35),
            .Size = New System.Drawing.Size(317, 4),
            .EditValue = percentage,
            .Tag = optionState.SecenekId
        }
        progressBar.Properties.Minimum = 0
        progressBar.Properties.Maximum = 100
        progressBar.Properties.ShowTitle = False
        progressBar.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        ' The bar is display only, so it is disabled and has no click handler.
        progressBar.Enabled = False

        ' Only the row, the marker and the text are wired. Clicks on the count label or the
        ' progress bar do nothing.
        AddHandler row.Click, AddressOf Option_Click
        AddHandler markerLabel.Click, AddressOf Option_Click
        AddHandler textLabel.Click, AddressOf Option_Click

        row.Controls.Add(markerLabel)
        row.Controls.Add(textLabel)
        row.Controls.Add(countLabel)
        row.Controls.Add(progressBar)
        Return row
    End Function

    ''' <summary>
    ''' Ignored once the poll is closed, and for any sender whose Tag does not parse as an integer
    ''' id.
    ''' </summary>
    Private Sub Option_Click(sender As Object, e As EventArgs)
        If durum.Kapali Then
            Return
        End If

        Dim clickedControl = TryCast(sender, Control)
        Dim optionId As Integer
        If clickedControl Is Nothing OrElse clickedControl.Tag Is Nothing OrElse Not Integer.TryParse(clickedControl.Tag.ToString(), optionId) Then
            Return
        End If

        ' A multi-choice click only toggles the id and repaints the rows. No vote is sent until
        ' the vote button is pressed.
        If durum.CokluSecim Then
            If selectedOptionIds.Contains(optionId) Then
                selectedOptionIds.Remove(optionId)
            Else
                selectedOptionIds.Add(optionId)
            End If
            RefreshLocalSelection()
            Return
        End If

        ' A single-choice click replaces the whole selection with the clicked option and asks for
        ' the vote straight away.
        selectedOptionIds.Clear()
        selectedOptionIds.Add(optionId)
        RaiseEvent OyIstendi(Me, New AnketOyIstegiEventArgs(durum.MesajId, selectedOptionIds))
    End Sub

    Private Sub VoteButton_Click(sender As Object, e As EventArgs)
        ' Pressing the button on a closed poll, or with nothing selected, sends nothing.
        If durum.Kapali OrElse selectedOptionIds.Count = 0 Then
            Return
        End If
        RaiseEvent OyIstendi(Me, New AnketOyIstegiEventArgs(durum.MesajId, selectedOptionIds))
    End Sub

    ''' <summary>
    ''' Repaints every option row from selectedOptionIds. It is reached only from the multi-choice
    ''' path, so it always uses the checkbox glyphs. The row's first LabelControl is taken as its
    ''' marker because CreateOptionRow adds the marker before the other labels. The vote button is
    ''' enabled only while at least one id is selected.
    ''' </summary>
    Private Sub RefreshLocalSelection()
        For Each row In optionsPanel.Controls.OfType(Of DevExpress.XtraEditors.PanelControl)()
            ' Every PanelControl in optionsPanel comes from CreateOptionRow, whose Tag holds the
            ' option id.
            Dim optionId = Convert.ToInt32(row.Tag)
            Dim selected = selectedOptionIds.Contains(optionId)
            row.BackColor = If(selected, ArayuzTemasi.PrimarySoft, ArayuzTemasi.SurfaceSoft)
            row.Appearance.BorderColor = If(selected, System.Drawing.Color.FromArgb(147, 197, 253), ArayuzTemasi.Border)

            Dim marker = row.Controls.OfType(Of DevExpress.XtraEditors.LabelControl)().FirstOrDefault()
            If marker IsNot Nothing Then
                marker.Text = If(selected, "☑", "☐")
                marker.Appearance.ForeColor = If(selected, ArayuzTemasi.Primary, ArayuzTemasi.TextMuted)
            End If
        Next

        voteButton.Enabled = selectedOptionIds.Count > 0
    End Sub

    ''' <summary>
    ''' The height is 102 for the header, 50 per option (counting at least 2, so at least 100), 90
    ''' for the footer, plus 26 while the poll is open. A Nothing state is sized as a two-option
    ''' open poll.
    ''' </summary>
    Private Shared Function CalculateHeight(state As AnketDurumu) As Integer
        Dim optionsHeight = Math.Max(70, (If(state Is Nothing, 2, Math.Max(2, state.Secenekler.Count))) * 50)
        Return 102 + optionsHeight + 90 + If(state IsNot Nothing AndAlso Not state.Kapali, 26, 0)
    End Function

    ''' <summary>
    ''' Gives a line such as "7 oy  ·  Açık  ·  Aktif  ·  14:05", with the message time in 24-hour
    ''' hours and minutes.
    ''' </summary>
    Private Shared Function BuildFooterText(state As AnketDurumu, messageTime As DateTime) As String
        Dim anonymousText = If(state.Anonim, "Anonim", "Açık")
        Dim statusText = If(state.Kapali, "Kapalı", "Aktif")
        Return state.ToplamOy.ToString() & " oy  ·  " & anonymousText & "  ·  " & statusText & "  ·  " & messageTime.ToString("HH:mm")
    End Function
End Class
