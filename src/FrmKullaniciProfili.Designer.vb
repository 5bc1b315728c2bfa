Partial Class FrmKullaniciProfili
    Inherits DevExpress.XtraEditors.XtraForm

    Private components As System.ComponentModel.IContainer
    Private headerPanel As DevExpress.XtraEditors.PanelControl
    Private picturePhoto As DevExpress.XtraEditors.PictureEdit
    Private labelAd As DevExpress.XtraEditors.LabelControl
    Private labelKod As DevExpress.XtraEditors.LabelControl
    Private labelGorev As DevExpress.XtraEditors.LabelControl
    Private captionDepartman As DevExpress.XtraEditors.LabelControl
    Private valueDepartman As DevExpress.XtraEditors.LabelControl
    Private captionEposta As DevExpress.XtraEditors.LabelControl
    Private valueEposta As DevExpress.XtraEditors.LabelControl
    Private captionAciklama As DevExpress.XtraEditors.LabelControl
    Private valueGorev As DevExpress.XtraEditors.LabelControl
    Private buttonFotoDegistir As DevExpress.XtraEditors.SimpleButton
    Private buttonKapat As DevExpress.XtraEditors.SimpleButton

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.headerPanel = New DevExpress.XtraEditors.PanelControl()
        Me.picturePhoto = New DevExpress.XtraEditors.PictureEdit()
        Me.labelAd = New DevExpress.XtraEditors.LabelControl()
        Me.labelKod = New DevExpress.XtraEditors.LabelControl()
        Me.labelGorev = New DevExpress.XtraEditors.LabelControl()
        Me.captionDepartman = New DevExpress.XtraEditors.LabelControl()
        Me.valueDepartman = New DevExpress.XtraEditors.LabelControl()
        Me.captionEposta = New DevExpress.XtraEditors.LabelControl()
        Me.valueEposta = New DevExpress.XtraEditors.LabelControl()
        Me.captionAciklama = New DevExpress.XtraEditors.LabelControl()
        Me.valueGorev = New DevExpress.XtraEditors.LabelControl()
        Me.buttonFotoDegistir = New DevExpress.XtraEditors.SimpleButton()
        Me.buttonKapat = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.headerPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.headerPanel.SuspendLayout()
        CType(Me.picturePhoto.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'headerPanel
        '
        Me.headerPanel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.headerPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.headerPanel.Height = 170
        Me.headerPanel.BackColor = System.Drawing.Color.FromArgb(244, 248, 255)
        Me.headerPanel.Controls.Add(Me.picturePhoto)
        Me.headerPanel.Controls.Add(Me.labelAd)
        Me.headerPanel.Controls.Add(Me.labelKod)
        Me.headerPanel.Controls.Add(Me.labelGorev)
        '
        'picturePhoto
        '
        Me.picturePhoto.Location = New System.Drawing.Point(30, 34)
        Me.picturePhoto.Size = New System.Drawing.Size(96, 96)
        Me.picturePhoto.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.picturePhoto.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom
        Me.picturePhoto.Properties.ShowMenu = False
        Me.picturePhoto.Properties.ShowCameraMenuItem = DevExpress.XtraEditors.Controls.CameraMenuItemVisibility.Never
        '
        'buttonFotoDegistir
        '
        Me.buttonFotoDegistir.Location = New System.Drawing.Point(24, 136)
        Me.buttonFotoDegistir.Size = New System.Drawing.Size(116, 30)
        Me.buttonFotoDegistir.Text = "Fotoğrafı Değiştir"
        Me.buttonFotoDegistir.Appearance.Font = New System.Drawing.Font("Segoe UI", 8.5!, System.Drawing.FontStyle.Bold)
        Me.buttonFotoDegistir.Appearance.ForeColor = System.Drawing.Color.FromArgb(37, 99, 235)
        Me.buttonFotoDegistir.Appearance.Options.UseFont = True
        Me.buttonFotoDegistir.Appearance.Options.UseForeColor = True
        Me.buttonFotoDegistir.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light
        Me.buttonFotoDegistir.Visible = False
        AddHandler Me.buttonFotoDegistir.Click, AddressOf Me.buttonFotoDegistir_Click
        Me.headerPanel.Controls.Add(Me.buttonFotoDegistir)
        '
        'labelAd
        '
        Me.labelAd.Location = New System.Drawing.Point(152, 42)
        Me.labelAd.Appearance.Font = New System.Drawing.Font("Segoe UI", 20.0!, System.Drawing.FontStyle.Bold)
        Me.labelAd.Appearance.ForeColor = System.Drawing.Color.FromArgb(15, 35, 65)
        Me.labelAd.Text = "Kullanıcı adı"
        '
        'labelKod
        '
        Me.labelKod.Location = New System.Drawing.Point(154, 83)
        Me.labelKod.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.labelKod.Appearance.ForeColor = System.Drawing.Color.FromArgb(100, 116, 139)
        Me.labelKod.Text = "Kullanıcı kodu"
        '
        'labelGorev
        '
        Me.labelGorev.Location = New System.Drawing.Point(154, 111)
        Me.labelGorev.Appearance.Font = New System.Drawing.Font("Segoe UI", 10.0!, System.Drawing.FontStyle.Bold)
        Me.labelGorev.Appearance.ForeColor = System.Drawing.Color.FromArgb(37, 99, 235)
        Me.labelGorev.Text = "Görev"
        '
        'captionDepartman
        '
        Me.captionDepartman.Location = New System.Drawing.Point(34, 202)
        Me.captionDepartman.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.captionDepartman.Appearance.ForeColor = System.Drawing.Color.FromArgb(100, 116, 139)
        Me.captionDepartman.Text = "DEPARTMAN"
        '
        'valueDepartman
        '
        Me.valueDepartman.Location = New System.Drawing.Point(34, 228)
        Me.valueDepartman.Appearance.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.valueDepartman.Text = "Belirtilmemiş"
        '
        'captionEposta
        '
        Me.captionEposta.Location = New System.Drawing.Point(34, 274)
        Me.captionEposta.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.captionEposta.Appearance.ForeColor = System.Drawing.Color.FromArgb(100, 116, 139)
        Me.captionEposta.Text = "E-POSTA"
        '
        'valueEposta
        '
        Me.valueEposta.Location = New System.Drawing.Point(34, 300)
        Me.valueEposta.Appearance.Font = New System.Drawing.Font("Segoe UI", 11.0!)
        Me.valueEposta.Text = "Belirtilmemiş"
        '
        'captionAciklama
        '
        Me.captionAciklama.Location = New System.Drawing.Point(34, 346)
        Me.captionAciklama.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.captionAciklama.Appearance.ForeColor = System.Drawing.Color.FromArgb(100, 116, 139)
        Me.captionAciklama.Text = "GÖREV"
        '
        'valueGorev
        '
        Me.valueGorev.Location = New System.Drawing.Point(34, 374)
        Me.valueGorev.Size = New System.Drawing.Size(452, 42)
        Me.valueGorev.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.valueGorev.Appearance.Font = New System.Drawing.Font("Segoe UI", 10.5!)
        Me.valueGorev.Appearance.ForeColor = System.Drawing.Color.FromArgb(30, 41, 59)
        Me.valueGorev.Appearance.Options.UseFont = True
        Me.valueGorev.Appearance.Options.UseForeColor = True
        Me.valueGorev.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.Wrap
        Me.valueGorev.Text = "Görev bilgisi belirtilmemiş."
        '
        'buttonKapat
        '
        Me.buttonKapat.Location = New System.Drawing.Point(366, 430)
        Me.buttonKapat.Size = New System.Drawing.Size(120, 42)
        Me.buttonKapat.Text = "Kapat"
        Me.buttonKapat.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        AddHandler Me.buttonKapat.Click, AddressOf Me.buttonKapat_Click
        '
        'FrmKullaniciProfili
        '
        Me.Appearance.BackColor = System.Drawing.Color.White
        Me.Appearance.Options.UseBackColor = True
        Me.ClientSize = New System.Drawing.Size(520, 500)
        Me.Controls.Add(Me.buttonKapat)
        Me.Controls.Add(Me.valueGorev)
        Me.Controls.Add(Me.captionAciklama)
        Me.Controls.Add(Me.valueEposta)
        Me.Controls.Add(Me.captionEposta)
        Me.Controls.Add(Me.valueDepartman)
        Me.Controls.Add(Me.captionDepartman)
        Me.Controls.Add(Me.headerPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmKullaniciProfili"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Kullanıcı Profili"
        CType(Me.picturePhoto.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.headerPanel.ResumeLayout(False)
        Me.headerPanel.PerformLayout()
        CType(Me.headerPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
