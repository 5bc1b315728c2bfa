' Shows a modal dialog that lists group members sorted by display name and returns the chosen
' member's code. The constructor applies the theme, lays out the controls, adds a title label and
' a cancel button, then fills the list, skipping profiles whose code is blank. Double-clicking a
' row or pressing Enter goes through the action button, which stores the selected code in
' SeciliUye and closes with OK. With nothing selected it shows a warning instead.
Imports DevExpress.XtraEditors

Public Class FrmUyeCikar

    ' Seçilen üyeyi tutmak için property
    Private _SeciliUye As String
    Public Property SeciliUye As String
        Get
            Return _SeciliUye
        End Get
        Private Set(value As String)
            _SeciliUye = value
        End Set
    End Property

    Public Sub New()
        ' Projects an empty list, so the dialog opens with no rows and the caption "Grup - Üye
        ' Çıkar".
        MyClass.New(New List(Of String)().Select(Function(code) New KullaniciProfilBilgisi With {.Code = code, .DisplayName = code}), "Grup")
    End Sub

    Friend Sub New(uyeler As IEnumerable(Of KullaniciProfilBilgisi), grupAdi As String, Optional actionTitle As String = Nothing, Optional actionButtonText As String = Nothing)
        Me.InitializeComponent()
        ArayuzTemasi.Apply(Me)
        ' When actionTitle is Nothing, a group name of "Satış" gives the caption "Satış - Üye
        ' Çıkar". A supplied actionTitle replaces both this caption and the heading label.
        Me.Text = If(actionTitle, $"{grupAdi} - Üye Çıkar")
        Me.ClientSize = New Size(480, 560)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White

        searchControl1.Location = New Point(30, 82)
        searchControl1.Size = New Size(420, 38)
        listBoxUyeler.Location = New Point(30, 132)
        listBoxUyeler.Size = New Size(420, 330)
        listBoxUyeler.ItemHeight = 42
        listBoxUyeler.Appearance.Font = New Font("Segoe UI", 10)
        buttoncikar.Location = New Point(320, 486)
        buttoncikar.Size = New Size(130, 44)
        buttoncikar.ImageOptions.Image = Nothing
        buttoncikar.ImageOptions.SvgImage = Nothing
        buttoncikar.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Default
        buttoncikar.Appearance.BackColor = Color.FromArgb(220, 38, 38)
        buttoncikar.Appearance.ForeColor = Color.White
        buttoncikar.Appearance.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        ' Without these Use* flags and the flat look-and-feel below, the skin would override the
        ' red background, white text and bold font.
        buttoncikar.Appearance.Options.UseBackColor = True
        buttoncikar.Appearance.Options.UseForeColor = True
        buttoncikar.Appearance.Options.UseFont = True
        buttoncikar.LookAndFeel.UseDefaultLookAndFeel = False
        buttoncikar.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat

        Dim lblTitle As New LabelControl()
        lblTitle.Text = If(actionTitle, "Gruptan üye çıkar")
        lblTitle.Location = New Point(30, 26)
        lblTitle.Appearance.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        lblTitle.Appearance.ForeColor = Color.FromArgb(15, 35, 65)
        Me.Controls.Add(lblTitle)
        ' Custom button text also turns the button from red to blue, so the same dialog can serve
        ' actions other than removal.
        If Not String.IsNullOrWhiteSpace(actionButtonText) Then
            buttoncikar.Text = actionButtonText
            buttoncikar.Appearance.BackColor = Color.FromArgb(37, 99, 235)
        End If

        Dim btnVazgec As New SimpleButton With {
            .Text = "Vazgeç",
            .Location = New Point(180, 486),
            .Size = New Size(125, 44),
            .DialogResult = DialogResult.Cancel
        }
        btnVazgec.Appearance.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        btnVazgec.Appearance.ForeColor = Color.FromArgb(71, 85, 105)
        btnVazgec.Appearance.Options.UseFont = True
        btnVazgec.Appearance.Options.UseForeColor = True
        Me.Controls.Add(btnVazgec)
        ' Esc closes through btnVazgec with Cancel, and Enter clicks buttoncikar.
        Me.CancelButton = btnVazgec
        Me.AcceptButton = buttoncikar
        ' Double-click reuses the button's click logic, so the same selection check applies.
        AddHandler listBoxUyeler.DoubleClick, Sub(sender, args) buttoncikar.PerformClick()

        listBoxUyeler.Items.Clear()
        For Each profil In uyeler.OrderBy(Function(x) x.DisplayName)
            ' Items without a code are dropped, so every row carries a non-empty Code.
            If Not String.IsNullOrWhiteSpace(profil.Code) Then
                listBoxUyeler.Items.Add(New KullaniciSecimOgesi() With {.Code = profil.Code, .DisplayName = profil.DisplayName, .Department = profil.Department})
            End If
        Next
    End Sub

    Private Sub FrmUyeCikar_Load(sender As Object, e As EventArgs)
    End Sub

    Private Sub buttoncikar_Click(sender As Object, e As EventArgs)
        If listBoxUyeler.SelectedItem IsNot Nothing Then
            Dim secimOgesi As KullaniciSecimOgesi = TryCast(listBoxUyeler.SelectedItem, KullaniciSecimOgesi)
            ' Falls back to the item's text when the selected item is not a KullaniciSecimOgesi.
            Me.SeciliUye = If(secimOgesi Is Nothing, listBoxUyeler.SelectedItem.ToString(), secimOgesi.Code)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            ' Üye seçilmemişse uyarı ver
            XtraMessageBox.Show("Lütfen işlem yapılacak bir üye seçin",
                              "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Setting None keeps the dialog from closing on this click, so the user can pick a
            ' member and try again.
            Me.DialogResult = DialogResult.None
        End If
    End Sub
End Class
