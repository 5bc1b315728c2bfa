Partial Class FrmTakvimEtkinligi
    Private ReadOnly baslikEdit As DevExpress.XtraEditors.TextEdit
    Private ReadOnly tarihEdit As DevExpress.XtraEditors.DateEdit
    Private ReadOnly saatEdit As DevExpress.XtraEditors.TimeEdit
    Private ReadOnly sureEdit As DevExpress.XtraEditors.SpinEdit
    Private ReadOnly konumEdit As DevExpress.XtraEditors.TextEdit
End Class
