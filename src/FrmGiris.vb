' Runs the login screen. It fills the branding and header HTML blocks at runtime and keeps the
' login card centred in its panel. It sends the entered user code and password to the chat
' authentication service. On success it opens the chat window with the returned session and
' profile data and hides itself; on a rejected login or an exception it shows the message and
' stays open. The Load handler makes Enter move from the user field to the password field and then
' press the login button.
Imports DevExpress.XtraEditors

Public Class FrmGiris
    Inherits XtraForm

    Public Sub New()
        InitializeComponent()
        ConfigureRuntimeContent()
        ' The theme is applied last, after the designer controls and the runtime content exist.
        ArayuzTemasi.Apply(Me)
    End Sub

    Private Sub ConfigureRuntimeContent()
        pictureLogo.Image = ArayuzVarliklari.LoadLogo()

        ' The anonymous object's Title and Description fill the ${Title} and ${Description}
        ' placeholders in the template set just below.
        brandContent.DataContext = New With {
            .Title = "Obredex Tech Chat",
            .Description = "Ekiplerinizi, departmanlarınızı ve kurumsal iletişiminizi tek merkezde buluşturun."
        }
        brandContent.HtmlTemplate.Set(
            "<div class='brand-copy'><div class='eyebrow'>OBREDEX TECH</div>" &
            "<div class='title'>${Title}</div><div class='description'>${Description}</div>" &
            "<div class='feature'>● Anlık ve güvenli iletişim</div>" &
            "<div class='feature'>● Grup ve dosya paylaşımı</div>" &
            "<div class='feature'>● Kurumsal kullanıcı dizini</div></div>",
            ".brand-copy{display:flex;flex-direction:column;padding:18px 0;color:#0f3f73;}" &
            ".eyebrow{font-size:11px;font-weight:700;color:#788c13;letter-spacing:2px;}" &
            ".title{font-size:30px;font-weight:700;margin-top:12px;color:#0f3f73;}" &
            ".description{font-size:14px;color:#52627a;margin-top:16px;max-width:330px;}" &
            ".feature{font-size:12px;color:#273b57;margin-top:18px;}")

        loginHeader.DataContext = New With {
            .Title = "Tekrar hoş geldiniz",
            .Subtitle = "Obredex Tech Chat hesabınızla devam edin"
        }
        loginHeader.HtmlTemplate.Set(
            "<div class='header'><div class='title'>${Title}</div><div class='subtitle'>${Subtitle}</div></div>",
            ".header{display:flex;flex-direction:column;}.title{font-size:24px;font-weight:700;color:#10213b;}" &
            ".subtitle{font-size:12px;color:#7a879b;margin-top:9px;}")

        ' The handler is called once directly so the card is centred at first layout, without
        ' waiting for a resize.
        AddHandler loginPanel.Resize, AddressOf LoginPanel_Resize
        LoginPanel_Resize(loginPanel, EventArgs.Empty)
    End Sub

    Private Sub LoginPanel_Resize(sender As Object, e As EventArgs)
        ' Example: a panel 800 wide and a card 360 wide gives Left 220. When the panel is narrower
        ' than the card, Max clamps the offset to 0 so the card never moves off the left edge.
        loginCard.Left = CInt(Math.Max(0, (loginPanel.ClientSize.Width - loginCard.Width) / 2))
        loginCard.Top = CInt(Math.Max(0, (loginPanel.ClientSize.Height - loginCard.Height) / 2))
    End Sub

    Private Sub linkSifremiUnuttum_Click(sender As Object, e As EventArgs)
        XtraMessageBox.Show("Şifre işlemleri ETA kullanıcı yönetimi üzerinden yapılmaktadır. Lütfen sistem yöneticinizle iletişime geçin.", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub FrmGiris_Load(sender As Object, e As EventArgs)
        AddHandler txtKullanici.KeyDown, Sub(s, ev)
                                             If ev.KeyCode = Keys.Enter Then
                                                 txtSifre.Focus()
                                                 ' SuppressKeyPress stops the Enter key from also
                                                 ' reaching the text box.
                                                 ev.SuppressKeyPress = True
                                             End If
                                         End Sub
        AddHandler txtSifre.KeyDown, Sub(s, ev)
                                         If ev.KeyCode = Keys.Enter Then
                                             buttongiris.PerformClick()
                                             ev.SuppressKeyPress = True
                                         End If
                                     End Sub
    End Sub

    Private Async Sub buttongiris_Click(sender As Object, e As EventArgs)
        ' The user code must have non-space text because it is trimmed. The password is only
        ' checked for emptiness and is sent untrimmed.
        If String.IsNullOrWhiteSpace(txtKullanici.Text) OrElse String.IsNullOrEmpty(txtSifre.Text) Then
            XtraMessageBox.Show("Lütfen kullanıcı kodu ve şifre alanlarını doldurunuz.", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim kullaniciKodu = txtKullanici.Text.Trim()
        Dim sifre = txtSifre.Text
        ' The button stays disabled while the await is pending, so a second click cannot start a
        ' parallel login. Finally re-enables it on every path, including the early Return.
        buttongiris.Enabled = False
        buttongiris.Text = "Giriş yapılıyor..."

        Try
            Dim sonuc = Await SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync(kullaniciKodu, sifre)
            If Not sonuc.Basarili Then
                XtraMessageBox.Show(sonuc.HataMesaji, "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Only the password is cleared, so the user can retry without retyping the user
                ' code.
                txtSifre.Clear()
                txtSifre.Focus()
                Return
            End If

            Dim frmChat As New FrmChat(sonuc.KullaniciKodu, sonuc.OturumAnahtari, sonuc.GorunenAd, sonuc.KullaniciRehberi, sonuc.MevcutProfil, True)
            frmChat.Show()
            Me.Hide()
        Catch ex As Exception
            ' This catches failures from the service call and also from building or showing the
            ' chat form, and reports both as an unreachable service.
            XtraMessageBox.Show("Giriş servisine ulaşılamadı: " & ex.Message, "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            buttongiris.Enabled = True
            buttongiris.Text = "Giriş Yap"
        End Try
    End Sub
End Class
