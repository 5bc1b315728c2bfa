' Builds the chat form's left sidebar from three stacked sections: a header, a strip of
' conversation filter buttons, and a conversation list. The header holds a brand card with a round
' logo, an HTML title and a status button, above a search row. The list uses an HTML template and
' is bound to chatItems. BuildSidebar configures the controls and nests them, then switches
' docking off and places the sections itself through setSidebarLayout, which runs again on every
' sidebar resize. When that layout changes the header's size, the header's Resize handler lays out
' the search row again, so the two lambdas work in sequence. CreateConversationFilterButton gives
' every filter button the same flat style.
Imports DevExpress.Utils
Imports DevExpress.Utils.Layout
Imports DevExpress.XtraEditors
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Only brandCard, the filter panel, its table, the five filter buttons and chatItems are
    ''' created here; the other controls and fields used below must already exist when this runs.
    ''' </summary>
    Private Sub BuildSidebar()
        sidebar.Margin = New System.Windows.Forms.Padding(0)

        sidebarHeader.Dock = Windows.Forms.DockStyle.Top
        ' The fixed header height of 148 matches setSidebarLayout, which places the filter strip
        ' at y=148.
        sidebarHeader.Height = 148
        sidebarHeader.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        sidebarHeader.BackColor = Color.White
        sidebarHeader.Padding = New Padding(14, 10, 14, 10)

        Dim brandCard As New DevExpress.XtraEditors.PanelControl()
        brandCard.Parent = sidebarHeader
        brandCard.Location = New Point(14, 10)
        ' The width is the header minus its 14px side padding (28 in total), with a floor of 220
        ' in case the header has no real width yet. The right anchor then stretches the card as
        ' the header widens.
        brandCard.Size = New Size(Math.Max(220, sidebarHeader.Width - 28), 68)
        brandCard.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        brandCard.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Simple
        brandCard.BackColor = Color.FromArgb(248, 250, 252)
        brandCard.Appearance.BackColor = Color.FromArgb(248, 250, 252)
        brandCard.Appearance.BorderColor = Color.FromArgb(226, 232, 240)
        ' DevExpress applies an Appearance color only when its matching Use... option is True, so
        ' each custom color in this method is paired with its flag.
        brandCard.Appearance.Options.UseBackColor = True
        brandCard.Appearance.Options.UseBorderColor = True

        conversationFilters = New PanelControl()
        conversationFilters.Dock = DockStyle.Top
        conversationFilters.Height = 62
        conversationFilters.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        conversationFilters.BackColor = Color.FromArgb(247, 249, 252)
        conversationFilters.Padding = New Padding(14, 10, 14, 10)

        filterLayout = New TablePanel()
        filterLayout.Dock = DockStyle.Fill
        filterLayout.BackColor = Color.FromArgb(247, 249, 252)
        filterLayout.Margin = New Padding(0)
        filterLayout.Padding = New Padding(0)
        filterLayout.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        ' The relative weights add up to 100, so each one acts as a percentage of the strip's
        ' inner width. Example: a 300px sidebar minus 28px of padding leaves 272px, giving columns
        ' of about 44, 71, 60, 49 and 49px.
        filterLayout.Columns.Add(New TablePanelColumn(TablePanelEntityStyle.Relative, 16))
        filterLayout.Columns.Add(New TablePanelColumn(TablePanelEntityStyle.Relative, 26))
        filterLayout.Columns.Add(New TablePanelColumn(TablePanelEntityStyle.Relative, 22))
        filterLayout.Columns.Add(New TablePanelColumn(TablePanelEntityStyle.Relative, 18))
        filterLayout.Columns.Add(New TablePanelColumn(TablePanelEntityStyle.Relative, 18))
        filterLayout.Rows.Add(New TablePanelRow(TablePanelEntityStyle.Relative, 100))

        ' Each caption starts with a count of 0. The folders button has no count because it opens
        ' a menu instead of applying a filter.
        btnFilterAll = CreateConversationFilterButton("Tümü 0")
        btnFilterUnread = CreateConversationFilterButton("Okunmamış 0")
        btnFilterFavorites = CreateConversationFilterButton("Favoriler 0")
        btnFilterGroups = CreateConversationFilterButton("Gruplar 0")
        btnFilterFolders = CreateConversationFilterButton("Klasörler")

        ' Each of the four counted buttons calls SetConversationFilter with its own
        ' ConversationListFilter value.
        AddHandler btnFilterAll.Click, Sub(sender, args) SetConversationFilter(ConversationListFilter.All)
        AddHandler btnFilterUnread.Click, Sub(sender, args) SetConversationFilter(ConversationListFilter.Unread)
        AddHandler btnFilterFavorites.Click, Sub(sender, args) SetConversationFilter(ConversationListFilter.Favorites)
        AddHandler btnFilterGroups.Click, Sub(sender, args) SetConversationFilter(ConversationListFilter.Groups)
        ' This is a method reference, so ShowFolderFilterMenu must match the Click handler
        ' signature (sender, EventArgs).
        AddHandler btnFilterFolders.Click, AddressOf ShowFolderFilterMenu

        filterLayout.Controls.Add(btnFilterAll)
        ' SetCell takes the row first and then the column. All five buttons share row 0, one in
        ' each of columns 0 to 4.
        filterLayout.SetCell(btnFilterAll, 0, 0)
        filterLayout.Controls.Add(btnFilterUnread)
        filterLayout.SetCell(btnFilterUnread, 0, 1)
        filterLayout.Controls.Add(btnFilterFavorites)
        filterLayout.SetCell(btnFilterFavorites, 0, 2)
        filterLayout.Controls.Add(btnFilterGroups)
        filterLayout.SetCell(btnFilterGroups, 0, 3)
        filterLayout.Controls.Add(btnFilterFolders)
        filterLayout.SetCell(btnFilterFolders, 0, 4)
        conversationFilters.Controls.Add(filterLayout)

        brandHeader.Parent = brandCard
        ' x=68 leaves room for the 48px logo at x=10 plus a 10px gap.
        brandHeader.Location = New Point(68, 7)
        brandHeader.Size = New Size(118, 54)
        brandHeader.BackColor = Color.FromArgb(248, 250, 252)
        brandHeader.AllowFocus = False
        brandHeader.TabStop = False
        ' The ${Title} and ${Subtitle} placeholders in the template below are filled from this
        ' HeaderViewModel's properties.
        brandHeader.DataContext = New HeaderViewModel() With {
            .Title = "Obredex Tech Chat",
            .Subtitle = "Kurumsal iletişim"
        }
        ' Title and subtitle clip with an ellipsis instead of wrapping, so long text stays on one
        ' line inside the 118px-wide element between the logo and the status button.
        brandHeader.HtmlTemplate.Set(
            "<div class='brand'>" &
            "<div class='copy'>" &
            "<div class='title'>${Title}</div>" &
            "<div class='subtitle'>${Subtitle}</div>" &
            "</div>" &
            "</div>",
            ".brand{display:flex;align-items:center;height:52px;}" &
            ".copy{display:flex;flex-direction:column;min-width:0;width:100%;}" &
            ".title{font-size:14px;font-weight:750;color:#142337;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;}" &
            ".subtitle{font-size:9.5px;color:#708096;margin-top:4px;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;}")

        btnDurumGuncelle.Parent = brandCard
        btnDurumGuncelle.Name = "btnDurumGuncelle"
        btnDurumGuncelle.Text = "Durum"
        btnDurumGuncelle.ToolTip = "Çevrimiçi durumunuzu değiştirin"
        btnDurumGuncelle.Size = New Size(90, 30)
        ' Width - 102 places the 90px button 12px from the card's right edge, and the right anchor
        ' keeps that gap when the card stretches.
        btnDurumGuncelle.Location = New Point(brandCard.Width - 102, 18)
        btnDurumGuncelle.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnDurumGuncelle.Appearance.Font = New Font("Segoe UI Semibold", 8.0!, FontStyle.Bold)
        btnDurumGuncelle.Appearance.BackColor = Color.FromArgb(236, 253, 245)
        btnDurumGuncelle.Appearance.ForeColor = Color.FromArgb(21, 128, 61)
        btnDurumGuncelle.Appearance.Options.UseFont = True
        btnDurumGuncelle.Appearance.Options.UseBackColor = True
        btnDurumGuncelle.Appearance.Options.UseForeColor = True
        btnDurumGuncelle.AppearanceHovered.BackColor = Color.FromArgb(220, 252, 231)
        btnDurumGuncelle.AppearanceHovered.ForeColor = Color.FromArgb(21, 128, 61)
        btnDurumGuncelle.AppearanceHovered.Options.UseBackColor = True
        btnDurumGuncelle.AppearanceHovered.Options.UseForeColor = True
        ' The default look-and-feel is turned off so that this button uses the Flat style and the
        ' custom colors here instead of the application skin.
        btnDurumGuncelle.LookAndFeel.UseDefaultLookAndFeel = False
        btnDurumGuncelle.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
        btnDurumGuncelle.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.LeftCenter
        btnDurumGuncelle.ImageOptions.ImageToTextIndent = 5

        txtKullaniciAra.Parent = sidebarHeader
        txtKullaniciAra.Location = New Point(14, 92)
        ' This first placement uses y=92 (card bottom 78 plus 14); setSearchRowLayout later
        ' replaces both the size and the position.
        txtKullaniciAra.Size = New Size(Math.Max(160, sidebarHeader.Width - 76), 40)
        txtKullaniciAra.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtKullaniciAra.Properties.NullValuePrompt = "Tüm mesajlarda ara..."
        txtKullaniciAra.Properties.Appearance.BackColor = Color.FromArgb(248, 250, 252)
        txtKullaniciAra.Properties.Appearance.ForeColor = Color.FromArgb(30, 41, 59)
        txtKullaniciAra.Properties.Appearance.Font = New Font("Segoe UI", 10.0F)
        txtKullaniciAra.Properties.Appearance.Options.UseBackColor = True
        txtKullaniciAra.Properties.Appearance.Options.UseForeColor = True
        txtKullaniciAra.Properties.Appearance.Options.UseFont = True
        txtKullaniciAra.Properties.AppearanceFocused.BackColor = Color.White
        txtKullaniciAra.Properties.AppearanceFocused.Options.UseBackColor = True
        txtKullaniciAra.Properties.Appearance.TextOptions.VAlignment = DevExpress.Utils.VertAlignment.Center
        ' With AutoHeight off, the editor keeps the 40px height set below instead of sizing itself
        ' to its font, which matches buttonkisi's 40px height.
        txtKullaniciAra.Properties.AutoHeight = False
        txtKullaniciAra.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Default
        txtKullaniciAra.Height = 40
        buttongrup.Parent = sidebarHeader
        ' The button starts hidden, so setSearchRowLayout reserves no width for it until its
        ' Visible becomes True.
        buttongrup.Visible = False
        buttongrup.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        buttongrup.Text = "Grup +"
        buttongrup.ToolTip = "Yeni grup oluştur"
        buttongrup.ImageOptions.SvgImage = Nothing
        buttongrup.Appearance.BackColor = Color.FromArgb(239, 246, 255)
        buttongrup.Appearance.ForeColor = Color.FromArgb(37, 99, 235)
        buttongrup.Appearance.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
        buttongrup.Appearance.Options.UseBackColor = True
        buttongrup.Appearance.Options.UseForeColor = True
        buttongrup.Appearance.Options.UseFont = True
        buttongrup.LookAndFeel.UseDefaultLookAndFeel = True
        buttonkisi.Parent = sidebarHeader
        buttonkisi.Size = New Size(42, 40)
        ' Header width minus 56 is the 42px button width plus a 14px margin; setSearchRowLayout
        ' also overrides this placement.
        buttonkisi.Location = New Point(sidebarHeader.Width - 56, 92)
        buttonkisi.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        buttonkisi.Text = String.Empty
        buttonkisi.ToolTip = "Yeni sohbet veya grup oluştur"
        buttonkisi.ImageOptions.SvgImage = Nothing
        buttonkisi.ImageOptions.Image = ArayuzVarliklari.LoadChatAddIcon()
        buttonkisi.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light

        pictureBrandLogo.Parent = brandCard
        pictureBrandLogo.Location = New Point(10, 10)
        pictureBrandLogo.Size = New Size(48, 48)
        pictureBrandLogo.BackColor = Color.Transparent
        pictureBrandLogo.Cursor = Cursors.Hand
        pictureBrandLogo.ToolTip = "Profil detaylarımı göster"
        Using logoClipPath As New GraphicsPath()
            ' The ellipse spans 0 to Width-1 so the clip circle fits inside the 48x48 bounds,
            ' which makes the logo draw as a circle. The Region is created while the path is still
            ' open, before Using disposes it.
            logoClipPath.AddEllipse(0, 0, pictureBrandLogo.Width - 1, pictureBrandLogo.Height - 1)
            pictureBrandLogo.Region = New Region(logoClipPath)
        End Using

        ' brandHeader is added to the card explicitly, while the other card children joined
        ' through their Parent assignments. The BringToFront calls then fix the z-order of these
        ' children.
        brandCard.Controls.Add(brandHeader)
        brandHeader.BringToFront()
        pictureBrandLogo.BringToFront()
        btnDurumGuncelle.BringToFront()
        buttonkisi.BringToFront()
        ' This handler replaces the first placement above, which used a 14 margin, with a 20
        ' margin. It runs once setSidebarLayout resizes the header through SetBounds, and again
        ' when the header is shown, because the buttons' Visible reads False until the form shows.
        Dim setSearchRowLayout As EventHandler = Sub(sender, args)
                                            Dim contentMargin As Integer = 20
                                            Dim searchY As Integer = brandCard.Bottom + 14
                                            ' Width reserved on the right: 0 if buttonkisi is
                                            ' hidden, its width alone if only it is visible, or
                                            ' both widths plus 18 when buttongrup is also visible.
                                            Dim sideButtonsWidth As Integer = If(buttonkisi.Visible, If(buttongrup.Visible, buttonkisi.Width + buttongrup.Width + 18, buttonkisi.Width), 0)
                                            ' Worked example with a 320px header and only
                                            ' buttonkisi visible: the box is 320 - 40 - 42 - 10 =
                                            ' 228px wide at x=20 and ends at 248. buttonkisi goes
                                            ' to 320 - 20 - 42 = 258, leaving a 10px gap. The box
                                            ' width never drops below 150.
                                            txtKullaniciAra.Size = New Size(Math.Max(150, sidebarHeader.Width - (contentMargin * 2) - sideButtonsWidth - 10), 40)
                                            txtKullaniciAra.Location = New Point(contentMargin, searchY)
                                            If buttonkisi.Visible Then
                                                buttonkisi.Location = New Point(sidebarHeader.Width - contentMargin - buttonkisi.Width, searchY)
                                            End If
                                            If buttongrup.Visible Then
                                                ' buttongrup is placed left of buttonkisi's slot,
                                                ' with 10px between them.
                                                buttongrup.Location = New Point(sidebarHeader.Width - contentMargin - buttonkisi.Width - 10 - buttongrup.Width, searchY)
                                            End If
                                        End Sub
        AddHandler sidebarHeader.Resize, setSearchRowLayout
        AddHandler sidebarHeader.VisibleChanged, setSearchRowLayout
        lstusers.Parent = sidebar
        lstusers.Dock = DockStyle.Fill
        lstusers.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        ' 80px per item matches the template: a 70px-high contact card plus a 5px margin above and
        ' below.
        lstusers.ItemHeight = 80
        lstusers.Appearance.BackColor = Color.FromArgb(247, 249, 252)
        lstusers.Appearance.Font = New Font("Segoe UI", 10.0F)
        lstusers.Appearance.Options.UseBackColor = True
        lstusers.Appearance.Options.UseFont = True
        lstusers.HtmlTemplates.Clear()
        ' Each ${...} placeholder names a property of the bound ChatListItem. Avatar, presence dot
        ' and badge come in as images, and the name and subtitle clip with an ellipsis.
        lstusers.HtmlTemplates.Add(New DevExpress.Utils.Html.HtmlTemplate(
            "<div class='contact'>" &
            "<div class='avatar-shell'>" &
            "<img class='avatar' src='${AvatarImage}'/>" &
            "<img class='presence' src='${PresenceImage}'/>" &
            "</div>" &
            "<div class='body'>" &
            "<div class='top'><div class='name'>${DisplayName}</div><div class='time'>${ActivityTime}</div></div>" &
            "<div class='subtitle'>${Subtitle}</div>" &
            "</div>" &
            "<img class='badge' src='${BadgeImage}'/>" &
            "</div>",
            ".contact{display:flex;align-items:center;height:70px;margin:5px 10px;padding:4px 12px;border-radius:16px;background-color:#ffffff;border:1px solid #edf1f6;box-shadow:0 2px 8px rgba(15,23,42,0.05);}" &
            ".avatar-shell{position:relative;width:48px;height:48px;flex-shrink:0;}" &
            ".avatar{width:46px;height:46px;border-radius:23px;object-fit:cover;background-color:#e8f1fb;box-shadow:0 3px 8px rgba(15,23,42,0.14);}" &
            ".presence{position:absolute;width:13px;height:13px;object-fit:contain;right:1px;top:1px;}" &
            ".body{display:flex;flex-direction:column;margin-left:13px;flex-grow:1;min-width:0;}" &
            ".top{display:flex;align-items:center;} .name{font-size:14px;font-weight:650;color:#142337;flex-grow:1;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;} .time{font-size:10px;color:#94a3b8;margin-left:8px;}" &
            ".subtitle{font-size:11px;color:#7b899d;margin-top:5px;white-space:nowrap;overflow:hidden;text-overflow:ellipsis;}" &
            ".badge{width:34px;height:24px;object-fit:contain;}"))

        ' BindingList raises change notifications, so adding or removing chatItems entries updates
        ' the list without binding it again.
        chatItems = New BindingList(Of ChatListItem)()
        lstusers.DataSource = chatItems

        ' The sections are added while docked and then undocked. From this point on, only
        ' setSidebarLayout decides their bounds.
        sidebar.Controls.Add(lstusers)
        sidebar.Controls.Add(conversationFilters)
        sidebar.Controls.Add(sidebarHeader)
        sidebarHeader.Dock = DockStyle.None
        conversationFilters.Dock = DockStyle.None
        lstusers.Dock = DockStyle.None

        Dim setSidebarLayout As Action =
            Sub()
                ' Math.Max keeps the width at least 1 while the sidebar has no size yet.
                Dim contentWidth As Integer = Math.Max(1, sidebar.ClientSize.Width)
                ' Fixed bands: the header covers 0-148, the filters 148-210, and the list runs
                ' from 210 to the bottom. Example: a 600px-high sidebar gives the list 390px, and
                ' below 211px the list keeps a height of 1.
                sidebarHeader.SetBounds(0, 0, contentWidth, 148)
                conversationFilters.SetBounds(0, 148, contentWidth, 62)
                lstusers.SetBounds(0, 210, contentWidth, Math.Max(1, sidebar.ClientSize.Height - 210))
                ' Moves the filter strip to the top of the sidebar's z-order on every layout pass.
                conversationFilters.BringToFront()
            End Sub
        AddHandler sidebar.Resize, Sub(sender, args) setSidebarLayout()

        ' The first run gives the sections their bounds before any Resize event. If this changes
        ' the header's size, the header's Resize handler then runs the search-row layout.
        setSidebarLayout()
    End Sub

    ''' <summary>
    ''' Builds one filter button. Dock Fill makes it fill its table cell, and with focus and tab
    ''' stops off, clicking a filter does not move keyboard focus onto the button.
    ''' </summary>
    Private Shared Function CreateConversationFilterButton(text As String) As DevExpress.XtraEditors.SimpleButton
        Dim button As New DevExpress.XtraEditors.SimpleButton() With {
            .Dock = DockStyle.Fill,
            .Text = text,
            .Margin = New Padding(3),
            .AllowFocus = False,
            .TabStop = False
        }
        button.Appearance.Font = New Font("Segoe UI Semibold", 8.1F, FontStyle.Bold)
        button.Appearance.BackColor = Color.FromArgb(248, 250, 252)
        button.Appearance.ForeColor = Color.FromArgb(71, 85, 105)
        button.Appearance.Options.UseFont = True
        button.Appearance.Options.UseBackColor = True
        button.Appearance.Options.UseForeColor = True
        ' The hover colors are the same green highlight that the status button in the brand card
        ' uses.
        button.AppearanceHovered.BackColor = Color.FromArgb(236, 253, 245)
        button.AppearanceHovered.ForeColor = Color.FromArgb(21, 128, 61)
        button.AppearanceHovered.Options.UseBackColor = True
        button.AppearanceHovered.Options.UseForeColor = True
        button.LookAndFeel.UseDefaultLookAndFeel = False
        button.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
        Return button
    End Function
End Class
