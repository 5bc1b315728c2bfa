Partial Class FrmGiris
    ' Yalnızca Windows Form Designer tarafından gereklidir.
    Private components As System.ComponentModel.IContainer

    Private rootLayout As DevExpress.Utils.Layout.TablePanel
    Private brandPanel As DevExpress.XtraEditors.PanelControl
    Private loginPanel As DevExpress.XtraEditors.PanelControl
    Private loginCard As DevExpress.XtraEditors.PanelControl
    Private brandContent As DevExpress.XtraEditors.HtmlContentControl
    Private loginHeader As DevExpress.XtraEditors.HtmlContentControl
    Private labelKullanici As DevExpress.XtraEditors.LabelControl
    Private labelSifre As DevExpress.XtraEditors.LabelControl
    Private txtKullanici As DevExpress.XtraEditors.TextEdit
    Private txtSifre As DevExpress.XtraEditors.TextEdit
    Private buttongiris As DevExpress.XtraEditors.SimpleButton
    Private linkSifremiUnuttum As DevExpress.XtraEditors.HyperlinkLabelControl
    Private pictureLogo As DevExpress.XtraEditors.PictureEdit

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.rootLayout = New DevExpress.Utils.Layout.TablePanel()
        Me.brandPanel = New DevExpress.XtraEditors.PanelControl()
        Me.loginPanel = New DevExpress.XtraEditors.PanelControl()
        Me.loginCard = New DevExpress.XtraEditors.PanelControl()
        Me.brandContent = New DevExpress.XtraEditors.HtmlContentControl()
        Me.loginHeader = New DevExpress.XtraEditors.HtmlContentControl()
        Me.labelKullanici = New DevExpress.XtraEditors.LabelControl()
        Me.labelSifre = New DevExpress.XtraEditors.LabelControl()
        Me.txtKullanici = New DevExpress.XtraEditors.TextEdit()
        Me.txtSifre = New DevExpress.XtraEditors.TextEdit()
        Me.buttongiris = New DevExpress.XtraEditors.SimpleButton()
        Me.linkSifremiUnuttum = New DevExpress.XtraEditors.HyperlinkLabelControl()
        Me.pictureLogo = New DevExpress.XtraEditors.PictureEdit()
        Me.SuspendLayout()
        CType(Me.brandPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.loginPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.loginCard, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtKullanici.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSifre.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pictureLogo.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'rootLayout
        '
        Me.rootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rootLayout.Margin = System.Windows.Forms.Padding.Empty
        Me.rootLayout.Padding = System.Windows.Forms.Padding.Empty
        Me.rootLayout.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.rootLayout.Columns.Add(New DevExpress.Utils.Layout.TablePanelColumn(DevExpress.Utils.Layout.TablePanelEntityStyle.Relative, 42.0!))
        Me.rootLayout.Columns.Add(New DevExpress.Utils.Layout.TablePanelColumn(DevExpress.Utils.Layout.TablePanelEntityStyle.Relative, 58.0!))
        Me.rootLayout.Rows.Add(New DevExpress.Utils.Layout.TablePanelRow(DevExpress.Utils.Layout.TablePanelEntityStyle.Relative, 100.0!))
        '
        'brandPanel
        '
        Me.brandPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.brandPanel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.brandPanel.BackColor = System.Drawing.Color.White
        '
        'pictureLogo
        '
        Me.pictureLogo.Parent = Me.brandPanel
        Me.pictureLogo.Location = New System.Drawing.Point(49, 58)
        Me.pictureLogo.Size = New System.Drawing.Size(330, 70)
        Me.pictureLogo.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top
        Me.pictureLogo.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.pictureLogo.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Squeeze
        Me.pictureLogo.Properties.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.pictureLogo.Properties.Appearance.Options.UseBackColor = True
        '
        'brandContent
        '
        Me.brandContent.Parent = Me.brandPanel
        Me.brandContent.Location = New System.Drawing.Point(52, 182)
        Me.brandContent.Size = New System.Drawing.Size(360, 310)
        Me.brandContent.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.brandContent.BackColor = System.Drawing.Color.White
        Me.brandContent.AllowFocus = False
        '
        'loginPanel
        '
        Me.loginPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.loginPanel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.loginPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(252, Byte), Integer))
        '
        'loginCard
        '
        Me.loginCard.Parent = Me.loginPanel
        Me.loginCard.Size = New System.Drawing.Size(430, 470)
        Me.loginCard.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.loginCard.BackColor = System.Drawing.Color.White
        Me.loginCard.Padding = New System.Windows.Forms.Padding(42)
        '
        'loginHeader
        '
        Me.loginHeader.Parent = Me.loginCard
        Me.loginHeader.Location = New System.Drawing.Point(42, 38)
        Me.loginHeader.Size = New System.Drawing.Size(346, 94)
        Me.loginHeader.BackColor = System.Drawing.Color.White
        Me.loginHeader.AllowFocus = False
        '
        'labelKullanici
        '
        Me.labelKullanici.Parent = Me.loginCard
        Me.labelKullanici.Location = New System.Drawing.Point(42, 148)
        Me.labelKullanici.Text = "Kullanıcı adı"
        Me.labelKullanici.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.labelKullanici.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(85, Byte), Integer))
        '
        'txtKullanici
        '
        Me.txtKullanici.Parent = Me.loginCard
        Me.txtKullanici.Location = New System.Drawing.Point(42, 176)
        Me.txtKullanici.Size = New System.Drawing.Size(346, 42)
        Me.txtKullanici.Properties.AutoHeight = False
        Me.txtKullanici.Properties.NullValuePrompt = "Kullanıcı kodunuzu girin"
        Me.txtKullanici.Properties.Appearance.Font = New System.Drawing.Font("Segoe UI", 10.5!)
        Me.txtKullanici.Properties.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.txtKullanici.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.txtKullanici.Properties.Padding = New System.Windows.Forms.Padding(10, 8, 10, 8)
        '
        'labelSifre
        '
        Me.labelSifre.Parent = Me.loginCard
        Me.labelSifre.Location = New System.Drawing.Point(42, 242)
        Me.labelSifre.Text = "Şifre"
        Me.labelSifre.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.labelSifre.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(65, Byte), Integer), CType(CType(85, Byte), Integer))
        '
        'txtSifre
        '
        Me.txtSifre.Parent = Me.loginCard
        Me.txtSifre.Location = New System.Drawing.Point(42, 270)
        Me.txtSifre.Size = New System.Drawing.Size(346, 42)
        Me.txtSifre.Properties.AutoHeight = False
        Me.txtSifre.Properties.NullValuePrompt = "Şifrenizi girin"
        Me.txtSifre.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txtSifre.Properties.Appearance.Font = New System.Drawing.Font("Segoe UI", 10.5!)
        Me.txtSifre.Properties.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.txtSifre.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.txtSifre.Properties.Padding = New System.Windows.Forms.Padding(10, 8, 10, 8)
        '
        'linkSifremiUnuttum
        '
        Me.linkSifremiUnuttum.Parent = Me.loginCard
        Me.linkSifremiUnuttum.Location = New System.Drawing.Point(278, 327)
        CType(Me.linkSifremiUnuttum, DevExpress.XtraEditors.LabelControl).Text = "Şifremi unuttum"
        Me.linkSifremiUnuttum.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.linkSifremiUnuttum.Appearance.ForeColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer))
        AddHandler Me.linkSifremiUnuttum.Click, AddressOf Me.linkSifremiUnuttum_Click
        '
        'buttongiris
        '
        Me.buttongiris.Parent = Me.loginCard
        Me.buttongiris.Location = New System.Drawing.Point(42, 365)
        Me.buttongiris.Size = New System.Drawing.Size(346, 52)
        Me.buttongiris.Text = "Giriş Yap"
        Me.buttongiris.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(99, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.buttongiris.Appearance.ForeColor = System.Drawing.Color.White
        Me.buttongiris.Appearance.Font = New System.Drawing.Font("Segoe UI", 10.5!, System.Drawing.FontStyle.Bold)
        Me.buttongiris.Appearance.Options.UseBackColor = True
        Me.buttongiris.Appearance.Options.UseForeColor = True
        Me.buttongiris.Appearance.Options.UseFont = True
        Me.buttongiris.LookAndFeel.UseDefaultLookAndFeel = False
        Me.buttongiris.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
        AddHandler Me.buttongiris.Click, AddressOf Me.buttongiris_Click
        '
        'loginPanel içine loginCard eklendi
        '
        Me.loginPanel.Controls.Add(Me.loginCard)
        '
        'brandPanel içine pictureLogo ve brandContent eklendi
        '
        Me.brandPanel.Controls.Add(Me.pictureLogo)
        Me.brandPanel.Controls.Add(Me.brandContent)
        '
        'rootLayout column/row
        '
        Me.rootLayout.Controls.Add(Me.brandPanel)
        Me.rootLayout.SetColumn(Me.brandPanel, 0)
        Me.rootLayout.SetRow(Me.brandPanel, 0)
        Me.rootLayout.Controls.Add(Me.loginPanel)
        Me.rootLayout.SetColumn(Me.loginPanel, 1)
        Me.rootLayout.SetRow(Me.loginPanel, 0)
        Me.Controls.Add(Me.rootLayout)
        '
        'Form
        '
        Me.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.Appearance.Options.UseBackColor = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1040, 650)
        Me.MinimumSize = New System.Drawing.Size(920, 600)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.Name = "FrmGiris"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Obredex Tech Chat - Giriş"
        AddHandler Me.Load, AddressOf Me.FrmGiris_Load
        CType(Me.brandPanel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.loginPanel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.loginCard, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtKullanici.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSifre.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pictureLogo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
