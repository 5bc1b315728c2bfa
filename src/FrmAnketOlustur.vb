' Builds a modal poll dialog in code, with a question box, a list of two to ten option rows, and
' two checkboxes for multiple choice and anonymous voting. SecenekSatiriEkle adds option rows and
' SecenekKaldir_Click removes them. Both keep optionEditors and the optionList panel in step, then
' call SecenekSatirlariniGuncelle to renumber rows and refresh the counter and button states. Each
' remove button reaches its editor through its Tag, and each editor reaches its row through its
' own Tag. The submit handler checks the trimmed input and sets DialogResult to OK only when it
' passes; the caller then reads AnketBilgisi, which applies the same trimming and blank filtering.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Friend NotInheritable Class FrmAnketOlustur

    ''' <summary>
    ''' These limits govern adding, removing, enabling buttons and validation. The footer text
    ''' states 2 and 10 as literal text, so it must be edited by hand if these values change.
    ''' </summary>
    Private Const MinimumOptionCount As Integer = 2
    Private Const MaximumOptionCount As Integer = 10
    Private Const MaximumQuestionLength As Integer = 300
    Private Const MaximumOptionLength As Integer = 140

    ''' <summary>
    ''' Holds the option editors in on-screen order. The badge numbers, prompts and counter are all
    ''' derived from positions in this list, so every row added to or removed from optionList must
    ''' also be added to or removed from here.
    ''' </summary>
    Private ReadOnly optionEditors As New List(Of TextEdit)

    ''' <summary>
    ''' Builds a new object from the live controls on each read, so it is meant to be read after the
    ''' dialog returns OK. Blank options are dropped just as in AnketiOlustur_Click. For example,
    ''' rows "A", "  ", " B " yield ["A", "B"].
    ''' </summary>
    Friend ReadOnly Property AnketBilgisi As AnketOlusturmaBilgisi
        Get
            Return New AnketOlusturmaBilgisi With {
                .Soru = txtSoru.Text.Trim(),
                .CokluSecim = chkCokluSecim.Checked,
                .Anonim = chkAnonim.Checked,
                .Secenekler = optionEditors.
                                    Select(Function(editor) editor.Text.Trim()).
                                    Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
                                    ToList()
            }
        End Get
    End Property

    ''' <summary>
    ''' Lays out every control by hand with fixed coordinates, then seeds two option rows so the
    ''' dialog opens at the minimum count. hedefAdi only feeds the subtitle text.
    ''' </summary>
    Friend Sub New(hedefAdi As String)
        Text = "Yeni Anket - Obredex Tech Chat"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False
        ClientSize = New Size(680, 700)
        BackColor = ArayuzTemasi.Canvas

        Dim header As New PanelControl With {.Dock = DockStyle.Top, .Height = 120, .BorderStyle = BorderStyles.NoBorder, .BackColor = Color.White}
        Dim headerAccent As New PanelControl With {.Dock = DockStyle.Left, .Width = 5, .BorderStyle = BorderStyles.NoBorder, .BackColor = ArayuzTemasi.Primary}
        Dim iconBadge As New PanelControl With {.Location = New Point(32, 28), .Size = New Size(64, 64), .BorderStyle = BorderStyles.NoBorder, .BackColor = ArayuzTemasi.PrimarySoft}
        Dim iconGlyph As New LabelControl With {.Text = "▤", .AutoSizeMode = LabelAutoSizeMode.None, .Location = New Point(0, 0), .Size = New Size(64, 64)}
        iconGlyph.Appearance.Font = New Font("Segoe UI Symbol", 22.0F, FontStyle.Bold)
        iconGlyph.Appearance.ForeColor = ArayuzTemasi.Primary
        iconGlyph.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        iconGlyph.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        iconGlyph.Appearance.Options.UseFont = True
        iconGlyph.Appearance.Options.UseForeColor = True
        iconBadge.Controls.Add(iconGlyph)

        Dim lblBadge As New LabelControl With {.Text = "ANKET", .AutoSizeMode = LabelAutoSizeMode.None, .Location = New Point(116, 24), .Size = New Size(62, 24)}
        lblBadge.Appearance.BackColor = ArayuzTemasi.PrimarySoft
        lblBadge.Appearance.ForeColor = ArayuzTemasi.Primary
        lblBadge.Appearance.Font = New Font("Segoe UI Semibold", 8.2F, FontStyle.Bold)
        lblBadge.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        lblBadge.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        lblBadge.Appearance.Options.UseBackColor = True
        lblBadge.Appearance.Options.UseForeColor = True
        lblBadge.Appearance.Options.UseFont = True

        Dim lblBaslik As New LabelControl With {.Text = "Yeni anket oluştur", .Location = New Point(116, 51)}
        lblBaslik.Appearance.Font = New Font("Segoe UI Semibold", 17.0F, FontStyle.Bold)
        lblBaslik.Appearance.ForeColor = ArayuzTemasi.TextStrong
        lblBaslik.Appearance.Options.UseFont = True
        lblBaslik.Appearance.Options.UseForeColor = True
        ' A null, empty or whitespace target name falls back to a generic phrase, so the subtitle
        ' never starts with a blank.
        Dim safeTarget = If(String.IsNullOrWhiteSpace(hedefAdi), "seçili sohbet", hedefAdi)
        Dim lblHedef As New LabelControl With {.Text = safeTarget & " için seçenekli bir oylama başlatın.", .Location = New Point(118, 82)}
        lblHedef.Appearance.Font = New Font("Segoe UI", 9.5F)
        lblHedef.Appearance.ForeColor = ArayuzTemasi.TextMuted
        lblHedef.Appearance.Options.UseFont = True
        lblHedef.Appearance.Options.UseForeColor = True
        header.Controls.Add(headerAccent)
        header.Controls.Add(iconBadge)
        header.Controls.Add(lblBadge)
        header.Controls.Add(lblBaslik)
        header.Controls.Add(lblHedef)

        ' The card is positioned absolutely between the docked header and footer. It spans y 138
        ' to 616, below the 120-pixel header and above the footer, which starts at 700 - 66 = 634.
        Dim contentCard As New PanelControl With {.Location = New Point(28, 138), .Size = New Size(624, 478), .BorderStyle = BorderStyles.Simple, .BackColor = Color.White}
        contentCard.Appearance.BorderColor = ArayuzTemasi.Border
        contentCard.Appearance.Options.UseBorderColor = True
        Dim lblSoruBaslik As New LabelControl With {
            .Text = "Anket sorusu",
            .Location = New Point(22, 18)
        }
        lblSoruBaslik.Appearance.Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold)
        lblSoruBaslik.Appearance.ForeColor = ArayuzTemasi.TextStrong
        lblSoruBaslik.Appearance.Options.UseFont = True
        lblSoruBaslik.Appearance.Options.UseForeColor = True

        txtSoru = New MemoEdit With {
            .Location = New Point(20, 44),
            .Size = New Size(582, 76)
        }
        ' The editor caps typed length at 300 characters. Validation later only checks that the
        ' trimmed text is not blank.
        txtSoru.Properties.MaxLength = MaximumQuestionLength
        txtSoru.Properties.NullValuePrompt = "Örn. Cuma günü ekip yemeği için hangi saat uygun?"
        txtSoru.Properties.NullValuePromptShowForEmptyValue = True
        txtSoru.Properties.Padding = New Padding(10, 9, 10, 9)
        txtSoru.Properties.Appearance.Font = New Font("Segoe UI", 10.5F)
        txtSoru.Properties.Appearance.Options.UseFont = True
        txtSoru.Properties.BorderStyle = BorderStyles.Simple

        Dim soruAyirici As New PanelControl With {.Location = New Point(20, 136), .Size = New Size(582, 1), .BorderStyle = BorderStyles.NoBorder, .BackColor = ArayuzTemasi.Border}

        Dim lblSecenekBaslik As New LabelControl With {
            .Text = "Seçenekler",
            .Location = New Point(22, 151)
        }
        lblSecenekBaslik.Appearance.Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold)
        lblSecenekBaslik.Appearance.ForeColor = ArayuzTemasi.TextStrong
        lblSecenekBaslik.Appearance.Options.UseFont = True
        lblSecenekBaslik.Appearance.Options.UseForeColor = True

        lblOptionCount = New LabelControl With {
            .Location = New Point(512, 151),
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Size = New Size(88, 20)
        }
        lblOptionCount.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        lblOptionCount.Appearance.ForeColor = ArayuzTemasi.TextMuted
        lblOptionCount.Appearance.Font = New Font("Segoe UI Semibold", 8.8F, FontStyle.Bold)
        lblOptionCount.Appearance.Options.UseForeColor = True
        lblOptionCount.Appearance.Options.UseFont = True

        ' Rows are added to this panel without explicit locations, so their placement is left to
        ' the panel's own layout. Each row is 560 wide with an 8-pixel bottom margin, inside a
        ' 582-wide, 174-high area.
        optionList = New DxDikeyAkisPaneli With {
            .Location = New Point(20, 180),
            .Size = New Size(582, 174),
            .Padding = New Padding(0),
            .BackColor = Color.White
        }

        btnSecenekEkle = New SimpleButton With {
            .Name = "buttonAnketSecenekEkle",
            .Text = "+  Seçenek ekle",
            .Location = New Point(20, 360),
            .Size = New Size(150, 36),
            .PaintStyle = PaintStyles.Light,
            .AllowFocus = False
        }
        btnSecenekEkle.Appearance.Font = New Font("Segoe UI Semibold", 9.2F, FontStyle.Bold)
        btnSecenekEkle.Appearance.ForeColor = ArayuzTemasi.Primary
        btnSecenekEkle.Appearance.Options.UseFont = True
        btnSecenekEkle.Appearance.Options.UseForeColor = True
        ' The click handler only forwards to SecenekSatiriEkle, which enforces the maximum itself.
        AddHandler btnSecenekEkle.Click, AddressOf SecenekEkle_Click

        Dim optionsSeparator As New PanelControl With {.Location = New Point(20, 405), .Size = New Size(582, 1), .BorderStyle = BorderStyles.NoBorder, .BackColor = ArayuzTemasi.Border}

        Dim lblSettings As New LabelControl With {.Text = "Oylama ayarları", .Location = New Point(22, 418)}
        lblSettings.Appearance.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        lblSettings.Appearance.ForeColor = ArayuzTemasi.TextStrong
        lblSettings.Appearance.Options.UseFont = True
        lblSettings.Appearance.Options.UseForeColor = True

        chkCokluSecim = New CheckEdit With {
            .Text = "Birden fazla seçeneğe izin ver",
            .Location = New Point(20, 442),
            .Size = New Size(282, 30),
            .BackColor = Color.FromArgb(248, 250, 252)
        }
        chkCokluSecim.Properties.Appearance.Font = New Font("Segoe UI", 9.6F)
        chkCokluSecim.Properties.Appearance.ForeColor = ArayuzTemasi.TextStrong
        chkCokluSecim.Properties.Appearance.BackColor = Color.FromArgb(248, 250, 252)
        chkCokluSecim.Properties.Appearance.Options.UseFont = True
        chkCokluSecim.Properties.Appearance.Options.UseForeColor = True
        chkCokluSecim.Properties.Appearance.Options.UseBackColor = True

        chkAnonim = New CheckEdit With {
            .Text = "Oy verenleri anonim tut",
            .Location = New Point(320, 442),
            .Size = New Size(282, 30),
            .BackColor = Color.FromArgb(248, 250, 252)
        }
        chkAnonim.Properties.Appearance.Font = New Font("Segoe UI", 9.6F)
        chkAnonim.Properties.Appearance.ForeColor = ArayuzTemasi.TextStrong
        chkAnonim.Properties.Appearance.BackColor = Color.FromArgb(248, 250, 252)
        chkAnonim.Properties.Appearance.Options.UseFont = True
        chkAnonim.Properties.Appearance.Options.UseForeColor = True
        chkAnonim.Properties.Appearance.Options.UseBackColor = True

        contentCard.Controls.Add(lblSoruBaslik)
        contentCard.Controls.Add(txtSoru)
        contentCard.Controls.Add(soruAyirici)
        contentCard.Controls.Add(lblSecenekBaslik)
        contentCard.Controls.Add(lblOptionCount)
        contentCard.Controls.Add(optionList)
        contentCard.Controls.Add(btnSecenekEkle)
        contentCard.Controls.Add(optionsSeparator)
        contentCard.Controls.Add(lblSettings)
        contentCard.Controls.Add(chkCokluSecim)
        contentCard.Controls.Add(chkAnonim)

        Dim footer As New PanelControl With {.Dock = DockStyle.Bottom, .Height = 66, .BorderStyle = BorderStyles.NoBorder, .BackColor = Color.White}
        Dim footerTop As New PanelControl With {.Dock = DockStyle.Top, .Height = 1, .BorderStyle = BorderStyles.NoBorder, .BackColor = ArayuzTemasi.Border}
        ' Hard-coded text; it repeats MinimumOptionCount and MaximumOptionCount rather than
        ' reading them.
        Dim lblFooterNote As New LabelControl With {.Text = "En az 2, en fazla 10 seçenek ekleyebilirsiniz.", .Location = New Point(30, 25)}
        lblFooterNote.Appearance.Font = New Font("Segoe UI", 8.8F)
        lblFooterNote.Appearance.ForeColor = ArayuzTemasi.TextMuted
        lblFooterNote.Appearance.Options.UseFont = True
        lblFooterNote.Appearance.Options.UseForeColor = True

        ' The Cancel DialogResult closes the form with Cancel without any handler. The submit
        ' button below has no DialogResult, so it closes the form only through AnketiOlustur_Click
        ' after validation passes.
        Dim btnVazgec As New SimpleButton With {.Name = "buttonAnketVazgec", .Text = "Vazgeç", .Location = New Point(432, 12), .Size = New Size(100, 42), .DialogResult = DialogResult.Cancel}
        btnOlustur = New SimpleButton With {.Name = "buttonAnketOlustur", .Text = "Anketi Gönder", .Location = New Point(544, 12), .Size = New Size(108, 42)}
        AddHandler btnOlustur.Click, AddressOf AnketiOlustur_Click
        footer.Controls.Add(footerTop)
        footer.Controls.Add(lblFooterNote)
        footer.Controls.Add(btnVazgec)
        footer.Controls.Add(btnOlustur)

        ' Header and footer are docked; the card is not docked and relies on its fixed location to
        ' sit between them.
        Controls.Add(contentCard)
        Controls.Add(footer)
        Controls.Add(header)

        ' Enter and Escape map to submit and cancel, so Enter runs the same validation as clicking
        ' the button.
        AcceptButton = btnOlustur
        CancelButton = btnVazgec

        ' Called twice to start at MinimumOptionCount rows. Each call also refreshes numbering,
        ' the counter and the remove-button states.
        SecenekSatiriEkle()
        SecenekSatiriEkle()

        ' The submit button's colours, font and flat style are set after the theme call, so these
        ' settings are the last ones written to that button.
        ArayuzTemasi.Apply(Me)
        btnOlustur.Appearance.BackColor = ArayuzTemasi.Primary
        btnOlustur.Appearance.ForeColor = Color.White
        btnOlustur.Appearance.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        btnOlustur.Appearance.Options.UseBackColor = True
        btnOlustur.Appearance.Options.UseForeColor = True
        btnOlustur.Appearance.Options.UseFont = True
        ' Turning off the default look and feel lets the Flat style take effect for this button
        ' alone.
        btnOlustur.LookAndFeel.UseDefaultLookAndFeel = False
        btnOlustur.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
        btnVazgec.Appearance.Font = New Font("Segoe UI Semibold", 9.2F, FontStyle.Bold)
        btnVazgec.Appearance.Options.UseFont = True
        ' Focus ends on the question box, after each SecenekSatiriEkle call has moved focus to its
        ' new option editor.
        txtSoru.Focus()
    End Sub

    Private Sub SecenekEkle_Click(sender As Object, e As EventArgs)
        SecenekSatiriEkle()
    End Sub

    ''' <summary>
    ''' Builds one row (badge, text editor, remove button) and appends it. At MaximumOptionCount it
    ''' returns silently; the add button is normally already disabled by then.
    ''' </summary>
    Private Sub SecenekSatiriEkle()
        If optionEditors.Count >= MaximumOptionCount Then
            Return
        End If

        Dim row As New PanelControl With {
            .Size = New Size(560, 48),
            .Margin = New Padding(0, 0, 0, 8),
            .BorderStyle = BorderStyles.Simple,
            .BackColor = Color.FromArgb(248, 250, 252)
        }
        row.Appearance.BorderColor = ArayuzTemasi.Border
        row.Appearance.Options.UseBorderColor = True

        ' The badge shows count + 1, which is the row's position before it is added; for example,
        ' the third row gets "3". SecenekSatirlariniGuncelle rewrites it later when rows shift.
        Dim badge As New LabelControl With {
            .Text = (optionEditors.Count + 1).ToString(),
            .Location = New Point(8, 9),
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Size = New Size(30, 30)
        }
        badge.Appearance.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        badge.Appearance.ForeColor = ArayuzTemasi.Primary
        badge.Appearance.BackColor = ArayuzTemasi.PrimarySoft
        badge.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        badge.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        badge.Appearance.Options.UseFont = True
        badge.Appearance.Options.UseForeColor = True
        badge.Appearance.Options.UseBackColor = True

        ' The editor's Tag points to its row so that removal and renumbering can reach the row
        ' from the editor alone.
        Dim txt As New TextEdit With {
            .Location = New Point(48, 7),
            .Size = New Size(458, 34),
            .Tag = row
        }
        txt.Properties.AutoHeight = False
        txt.Properties.MaxLength = MaximumOptionLength
        txt.Properties.NullValuePrompt = "Seçenek " & (optionEditors.Count + 1).ToString()
        txt.Properties.NullValuePromptShowForEmptyValue = True
        txt.Properties.Padding = New Padding(9, 5, 9, 5)
        txt.Properties.BorderStyle = BorderStyles.NoBorder
        txt.Properties.Appearance.BackColor = Color.FromArgb(248, 250, 252)
        txt.Properties.Appearance.Font = New Font("Segoe UI", 9.8F)
        txt.Properties.Appearance.Options.UseBackColor = True
        txt.Properties.Appearance.Options.UseFont = True

        ' The remove button's Tag points to its editor, which completes the chain button → editor
        ' → row that SecenekKaldir_Click follows.
        Dim btnKaldir As New SimpleButton With {
            .Text = "×",
            .Location = New Point(516, 8),
            .Size = New Size(32, 32),
            .Tag = txt,
            .AllowFocus = False,
            .PaintStyle = PaintStyles.Light,
            .ToolTip = "Seçeneği kaldır"
        }
        btnKaldir.Appearance.Font = New Font("Segoe UI", 13.0F, FontStyle.Regular)
        btnKaldir.Appearance.ForeColor = ArayuzTemasi.TextMuted
        btnKaldir.Appearance.Options.UseFont = True
        btnKaldir.Appearance.Options.UseForeColor = True
        AddHandler btnKaldir.Click, AddressOf SecenekKaldir_Click

        row.Controls.Add(badge)
        row.Controls.Add(txt)
        row.Controls.Add(btnKaldir)

        ' The editor is registered before the row is shown, so the refresh below already counts
        ' it.
        optionEditors.Add(txt)
        optionList.Controls.Add(row)

        ' Refreshes all rows, not just the new one, because the remove buttons must be re-enabled
        ' once the count rises above two.
        SecenekSatirlariniGuncelle()
        txt.Focus()
    End Sub

    ''' <summary>
    ''' Removes the row whose button was clicked, then renumbers the remaining rows.
    ''' </summary>
    Private Sub SecenekKaldir_Click(sender As Object, e As EventArgs)
        ' Keeps at least two rows even if this handler runs while the count is at the minimum, and
        ' shows a notice instead of removing.
        If optionEditors.Count <= MinimumOptionCount Then
            XtraMessageBox.Show("Ankette en az iki seçenek bulunmalıdır.", "Yeni Anket", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A sender that is not a tagged remove button leaves the list unchanged.
        Dim button = TryCast(sender, SimpleButton)
        Dim editor = TryCast(button?.Tag, TextEdit)
        If editor Is Nothing Then
            Return
        End If

        ' The row is read from the editor's Tag before anything is removed. The editor leaves the
        ' list even if no row is found, so the list stays the source of truth for the count.
        Dim row = TryCast(editor.Tag, Control)
        optionEditors.Remove(editor)
        If row IsNot Nothing Then
            optionList.Controls.Remove(row)
            ' Disposing the row also disposes its child badge, editor and button.
            row.Dispose()
        End If

        SecenekSatirlariniGuncelle()
    End Sub

    ''' <summary>
    ''' Recomputes everything that depends on position or count. For example, removing row 2 of 4
    ''' turns the old rows 3 and 4 into 2 and 3, both in their badges and in their prompts.
    ''' </summary>
    Private Sub SecenekSatirlariniGuncelle()
        For i As Integer = 0 To optionEditors.Count - 1
            Dim editor As TextEdit = optionEditors(i)
            editor.Properties.NullValuePrompt = "Seçenek " & (i + 1).ToString()

            Dim row = TryCast(editor.Tag, Control)
            If row Is Nothing Then
                Continue For
            End If

            ' Each row holds exactly one label (the badge) and one button (remove), so the first
            ' control of each type is the right one.
            Dim lblSira = row.Controls.OfType(Of LabelControl)().FirstOrDefault()
            If lblSira IsNot Nothing Then
                lblSira.Text = (i + 1).ToString()
            End If

            Dim btnKaldir = row.Controls.OfType(Of SimpleButton)().FirstOrDefault()
            If btnKaldir IsNot Nothing Then
                ' With 3 rows every remove button is enabled; at 2 rows all of them are disabled.
                btnKaldir.Enabled = optionEditors.Count > MinimumOptionCount
            End If
        Next

        ' Shows the count against the limit, for example "4/10".
        lblOptionCount.Text = optionEditors.Count.ToString() & "/" & MaximumOptionCount.ToString()
        ' The add button is disabled at 10 rows, so the early return in SecenekSatiriEkle is
        ' normally not reached from a click.
        btnSecenekEkle.Enabled = optionEditors.Count < MaximumOptionCount
        ' Forces the panel to arrange its rows again after rows were added or removed.
        optionList.PerformLayout()
    End Sub

    ''' <summary>
    ''' Validates in order: question, then the count of filled options, then duplicates. The first
    ''' failure shows a message and keeps the dialog open.
    ''' </summary>
    Private Sub AnketiOlustur_Click(sender As Object, e As EventArgs)
        Dim soru = txtSoru.Text.Trim()
        ' Blank rows are skipped rather than rejected. For example, 3 rows with one empty give 2
        ' options, which passes the minimum.
        Dim secenekler = optionEditors.
            Select(Function(editor) editor.Text.Trim()).
            Where(Function(value) Not String.IsNullOrWhiteSpace(value)).
            ToList()

        If String.IsNullOrWhiteSpace(soru) Then
            XtraMessageBox.Show("Anket sorusunu yazın.", "Yeni Anket", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtSoru.Focus()
            Return
        End If

        ' Counts only filled options, so 4 rows with 3 left blank fail here even though the row
        ' count is above two.
        If secenekler.Count < MinimumOptionCount Then
            XtraMessageBox.Show("Anket için en az iki dolu seçenek yazın.", "Yeni Anket", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Compares trimmed values ignoring case, so " Evet" and "evet" count as the same option.
        ' Distinct then yields fewer items than the list, and the check fails.
        If secenekler.Distinct(StringComparer.OrdinalIgnoreCase).Count() <> secenekler.Count Then
            XtraMessageBox.Show("Aynı seçenek birden fazla kez kullanılamaz.", "Yeni Anket", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Setting OK here is the only path to an OK result; the caller then reads AnketBilgisi.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
