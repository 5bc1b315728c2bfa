' Shows a group's name, founder, creation date and member count above a searchable member list,
' and adds the photo and an optional change button in code. The constructors store the passed
' values in fields. The Load handler stacks the header labels top to bottom, then fills the list
' from the comma-separated member string, turning entries prefixed "#BASLIK#" into heading rows.
' The DrawItem handler colors those heading rows by the status word they contain.
Imports System.ComponentModel

Public Class FrmGrupDetay

    Private _FotografDegistirmeIstendi As Boolean
    ''' <summary>
    ''' The setter is private and only the change button's click sets this to True, so after the
    ''' dialog closes with OK the caller can read it to see that a photo change was asked for.
    ''' </summary>
    Public Property FotografDegistirmeIstendi As Boolean
        Get
            Return _FotografDegistirmeIstendi
        End Get
        Private Set(value As Boolean)
            _FotografDegistirmeIstendi = value
        End Set
    End Property

    Private grupAdi As String
    ''' <summary>
    ''' Comma-separated member names; an entry starting with "#BASLIK#" is a heading row rather than
    ''' a member.
    ''' </summary>
    Private uyeler As String
    Private kurucu As String
    Private olusturulmatarihi As Date
    Private ReadOnly grupFotografi As Image
    Private ReadOnly fotografDegistirebilir As Boolean
    ' One font for every heading row, so repainting the list creates no fonts.
    Private Shared ReadOnly BaslikYaziTipi As New Font("Segoe UI", 10, FontStyle.Bold)

    Public Sub New()
        ' With an empty member string the list stays empty and the count shows 0.
        Me.New("Grup Adı", String.Empty, "Kurucu", Date.Now)
    End Sub

    Public Sub New(grupAdi As String, uyeler As String, kurucu As String, tarih As Date)
        ' Passes no photo and False, so the photo frame is empty and no change button is added.
        Me.New(grupAdi, uyeler, kurucu, tarih, Nothing, False)
    End Sub

    ''' <summary>
    ''' InitializeComponent must run before any designer control is touched. The positions set below
    ''' are only a starting layout, because Load moves the search box and list under the header
    ''' panel.
    ''' </summary>
    Public Sub New(grupAdi As String, uyeler As String, kurucu As String, tarih As Date, fotograf As Image, fotografYetkisi As Boolean)
        InitializeComponent()
        ArayuzTemasi.Apply(Me)

        Me.grupAdi = grupAdi
        Me.uyeler = uyeler
        Me.kurucu = kurucu
        Me.olusturulmatarihi = tarih
        Me.grupFotografi = fotograf
        Me.fotografDegistirebilir = fotografYetkisi

        ' ---- Window sizing and startup position ----
        Me.ClientSize = New Drawing.Size(560, 620)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White

        ' ---- Group bilgileri area ----
        Me.groupBilgileri.Location = New Drawing.Point(24, 24)
        Me.groupBilgileri.Size = New Drawing.Size(512, 220)
        Me.groupBilgileri.Appearance.BackColor = Color.FromArgb(244, 248, 255)
        Me.groupBilgileri.Appearance.Options.UseBackColor = True

        ' ---- Search box ----
        Me.searchControl1.Location = New Drawing.Point(24, 270)
        Me.searchControl1.Size = New Drawing.Size(512, 38)

        ' ---- ListBox for members ----
        Me.listBoxUyeler.Location = New Drawing.Point(24, 320)
        Me.listBoxUyeler.Size = New Drawing.Size(512, 270)
        Me.listBoxUyeler.ItemHeight = 48
        Me.listBoxUyeler.Appearance.Font = New Drawing.Font("Segoe UI", 10.0!)
        Me.listBoxUyeler.Appearance.ForeColor = Color.FromArgb(30, 41, 59)
        Me.listBoxUyeler.Appearance.Options.UseForeColor = True

        ' Colored status grouping — pastel highlight per online state
        AddHandler Me.listBoxUyeler.DrawItem, AddressOf ListBoxUyeler_DrawItem
        Me.searchControl1.Properties.NullValuePrompt = "Grup üyelerinde ara..."
        BuildPhotoArea()
    End Sub

Private Sub ListBoxUyeler_DrawItem(sender As Object, e As DevExpress.XtraEditors.ListBoxDrawItemEventArgs)
        Dim itemText As String = If(e.Item IsNot Nothing, e.Item.ToString(), String.Empty)
        Dim bg As Color? = Nothing
        Dim fg As Color = Color.FromArgb(30, 41, 59)

        ' Checks run in order and the first match wins. The match is case-sensitive, and a member
        ' name containing one of these words would also be styled as a heading.
        If itemText.Contains("ÇEVRİMİÇİLER") Then
            bg = Color.FromArgb(220, 252, 231)
            fg = Color.FromArgb(21, 128, 61)
        ElseIf itemText.Contains("ÇEVRİMDIŞILAR") Then
            bg = Color.FromArgb(219, 234, 254)
            fg = Color.FromArgb(29, 78, 216)
        ElseIf itemText.Contains("MEŞGULLER") Then
            bg = Color.FromArgb(254, 226, 226)
            fg = Color.FromArgb(185, 28, 28)
        ElseIf itemText.Contains("DIŞARIDAKİLER") Then
            bg = Color.FromArgb(254, 249, 195)
            fg = Color.FromArgb(133, 77, 14)
        End If

        ' Ordinary rows are left untouched, so the skin draws them normally.
        If bg IsNot Nothing Then
            e.AllowDrawSkinBackground = False
            e.Appearance.BackColor = bg.Value
            e.Appearance.ForeColor = fg
            e.Appearance.Font = BaslikYaziTipi
            e.Appearance.Options.UseBackColor = True
            e.Appearance.Options.UseForeColor = True
            e.Appearance.Options.UseFont = True
        End If
    End Sub

    Private Sub BuildPhotoArea()
        ' The photo sits inside the header panel, to the right of the labels; a Nothing image
        ' leaves an empty frame.
        Dim pic As New DevExpress.XtraEditors.PictureEdit With {
        .Location = New Point(380, 46),
        .Size = New Size(104, 104),
        .Image = grupFotografi
        }
        pic.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom
        pic.Properties.ShowCameraMenuItem = DevExpress.XtraEditors.Controls.CameraMenuItemVisibility.Never
        pic.Properties.ShowMenu = False
        Me.groupBilgileri.Controls.Add(pic)
        ' Without permission only the photo is added.
        If fotografDegistirebilir = False Then
            Exit Sub
        Else
            Dim changeBtn As New DevExpress.XtraEditors.SimpleButton With {
            .Text = "Fotoğrafı Değiştir",
            .Location = New Point(360, 164),
            .Size = New Size(144, 34)
            }
            changeBtn.Appearance.BackColor = Color.FromArgb(37, 99, 235)
            changeBtn.Appearance.ForeColor = Color.White
            changeBtn.Appearance.Options.UseBackColor = True
            changeBtn.Appearance.Options.UseForeColor = True
            ' Setting DialogResult before Close makes ShowDialog return OK, with the flag already
            ' set for the caller.
            AddHandler changeBtn.Click, Sub(sender, args)
                                            FotografDegistirmeIstendi = True
                                            Me.DialogResult = DialogResult.OK
                                            Me.Close()
                                        End Sub
            Me.groupBilgileri.Controls.Add(changeBtn)
            ' Brought to the front so it is drawn above the designer's labels in the same panel.
            changeBtn.BringToFront()

        End If
    End Sub
    Private Sub FrmGrupDetay_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = "Grup Detayları"

        ' --- Header info labels ---
        Me.labelgrupadi.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        ' A fixed width of 330 with no wrapping ends at x=334 and keeps the name clear of the
        ' photo at x=380; the height follows the text, so the name line under the heading shows.
        Me.labelgrupadi.Width = 330
        Me.labelgrupadi.Appearance.Font = New Drawing.Font("Segoe UI Semibold", 10.5!, FontStyle.Bold)
        Me.labelgrupadi.Appearance.TextOptions.WordWrap = DevExpress.Utils.WordWrap.NoWrap
        ' If(grupAdi, "") shows an empty name line instead of failing on Nothing.
        Me.labelgrupadi.Text = "Grup Adı" & Environment.NewLine & If(grupAdi, String.Empty)

        ' Each label's Top follows the previous label's Bottom, so a taller name label pushes the
        ' rest down. The labels must therefore be placed in this order.
        Me.labelkurucu.Top = Me.labelgrupadi.Bottom + 8
        Me.labelkurucu.Text = "Kurucu:" & kurucu

        Me.labeltarih.Top = Me.labelkurucu.Bottom + 6
        Me.labeltarih.Text = "Oluşturulma tarihi: " & olusturulmatarihi _
            .ToString("dd.MM.yyyy HH:mm")

        Me.labeluyeler.Top = Me.labeltarih.Bottom + 6
        ' Example: "#BASLIK#ÇEVRİMİÇİLER,Ali,,Veli" splits into three entries, because the empty
        ' one is dropped, and the count skips the heading, giving 2.
        Dim memberNames = uyeler.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim memberCount = memberNames.Count(Function(x) Not x.StartsWith("#BASLIK#", StringComparison.Ordinal))
        Me.labeluyeler.Text = "Üye sayısı: " & memberCount.ToString

        ' Make group control tall enough to contain header labels and photo
        Me.groupBilgileri.Height = Math.Max(220, Me.labeluyeler.Bottom + 12)

        ' --- Search + list area ---
        Me.searchControl1.Top = Me.groupBilgileri.Bottom + 18
        Me.listBoxUyeler.Top = Me.searchControl1.Bottom + 12
        ' Example: a 220-tall panel at 24 ends at 244, the search box spans 262 to 300, and the
        ' list starts at 312 with height 620 − 312 − 24 = 284. The height never drops below 140.
        Me.listBoxUyeler.Height = Math.Max(140, Me.ClientSize.Height - Me.listBoxUyeler.Top - 24)


        Me.listBoxUyeler.Items.Clear()
        For Each uyeitem In memberNames
            If uyeitem.StartsWith("#BASLIK#", StringComparison.Ordinal) Then
                ' The prefix is removed so the row shows only the heading text, which DrawItem
                ' then matches to pick its colors.
                Me.listBoxUyeler.Items.Add(uyeitem.Substring("#BASLIK#".Length))
            Else
                Me.listBoxUyeler.Items.Add(uyeitem)
            End If
        Next
    End Sub
End Class
