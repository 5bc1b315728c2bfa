' Chat message text is turned into display HTML (inline code, bold, italic, mentions and "- "
' bullets), or stripped of the same markers to plain text, and its first http/https link is picked
' out for a preview record. A calendar helper writes a one-event iCalendar file to the temp folder
' and hands it to the shell to open. Two dialogs collect a scheduled-send time and the details of
' a calendar event, and each checks its input in OnFormClosing before an OK result can close it. A
' small data class holds one user's delivery and read times for a group message.
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Sade metni WhatsApp benzeri görsel formatlara dönüştürür; desteklenmeyen sözdizimini ham metin olarak bırakır.
''' </summary>
Friend NotInheritable Class ZenginMetinServisi
    Private Shared ReadOnly UrlRegex As New Regex("https?://[^\s<>]+", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    ''' <summary>
    ''' A private constructor leaves the class usable only through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Null input becomes empty. The encoded text is rewritten in a fixed order: code spans, bold,
    ''' italic, mentions, then bullets line by line, and the lines are joined with &lt;br&gt;. Empty
    ''' input gives an empty string.
    ''' </summary>
    Public Shared Function HtmlOlustur(rawText As String) As String
        Dim source As String = If(rawText, String.Empty)
        ' Encoding runs before any tag is inserted, so only the spans added below are live markup.
        ' Both "&amp;" and "&#38;" display as "&".
        Dim html As String = WebUtility.HtmlEncode(source).Replace("&amp;", "&#38;")
        ' A code span needs a backtick pair on one line with at least one character between them,
        ' so "`x`" is wrapped but "``" is not.
        html = Regex.Replace(html, "`([^`\r\n]+)`", "<span class='inline-code'>$1</span>")
        ' The lazy match with Singleline lets bold cross line breaks, and "**a** and **b**"
        ' becomes two bold runs rather than one.
        html = Regex.Replace(html, "\*\*(.+?)\*\*", "<b class='rich-bold'>$1</b>", RegexOptions.Singleline)
        ' The outer underscores may not touch a letter or digit, so "snake_case_name" stays as it
        ' is while "_word_" becomes italic; the content cannot span a line.
        html = Regex.Replace(html, "(?<![A-Za-z0-9])_([^_\r\n]+)_(?![A-Za-z0-9])", "<span class='rich-italic'>$1</span>")
        ' The @ may not follow a letter, digit or underscore, so "ali@example" is untouched. At
        ' most 50 name characters are wrapped, and any further ones stay outside the span.
        html = Regex.Replace(html, "(?<![A-Za-z0-9_])@([A-Za-z0-9_.-]{1,50})", "<span class='mention'>@$1</span>")

        ' Removing CR first makes CRLF and LF text split the same way; a lone CR simply
        ' disappears, joining its two sides.
        Dim lines As String() = html.Replace(vbCr, String.Empty).Split(vbLf)
        For i As Integer = 0 To lines.Length - 1
            ' Only an exact "- " at the very start of a line becomes a bullet; "-x" or " - x"
            ' stays as text.
            If lines(i).StartsWith("- ", StringComparison.Ordinal) Then
                lines(i) = "<span class='bullet'>•</span> " & lines(i).Substring(2)
            End If
        Next

        Return String.Join("<br>", lines)
    End Function

    ''' <summary>
    ''' Markers are stripped from the raw, unencoded text in the order bold, italic, code, so
    ''' "**hi** _x_" gives "hi x". Mentions and bullets are left unchanged.
    ''' </summary>
    Public Shared Function DuzMetin(rawText As String) As String
        Dim source As String = If(rawText, String.Empty)
        source = Regex.Replace(source, "\*\*(.+?)\*\*", "$1", RegexOptions.Singleline)
        source = Regex.Replace(source, "(?<![A-Za-z0-9])_([^_\r\n]+)_(?![A-Za-z0-9])", "$1")
        source = Regex.Replace(source, "`([^`\r\n]+)`", "$1")
        Return source
    End Function

    ''' <summary>
    ''' Only the first URL in the text is considered. Nothing is returned when there is no match,
    ''' when the trimmed text is not an absolute URI, or when the scheme is neither http nor https.
    ''' </summary>
    Public Shared Function IlkBaglanti(rawText As String) As LinkOnizlemeBilgisi
        Dim urlMatch As Match = UrlRegex.Match(If(rawText, String.Empty))
        If Not urlMatch.Success Then Return Nothing

        Dim url As String = urlMatch.Value.TrimEnd("."c, ","c, ";"c, ":"c, ")"c, "]"c, "}"c)
        Dim parsedUri As Uri = Nothing
        If Not Uri.TryCreate(url, UriKind.Absolute, parsedUri) Then Return Nothing
        If parsedUri.Scheme <> Uri.UriSchemeHttp AndAlso parsedUri.Scheme <> Uri.UriSchemeHttps Then Return Nothing

        Dim description As String = parsedUri.AbsolutePath
        If String.IsNullOrWhiteSpace(description) OrElse description = "/" Then description = "Bağlantıyı görüntüle"
        ' Long paths are cut to 67 characters plus "...", so the result is never longer than 70.
        If description.Length > 70 Then description = description.Substring(0, 67) & "..."

        ' Url takes the normalised AbsoluteUri rather than the matched text.
        Return New LinkOnizlemeBilgisi() With {
            .Url = parsedUri.AbsoluteUri,
            .Host = parsedUri.Host,
            .Aciklama = description
        }
    End Function
