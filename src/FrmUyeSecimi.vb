Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

''' <summary>
''' Çoklu kişi seçimi: gruba üye eklerken ve sohbet listesine kişi eklerken açılır. Görünümü
''' FrmUyeCikar ile aynıdır; liste işaretlenebilir olduğundan birden çok kişi seçilebilir.
''' </summary>
Public Class FrmUyeSecimi
    Inherits XtraForm

    Private ReadOnly aramaKutusu As New SearchControl()
    Private ReadOnly checkedUyeler As New CheckedListBoxControl()
    Private ReadOnly buttonIslem As New SimpleButton()
    Private ReadOnly islemMetni As String
    Private ReadOnly enAzBirSecimGerekli As Boolean
    Private _SeciliUyeler As IEnumerable(Of String) = New List(Of String)()

    ''' <summary>
    ''' The checked codes, set when the action button confirms; empty after Vazgeç.
    ''' </summary>
    Public ReadOnly Property SeciliUyeler As IEnumerable(Of String)
        Get
            Return _SeciliUyeler
        End Get
    End Property

    ''' <summary>
    ''' With enAzBirSecimGerekli the action button warns and keeps the dialog open while nothing is
    ''' checked; otherwise it confirms an empty selection too.
    ''' </summary>
    Friend Sub New(uyeler As IEnumerable(Of KullaniciProfilBilgisi), baslik As String, islemMetni As String, enAzBirSecimGerekli As Boolean)
        Me.islemMetni = islemMetni
        Me.enAzBirSecimGerekli = enAzBirSecimGerekli
        Me.Text = baslik
        Me.ClientSize = New Size(480, 560)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Dim lblTitle As New LabelControl With {.Text = baslik, .Location = New Point(30, 26)}
        lblTitle.Appearance.Font = New Font("Segoe UI", 18, FontStyle.Bold)
        lblTitle.Appearance.ForeColor = Color.FromArgb(15, 35, 65)

        aramaKutusu.Location = New Point(30, 82)
        aramaKutusu.Size = New Size(420, 38)
        aramaKutusu.Client = checkedUyeler
        aramaKutusu.Properties.NullValuePrompt = "Ad, kullanıcı kodu veya departman ara"
        checkedUyeler.Location = New Point(30, 132)
        checkedUyeler.Size = New Size(420, 330)
        checkedUyeler.CheckOnClick = True
        checkedUyeler.ItemHeight = 42
        checkedUyeler.Appearance.Font = New Font("Segoe UI", 10)
        ' Sorted by display name; blank codes are skipped so a checked entry never gives an empty
        ' code.
        For Each profil In uyeler.Where(Function(x) Not String.IsNullOrWhiteSpace(x.Code)).OrderBy(Function(x) x.DisplayName)
            checkedUyeler.Items.Add(New KullaniciSecimOgesi() With {.Code = profil.Code, .DisplayName = profil.DisplayName, .Department = profil.Department})
        Next
        ' Posted so the count is read after the check change has settled.
        AddHandler checkedUyeler.ItemCheck, Sub(sender, args) BeginInvoke(New Action(AddressOf SecimSayisiniGoster))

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
        buttonIslem.Location = New Point(320, 486)
        buttonIslem.Size = New Size(130, 44)
        buttonIslem.Appearance.BackColor = Color.FromArgb(37, 99, 235)
        buttonIslem.Appearance.ForeColor = Color.White
        buttonIslem.Appearance.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        buttonIslem.Appearance.Options.UseBackColor = True
        buttonIslem.Appearance.Options.UseForeColor = True
        buttonIslem.Appearance.Options.UseFont = True
        buttonIslem.LookAndFeel.UseDefaultLookAndFeel = False
        buttonIslem.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.Flat
        AddHandler buttonIslem.Click, AddressOf ButtonIslem_Click

        Me.Controls.AddRange(New Control() {lblTitle, aramaKutusu, checkedUyeler, btnVazgec, buttonIslem})
        Me.CancelButton = btnVazgec
        ArayuzTemasi.Apply(Me)
        Me.BackColor = Color.White
        SecimSayisiniGoster()
    End Sub

    Private Sub SecimSayisiniGoster()
        If buttonIslem.IsDisposed Then Return
        Dim secilenSayi = checkedUyeler.CheckedItems.Count
        buttonIslem.Text = If(secilenSayi > 0, islemMetni & " (" & secilenSayi.ToString() & ")", islemMetni)
    End Sub

    Private Sub ButtonIslem_Click(sender As Object, e As EventArgs)
        ' Codes follow the checked order; case-insensitive duplicates are dropped.
        Dim secilenler = checkedUyeler.CheckedItems.Cast(Of CheckedListBoxItem)().
            Select(Function(item) TryCast(item.Value, KullaniciSecimOgesi)).
            Where(Function(item) item IsNot Nothing).
            Select(Function(item) item.Code).
            Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If enAzBirSecimGerekli AndAlso secilenler.Count = 0 Then
            XtraMessageBox.Show("Lütfen en az bir kişi seçin.", "Uyarı", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        _SeciliUyeler = secilenler
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
