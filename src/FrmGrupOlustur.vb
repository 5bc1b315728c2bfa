' Dialog that collects a group name and a set of member codes from a checked list of user
' profiles. The constructor fills the list with MemberOption wrappers, and every check change
' refreshes a count label and the create button's caption. Create validates the trimmed name,
' gathers the checked codes, and only then sets GroupName and SelectedUserCodes and closes with
' OK. Callers should read these properties only after an OK result; until then GroupName is
' Nothing and SelectedUserCodes is empty.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Public Class FrmGrupOlustur
    Inherits DevExpress.XtraEditors.XtraForm

    Private _GroupName As String
    Private _SelectedUserCodes As New List(Of String)

    Public Sub New()
        ' Chains to the main constructor with no users, so the list starts empty.
        Me.New(Enumerable.Empty(Of KullaniciProfilBilgisi)())
    End Sub

    Friend Sub New(users As IEnumerable(Of KullaniciProfilBilgisi))
        InitializeComponent()
        ArayuzTemasi.Apply(Me)
        ' Sorting uses the raw DisplayName, while the shown label falls back to Code when the name
        ' is blank.
        For Each user In users.OrderBy(Function(x) x.DisplayName)
            checkedUsers.Items.Add(New MemberOption With {
                .Code = user.Code,
                .DisplayName = If(String.IsNullOrWhiteSpace(user.DisplayName), user.Code, user.DisplayName),
                .Department = user.Department})
        Next

        UpdateSelectionSummary()
    End Sub

    Public Property GroupName As String
        Get
            Return _GroupName
        End Get
        Private Set(value As String)
            _GroupName = value
        End Set
    End Property

    Public Property SelectedUserCodes As List(Of String)
        Get
            Return _SelectedUserCodes
        End Get
        Private Set(value As List(Of String))
            _SelectedUserCodes = value
        End Set
    End Property

    Public ReadOnly Property IsAnnouncement As Boolean
        Get
            ' The Nothing check keeps this readable even when the checkbox control was never
            ' created.
            Return announcementCheck IsNot Nothing AndAlso announcementCheck.Checked
        End Get
    End Property

    Private Sub buttonSelectAll_Click(sender As Object, e As EventArgs)
        ' BeginUpdate/EndUpdate batch the per-item changes into one redraw, and Finally runs
        ' EndUpdate even if a call throws; the summary is then refreshed once after the loop.
        checkedUsers.BeginUpdate()
        Try
            For i As Integer = 0 To checkedUsers.Items.Count - 1
                checkedUsers.SetItemChecked(i, True)
            Next
        Finally
            checkedUsers.EndUpdate()
        End Try
        UpdateSelectionSummary()
    End Sub

    Private Sub buttonClearSelection_Click(sender As Object, e As EventArgs)
        checkedUsers.BeginUpdate()
        Try
            For i As Integer = 0 To checkedUsers.Items.Count - 1
                checkedUsers.SetItemChecked(i, False)
            Next
        Finally
            checkedUsers.EndUpdate()
        End Try
        UpdateSelectionSummary()
    End Sub

    Private Sub checkedUsers_ItemCheck(sender As Object, e As DevExpress.XtraEditors.Controls.ItemCheckEventArgs)
        ' Queues the refresh to run after this handler returns instead of counting checked items
        ' inside it.
        BeginInvoke(New Action(AddressOf UpdateSelectionSummary))
    End Sub

    Private Sub UpdateSelectionSummary()
        ' A queued refresh can arrive after the form has closed, so a missing or disposed label
        ' ends it early.
        If selectionSummaryLabel Is Nothing OrElse selectionSummaryLabel.IsDisposed Then Return
        Dim selectedCount As Integer = checkedUsers.CheckedItems.Count
        selectionSummaryLabel.Text = selectedCount.ToString() & " kişi seçili"
        buttonCreate.Text = If(selectedCount > 0, "Oluştur (" & selectedCount.ToString() & ")", "Oluştur")
    End Sub

    Private Sub buttonCreate_Click(sender As Object, e As EventArgs)
        Dim trimmedName As String = textGroupName.Text.Trim()
        ' The trimmed length must be 2 to 25; for example "  Ab  " becomes "Ab" (2) and passes.
        If trimmedName.Length < 2 Then
            XtraMessageBox.Show("Grup adı en az 2 karakter olmalıdır.", "Grup oluştur",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If trimmedName.Length > 25 Then
            XtraMessageBox.Show("Grup adı en fazla 25 karakter olabilir.", "Grup oluştur",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If trimmedName.IndexOfAny({"|"c, "["c, "]"c}) >= 0 Then
            XtraMessageBox.Show("Grup adında |, [ veya ] karakterleri kullanılamaz.", "Grup oluştur",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        ' Items that are not MemberOption or have a blank code are dropped, and duplicates are
        ' compared case-insensitively, so checked "u1" and "U1" yield only "u1".
        SelectedUserCodes = (From item In checkedUsers.CheckedItems.Cast(Of CheckedListBoxItem)()
                             Select x = TryCast(item.Value, MemberOption)
                             Where x IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(x.Code) Select x.Code).
            Distinct(StringComparer.OrdinalIgnoreCase).ToList()

        If SelectedUserCodes.Count = 0 Then
            XtraMessageBox.Show("En az bir grup üyesi seçin.", "Grup oluştur",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        ' GroupName is set only after every check passes; a failed check leaves the dialog open
        ' with no result.
        GroupName = trimmedName
        DialogResult = System.Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub buttonCancel_Click(sender As Object, e As EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    Private NotInheritable Class MemberOption
        Public Property Code As String
        Public Property DisplayName As String
        Public Property Department As String
        ''' <summary>
        ''' Builds the list text; a department, when present, is shown instead of the code, e.g.
        ''' "Admin  ·  u7" without one.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return If(String.IsNullOrWhiteSpace(Department), DisplayName & "  ·  " & Code, DisplayName & "  ·  " & Department)
        End Function
    End Class
End Class
