Imports DevExpress.XtraEditors.Controls

Partial Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    Private Const HistoryPageSize As Integer = 50
    Private Const MaximumReplyNavigationPages As Integer = 20
    Private modernRoot As DevExpress.Utils.Layout.TablePanel
    Private sidebar As DevExpress.XtraEditors.PanelControl
    Private conversation As DevExpress.XtraEditors.PanelControl
    Private sidebarHeader As DevExpress.XtraEditors.PanelControl
    Private brandHeader As DevExpress.XtraEditors.HtmlContentControl
    Private conversationTitle As DevExpress.XtraEditors.HtmlContentControl
    Private components As System.ComponentModel.IContainer
    Private alertControl1 As DevExpress.XtraBars.Alerter.AlertControl

    Private flowMessage As DxDikeyAkisPaneli
    Private lstusers As DevExpress.XtraEditors.ListBoxControl
    Private buttonsend As DevExpress.XtraEditors.SimpleButton
    Private dosyabtn As DevExpress.XtraEditors.SimpleButton
    Private anketbtn As DevExpress.XtraEditors.SimpleButton
    Private buttongrup As DevExpress.XtraEditors.SimpleButton
    Private buttonkisi As DevExpress.XtraEditors.SimpleButton
    Private txtMessage As DevExpress.XtraEditors.MemoEdit
    Private txtAra As DevExpress.XtraEditors.SearchControl
    Private txtKullaniciAra As DevExpress.XtraEditors.SearchControl
    Private panelChatHeader As DevExpress.XtraEditors.PanelControl

    Private pictureAvatar As DevExpress.XtraEditors.PictureEdit
    Private pictureBrandLogo As DevExpress.XtraEditors.PictureEdit
    Private btnDurumGuncelle As DevExpress.XtraEditors.SimpleButton
    Private panel1 As DevExpress.XtraEditors.PanelControl
    Private btnGrupMenu As DevExpress.XtraEditors.SimpleButton
    Private popupMenu1 As DevExpress.XtraBars.PopupMenu
    Private barManager1 As DevExpress.XtraBars.BarManager
    Private barDockControlTop As DevExpress.XtraBars.BarDockControl
    Private barDockControlBottom As DevExpress.XtraBars.BarDockControl
    Private barDockControlLeft As DevExpress.XtraBars.BarDockControl
    Private barDockControlRight As DevExpress.XtraBars.BarDockControl

    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        modernRoot = New DevExpress.Utils.Layout.TablePanel()
        sidebar = New DevExpress.XtraEditors.PanelControl()
        lstusers = New DevExpress.XtraEditors.ListBoxControl()
        sidebarHeader = New DevExpress.XtraEditors.PanelControl()
        pictureBrandLogo = New DevExpress.XtraEditors.PictureEdit()
        brandHeader = New DevExpress.XtraEditors.HtmlContentControl()
        btnDurumGuncelle = New DevExpress.XtraEditors.SimpleButton()
        buttongrup = New DevExpress.XtraEditors.SimpleButton()
        buttonkisi = New DevExpress.XtraEditors.SimpleButton()
        txtKullaniciAra = New DevExpress.XtraEditors.SearchControl()
        conversation = New DevExpress.XtraEditors.PanelControl()
        flowMessage = New DxDikeyAkisPaneli()
        panel1 = New DevExpress.XtraEditors.PanelControl()
        txtMessage = New DevExpress.XtraEditors.MemoEdit()
        anketbtn = New DevExpress.XtraEditors.SimpleButton()
        dosyabtn = New DevExpress.XtraEditors.SimpleButton()
        buttonsend = New DevExpress.XtraEditors.SimpleButton()
        panelChatHeader = New DevExpress.XtraEditors.PanelControl()
        pictureAvatar = New DevExpress.XtraEditors.PictureEdit()
        conversationTitle = New DevExpress.XtraEditors.HtmlContentControl()
        btnGrupMenu = New DevExpress.XtraEditors.SimpleButton()
        txtAra = New DevExpress.XtraEditors.SearchControl()
        alertControl1 = New DevExpress.XtraBars.Alerter.AlertControl(components)
        barManager1 = New DevExpress.XtraBars.BarManager(components)
        barDockControlTop = New DevExpress.XtraBars.BarDockControl()
        barDockControlBottom = New DevExpress.XtraBars.BarDockControl()
        barDockControlLeft = New DevExpress.XtraBars.BarDockControl()
        barDockControlRight = New DevExpress.XtraBars.BarDockControl()
        popupMenu1 = New DevExpress.XtraBars.PopupMenu(components)
        CType(modernRoot, System.ComponentModel.ISupportInitialize).BeginInit()
        modernRoot.SuspendLayout()
        CType(sidebar, System.ComponentModel.ISupportInitialize).BeginInit()
        sidebar.SuspendLayout()
        CType(lstusers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(sidebarHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        sidebarHeader.SuspendLayout()
        CType(pictureBrandLogo.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(brandHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(txtKullaniciAra.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(conversation, System.ComponentModel.ISupportInitialize).BeginInit()
        conversation.SuspendLayout()
        CType(flowMessage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        panel1.SuspendLayout()
        CType(txtMessage.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(panelChatHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        panelChatHeader.SuspendLayout()
        CType(pictureAvatar.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(conversationTitle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(txtAra.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(barManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(popupMenu1, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' modernRoot
        ' 
        modernRoot.Appearance.BackColor = Color.FromArgb(CByte(226), CByte(232), CByte(240))
        modernRoot.Appearance.Options.UseBackColor = True
        modernRoot.Columns.AddRange(New DevExpress.Utils.Layout.TablePanelColumn() {New DevExpress.Utils.Layout.TablePanelColumn(DevExpress.Utils.Layout.TablePanelEntityStyle.Absolute, 350F), New DevExpress.Utils.Layout.TablePanelColumn(DevExpress.Utils.Layout.TablePanelEntityStyle.Relative, 100F)})
        modernRoot.Controls.Add(sidebar)
        modernRoot.Controls.Add(conversation)
        modernRoot.Dock = DockStyle.Fill
        modernRoot.Location = New Point(0, 0)
        modernRoot.Margin = New Padding(0)
        modernRoot.Name = "modernRoot"
        modernRoot.Rows.AddRange(New DevExpress.Utils.Layout.TablePanelRow() {New DevExpress.Utils.Layout.TablePanelRow(DevExpress.Utils.Layout.TablePanelEntityStyle.Relative, 100F)})
        modernRoot.Size = New Size(1180, 760)
        modernRoot.TabIndex = 2
        ' 
        ' sidebar
        ' 
        sidebar.Appearance.BackColor = Color.White
        sidebar.Appearance.Options.UseBackColor = True
        sidebar.BorderStyle = BorderStyles.NoBorder
        modernRoot.SetColumn(sidebar, 0)
        sidebar.Controls.Add(lstusers)
        sidebar.Controls.Add(sidebarHeader)
        sidebar.Dock = DockStyle.Fill
        sidebar.Location = New Point(3, 3)
        sidebar.Name = "sidebar"
        modernRoot.SetRow(sidebar, 0)
        sidebar.Size = New Size(344, 754)
        sidebar.TabIndex = 0
        ' 
        ' lstusers
        ' 
        lstusers.Dock = DockStyle.Fill
        lstusers.ItemHeight = 74
        lstusers.Location = New Point(0, 142)
        lstusers.Name = "lstusers"
        lstusers.Size = New Size(344, 612)
        lstusers.TabIndex = 0
        ' 
        ' sidebarHeader
        ' 
        sidebarHeader.BorderStyle = BorderStyles.NoBorder
        sidebarHeader.Controls.Add(pictureBrandLogo)
        sidebarHeader.Controls.Add(brandHeader)
        sidebarHeader.Controls.Add(btnDurumGuncelle)
        sidebarHeader.Controls.Add(buttongrup)
        sidebarHeader.Controls.Add(buttonkisi)
        sidebarHeader.Controls.Add(txtKullaniciAra)
        sidebarHeader.Dock = DockStyle.Top
        sidebarHeader.Location = New Point(0, 0)
        sidebarHeader.Name = "sidebarHeader"
        sidebarHeader.Size = New Size(344, 142)
        sidebarHeader.TabIndex = 1
        ' 
        ' pictureBrandLogo
        ' 
        pictureBrandLogo.Location = New Point(18, 15)
        pictureBrandLogo.Name = "pictureBrandLogo"
        pictureBrandLogo.Properties.BorderStyle = BorderStyles.NoBorder
        pictureBrandLogo.Properties.ShowMenu = False
        pictureBrandLogo.Properties.SizeMode = PictureSizeMode.Squeeze
        pictureBrandLogo.Size = New Size(50, 50)
        pictureBrandLogo.TabIndex = 0
        ' 
        ' brandHeader
        ' 
        brandHeader.Location = New Point(78, 10)
        brandHeader.Name = "brandHeader"
        brandHeader.Size = New Size(226, 70)
        brandHeader.TabIndex = 1
        ' 
        ' btnDurumGuncelle
        ' 
        btnDurumGuncelle.Location = New Point(0, 0)
        btnDurumGuncelle.Name = "btnDurumGuncelle"
        btnDurumGuncelle.Size = New Size(75, 23)
        btnDurumGuncelle.TabIndex = 2
        ' 
        ' buttongrup
        ' 
        buttongrup.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        buttongrup.Location = New Point(374, 90)
        buttongrup.Name = "buttongrup"
        buttongrup.Size = New Size(82, 38)
        buttongrup.TabIndex = 2
        buttongrup.Text = "Grup +"
        ' 
        ' buttonkisi
        ' 
        buttonkisi.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        buttonkisi.Location = New Point(266, 90)
        buttonkisi.Name = "buttonkisi"
        buttonkisi.Size = New Size(74, 38)
        buttonkisi.TabIndex = 4
        buttonkisi.Text = "Kişi +"
        ' 
        ' txtKullaniciAra
        ' 
        txtKullaniciAra.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtKullaniciAra.Location = New Point(18, 90)
        txtKullaniciAra.Name = "txtKullaniciAra"
        txtKullaniciAra.Properties.Buttons.AddRange(New EditorButton() {New EditorButton(CType(9, ButtonPredefines))})
        txtKullaniciAra.Properties.ShowSearchButton = False
        txtKullaniciAra.Size = New Size(344, 22)
        txtKullaniciAra.TabIndex = 3
        ' 
        ' conversation
        ' 
        conversation.Appearance.BackColor = Color.FromArgb(CByte(246), CByte(248), CByte(252))
        conversation.Appearance.Options.UseBackColor = True
        conversation.BorderStyle = BorderStyles.NoBorder
        modernRoot.SetColumn(conversation, 1)
        conversation.Controls.Add(flowMessage)
        conversation.Controls.Add(panel1)
        conversation.Controls.Add(panelChatHeader)
        conversation.Dock = DockStyle.Fill
        conversation.Location = New Point(353, 3)
        conversation.Name = "conversation"
        conversation.Padding = New Padding(1, 0, 0, 0)
        modernRoot.SetRow(conversation, 0)
        conversation.Size = New Size(824, 754)
        conversation.TabIndex = 1
        ' 
        ' flowMessage
        ' 
        flowMessage.BorderStyle = BorderStyles.NoBorder
        flowMessage.Dock = DockStyle.Fill
        flowMessage.Location = New Point(1, 78)
        flowMessage.Name = "flowMessage"
        flowMessage.Size = New Size(823, 582)
        flowMessage.TabIndex = 0
        ' 
        ' panel1
        ' 
        panel1.Controls.Add(txtMessage)
        panel1.Controls.Add(anketbtn)
        panel1.Controls.Add(dosyabtn)
        panel1.Controls.Add(buttonsend)
        panel1.Dock = DockStyle.Bottom
        panel1.Location = New Point(1, 660)
        panel1.Name = "panel1"
        panel1.Size = New Size(823, 94)
        panel1.TabIndex = 1
        ' 
        ' txtMessage
        ' 
        txtMessage.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtMessage.Location = New Point(18, 22)
        txtMessage.Name = "txtMessage"
        txtMessage.Size = New Size(1265, 56)
        txtMessage.TabIndex = 0
        ' 
        ' anketbtn
        ' 
        anketbtn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        anketbtn.Location = New Point(1301, 28)
        anketbtn.Name = "anketbtn"
        anketbtn.Size = New Size(42, 42)
        anketbtn.TabIndex = 1
        ' 
        ' dosyabtn
        ' 
        dosyabtn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        dosyabtn.Location = New Point(1353, 28)
        dosyabtn.Name = "dosyabtn"
        dosyabtn.Size = New Size(42, 42)
        dosyabtn.TabIndex = 2
        ' 
        ' buttonsend
        ' 
        buttonsend.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        buttonsend.Location = New Point(1405, 25)
        buttonsend.Name = "buttonsend"
        buttonsend.Size = New Size(48, 48)
        buttonsend.TabIndex = 3
        ' 
        ' panelChatHeader
        ' 
        panelChatHeader.Controls.Add(pictureAvatar)
        panelChatHeader.Controls.Add(conversationTitle)
        panelChatHeader.Controls.Add(btnGrupMenu)
        panelChatHeader.Dock = DockStyle.Top
        panelChatHeader.Location = New Point(1, 0)
        panelChatHeader.Name = "panelChatHeader"
        panelChatHeader.Size = New Size(823, 78)
        panelChatHeader.TabIndex = 2
        ' 
        ' pictureAvatar
        ' 
        pictureAvatar.Location = New Point(18, 16)
        pictureAvatar.Name = "pictureAvatar"
        pictureAvatar.Properties.BorderStyle = BorderStyles.NoBorder
        pictureAvatar.Properties.ShowMenu = False
        pictureAvatar.Properties.SizeMode = PictureSizeMode.Squeeze
        pictureAvatar.Size = New Size(46, 46)
        pictureAvatar.TabIndex = 0
        ' 
        ' conversationTitle
        ' 
        conversationTitle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        conversationTitle.Location = New Point(76, 13)
        conversationTitle.Name = "conversationTitle"
        conversationTitle.Size = New Size(1015, 52)
        conversationTitle.TabIndex = 1
        ' 
        ' btnGrupMenu
        ' 
        btnGrupMenu.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnGrupMenu.Location = New Point(1419, 18)
        btnGrupMenu.Name = "btnGrupMenu"
        btnGrupMenu.Size = New Size(40, 40)
        btnGrupMenu.TabIndex = 3
        ' 
        ' txtAra
        ' 
        txtAra.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        txtAra.Location = New Point(1235, 22)
        txtAra.Name = "txtAra"
        txtAra.Properties.Buttons.AddRange(New EditorButton() {New EditorButton(CType(9, ButtonPredefines))})
        txtAra.Properties.ShowClearButton = False
        txtAra.Properties.ShowSearchButton = False
        txtAra.Size = New Size(190, 20)
        txtAra.TabIndex = 2
        ' 
        ' barDockControlTop
        ' 
        barManager1.DockControls.Add(barDockControlTop)
        barManager1.DockControls.Add(barDockControlBottom)
        barManager1.DockControls.Add(barDockControlLeft)
        barManager1.DockControls.Add(barDockControlRight)
        barManager1.Form = Me
        barDockControlTop.CausesValidation = False
        barDockControlTop.Dock = DockStyle.Top
        barDockControlTop.Location = New Point(0, 0)
        barDockControlTop.Manager = barManager1
        barDockControlTop.Size = New Size(1180, 0)
        ' 
        ' barDockControlBottom
        ' 
        barDockControlBottom.CausesValidation = False
        barDockControlBottom.Dock = DockStyle.Bottom
        barDockControlBottom.Location = New Point(0, 760)
        barDockControlBottom.Manager = barManager1
        barDockControlBottom.Size = New Size(1180, 0)
        ' 
        ' barDockControlLeft
        ' 
        barDockControlLeft.CausesValidation = False
        barDockControlLeft.Dock = DockStyle.Left
        barDockControlLeft.Location = New Point(0, 0)
        barDockControlLeft.Manager = barManager1
        barDockControlLeft.Size = New Size(0, 760)
        ' 
        ' barDockControlRight
        ' 
        barDockControlRight.CausesValidation = False
        barDockControlRight.Dock = DockStyle.Right
        barDockControlRight.Location = New Point(1180, 0)
        barDockControlRight.Manager = barManager1
        barDockControlRight.Size = New Size(0, 760)
        ' 
        ' popupMenu1
        ' 
        popupMenu1.Manager = barManager1
        popupMenu1.Name = "popupMenu1"
        ' 
        ' FrmChat
        ' 
        Appearance.Options.UseFont = True
        ClientSize = New Size(1180, 760)
        Controls.Add(modernRoot)
        Controls.Add(barDockControlLeft)
        Controls.Add(barDockControlRight)
        Controls.Add(barDockControlBottom)
        Controls.Add(barDockControlTop)
        Font = New Font("Segoe UI", 9.5F)
        MinimumSize = New Size(980, 640)
        Name = "FrmChat"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Obredex Tech Chat"
        CType(modernRoot, System.ComponentModel.ISupportInitialize).EndInit()
        modernRoot.ResumeLayout(False)
        CType(sidebar, System.ComponentModel.ISupportInitialize).EndInit()
        sidebar.ResumeLayout(False)
        CType(lstusers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(sidebarHeader, System.ComponentModel.ISupportInitialize).EndInit()
        sidebarHeader.ResumeLayout(False)
        CType(pictureBrandLogo.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(brandHeader, System.ComponentModel.ISupportInitialize).EndInit()
        CType(txtKullaniciAra.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(conversation, System.ComponentModel.ISupportInitialize).EndInit()
        conversation.ResumeLayout(False)
        CType(flowMessage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(panel1, System.ComponentModel.ISupportInitialize).EndInit()
        panel1.ResumeLayout(False)
        CType(txtMessage.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(panelChatHeader, System.ComponentModel.ISupportInitialize).EndInit()
        panelChatHeader.ResumeLayout(False)
        CType(pictureAvatar.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(conversationTitle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(txtAra.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(barManager1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(popupMenu1, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub
End Class
