Imports DevExpress.XtraEditors

Partial Friend NotInheritable Class FrmAnketOlustur
    Inherits XtraForm

    Private ReadOnly txtSoru As MemoEdit
    Private ReadOnly optionList As DxDikeyAkisPaneli
    Private ReadOnly chkCokluSecim As CheckEdit
    Private ReadOnly chkAnonim As CheckEdit
    Private ReadOnly btnSecenekEkle As SimpleButton
    Private ReadOnly btnOlustur As SimpleButton
    Private ReadOnly lblOptionCount As LabelControl
End Class
