' Shows a modal dialog for choosing where to forward a message, from a list of code and name
' pairs. The constructor filters, de-duplicates and sorts the pairs into HedefSecenegi items in a
' list box, and a search box filters that list. The İlet button, the Enter key and a double-click
' on the list all run Onayla. Onayla refuses to close with OK while no item is selected.
' SelectedTargetCode reads the current selection each time, returning an empty string when nothing
' is selected, and Vazgeç or Esc closes the dialog with Cancel.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository

Friend NotInheritable Class FrmIletimHedefiSecimi
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Kept as fields because SelectedTargetCode and Onayla read the list after the constructor has
    ''' finished.
    ''' </summary>
    Private ReadOnly hedefListesi As ListBoxControl
    Private ReadOnly buttonIlet As SimpleButton

    ''' <summary>
    ''' Not cached: it reflects whatever item is selected at the moment it is read, so read it after
    ''' ShowDialog returns OK.
    ''' </summary>
    Friend ReadOnly Property SelectedTargetCode As String
        Get
            Dim hedef = TryCast(hedefListesi.SelectedItem, HedefSecenegi)
            Return If(hedef Is Nothing, String.Empty, hedef.Code)
        End Get
    End Property

    ''' <summary>
    ''' Each pair's Key is the target code and its Value is the display name.
    ''' </summary>
    Friend Sub New(targets As IEnumerable(Of KeyValuePair(Of String, String)))
        Me.Text = "Mesajı İlet"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.ClientSize = New Size(520, 590)

        Dim header As New DevExpress.XtraEditors.PanelControl With {
            .Dock = DockStyle.Top,
            .Height = 112,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .BackColor = Color.White
        }
        Dim baslik As New DevExpress.XtraEditors.LabelControl With {
            .Text = "Mesajı nereye iletmek istiyorsunuz?",
            .Location = New Point(30, 25)
        }
        baslik.Appearance.Font = New Font("Segoe UI Semibold", 18, FontStyle.Bold)
        baslik.Appearance.ForeColor = ArayuzTemasi.TextStrong
        baslik.Appearance.Options.UseFont = True
        baslik.Appearance.Options.UseForeColor = True

        Dim aciklama As New DevExpress.XtraEditors.LabelControl With {
            .Text = "Kişilerinizden veya üyesi olduğunuz gruplardan birini seçin.",
            .Location = New Point(32, 68)
        }
        aciklama.Appearance.Font = New Font("Segoe UI", 9.5)
        aciklama.Appearance.ForeColor = ArayuzTemasi.TextMuted
        aciklama.Appearance.Options.UseFont = True
        aciklama.Appearance.Options.UseForeColor = True

        header.Controls.Add(baslik)
        header.Controls.Add(aciklama)

        Dim aramaKutusu As New SearchControl With {
            .Location = New Point(30, 136),
            .Size = New Size(460, 42)
        }
        aramaKutusu.Properties.AutoHeight = False
        aramaKutusu.Properties.NullValuePrompt = "Kişi veya grup ara..."
        aramaKutusu.Properties.Padding = New Padding(10, 8, 10, 8)

        hedefListesi = New ListBoxControl With {
            .Location = New Point(30, 192),
            .Size = New Size(460, 302),
            .ItemHeight = 48,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        }
        hedefListesi.Appearance.BackColor = Color.White
        hedefListesi.Appearance.Font = New Font("Segoe UI", 10.5)
        hedefListesi.Appearance.ForeColor = ArayuzTemasi.TextStrong
        hedefListesi.Appearance.Options.UseBackColor = True
        hedefListesi.Appearance.Options.UseFont = True
        hedefListesi.Appearance.Options.UseForeColor = True
        ' Both Client properties point at the list, so text typed in the search box filters the
        ' list items.
        aramaKutusu.Client = hedefListesi
        aramaKutusu.Properties.Client = hedefListesi

        ' A Nothing argument becomes an empty sequence, and blank keys are dropped. Keys that
        ' differ only in case keep just their first pair, and the rest sort by the raw Value. For
        ' example, ("K1","B"), ("k1","A") and (" ","C") yield one item, K1, shown as B.
        For Each hedef In If(targets, Enumerable.Empty(Of KeyValuePair(Of String, String))()).
            Where(Function(item) Not String.IsNullOrWhiteSpace(item.Key)).
            GroupBy(Function(item) item.Key, StringComparer.OrdinalIgnoreCase).
            Select(Function(group) group.First()).
            OrderBy(Function(item) item.Value)
            ' Keys starting with GRP_ in any case get the group icon and all others the person
            ' icon. The icon goes only into DisplayName, while Code keeps the raw key.
            Dim simge = If(hedef.Key.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase), "👥", "👤")
            ' A blank name falls back to the label Sohbet. Sorting already happened on the raw
            ' Value, so such items sort by their original blank or Nothing value.
            hedefListesi.Items.Add(New HedefSecenegi With {.Code = hedef.Key, .DisplayName = simge & "  " & If(String.IsNullOrWhiteSpace(hedef.Value), "Sohbet", hedef.Value)})
        Next

        Dim altPanel As New DevExpress.XtraEditors.PanelControl With {
            .Dock = DockStyle.Bottom,
            .Height = 78,
            .BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder,
            .BackColor = Color.White
        }
        Dim vazgec As New SimpleButton With {
            .Name = "buttonCancel",
            .Text = "Vazgeç",
            .Location = New Point(274, 18),
            .Size = New Size(100, 42),
            .DialogResult = DialogResult.Cancel
        }
        ' This button has no DialogResult, so closing is left to Onayla, where an empty selection
        ' can block it.
        buttonIlet = New SimpleButton With {
            .Name = "buttonIletOnay",
            .Text = "İlet",
            .Location = New Point(386, 18),
            .Size = New Size(104, 42)
        }
        AddHandler buttonIlet.Click, AddressOf Onayla
        ' A double-click with no item selected goes through the same check and shows the prompt.
        AddHandler hedefListesi.DoubleClick, AddressOf Onayla

        altPanel.Controls.Add(vazgec)
        altPanel.Controls.Add(buttonIlet)
        Me.Controls.Add(hedefListesi)
        Me.Controls.Add(aramaKutusu)
        Me.Controls.Add(altPanel)
        Me.Controls.Add(header)
        ' Pressing Enter clicks buttonIlet, so it passes through Onayla's check as well.
        Me.AcceptButton = buttonIlet
        Me.CancelButton = vazgec
        ArayuzTemasi.Apply(Me)
    End Sub

    Private Sub Onayla(sender As Object, e As EventArgs)
        ' Blank keys were filtered out in the constructor, so this branch is taken only when no
        ' item is selected.
        If String.IsNullOrWhiteSpace(SelectedTargetCode) Then
            XtraMessageBox.Show("Lütfen mesajın iletileceği sohbeti seçin.", "Mesajı İlet",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' The list box displays ToString, so users see DisplayName while Code stays hidden until read
    ''' through SelectedTargetCode.
    ''' </summary>
    Private NotInheritable Class HedefSecenegi
        Friend Property Code As String
        Friend Property DisplayName As String

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function
    End Class
End Class
