Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Partial Class FrmDosyaOnizleme
    Inherits XtraForm

    Private components As System.ComponentModel.IContainer
    Private headerPanel As PanelControl
    Private lblTitle As LabelControl
    Private lblSubtitle As LabelControl
    Private previewPanel As PanelControl
    Private picPreview As PictureEdit
    Private lblPreviewMessage As LabelControl
    Private infoPanel As PanelControl
    Private lblFileName As LabelControl
    Private lblFileDetails As LabelControl
    Private footerPanel As PanelControl
    Private btnCancel As SimpleButton
    Private btnSend As SimpleButton

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.headerPanel = New DevExpress.XtraEditors.PanelControl()
        Me.lblTitle = New DevExpress.XtraEditors.LabelControl()
        Me.lblSubtitle = New DevExpress.XtraEditors.LabelControl()
        Me.previewPanel = New DevExpress.XtraEditors.PanelControl()
        Me.picPreview = New DevExpress.XtraEditors.PictureEdit()
        Me.lblPreviewMessage = New DevExpress.XtraEditors.LabelControl()
        Me.infoPanel = New DevExpress.XtraEditors.PanelControl()
        Me.lblFileName = New DevExpress.XtraEditors.LabelControl()
        Me.lblFileDetails = New DevExpress.XtraEditors.LabelControl()
        Me.footerPanel = New DevExpress.XtraEditors.PanelControl()
        Me.btnCancel = New DevExpress.XtraEditors.SimpleButton()
        Me.btnSend = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.headerPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.headerPanel.SuspendLayout()
        CType(Me.previewPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.previewPanel.SuspendLayout()
        CType(Me.picPreview.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.infoPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.infoPanel.SuspendLayout()
        CType(Me.footerPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.footerPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'headerPanel
        '
        Me.headerPanel.BorderStyle = BorderStyles.NoBorder
        Me.headerPanel.Dock = DockStyle.Top
        Me.headerPanel.Height = 82
        Me.headerPanel.Padding = New Padding(24, 18, 24, 10)
        Me.headerPanel.Appearance.BackColor = Color.White
        Me.headerPanel.Appearance.Options.UseBackColor = True
        Me.headerPanel.Controls.Add(Me.lblSubtitle)
        Me.headerPanel.Controls.Add(Me.lblTitle)
        '
        'lblTitle
        '
        Me.lblTitle.Appearance.Font = New Font("Segoe UI Semibold", 16.0!, FontStyle.Bold)
        Me.lblTitle.Appearance.ForeColor = Color.FromArgb(15, 23, 42)
        Me.lblTitle.Location = New Point(24, 17)
        Me.lblTitle.Text = "Göndermeden önce kontrol edin"
        '
        'lblSubtitle
        '
        Me.lblSubtitle.Appearance.Font = New Font("Segoe UI", 9.0!)
        Me.lblSubtitle.Appearance.ForeColor = Color.FromArgb(100, 116, 139)
        Me.lblSubtitle.Location = New Point(25, 51)
        Me.lblSubtitle.Text = "Dosya yalnızca Gönder düğmesine bastığınızda paylaşılır."
        '
        'previewPanel
        '
        Me.previewPanel.BorderStyle = BorderStyles.NoBorder
        Me.previewPanel.Dock = DockStyle.Fill
        Me.previewPanel.Padding = New Padding(24, 12, 24, 12)
        Me.previewPanel.Appearance.BackColor = Color.FromArgb(245, 247, 251)
        Me.previewPanel.Appearance.Options.UseBackColor = True
        Me.previewPanel.Controls.Add(Me.picPreview)
        Me.previewPanel.Controls.Add(Me.lblPreviewMessage)
        '
        'picPreview
        '
        Me.picPreview.Dock = DockStyle.Fill
        Me.picPreview.Properties.BorderStyle = BorderStyles.Simple
        Me.picPreview.Properties.ShowCameraMenuItem = CameraMenuItemVisibility.Never
        Me.picPreview.Properties.SizeMode = PictureSizeMode.Squeeze
        Me.picPreview.Properties.AllowFocused = False
        Me.picPreview.Properties.Appearance.BackColor = Color.White
        Me.picPreview.Properties.Appearance.Options.UseBackColor = True
        '
        'lblPreviewMessage
        '
        Me.lblPreviewMessage.Appearance.Font = New Font("Segoe UI", 11.0!)
        Me.lblPreviewMessage.Appearance.ForeColor = Color.FromArgb(71, 85, 105)
        Me.lblPreviewMessage.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center
        Me.lblPreviewMessage.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        Me.lblPreviewMessage.AutoSizeMode = LabelAutoSizeMode.None
        Me.lblPreviewMessage.Dock = DockStyle.Fill
        '
        'infoPanel
        '
        Me.infoPanel.BorderStyle = BorderStyles.NoBorder
        Me.infoPanel.Dock = DockStyle.Bottom
        Me.infoPanel.Height = 76
        Me.infoPanel.Padding = New Padding(24, 12, 24, 8)
        Me.infoPanel.Appearance.BackColor = Color.White
        Me.infoPanel.Appearance.Options.UseBackColor = True
        Me.infoPanel.Controls.Add(Me.lblFileDetails)
        Me.infoPanel.Controls.Add(Me.lblFileName)
        '
        'lblFileName
        '
        Me.lblFileName.Appearance.Font = New Font("Segoe UI Semibold", 10.5!, FontStyle.Bold)
        Me.lblFileName.Appearance.ForeColor = Color.FromArgb(30, 41, 59)
        Me.lblFileName.AutoSizeMode = LabelAutoSizeMode.None
        Me.lblFileName.Location = New Point(24, 13)
        Me.lblFileName.Size = New Size(570, 24)
        Me.lblFileName.Appearance.TextOptions.Trimming = DevExpress.Utils.Trimming.EllipsisCharacter
        '
        'lblFileDetails
        '
        Me.lblFileDetails.Appearance.Font = New Font("Segoe UI", 9.0!)
        Me.lblFileDetails.Appearance.ForeColor = Color.FromArgb(100, 116, 139)
        Me.lblFileDetails.Location = New Point(25, 43)
        '
        'footerPanel
        '
        Me.footerPanel.BorderStyle = BorderStyles.NoBorder
        Me.footerPanel.Dock = DockStyle.Bottom
        Me.footerPanel.Height = 72
        Me.footerPanel.Padding = New Padding(24, 14, 24, 14)
        Me.footerPanel.Appearance.BackColor = Color.White
        Me.footerPanel.Appearance.Options.UseBackColor = True
        Me.footerPanel.Controls.Add(Me.btnSend)
        Me.footerPanel.Controls.Add(Me.btnCancel)
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = DialogResult.Cancel
        Me.btnCancel.Location = New Point(386, 14)
        Me.btnCancel.Size = New Size(100, 42)
        Me.btnCancel.Text = "Vazgeç"
        Me.btnCancel.Appearance.Font = New Font("Segoe UI Semibold", 9.5!)
        Me.btnCancel.Appearance.Options.UseFont = True
        '
        'btnSend
        '
        Me.btnSend.DialogResult = DialogResult.OK
        Me.btnSend.Location = New Point(494, 14)
        Me.btnSend.Size = New Size(112, 42)
        Me.btnSend.Text = "Gönder"
        Me.btnSend.Appearance.BackColor = Color.FromArgb(37, 99, 235)
        Me.btnSend.Appearance.ForeColor = Color.White
        Me.btnSend.Appearance.Font = New Font("Segoe UI Semibold", 9.5!, FontStyle.Bold)
        Me.btnSend.Appearance.Options.UseBackColor = True
        Me.btnSend.Appearance.Options.UseForeColor = True
        Me.btnSend.Appearance.Options.UseFont = True
        '
        'FrmDosyaOnizleme
        '
        Me.AcceptButton = Me.btnSend
        Me.CancelButton = Me.btnCancel
        Me.AutoScaleDimensions = New SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.BackColor = Color.White
        Me.ClientSize = New Size(630, 590)
        Me.Controls.Add(Me.previewPanel)
        Me.Controls.Add(Me.infoPanel)
        Me.Controls.Add(Me.footerPanel)
        Me.Controls.Add(Me.headerPanel)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmDosyaOnizleme"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Dosya Önizleme"
        CType(Me.headerPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.headerPanel.ResumeLayout(False)
        Me.headerPanel.PerformLayout()
        CType(Me.previewPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.previewPanel.ResumeLayout(False)
        CType(Me.picPreview.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.infoPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.infoPanel.ResumeLayout(False)
        Me.infoPanel.PerformLayout()
        CType(Me.footerPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.footerPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
