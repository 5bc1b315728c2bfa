Partial Class FrmPlanliMesaj
    Private ReadOnly tarihEdit As DevExpress.XtraEditors.DateEdit
    Private ReadOnly saatEdit As DevExpress.XtraEditors.TimeEdit
    Private ReadOnly onayButton As DevExpress.XtraEditors.SimpleButton
    Private ReadOnly vazgecButton As DevExpress.XtraEditors.SimpleButton
End Class
