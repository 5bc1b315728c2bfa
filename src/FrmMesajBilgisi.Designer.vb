Imports DevExpress.XtraEditors

Partial Class FrmMesajBilgisi
    Inherits XtraForm

    Private ReadOnly _icerikPaneli As FlowLayoutPanel

End Class
