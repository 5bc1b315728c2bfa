<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmGrupDetay
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmGrupDetay))
        Me.label2 = New DevExpress.XtraEditors.LabelControl()
        Me.groupBilgileri = New DevExpress.XtraEditors.GroupControl()
        Me.labeluyeler = New DevExpress.XtraEditors.LabelControl()
        Me.labeltarih = New DevExpress.XtraEditors.LabelControl()
        Me.labelkurucu = New DevExpress.XtraEditors.LabelControl()
        Me.labelgrupadi = New DevExpress.XtraEditors.LabelControl()
        Me.listBoxUyeler = New DevExpress.XtraEditors.ListBoxControl()
        Me.searchControl1 = New DevExpress.XtraEditors.SearchControl()
        CType(Me.groupBilgileri, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.groupBilgileri.SuspendLayout()
        CType(Me.listBoxUyeler, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.searchControl1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.BackColor = System.Drawing.Color.Transparent
        Me.label2.Font = New System.Drawing.Font("Segoe UI", 10.2!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Italic), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.label2.ForeColor = System.Drawing.Color.Black
        Me.label2.Location = New System.Drawing.Point(132, 0)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(116, 23)
        Me.label2.TabIndex = 3
        Me.label2.Text = "Grup Bilgileri"
        '
        'groupBilgileri
        '
        Me.groupBilgileri.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(41, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(185, Byte), Integer))
        Me.groupBilgileri.Appearance.Options.UseBackColor = True
        Me.groupBilgileri.AppearanceCaption.Font = New System.Drawing.Font("Segoe UI", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.groupBilgileri.AppearanceCaption.ForeColor = System.Drawing.Color.White
        Me.groupBilgileri.AppearanceCaption.Options.UseFont = True
        Me.groupBilgileri.AppearanceCaption.Options.UseForeColor = True
        Me.groupBilgileri.AutoSize = True
        Me.groupBilgileri.Controls.Add(Me.labeluyeler)
        Me.groupBilgileri.Controls.Add(Me.labeltarih)
        Me.groupBilgileri.Controls.Add(Me.labelkurucu)
        Me.groupBilgileri.Controls.Add(Me.labelgrupadi)
        Me.groupBilgileri.Controls.Add(Me.label2)
        Me.groupBilgileri.Location = New System.Drawing.Point(11, 13)
        Me.groupBilgileri.Margin = New System.Windows.Forms.Padding(4)
        Me.groupBilgileri.Name = "groupBilgileri"
        Me.groupBilgileri.Size = New System.Drawing.Size(389, 210)
        Me.groupBilgileri.TabIndex = 7
        '
        'labeluyeler
        '
        Me.labeluyeler.Appearance.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.labeluyeler.Appearance.Options.UseFont = True
        Me.labeluyeler.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.RightCenter
        Me.labeluyeler.ImageOptions.Alignment = System.Drawing.ContentAlignment.MiddleLeft
        Me.labeluyeler.ImageOptions.Image = CType(resources.GetObject("labelUyeler.ImageOptions.Image"), System.Drawing.Image)
        Me.labeluyeler.Location = New System.Drawing.Point(4, 171)
        Me.labeluyeler.Name = "labeluyeler"
        Me.labeluyeler.Size = New System.Drawing.Size(115, 36)
        Me.labeluyeler.TabIndex = 13
        Me.labeluyeler.Text = "Üye Sayısı"
        '
        'labeltarih
        '
        Me.labeltarih.Appearance.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.labeltarih.Appearance.Options.UseFont = True
        Me.labeltarih.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.RightCenter
        Me.labeltarih.ImageOptions.Alignment = System.Drawing.ContentAlignment.MiddleLeft
        Me.labeltarih.ImageOptions.Image = CType(resources.GetObject("labeltarih.ImageOptions.Image"), System.Drawing.Image)
        Me.labeltarih.Location = New System.Drawing.Point(4, 128)
        Me.labeltarih.Name = "labeltarih"
        Me.labeltarih.Size = New System.Drawing.Size(179, 36)
        Me.labeltarih.TabIndex = 12
        Me.labeltarih.Text = "Oluşturulma Tarihi"
        '
        'labelkurucu
        '
        Me.labelkurucu.Appearance.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.labelkurucu.Appearance.Options.UseFont = True
        Me.labelkurucu.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.RightCenter
        Me.labelkurucu.ImageOptions.Alignment = System.Drawing.ContentAlignment.MiddleLeft
        Me.labelkurucu.ImageOptions.Image = CType(resources.GetObject("labelkurucu.ImageOptions.Image"), System.Drawing.Image)
        Me.labelkurucu.Location = New System.Drawing.Point(5, 87)
        Me.labelkurucu.Name = "labelkurucu"
        Me.labelkurucu.Size = New System.Drawing.Size(92, 36)
        Me.labelkurucu.TabIndex = 11
        Me.labelkurucu.Text = "Kurucu"
        '
        'labelgrupadi
        '
        Me.labelgrupadi.Appearance.Font = New System.Drawing.Font("Segoe UI Semibold", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.labelgrupadi.Appearance.Options.UseFont = True
        Me.labelgrupadi.ImageAlignToText = DevExpress.XtraEditors.ImageAlignToText.RightCenter
        Me.labelgrupadi.ImageOptions.Alignment = System.Drawing.ContentAlignment.MiddleLeft
        Me.labelgrupadi.ImageOptions.Image = CType(resources.GetObject("labelgrupadi.ImageOptions.Image"), System.Drawing.Image)
        Me.labelgrupadi.Location = New System.Drawing.Point(4, 45)
        Me.labelgrupadi.Name = "labelgrupadi"
        Me.labelgrupadi.Size = New System.Drawing.Size(106, 36)
        Me.labelgrupadi.TabIndex = 10
        Me.labelgrupadi.Text = "Grup Adı"
        '
        'listBoxUyeler
        '
        Me.listBoxUyeler.Appearance.BackColor = System.Drawing.Color.White
        Me.listBoxUyeler.Appearance.Font = New System.Drawing.Font("Segoe UI", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.listBoxUyeler.Appearance.ForeColor = System.Drawing.Color.Black
        Me.listBoxUyeler.Appearance.Options.UseBackColor = True
        Me.listBoxUyeler.Appearance.Options.UseFont = True
        Me.listBoxUyeler.Appearance.Options.UseForeColor = True
        Me.listBoxUyeler.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Default
        Me.listBoxUyeler.ItemHeight = 40
        Me.listBoxUyeler.Location = New System.Drawing.Point(10, 266)
        Me.listBoxUyeler.Name = "listBoxUyeler"
        Me.listBoxUyeler.Size = New System.Drawing.Size(276, 262)
        Me.listBoxUyeler.TabIndex = 8
        '
        'searchControl1
        '
        Me.searchControl1.Client = Me.listBoxUyeler
        Me.searchControl1.EditValue = ""
        Me.searchControl1.Location = New System.Drawing.Point(11, 238)
        Me.searchControl1.Name = "searchControl1"
        Me.searchControl1.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Repository.ClearButton(), New DevExpress.XtraEditors.Repository.SearchButton()})
        Me.searchControl1.Properties.Client = Me.listBoxUyeler
        Me.searchControl1.Properties.NullValuePrompt = "Üye ara..."
        Me.searchControl1.Size = New System.Drawing.Size(275, 22)
        Me.searchControl1.TabIndex = 9
        '
        'FrmGrupDetay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(726, 551)
        Me.Controls.Add(Me.searchControl1)
        Me.Controls.Add(Me.listBoxUyeler)
        Me.Controls.Add(Me.groupBilgileri)
        Me.Name = "FrmGrupDetay"
        Me.Text = "Obredex Tech Chat - Grup Bilgileri"
        CType(Me.groupBilgileri, System.ComponentModel.ISupportInitialize).EndInit()
        Me.groupBilgileri.ResumeLayout(False)
        Me.groupBilgileri.PerformLayout()
        CType(Me.listBoxUyeler, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.searchControl1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private label2 As DevExpress.XtraEditors.LabelControl
    Private groupBilgileri As DevExpress.XtraEditors.GroupControl
    Private listBoxUyeler As DevExpress.XtraEditors.ListBoxControl
    Private searchControl1 As DevExpress.XtraEditors.SearchControl
    Private labelgrupadi As DevExpress.XtraEditors.LabelControl
    Private labelkurucu As DevExpress.XtraEditors.LabelControl
    Private labeltarih As DevExpress.XtraEditors.LabelControl
    Private labeluyeler As DevExpress.XtraEditors.LabelControl
End Class
