' A fixed-size dialog built entirely in code that shows the delivery and read status of one sent
' message. The constructor stores its inputs, builds a white header with a shortened preview and
' the send time, then adds a scrolling top-down content panel. It fills that panel either with
' status cards for a single recipient or with three grouped recipient lists. Both fill paths
' append controls to _icerikPaneli, so that panel must exist before either one runs. Shared
' helpers format timestamps, shorten the preview and derive avatar initials.
Imports DevExpress.XtraEditors

Partial Friend NotInheritable Class FrmMesajBilgisi

    Private ReadOnly _grupMu As Boolean
    Private ReadOnly _gonderimTarihi As DateTime
    ''' <summary>
    ''' Recipient delivery records, held as a list so the three grouping queries each read the same
    ''' snapshot; it is never null after construction.
    ''' </summary>
    Private ReadOnly _kayitlar As List(Of MesajTeslimBilgisi)
    Private ReadOnly _mesajOnizleme As String

    Public Sub New(grupMu As Boolean,
                   mesajOnizleme As String,
                   gonderimTarihi As DateTime,
                   kayitlar As IEnumerable(Of MesajTeslimBilgisi))
        _grupMu = grupMu
        ' A null preview becomes an empty string, so Kisalt and the header label always receive a
        ' string.
        _mesajOnizleme = If(mesajOnizleme, String.Empty)
        _gonderimTarihi = gonderimTarihi
        ' A null sequence becomes an empty list, which the single-recipient view shows as not
        ' delivered and not read, and the group view as three empty sections.
        _kayitlar = If(kayitlar, Enumerable.Empty(Of MesajTeslimBilgisi)()).ToList()

        Text = "Mesaj bilgisi"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False
        ShowInTaskbar = False
        ClientSize = New Size(540, 590)
        MinimumSize = New Size(540, 520)
        Appearance.BackColor = Color.FromArgb(247, 249, 252)
        Appearance.Options.UseBackColor = True

        Dim ustPanel = New PanelControl() With {.Dock = DockStyle.Top, .Height = 142, .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder}
        ustPanel.Appearance.BackColor = Color.White
        ustPanel.Appearance.Options.UseBackColor = True
        Controls.Add(ustPanel)

        Dim lblBaslik = New LabelControl() With {.Text = "Mesaj bilgisi", .Location = New Point(24, 20)}
        lblBaslik.Appearance.Font = New Font("Segoe UI Semibold", 14.0F, FontStyle.Bold)
        lblBaslik.Appearance.ForeColor = Color.FromArgb(30, 41, 59)
        ustPanel.Controls.Add(lblBaslik)

        Dim lblOnizleme = New LabelControl() With {
            .Text = Kisalt(_mesajOnizleme, 180),
            .Location = New Point(24, 55),
            .AutoSizeMode = LabelAutoSizeMode.Vertical,
            .Size = New Size(488, 42)
        }
        lblOnizleme.Appearance.Font = New Font("Segoe UI", 9.5F)
        lblOnizleme.Appearance.ForeColor = Color.FromArgb(71, 85, 105)
        lblOnizleme.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        ustPanel.Controls.Add(lblOnizleme)

        Dim lblGonderim = New LabelControl() With {.Text = "Gönderildi  ·  " & TarihMetni(_gonderimTarihi), .Location = New Point(24, 112)}
        lblGonderim.Appearance.Font = New Font("Segoe UI", 8.8F)
        lblGonderim.Appearance.ForeColor = Color.FromArgb(100, 116, 139)
        ustPanel.Controls.Add(lblGonderim)

        ' This panel receives every card, section header and person row, stacked top to bottom in
        ' the order they are added, with a scrollbar when they overflow.
        _icerikPaneli = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .AutoScroll = True,
            .Padding = New Padding(18, 18, 18, 18),
            .BackColor = Color.FromArgb(247, 249, 252)
        }
        Controls.Add(_icerikPaneli)
        ' Docking lays out controls from the back of the z-order first, so bringing the Fill panel
        ' to the front lets the Top header claim its 142 pixels first; the content then fills the
        ' space below it rather than sitting underneath the header.
        _icerikPaneli.BringToFront()

        ' The view is chosen once at construction; nothing rebuilds the content afterwards.
        If _grupMu Then
            GrupIceriginiOlustur()
        Else
            KisiIceriginiOlustur()
        End If
    End Sub

    Private Sub KisiIceriginiOlustur()
        ' Only the first record is used, and any further records are ignored; an empty list gives
        ' Nothing.
        Dim kayit = _kayitlar.FirstOrDefault()

        AddStatusCard("✓", "Gönderildi", TarihMetni(_gonderimTarihi), Color.FromArgb(37, 99, 235))

        ' Delivery is shown from the delivery time if one exists. Otherwise a read time alone
        ' still counts as delivered, with a note that the exact time is missing. For example,
        ' TeslimTarihi null and OkunmaTarihi set gives "Teslim edildi" with that note, followed by
        ' a green "Okundu" card.
        If kayit IsNot Nothing AndAlso kayit.TeslimTarihi.HasValue Then
            AddStatusCard("✓✓", "Teslim edildi", TarihMetni(kayit.TeslimTarihi.Value), Color.FromArgb(37, 99, 235))
        ElseIf kayit IsNot Nothing AndAlso kayit.OkunmaTarihi.HasValue Then
            AddStatusCard("✓✓", "Teslim edildi", "Teslim edildi · kesin teslim saati kaydedilmemiş", Color.FromArgb(37, 99, 235))
        Else
            AddStatusCard("○", "Teslim edilmedi", "Alıcının cihazına henüz ulaşmadı", Color.FromArgb(148, 163, 184))
        End If

        ' The read card is independent of the delivery branch, so a direct message always shows
        ' exactly three cards.
        If kayit IsNot Nothing AndAlso kayit.OkunmaTarihi.HasValue Then
            AddStatusCard("✓✓", "Okundu", TarihMetni(kayit.OkunmaTarihi.Value), Color.FromArgb(22, 163, 74))
        Else
            AddStatusCard("○", "Henüz okunmadı", "Alıcı mesajı henüz açmadı", Color.FromArgb(148, 163, 184))
        End If
    End Sub

    Private Sub GrupIceriginiOlustur()
        ' These three filters split the records into disjoint buckets. The first holds anyone with
        ' a read time, whether or not a delivery time is set. The second holds those delivered but
        ' unread, and the third holds those with neither time. Readers and delivered recipients
        ' are listed newest first, and pending recipients alphabetically by display name.
        Dim okuyanlar = _kayitlar.Where(Function(item) item.OkunmaTarihi.HasValue).OrderByDescending(Function(item) item.OkunmaTarihi.Value).ToList()
        Dim teslimEdilenler = _kayitlar.Where(Function(item) Not item.OkunmaTarihi.HasValue AndAlso item.TeslimTarihi.HasValue).OrderByDescending(Function(item) item.TeslimTarihi.Value).ToList()
        Dim bekleyenler = _kayitlar.Where(Function(item) Not item.OkunmaTarihi.HasValue AndAlso Not item.TeslimTarihi.HasValue).OrderBy(Function(item) item.GorunenAd).ToList()

        ' Only the readers section passes True, which picks the read time and the green avatar
        ' colours.
        AddSection("Okuyanlar", okuyanlar, "Okundu", True)
        AddSection("Teslim edilenler", teslimEdilenler, "Teslim edildi", False)
        AddSection("Bekleyenler", bekleyenler, "Henüz teslim edilmedi", False)
    End Sub

    Private Sub AddSection(title As String, items As List(Of MesajTeslimBilgisi), status As String, readSection As Boolean)
        ' The header shows the title followed by its count, for example "Okuyanlar  3".
        Dim lblBaslik = New LabelControl() With {
            .Text = $"{title}  {items.Count}",
            .AutoSizeMode = LabelAutoSizeMode.None,
            .Size = New Size(480, 28),
            .Margin = New Padding(6, 6, 6, 4)
        }
        lblBaslik.Appearance.Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold)
        lblBaslik.Appearance.ForeColor = Color.FromArgb(51, 65, 85)
        _icerikPaneli.Controls.Add(lblBaslik)

        ' An empty bucket gets a placeholder line instead of rows, so every section stays visible.
        If items.Count = 0 Then
            Dim lblYok = New LabelControl() With {
                .Text = "Bu bölümde kullanıcı yok.",
                .AutoSizeMode = LabelAutoSizeMode.None,
                .Size = New Size(480, 38),
                .Margin = New Padding(6, 0, 6, 10)
            }
            lblYok.Appearance.Font = New Font("Segoe UI", 9.0F)
            lblYok.Appearance.ForeColor = Color.FromArgb(148, 163, 184)
            _icerikPaneli.Controls.Add(lblYok)
            Return
        End If

        For Each item In items
            Dim zamanMetni = String.Empty
            ' In the read section the read time is shown; elsewhere the delivery time is used if
            ' present. Because of the bucketing, pending rows always fall through to "Bekleniyor".
            If readSection AndAlso item.OkunmaTarihi.HasValue Then
                zamanMetni = TarihMetni(item.OkunmaTarihi.Value)
            ElseIf item.TeslimTarihi.HasValue Then
                zamanMetni = TarihMetni(item.TeslimTarihi.Value)
            Else
                zamanMetni = "Bekleniyor"
            End If
            AddPersonRow(item.GorunenAd, status, zamanMetni, readSection)
        Next
    End Sub

    ''' <summary>
    ''' Builds one white bordered row with an initials avatar, the name, and "status · time", then
    ''' appends it to the content panel. Rows appear in the order the caller's sorted list supplies
    ''' them.
    ''' </summary>
    Private Sub AddPersonRow(name As String, status As String, whenText As String, readSection As Boolean)
        Dim row = New PanelControl() With {
            .Size = New Size(480, 62),
            .Margin = New Padding(4, 0, 4, 8),
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        }
        row.Appearance.BackColor = Color.White
        row.Appearance.Options.UseBackColor = True

        Dim lblAvatar = New LabelControl() With {.Text = BasHarfler(name), .AutoSizeMode = LabelAutoSizeMode.None, .Size = New Size(38, 38), .Location = New Point(12, 11)}
        lblAvatar.Appearance.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        ' Green avatar for readers, blue for everyone else.
        lblAvatar.Appearance.BackColor = If(readSection, Color.FromArgb(220, 252, 231), Color.FromArgb(219, 234, 254))
        lblAvatar.Appearance.ForeColor = If(readSection, Color.FromArgb(22, 101, 52), Color.FromArgb(30, 64, 175))
        lblAvatar.Appearance.Options.UseBackColor = True
        lblAvatar.Appearance.Options.UseForeColor = True
        lblAvatar.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        lblAvatar.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        row.Controls.Add(lblAvatar)

        ' A blank name is shown as "Kullanıcı", while BasHarfler gives "?" for the avatar of the
        ' same row.
        Dim lblAd = New LabelControl() With {.Text = If(String.IsNullOrWhiteSpace(name), "Kullanıcı", name), .Location = New Point(64, 10)}
        lblAd.Appearance.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold)
        lblAd.Appearance.ForeColor = Color.FromArgb(30, 41, 59)
        row.Controls.Add(lblAd)

        Dim lblDurum = New LabelControl() With {.Text = status & "  ·  " & whenText, .Location = New Point(64, 34)}
        lblDurum.Appearance.Font = New Font("Segoe UI", 8.5F)
        lblDurum.Appearance.ForeColor = Color.FromArgb(100, 116, 139)
        row.Controls.Add(lblDurum)

        _icerikPaneli.Controls.Add(row)
    End Sub

    ''' <summary>
    ''' Builds one bordered status card with an icon glyph in the colour the caller passes: blue for
    ''' sent or delivered, green for read, grey for pending. The card is appended after everything
    ''' already in the content panel.
    ''' </summary>
    Private Sub AddStatusCard(iconText As String, title As String, detail As String, iconColor As Color)
        Dim row = New PanelControl() With {
            .Size = New Size(480, 72),
            .Margin = New Padding(4, 0, 4, 10),
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        }
        row.Appearance.BackColor = Color.White
        row.Appearance.Options.UseBackColor = True

        Dim lblIcon = New LabelControl() With {.Text = iconText, .AutoSizeMode = LabelAutoSizeMode.None, .Size = New Size(46, 46), .Location = New Point(12, 12)}
        lblIcon.Appearance.Font = New Font("Segoe UI Semibold", 12.0F, FontStyle.Bold)
        lblIcon.Appearance.ForeColor = iconColor
        lblIcon.Appearance.BackColor = Color.FromArgb(248, 250, 252)
        lblIcon.Appearance.Options.UseForeColor = True
        lblIcon.Appearance.Options.UseBackColor = True
        lblIcon.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        lblIcon.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        row.Controls.Add(lblIcon)

        Dim lblTitle = New LabelControl() With {.Text = title, .Location = New Point(72, 14)}
        lblTitle.Appearance.Font = New Font("Segoe UI Semibold", 10.0F, FontStyle.Bold)
        lblTitle.Appearance.ForeColor = Color.FromArgb(30, 41, 59)
        row.Controls.Add(lblTitle)

        Dim lblDetail = New LabelControl() With {.Text = detail, .Location = New Point(72, 40)}
        lblDetail.Appearance.Font = New Font("Segoe UI", 8.8F)
        lblDetail.Appearance.ForeColor = Color.FromArgb(100, 116, 139)
        row.Controls.Add(lblDetail)

        _icerikPaneli.Controls.Add(row)
    End Sub

    Private Shared Function TarihMetni(value As DateTime) As String
        ' Fixed day-first pattern with a 24-hour clock; the ':' in the pattern is replaced by the
        ' current culture's time separator.
        Return value.ToString("dd.MM.yyyy HH:mm:ss")
    End Function

    Private Shared Function Kisalt(value As String, maximum As Integer) As String
        ' Line breaks become spaces so the preview stays on wrapped lines, and a CR LF pair yields
        ' two spaces. Trimming happens before the length check.
        value = (If(value, String.Empty)).Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Trim()
        If value.Length <= maximum Then Return value
        ' The result is exactly maximum characters long. For example, a 200-character text with
        ' maximum 180 keeps 177 characters plus "...". Math.Max keeps Substring valid if maximum
        ' is below 3.
        Return value.Substring(0, Math.Max(0, maximum - 3)) & "..."
    End Function

    Private Shared Function BasHarfler(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return "?"
        ' Only spaces separate words, and empty entries from repeated spaces are dropped.
        Dim parcalar = value.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' With a single word, up to its first two letters are used: "ali" gives "AL", and "a"
        ' gives "A".
        If parcalar.Length = 1 Then Return parcalar(0).Substring(0, Math.Min(2, parcalar(0).Length)).ToUpperInvariant()
        ' With several words, the first letters of the first and last words are used, and middle
        ' words are skipped: "Ayşe Nur Kaya" gives "AK".
        Return (parcalar(0).Substring(0, 1) & parcalar(parcalar.Length - 1).Substring(0, 1)).ToUpperInvariant()
    End Function

End Class
