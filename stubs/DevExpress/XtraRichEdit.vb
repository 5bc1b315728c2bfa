' Stand-in for DevExpress (namespace DevExpress.XtraRichEdit), written from EvraVik's call sites, not from DevExpress's code.
' A RichTextBox: LoadDocument opens .rtf files as RTF and anything else as plain text.
Imports System.IO

Namespace DevExpress.XtraRichEdit

    Public Class RichEditControl
        Inherits RichTextBox

        Public Sub LoadDocument(fileName As String)
            If Path.GetExtension(fileName).Equals(".rtf", StringComparison.OrdinalIgnoreCase) Then
                LoadFile(fileName, RichTextBoxStreamType.RichText)
            Else
                Text = File.ReadAllText(fileName)
            End If
        End Sub
    End Class

End Namespace
