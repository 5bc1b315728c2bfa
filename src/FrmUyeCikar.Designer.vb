<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmUyeCikar
    Inherits DevExpress.XtraEditors.XtraForm

    'Form dispose edilmek için geçersiz kılınır
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows Form Concepteur requise
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmUyeCikar))
        Me.listBoxUyeler = New DevExpress.XtraEditors.ListBoxControl()
        Me.searchControl1 = New DevExpress.XtraEditors.SearchControl()
        Me.buttoncikar = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.listBoxUyeler, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.searchControl1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'listBoxUyeler
        '
        Me.listBoxUyeler.Location = New System.Drawing.Point(38, 59)
        Me.listBoxUyeler.Name = "listBoxUyeler"
        Me.listBoxUyeler.Size = New System.Drawing.Size(199, 253)
        Me.listBoxUyeler.TabIndex = 2
        '
        'searchControl1
        '
        Me.searchControl1.Client = Me.listBoxUyeler
        Me.searchControl1.Location = New System.Drawing.Point(38, 31)
        Me.searchControl1.Name = "searchControl1"
        Me.searchControl1.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Repository.ClearButton(), New DevExpress.XtraEditors.Repository.SearchButton()})
        Me.searchControl1.Properties.Client = Me.listBoxUyeler
        Me.searchControl1.Properties.NullValuePrompt = "Çıkarılacak üyeyi ara..."
        Me.searchControl1.Size = New System.Drawing.Size(199, 22)
        Me.searchControl1.TabIndex = 3
        '
        'buttoncikar
        '
        Me.buttoncikar.Appearance.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.buttoncikar.Appearance.Options.UseFont = True
        Me.buttoncikar.AppearancePressed.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.buttoncikar.AppearancePressed.Options.UseFont = True
        Me.buttoncikar.ImageOptions.Image = CType(resources.GetObject("buttoncikar.ImageOptions.Image"), System.Drawing.Image)
        Me.buttoncikar.ImageOptions.ImageToTextAlignment = DevExpress.XtraEditors.ImageAlignToText.RightCenter
        Me.buttoncikar.Location = New System.Drawing.Point(50, 330)
        Me.buttoncikar.Name = "buttoncikar"
        Me.buttoncikar.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Light
        Me.buttoncikar.Size = New System.Drawing.Size(140, 57)
        Me.buttoncikar.TabIndex = 4
        Me.buttoncikar.Text = "Üye Çıkar"
        AddHandler Me.buttoncikar.Click, AddressOf Me.buttoncikar_Click
        '
        'FrmUyeCikar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(700, 450)
        Me.Controls.Add(Me.buttoncikar)
        Me.Controls.Add(Me.searchControl1)
        Me.Controls.Add(Me.listBoxUyeler)
        Me.Name = "FrmUyeCikar"
        Me.Text = "Obredex Tech Chat - Üye Çıkar"
        AddHandler Me.Load, AddressOf Me.FrmUyeCikar_Load
        CType(Me.listBoxUyeler, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.searchControl1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Private listBoxUyeler As DevExpress.XtraEditors.ListBoxControl
    Private searchControl1 As DevExpress.XtraEditors.SearchControl
    Private buttoncikar As DevExpress.XtraEditors.SimpleButton
End Class