End Class

''' <summary>
''' Takvim etkinliği üretir ve işletim sisteminin takvim uygulamasında açar.
''' </summary>
Friend NotInheritable Class TakvimEntegrasyonServisi
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Writes a VCALENDAR holding one VEVENT with UTC times, saves it under the temp folder, opens
    ''' it through the shell and returns its path. The duration is raised to at least 5 minutes, so
    ''' a start of 14:00 with 0 minutes ends at 14:05.
    ''' </summary>
    Public Shared Function IcsOlusturVeAc(title As String, description As String, location As String, startLocal As DateTime, durationMinutes As Integer) As String
        Dim endLocal As DateTime = startLocal.AddMinutes(Math.Max(5, durationMinutes))
        ' The "N" format gives 32 hex digits with no dashes, which keeps each event's UID
        ' distinct.
        Dim uid As String = Guid.NewGuid().ToString("N") & "@tfontech-chat"

        Dim builder As New Text.StringBuilder()
        builder.AppendLine("BEGIN:VCALENDAR")
        builder.AppendLine("VERSION:2.0")
        builder.AppendLine("PRODID:-//Obredex Tech//Obredex Tech Chat//TR")
        builder.AppendLine("CALSCALE:GREGORIAN")
        builder.AppendLine("METHOD:PUBLISH")
        builder.AppendLine("BEGIN:VEVENT")
        builder.AppendLine("UID:" & uid)
        builder.AppendLine("DTSTAMP:" & DateTime.UtcNow.ToString("yyyyMMdd'T'HHmmss'Z'"))
        ' ToUniversalTime treats a Local or Unspecified start as local time, and the "Z" suffix
        ' marks the stored values as UTC.
        builder.AppendLine("DTSTART:" & startLocal.ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'"))
        builder.AppendLine("DTEND:" & endLocal.ToUniversalTime().ToString("yyyyMMdd'T'HHmmss'Z'"))
        builder.AppendLine("SUMMARY:" & EscapeIcs(title))
        builder.AppendLine("DESCRIPTION:" & EscapeIcs(description))
        ' Summary and description are always written, even when empty; location appears only when
        ' it holds non-blank text.
        If Not String.IsNullOrWhiteSpace(location) Then builder.AppendLine("LOCATION:" & EscapeIcs(location))
        builder.AppendLine("END:VEVENT")
        builder.AppendLine("END:VCALENDAR")

        ' CreateDirectory does nothing when the folder already exists.
        Dim folderPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "ObredexTechChat", "Calendar")
        IO.Directory.CreateDirectory(folderPath)
        ' The name has one-second resolution, so two calls in the same second share a path and the
        ' second write replaces the first.
        Dim filePath As String = IO.Path.Combine(folderPath, "etkinlik_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".ics")
        ' UTF8Encoding(False) writes the file without a byte-order mark.
        IO.File.WriteAllText(filePath, builder.ToString(), New Text.UTF8Encoding(False))

        ' UseShellExecute opens the .ics with whatever program is associated with it. The method
        ' does not wait for that program.
        Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(filePath) With {.UseShellExecute = True})
        Return filePath
    End Function

    Private Shared Function EscapeIcs(value As String) As String
        ' Backslashes are escaped first so the escapes added afterwards are not doubled. CRLF is
        ' replaced before LF, so each line break becomes one "\n"; "a,b" becomes "a\,b".
        Return (If(value, String.Empty)).Replace("\", "\\").Replace(";", "\;").Replace(",", "\,").Replace(vbCrLf, "\n").Replace(vbLf, "\n")
    End Function
End Class

''' <summary>
''' Planlı gönderim için kullanıcıdan tarih/saat alır.
''' </summary>
Partial Friend NotInheritable Class FrmPlanliMesaj
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Takes the date from the date editor and only the time of day from the time editor, so the
    ''' date portion of the time editor's value is ignored.
    ''' </summary>
    Public ReadOnly Property PlanlananTarih As DateTime
        Get
            Dim datePart As DateTime = CDate(tarihEdit.EditValue).Date
            Dim timePart As DateTime = CDate(saatEdit.EditValue)
            Return datePart.Add(timePart.TimeOfDay)
        End Get
    End Property

    Public Sub New(Optional suggested As DateTime? = Nothing)
        Text = "Mesajı planla"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(390, 205)
        Appearance.BackColor = Color.White
        Appearance.Options.UseBackColor = True

        With New DevExpress.XtraEditors.LabelControl()
            .Parent = Me
            .Text = "Mesaj ne zaman gönderilsin?"
            .Location = New Point(24, 22)
            .Appearance.Font = New Font("Segoe UI Semibold", 12.0F, FontStyle.Bold)
            .Appearance.ForeColor = Color.FromArgb(30, 41, 59)
        End With

        With New DevExpress.XtraEditors.LabelControl()
            .Parent = Me
            .Text = "Mesaj sunucuda bekler ve uygulama kapalı olsa bile zamanı geldiğinde gönderilir."
            .Location = New Point(24, 50)
            .AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
            .Size = New Size(340, 36)
            .Appearance.Font = New Font("Segoe UI", 8.8F)
            .Appearance.ForeColor = Color.FromArgb(100, 116, 139)
        End With

        tarihEdit = New DevExpress.XtraEditors.DateEdit()
        tarihEdit.Parent = Me
        tarihEdit.Location = New Point(24, 98)
        tarihEdit.Size = New Size(165, 32)
        ' MinValue blocks earlier days only; a past time on today's date is rejected later in
        ' OnFormClosing.
        tarihEdit.Properties.MinValue = DateTime.Today
        tarihEdit.Properties.CalendarTimeProperties.DisplayFormat.FormatString = "HH:mm"
        tarihEdit.Properties.DisplayFormat.FormatString = "dd.MM.yyyy"
        tarihEdit.Properties.EditFormat.FormatString = "dd.MM.yyyy"
        tarihEdit.Properties.Mask.EditMask = "dd.MM.yyyy"

        saatEdit = New DevExpress.XtraEditors.TimeEdit()
        saatEdit.Parent = Me
        saatEdit.Location = New Point(202, 98)
        saatEdit.Size = New Size(162, 32)
        saatEdit.Properties.DisplayFormat.FormatString = "HH:mm"
        saatEdit.Properties.EditFormat.FormatString = "HH:mm"
        saatEdit.Properties.Mask.EditMask = "HH:mm"

        ' The default is 30 minutes from now. Seconds and milliseconds are then removed, so
        ' 10:17:45.300 becomes 10:17:00.
        Dim defaultValue As DateTime = If(suggested, DateTime.Now.AddMinutes(30))
        defaultValue = defaultValue.AddSeconds(-defaultValue.Second).AddMilliseconds(-defaultValue.Millisecond)
        tarihEdit.EditValue = defaultValue.Date
        ' The time editor gets the full DateTime, but PlanlananTarih reads only its time of day.
        saatEdit.EditValue = defaultValue

        vazgecButton = New DevExpress.XtraEditors.SimpleButton()
        vazgecButton.Parent = Me
        vazgecButton.Text = "Vazgeç"
        vazgecButton.DialogResult = DialogResult.Cancel
        vazgecButton.Size = New Size(92, 34)
        vazgecButton.Location = New Point(168, 151)

        onayButton = New DevExpress.XtraEditors.SimpleButton()
        onayButton.Parent = Me
        onayButton.Text = "Planla"
        onayButton.DialogResult = DialogResult.OK
        onayButton.Size = New Size(96, 34)
        onayButton.Location = New Point(268, 151)
        onayButton.Appearance.BackColor = Color.FromArgb(37, 99, 235)
        onayButton.Appearance.ForeColor = Color.White
        onayButton.Appearance.Options.UseBackColor = True
        onayButton.Appearance.Options.UseForeColor = True

        ' Enter triggers Planla and Escape triggers Vazgeç.
        AcceptButton = onayButton
        CancelButton = vazgecButton
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only an OK close is checked. The time must be more than one minute ahead: at 10:00:30,
        ' choosing 10:01 gives 10:01:00, which is not after 10:01:30, so the message is shown and
        ' the dialog stays open.
        If DialogResult = DialogResult.OK AndAlso PlanlananTarih <= DateTime.Now.AddMinutes(1) Then
            DevExpress.XtraEditors.XtraMessageBox.Show("Planlı mesaj için en az 1 dakika sonrasını seçin.", "Mesajı planla", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            e.Cancel = True
            Return
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class

''' <summary>
''' Sohbetten etkinlik oluşturma penceresi.
''' </summary>
Partial Friend NotInheritable Class FrmTakvimEtkinligi
    Inherits DevExpress.XtraEditors.XtraForm

    Public ReadOnly Property EtkinlikBasligi As String
        Get
            ' The title is trimmed, so a title made only of spaces reads as empty.
            Return baslikEdit.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Built the same way as in the scheduling dialog: the editor date plus the time editor's time
    ''' of day.
    ''' </summary>
    Public ReadOnly Property Baslangic As DateTime
        Get
            Dim datePart As DateTime = CDate(tarihEdit.EditValue).Date
            Dim timePart As DateTime = CDate(saatEdit.EditValue)
            Return datePart.Add(timePart.TimeOfDay)
        End Get
    End Property

    Public ReadOnly Property SureDakika As Integer
        Get
            ' The value is rounded to a whole number and kept at 5 or more, whatever the editor
            ' holds.
            Return Math.Max(5, Convert.ToInt32(sureEdit.Value))
        End Get
    End Property

    Public ReadOnly Property Konum As String
        Get
            Return konumEdit.Text.Trim()
        End Get
    End Property

    ''' <summary>
    ''' Builds the controls in code. The start defaults to one hour from now, the duration to 30
    ''' minutes and the title to the given text, or empty when that text is Nothing.
    ''' </summary>
    Public Sub New(defaultTitle As String)
        Text = "Takvime ekle"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(430, 300)
        Appearance.BackColor = Color.White
        Appearance.Options.UseBackColor = True

        AddLabel("Etkinlik başlığı", 24, 22)
        baslikEdit = New DevExpress.XtraEditors.TextEdit()
        baslikEdit.Parent = Me
        baslikEdit.Location = New Point(24, 44)
        baslikEdit.Size = New Size(382, 32)
        baslikEdit.Text = If(defaultTitle, String.Empty)

        AddLabel("Tarih", 24, 92)
        AddLabel("Saat", 214, 92)
        tarihEdit = New DevExpress.XtraEditors.DateEdit()
        tarihEdit.Parent = Me
        tarihEdit.Location = New Point(24, 114)
        tarihEdit.Size = New Size(174, 32)
        saatEdit = New DevExpress.XtraEditors.TimeEdit()
        saatEdit.Parent = Me
        saatEdit.Location = New Point(214, 114)
        saatEdit.Size = New Size(192, 32)

        ' Seconds are not cleared here, so Baslangic can carry seconds that the HH:mm display
        ' hides.
        Dim defaultStart As DateTime = DateTime.Now.AddHours(1)
        tarihEdit.EditValue = defaultStart.Date
        saatEdit.EditValue = defaultStart
        tarihEdit.Properties.MinValue = DateTime.Today
        tarihEdit.Properties.DisplayFormat.FormatString = "dd.MM.yyyy"
        tarihEdit.Properties.EditFormat.FormatString = "dd.MM.yyyy"
        saatEdit.Properties.DisplayFormat.FormatString = "HH:mm"
        saatEdit.Properties.EditFormat.FormatString = "HH:mm"

        AddLabel("Süre (dakika)", 24, 160)
        AddLabel("Konum / bağlantı", 214, 160)
        sureEdit = New DevExpress.XtraEditors.SpinEdit()
        sureEdit.Parent = Me
        sureEdit.Location = New Point(24, 182)
        sureEdit.Size = New Size(174, 32)
        ' The spinner allows 5 to 1440 minutes in steps of 5.
        sureEdit.Value = 30
        sureEdit.Properties.MinValue = 5
        sureEdit.Properties.MaxValue = 1440
        sureEdit.Properties.Increment = 5
        konumEdit = New DevExpress.XtraEditors.TextEdit()
        konumEdit.Parent = Me
        konumEdit.Location = New Point(214, 182)
        konumEdit.Size = New Size(192, 32)

        ' Both buttons are locals; they close the dialog through their DialogResult values.
        Dim vazgecButton As New DevExpress.XtraEditors.SimpleButton()
        vazgecButton.Parent = Me
        vazgecButton.Text = "Vazgeç"
        vazgecButton.DialogResult = DialogResult.Cancel
        vazgecButton.Size = New Size(92, 34)
        vazgecButton.Location = New Point(212, 242)

        Dim onayButton As New DevExpress.XtraEditors.SimpleButton()
        onayButton.Parent = Me
        onayButton.Text = "Takvime ekle"
        onayButton.DialogResult = DialogResult.OK
        onayButton.Size = New Size(102, 34)
        onayButton.Location = New Point(304, 242)
        onayButton.Appearance.BackColor = Color.FromArgb(37, 99, 235)
        onayButton.Appearance.ForeColor = Color.White
        onayButton.Appearance.Options.UseBackColor = True
        onayButton.Appearance.Options.UseForeColor = True
        AcceptButton = onayButton
    End Sub

    ''' <summary>
    ''' Adds a bold caption at the given client coordinates; nothing keeps a reference to the label.
    ''' </summary>
    Private Sub AddLabel(caption As String, x As Integer, y As Integer)
        With New DevExpress.XtraEditors.LabelControl()
            .Parent = Me
            .Text = caption
            .Location = New Point(x, y)
            .Appearance.Font = New Font("Segoe UI Semibold", 8.8F, FontStyle.Bold)
            .Appearance.ForeColor = Color.FromArgb(71, 85, 105)
        End With
    End Sub

    ''' <summary>
    ''' On OK, only a blank title stops the dialog from closing; the start time is not compared with
    ''' the current time here.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If DialogResult = DialogResult.OK AndAlso String.IsNullOrWhiteSpace(EtkinlikBasligi) Then
            DevExpress.XtraEditors.XtraMessageBox.Show("Etkinlik başlığı boş olamaz.", "Takvime ekle", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            e.Cancel = True
            Return
        End If
        MyBase.OnFormClosing(e)
    End Sub
End Class

''' <summary>
''' Grup mesaj detayında geçen kişinin teslim/görüldü bilgisini taşır.
''' </summary>
Friend NotInheritable Class MesajTeslimBilgisi
    ''' <summary>
    ''' The two strings start as empty, not Nothing. The nullable dates hold Nothing until a time is
    ''' set.
    ''' </summary>
    Public Property KullaniciKodu As String = String.Empty
    Public Property GorunenAd As String = String.Empty
    Public Property TeslimTarihi As DateTime?
    Public Property OkunmaTarihi As DateTime?
End Class
