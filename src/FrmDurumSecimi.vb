' Builds a modal dialog for choosing a status code. The constructor lays out a header, a panel
' holding four status buttons and a cancel button. The button whose code matches currentStatus is
' drawn as the active one. Each status button carries its code in Tag, and StatusButton_Click
' copies that code into SelectedStatus and closes with DialogResult.OK. Cancelling leaves
' SelectedStatus as Nothing, so callers should read it only after ShowDialog returns OK.
Imports DevExpress.XtraEditors

Friend NotInheritable Class FrmDurumSecimi
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Stays Nothing until a status button is clicked, so it holds a value only when the dialog
    ''' ended with OK.
    ''' </summary>
    Private _SelectedStatus As String

    ''' <summary>
    ''' The setter is private, so only StatusButton_Click assigns the result.
    ''' </summary>
    Public Property SelectedStatus As String
        Get
            Return _SelectedStatus
        End Get
        Private Set(value As String)
            _SelectedStatus = value
        End Set
    End Property

    ''' <summary>
    ''' currentStatus only decides which button looks active; a value matching none of the four
    ''' codes, or Nothing, leaves every button drawn as inactive.
    ''' </summary>
    Public Sub New(currentStatus As String)
        Me.Text = "Çalışma Durumu - Obredex Tech Chat"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ClientSize = New Size(460, 455)
        Me.Appearance.BackColor = Color.White
        Me.Appearance.Options.UseBackColor = True

        Dim header As New DevExpress.XtraEditors.PanelControl With {
            .Dock = DockStyle.Top,
            .Height = 105,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        }
        header.Appearance.BackColor = Color.FromArgb(15, 64, 112)
        header.Appearance.Options.UseBackColor = True

        Dim baslik As New DevExpress.XtraEditors.LabelControl With {
            .Text = "Durumunuzu seçin",
            .Location = New Point(28, 22)
        }
        baslik.Appearance.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        baslik.Appearance.ForeColor = Color.White
        baslik.Appearance.Options.UseFont = True
        baslik.Appearance.Options.UseForeColor = True

        Dim aciklama As New DevExpress.XtraEditors.LabelControl With {
            .Text = "Ekip arkadaşlarınız uygunluk bilginizi anlık olarak görebilir.",
            .Location = New Point(30, 66)
        }
        aciklama.Appearance.Font = New Font("Segoe UI", 9.5)
        aciklama.Appearance.ForeColor = Color.FromArgb(219, 234, 254)
        aciklama.Appearance.Options.UseFont = True
        aciklama.Appearance.Options.UseForeColor = True

        header.Controls.Add(baslik)
        header.Controls.Add(aciklama)
        Me.Controls.Add(header)

        ' Four buttons 58 pixels tall with 3-pixel top and bottom margins need 4 × 64 = 256
        ' pixels, which fits within the 260-pixel height set here.
        Dim statusFlow As New DxDikeyAkisPaneli With {
            .Location = New Point(24, 126),
            .Size = New Size(412, 260),
            .BackColor = Color.White
        }

        ' Buttons are added in display order, and each call receives currentStatus so it can
        ' decide its own active styling.
        statusFlow.Controls.Add(CreateStatusButton("Çevrimiçi", "Bildirimleri alıyorum ve iletişime açığım.", SohbetDurumServisi.Online, Color.FromArgb(22, 163, 74), currentStatus))
        statusFlow.Controls.Add(CreateStatusButton("Çevrimdışı", "Şu anda uygulamada görünmek istemiyorum.", SohbetDurumServisi.Offline, Color.FromArgb(37, 99, 235), currentStatus))
        statusFlow.Controls.Add(CreateStatusButton("Meşgul", "Odaklanıyorum; yalnızca önemli konular için ulaşın.", SohbetDurumServisi.Busy, Color.FromArgb(220, 38, 38), currentStatus))
        statusFlow.Controls.Add(CreateStatusButton("Dışarıda", "Bilgisayar başında değilim, daha sonra döneceğim.", SohbetDurumServisi.Away, Color.FromArgb(234, 179, 8), currentStatus))

        Me.Controls.Add(statusFlow)

        ' DialogResult.Cancel closes the modal dialog without touching SelectedStatus, and
        ' assigning it as CancelButton also maps the Esc key to it.
        Dim vazgec As New DevExpress.XtraEditors.SimpleButton With {
            .Text = "Vazgeç",
            .Location = New Point(316, 400),
            .Size = New Size(120, 36),
            .DialogResult = DialogResult.Cancel
        }
        vazgec.Appearance.Font = New Font("Segoe UI", 9, FontStyle.Bold)
        Me.Controls.Add(vazgec)
        Me.CancelButton = vazgec
    End Sub

    Private Function CreateStatusButton(title As String, description As String, code As String,
                                        accent As Color, currentStatus As String) As DevExpress.XtraEditors.SimpleButton
        ' The comparison is ordinal and ignores case, so a stored code that differs only in letter
        ' case still marks its button as active.
        Dim active As Boolean = String.Equals(code, currentStatus, StringComparison.OrdinalIgnoreCase)
        ' The text has two lines: a check mark or bullet with the title, then the description
        ' indented by five spaces. The code goes into Tag for the click handler.
        Dim statusButton = New DevExpress.XtraEditors.SimpleButton With {
            .Text = (If(active, "✓  ", "●  ")) & title & Environment.NewLine & "     " & description,
            .Tag = code,
            .Size = New Size(400, 58),
            .Margin = New Padding(4, 3, 4, 3),
            .PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Default
        }

        With statusButton
            .Appearance.Font = New Font("Segoe UI", 9.5, If(active, FontStyle.Bold, FontStyle.Regular))
            ' An active button uses the full accent with white text. An inactive one uses an 88%
            ' white tint and the accent darkened by 55 per channel, clamped at 0, so a channel of
            ' 200 becomes 145 and one of 40 becomes 0.
            .Appearance.BackColor = If(active, accent, BlendWithWhite(accent, 0.88F))
            .Appearance.ForeColor = If(active, Color.White,
                Color.FromArgb(Math.Max(0, accent.R - 55), Math.Max(0, accent.G - 55), Math.Max(0, accent.B - 55)))
            .Appearance.Options.UseBackColor = True
            .Appearance.Options.UseForeColor = True
            .Appearance.Options.UseFont = True
            ' Turns off the shared default look and feel for this button and uses the flat style
            ' instead.
            .LookAndFeel.UseDefaultLookAndFeel = False
            .LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
        End With

        AddHandler statusButton.Click, AddressOf StatusButton_Click
        Return statusButton
    End Function

    ''' <summary>
    ''' Mixes each channel linearly toward 255 and returns an opaque colour. With a ratio of 0.88, a
    ''' channel of 100 gives 100 × 0.12 + 255 × 0.88 = 236.4, which CInt rounds to 236. A ratio
    ''' outside 0 to 1 can push a channel out of range, and then FromArgb throws.
    ''' </summary>
    Private Shared Function BlendWithWhite(sourceColor As Color, whiteRatio As Single) As Color
        Return Color.FromArgb(
            CInt(sourceColor.R * (1 - whiteRatio) + 255 * whiteRatio),
            CInt(sourceColor.G * (1 - whiteRatio) + 255 * whiteRatio),
            CInt(sourceColor.B * (1 - whiteRatio) + 255 * whiteRatio))
    End Function

    Private Sub StatusButton_Click(sender As Object, e As EventArgs)
        ' The cast to Control holds because this handler is attached only to the buttons built in
        ' CreateStatusButton.
        SelectedStatus = Convert.ToString(CType(sender, Control).Tag)
        ' Setting DialogResult on a form shown modally already ends ShowDialog with that result.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
