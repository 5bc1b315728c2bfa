' Tells the user that passwords can't be reset here, then closes; the form holds no reset logic of
' its own.
Imports DevExpress.XtraEditors

Public Class FrmSifremiUnuttum
    Inherits XtraForm

    Public Sub New()
        InitializeComponent()
        ArayuzTemasi.Apply(Me)
    End Sub

    Private Sub FrmSifremiUnuttum_Load(sender As Object, e As EventArgs)
    End Sub

    Private Sub sifirlabutton_Click(sender As Object, e As EventArgs)
        ' The reset button only shows this notice and closes the form.
        XtraMessageBox.Show("Şifre değişikliği ETA kullanıcı yönetimi üzerinden yapılmalıdır.", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Me.Close()
    End Sub

    '___Form__Buton Control'unun(İptal)__Şifre Sıfırlama İşlemini İptal Edip Formu Kapatmak İçin Kuşlanılır.____
    Private Sub iptalbutton_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
End Class
