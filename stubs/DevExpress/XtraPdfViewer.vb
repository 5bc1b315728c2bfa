' Stand-in for DevExpress (namespace DevExpress.XtraPdfViewer), written from EvraVik's call sites, not from DevExpress's code.
' PDF is not rendered here: the viewer shows the loaded file's name.
Imports System.IO

Namespace DevExpress.XtraPdfViewer

    Public Class PdfViewer
        Inherits Label

        Public Sub New()
            TextAlign = ContentAlignment.MiddleCenter
            BackColor = Color.White
        End Sub

        Public Sub LoadDocument(fileName As String)
            Text = "PDF: " & Path.GetFileName(fileName)
        End Sub

        Public Sub CloseDocument()
            Text = String.Empty
        End Sub
    End Class

End Namespace
