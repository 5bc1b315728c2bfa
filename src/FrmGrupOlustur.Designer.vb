Partial Class FrmGrupOlustur
    Inherits DevExpress.XtraEditors.XtraForm

    Private components As System.ComponentModel.IContainer
    Private headerPanel As DevExpress.XtraEditors.PanelControl
    Private titleLabel As DevExpress.XtraEditors.LabelControl
    Private subtitleLabel As DevExpress.XtraEditors.LabelControl
    Private groupNameLabel As DevExpress.XtraEditors.LabelControl
    Private textGroupName As DevExpress.XtraEditors.TextEdit
    Private membersLabel As DevExpress.XtraEditors.LabelControl
    Private searchUsers As DevExpress.XtraEditors.SearchControl
    Private buttonSelectAll As DevExpress.XtraEditors.SimpleButton
    Private buttonClearSelection As DevExpress.XtraEditors.SimpleButton
    Private selectionSummaryLabel As DevExpress.XtraEditors.LabelControl
    Private checkedUsers As DevExpress.XtraEditors.CheckedListBoxControl
    Private announcementCheck As DevExpress.XtraEditors.CheckEdit
    Private footerPanel As DevExpress.XtraEditors.PanelControl
    Private buttonCreate As DevExpress.XtraEditors.SimpleButton
    Private buttonCancel As DevExpress.XtraEditors.SimpleButton

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.headerPanel = New DevExpress.XtraEditors.PanelControl()
        Me.titleLabel = New DevExpress.XtraEditors.LabelControl()
        Me.subtitleLabel = New DevExpress.XtraEditors.LabelControl()
        Me.groupNameLabel = New DevExpress.XtraEditors.LabelControl()
        Me.textGroupName = New DevExpress.XtraEditors.TextEdit()
        Me.membersLabel = New DevExpress.XtraEditors.LabelControl()
        Me.searchUsers = New DevExpress.XtraEditors.SearchControl()
        Me.buttonSelectAll = New DevExpress.XtraEditors.SimpleButton()
        Me.buttonClearSelection = New DevExpress.XtraEditors.SimpleButton()
        Me.selectionSummaryLabel = New DevExpress.XtraEditors.LabelControl()
        Me.checkedUsers = New DevExpress.XtraEditors.CheckedListBoxControl()
        Me.announcementCheck = New DevExpress.XtraEditors.CheckEdit()
        Me.footerPanel = New DevExpress.XtraEditors.PanelControl()
        Me.buttonCreate = New DevExpress.XtraEditors.SimpleButton()
        Me.buttonCancel = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.headerPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.headerPanel.SuspendLayout()
        CType(Me.textGroupName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.searchUsers.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.checkedUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.announcementCheck.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.footerPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.footerPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'headerPanel
        '
        Me.headerPanel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.headerPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.headerPanel.Height = 112
        Me.headerPanel.BackColor = System.Drawing.Color.FromArgb(244, 248, 255)
        Me.headerPanel.Controls.Add(Me.titleLabel)
        Me.headerPanel.Controls.Add(Me.subtitleLabel)
        '
        'titleLabel
        '
        Me.titleLabel.Location = New System.Drawing.Point(30, 28)
        Me.titleLabel.Appearance.Font = New System.Drawing.Font("Segoe UI", 20.0!, System.Drawing.FontStyle.Bold)
        Me.titleLabel.Appearance.ForeColor = System.Drawing.Color.FromArgb(15, 35, 65)
        Me.titleLabel.Text = "Yeni grup oluştur"
        '
        'subtitleLabel
        '
        Me.subtitleLabel.Location = New System.Drawing.Point(32, 70)
        Me.subtitleLabel.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        Me.subtitleLabel.Appearance.ForeColor = System.Drawing.Color.FromArgb(100, 116, 139)
        Me.subtitleLabel.Text = "Grup bilgilerini girin ve ekip arkadaşlarınızı seçin"
        '
        'groupNameLabel
        '
        Me.groupNameLabel.Location = New System.Drawing.Point(30, 140)
        Me.groupNameLabel.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.groupNameLabel.Text = "Grup adı"
        '
        'textGroupName
        '
        Me.textGroupName.Location = New System.Drawing.Point(30, 168)
        Me.textGroupName.Size = New System.Drawing.Size(500, 42)
        Me.textGroupName.Properties.AutoHeight = False
        Me.textGroupName.Properties.MaxLength = 25
        Me.textGroupName.Properties.NullValuePrompt = "Örn. Yazılım Ekibi"
        Me.textGroupName.Properties.Appearance.Font = New System.Drawing.Font("Segoe UI", 10.5!)
        Me.textGroupName.Properties.Appearance.BackColor = System.Drawing.Color.FromArgb(248, 250, 252)
        Me.textGroupName.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.textGroupName.Properties.Padding = New System.Windows.Forms.Padding(10, 8, 10, 8)
        '
        'announcementCheck
        '
        Me.announcementCheck.Location = New System.Drawing.Point(30, 222)
        Me.announcementCheck.Size = New System.Drawing.Size(500, 28)
        Me.announcementCheck.Text = "Duyuru kanalı (yalnızca yöneticiler mesaj gönderebilir)"
        Me.announcementCheck.Properties.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!)
        '
        'membersLabel
        '
        Me.membersLabel.Location = New System.Drawing.Point(30, 266)
        Me.membersLabel.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.membersLabel.Text = "Grup üyeleri"
        '
        'searchUsers
        '
        Me.searchUsers.Location = New System.Drawing.Point(30, 294)
        Me.searchUsers.Size = New System.Drawing.Size(500, 38)
        Me.searchUsers.Client = Me.checkedUsers
        Me.searchUsers.Properties.Client = Me.checkedUsers
        Me.searchUsers.Properties.NullValuePrompt = "Ad, kullanıcı kodu veya departman ara"
        '
        'buttonSelectAll
        '
        Me.buttonSelectAll.Location = New System.Drawing.Point(30, 342)
        Me.buttonSelectAll.Size = New System.Drawing.Size(112, 32)
        Me.buttonSelectAll.Text = "Tümünü Seç"
        Me.buttonSelectAll.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.buttonSelectAll.Appearance.ForeColor = System.Drawing.Color.FromArgb(37, 99, 235)
        Me.buttonSelectAll.Appearance.Options.UseFont = True
        Me.buttonSelectAll.Appearance.Options.UseForeColor = True
        AddHandler Me.buttonSelectAll.Click, AddressOf Me.buttonSelectAll_Click
        '
        'buttonClearSelection
        '
        Me.buttonClearSelection.Location = New System.Drawing.Point(150, 342)
        Me.buttonClearSelection.Size = New System.Drawing.Size(128, 32)
        Me.buttonClearSelection.Text = "Seçimi Temizle"
        Me.buttonClearSelection.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.buttonClearSelection.Appearance.ForeColor = System.Drawing.Color.FromArgb(37, 99, 235)
        Me.buttonClearSelection.Appearance.Options.UseFont = True
        Me.buttonClearSelection.Appearance.Options.UseForeColor = True
        AddHandler Me.buttonClearSelection.Click, AddressOf Me.buttonClearSelection_Click
        '
        'selectionSummaryLabel
        '
        Me.selectionSummaryLabel.Location = New System.Drawing.Point(410, 350)
        Me.selectionSummaryLabel.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.None
        Me.selectionSummaryLabel.Size = New System.Drawing.Size(120, 24)
        Me.selectionSummaryLabel.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.selectionSummaryLabel.Appearance.ForeColor = System.Drawing.Color.FromArgb(71, 85, 105)
        Me.selectionSummaryLabel.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.selectionSummaryLabel.Text = "0 kişi seçili"
        '
        'checkedUsers
        '
        Me.checkedUsers.Location = New System.Drawing.Point(30, 384)
        Me.checkedUsers.Size = New System.Drawing.Size(500, 240)
        Me.checkedUsers.CheckOnClick = True
        Me.checkedUsers.ItemHeight = 38
        Me.checkedUsers.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        Me.checkedUsers.Appearance.Font = New System.Drawing.Font("Segoe UI", 10.0!)
        AddHandler Me.checkedUsers.ItemCheck, AddressOf Me.checkedUsers_ItemCheck
        '
        'footerPanel
        '
        Me.footerPanel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.footerPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.footerPanel.Height = 78
        Me.footerPanel.BackColor = System.Drawing.Color.White
        Me.footerPanel.Controls.Add(Me.buttonCancel)
        Me.footerPanel.Controls.Add(Me.buttonCreate)
        '
        'buttonCancel
        '
        Me.buttonCancel.Location = New System.Drawing.Point(310, 18)
        Me.buttonCancel.Size = New System.Drawing.Size(105, 42)
        Me.buttonCancel.Text = "Vazgeç"
        Me.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        AddHandler Me.buttonCancel.Click, AddressOf Me.buttonCancel_Click
        '
        'buttonCreate
        '
        Me.buttonCreate.Location = New System.Drawing.Point(425, 18)
        Me.buttonCreate.Size = New System.Drawing.Size(105, 42)
        Me.buttonCreate.Text = "Oluştur"
        Me.buttonCreate.Appearance.BackColor = System.Drawing.Color.FromArgb(37, 99, 235)
        Me.buttonCreate.Appearance.ForeColor = System.Drawing.Color.White
        Me.buttonCreate.Appearance.Font = New System.Drawing.Font("Segoe UI", 9.5!, System.Drawing.FontStyle.Bold)
        Me.buttonCreate.Appearance.Options.UseBackColor = True
        Me.buttonCreate.Appearance.Options.UseForeColor = True
        Me.buttonCreate.Appearance.Options.UseFont = True
        AddHandler Me.buttonCreate.Click, AddressOf Me.buttonCreate_Click
        '
        'FrmGrupOlustur
        '
        Me.Appearance.BackColor = System.Drawing.Color.White
        Me.Appearance.Options.UseBackColor = True
        Me.CancelButton = Me.buttonCancel
        Me.ClientSize = New System.Drawing.Size(560, 724)
        Me.Controls.Add(Me.checkedUsers)
        Me.Controls.Add(Me.selectionSummaryLabel)
        Me.Controls.Add(Me.buttonClearSelection)
        Me.Controls.Add(Me.buttonSelectAll)
        Me.Controls.Add(Me.searchUsers)
        Me.Controls.Add(Me.membersLabel)
        Me.Controls.Add(Me.textGroupName)
        Me.Controls.Add(Me.groupNameLabel)
        Me.Controls.Add(Me.announcementCheck)
        Me.Controls.Add(Me.footerPanel)
        Me.Controls.Add(Me.headerPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmGrupOlustur"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Yeni Grup"
        Me.footerPanel.ResumeLayout(False)
        CType(Me.footerPanel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.checkedUsers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.announcementCheck.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.searchUsers.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.textGroupName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.headerPanel.ResumeLayout(False)
        Me.headerPanel.PerformLayout()
        CType(Me.headerPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class
