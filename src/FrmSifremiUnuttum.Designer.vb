<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmSifremiUnuttum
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
    Private components As System.ComponentModel.IContainer = Nothing

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.kullanicilabel = New DevExpress.XtraEditors.LabelControl()
        Me.sifrelabel = New DevExpress.XtraEditors.LabelControl()
        Me.sifreonaylabel = New DevExpress.XtraEditors.LabelControl()
        Me.labelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.txtkullanici = New DevExpress.XtraEditors.TextEdit()
        Me.txtsifre = New DevExpress.XtraEditors.TextEdit()
        Me.txtsifreonay = New DevExpress.XtraEditors.TextEdit()
        Me.sifirlabutton = New DevExpress.XtraEditors.SimpleButton()
        Me.iptalbutton = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.txtkullanici.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtsifre.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtsifreonay.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'kullanicilabel
        '
        Me.kullanicilabel.AutoSize = True
        Me.kullanicilabel.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.kullanicilabel.Location = New System.Drawing.Point(238, 140)
        Me.kullanicilabel.Name = "kullanicilabel"
        Me.kullanicilabel.Size = New System.Drawing.Size(137, 28)
        Me.kullanicilabel.TabIndex = 0
        Me.kullanicilabel.Text = "Kullanıcı Adı:"
        '
        'sifrelabel
        '
        Me.sifrelabel.AutoSize = True
        Me.sifrelabel.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.sifrelabel.Location = New System.Drawing.Point(260, 232)
        Me.sifrelabel.Name = "sifrelabel"
        Me.sifrelabel.Size = New System.Drawing.Size(61, 28)
        Me.sifrelabel.TabIndex = 1
        Me.sifrelabel.Text = "Şifre:"
        '
        'sifreonaylabel
        '
        Me.sifreonaylabel.AutoSize = True
        Me.sifreonaylabel.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.sifreonaylabel.Location = New System.Drawing.Point(196, 316)
        Me.sifreonaylabel.Name = "sifreonaylabel"
        Me.sifreonaylabel.Size = New System.Drawing.Size(179, 28)
        Me.sifreonaylabel.TabIndex = 2
        Me.sifreonaylabel.Text = "Şifreyi Onaylayın:"
        '
        'labelControl1
        '
        Me.labelControl1.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.labelControl1.Appearance.Font = New System.Drawing.Font("Tahoma", 16.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.labelControl1.Appearance.Options.UseBackColor = True
        Me.labelControl1.Appearance.Options.UseFont = True
        Me.labelControl1.Location = New System.Drawing.Point(411, 55)
        Me.labelControl1.Margin = New System.Windows.Forms.Padding(6, 8, 6, 8)
        Me.labelControl1.Name = "labelControl1"
        Me.labelControl1.Size = New System.Drawing.Size(184, 33)
        Me.labelControl1.TabIndex = 8
        Me.labelControl1.Text = "Şifremi Sıfırla"
        '
        'txtkullanici
        '
        Me.txtkullanici.Location = New System.Drawing.Point(396, 147)
        Me.txtkullanici.Margin = New System.Windows.Forms.Padding(8)
        Me.txtkullanici.Name = "txtkullanici"
        Me.txtkullanici.Properties.NullValuePrompt = "Kullanıcı adını girin"
        Me.txtkullanici.Size = New System.Drawing.Size(268, 22)
        Me.txtkullanici.TabIndex = 9
        '
        'txtsifre
        '
        Me.txtsifre.Location = New System.Drawing.Point(396, 239)
        Me.txtsifre.Margin = New System.Windows.Forms.Padding(8)
        Me.txtsifre.Name = "txtsifre"
        Me.txtsifre.Properties.NullValuePrompt = "Şifrenizi girin"
        Me.txtsifre.Size = New System.Drawing.Size(268, 22)
        Me.txtsifre.TabIndex = 10
        '
        'txtsifreonay
        '
        Me.txtsifreonay.Location = New System.Drawing.Point(396, 323)
        Me.txtsifreonay.Margin = New System.Windows.Forms.Padding(8)
        Me.txtsifreonay.Name = "txtsifreonay"
        Me.txtsifreonay.Properties.NullValuePrompt = "Şifreyi tekrar girin"
        Me.txtsifreonay.Size = New System.Drawing.Size(268, 22)
        Me.txtsifreonay.TabIndex = 11
        '
        'sifirlabutton
        '
        Me.sifirlabutton.Appearance.BackColor = System.Drawing.SystemColors.HotTrack
        Me.sifirlabutton.Appearance.Font = New System.Drawing.Font("Tahoma", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.sifirlabutton.Appearance.ForeColor = System.Drawing.Color.White
        Me.sifirlabutton.Appearance.Options.UseBackColor = True
        Me.sifirlabutton.Appearance.Options.UseFont = True
        Me.sifirlabutton.Appearance.Options.UseForeColor = True
        Me.sifirlabutton.Location = New System.Drawing.Point(469, 411)
        Me.sifirlabutton.LookAndFeel.SkinName = "The Bezier"
        Me.sifirlabutton.LookAndFeel.UseDefaultLookAndFeel = False
        Me.sifirlabutton.Margin = New System.Windows.Forms.Padding(8)
        Me.sifirlabutton.Name = "sifirlabutton"
        Me.sifirlabutton.Size = New System.Drawing.Size(152, 74)
        Me.sifirlabutton.TabIndex = 12
        Me.sifirlabutton.Text = "Sıfırla"
        AddHandler Me.sifirlabutton.Click, AddressOf Me.sifirlabutton_Click
        '
        'iptalbutton
        '
        Me.iptalbutton.Appearance.BackColor = System.Drawing.Color.DarkGray
        Me.iptalbutton.Appearance.Font = New System.Drawing.Font("Tahoma", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(162, Byte))
        Me.iptalbutton.Appearance.Options.UseBackColor = True
        Me.iptalbutton.Appearance.Options.UseFont = True
        Me.iptalbutton.Location = New System.Drawing.Point(234, 411)
        Me.iptalbutton.Margin = New System.Windows.Forms.Padding(8)
        Me.iptalbutton.Name = "iptalbutton"
        Me.iptalbutton.Size = New System.Drawing.Size(152, 74)
        Me.iptalbutton.TabIndex = 13
        Me.iptalbutton.Text = "İptal"
        AddHandler Me.iptalbutton.Click, AddressOf Me.iptalbutton_Click
        '
        'FrmSifremiUnuttum
        '
        Me.Appearance.BackColor = System.Drawing.Color.White
        Me.Appearance.Options.UseBackColor = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(805, 575)
        Me.Controls.Add(Me.iptalbutton)
        Me.Controls.Add(Me.sifirlabutton)
        Me.Controls.Add(Me.txtsifreonay)
        Me.Controls.Add(Me.txtsifre)
        Me.Controls.Add(Me.txtkullanici)
        Me.Controls.Add(Me.labelControl1)
        Me.Controls.Add(Me.sifreonaylabel)
        Me.Controls.Add(Me.sifrelabel)
        Me.Controls.Add(Me.kullanicilabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "FrmSifremiUnuttum"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "EvraVik - Şifre Sıfırlama"
        AddHandler Me.Load, AddressOf Me.FrmSifremiUnuttum_Load
        CType(Me.txtkullanici.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtsifre.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtsifreonay.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private kullanicilabel As DevExpress.XtraEditors.LabelControl
    Private sifrelabel As DevExpress.XtraEditors.LabelControl
    Private sifreonaylabel As DevExpress.XtraEditors.LabelControl
    Private labelControl1 As DevExpress.XtraEditors.LabelControl
    Private txtkullanici As DevExpress.XtraEditors.TextEdit
    Private txtsifre As DevExpress.XtraEditors.TextEdit
    Private txtsifreonay As DevExpress.XtraEditors.TextEdit
    Private sifirlabutton As DevExpress.XtraEditors.SimpleButton
    Private iptalbutton As DevExpress.XtraEditors.SimpleButton
End Class
