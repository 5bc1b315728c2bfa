' Previews one file chosen by path, picking a viewer by its extension. Images are copied into an
' in-memory bitmap. PDFs, text or word-processing documents and spreadsheets are loaded into
' DevExpress controls docked in the preview panel. Presentations go through
' DosyaOnizlemeServisi.ConvertPresentationToPdf, and the returned file is shown through the PDF
' path. Failures and unknown extensions fall back to a message label; only one viewer control is
' held at a time, and closing the form releases it, the bitmap and the conversion folder.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraPdfViewer
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraSpreadsheet
Imports System.Drawing.Imaging
Imports System.IO

Partial Public Class FrmDosyaOnizleme
    Inherits XtraForm

    Private Shared ReadOnly ImageExtensions() As String = {
        ".png", ".jpg", ".jpeg", ".gif", ".bmp", ".webp", ".tif", ".tiff"
    }

    Private Shared ReadOnly DocumentExtensions() As String = {
        ".doc", ".docx", ".rtf", ".txt", ".html", ".htm", ".xml", ".json", ".log"
    }

    Private Shared ReadOnly SpreadsheetExtensions() As String = {
        ".xls", ".xlsx", ".xlsm", ".csv"
    }

    Private Shared ReadOnly PresentationExtensions() As String = {
        ".ppt", ".pptx", ".odp"
    }

    ''' <summary>
    ''' Assigned before InitializeComponent so LoadFileInformation can read it during construction.
    ''' </summary>
    Private ReadOnly filePath As String
    Private previewImage As Image
    Private documentPreviewControl As Control
    ''' <summary>
    ''' Set only on the presentation path; OnFormClosed deletes its parent folder when that folder's
    ''' name starts with "sunum_".
    ''' </summary>
    Private temporaryPreviewFile As String

    ''' <summary>
    ''' Blank or null paths are rejected up front; a path to a missing file fails later, because
    ''' FileInfo.Length throws.
    ''' </summary>
    Public Sub New(selectedFilePath As String)
        If String.IsNullOrWhiteSpace(selectedFilePath) Then
            Throw New ArgumentException("Dosya yolu boş olamaz.", NameOf(selectedFilePath))
        End If

        filePath = selectedFilePath
        InitializeComponent()
        ArayuzTemasi.Apply(Me)
        LoadFileInformation()
    End Sub

    Private Sub LoadFileInformation()
        Dim fileInfo As New FileInfo(filePath)

        lblFileName.Text = fileInfo.Name
        ' Shows the size plus the extension without its dot in upper case, e.g. "2.5 MB  •  DOCX",
        ' or "DOSYA" when there is no extension.
        lblFileDetails.Text = FormatFileSize(fileInfo.Length) & "  •  " & If(String.IsNullOrWhiteSpace(fileInfo.Extension), "DOSYA", fileInfo.Extension.TrimStart("."c).ToUpperInvariant())

        ' Lowercased because the ".pdf" test uses plain equality; the array lookups also ignore
        ' case.
        Dim extension As String = fileInfo.Extension.ToLowerInvariant()

        If ImageExtensions.Contains(extension, StringComparer.OrdinalIgnoreCase) Then
            Try
                ' FileShare.ReadWrite lets the preview open a file that another process still has
                ' open for writing.
                Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Using loadedImage As Image = Image.FromStream(stream, True, True)
                        ' The bitmap copy detaches the image from the stream, which GDI+ would
                        ' otherwise need kept open, so the file is not locked after loading.
                        previewImage = New Bitmap(loadedImage)
                    End Using
                End Using

                picPreview.Image = previewImage
                lblPreviewMessage.Visible = False
            Catch ex As Exception
                ShowPreviewMessage("Görsel önizlemesi oluşturulamadı." & Environment.NewLine & ex.Message)
            End Try
        ElseIf extension = ".pdf" Then
            LoadPdfPreview(filePath)
        ElseIf DocumentExtensions.Contains(extension, StringComparer.OrdinalIgnoreCase) Then
            LoadDocumentPreview(filePath)
        ElseIf SpreadsheetExtensions.Contains(extension, StringComparer.OrdinalIgnoreCase) Then
            LoadSpreadsheetPreview(filePath)
        ElseIf PresentationExtensions.Contains(extension, StringComparer.OrdinalIgnoreCase) Then
            LoadPresentationPreview(filePath)
        Else
            ShowPreviewMessage("Bu dosya gönderilmeye hazır." & Environment.NewLine & "Göndermeden önce dosya adını ve boyutunu kontrol edin.")
        End If
    End Sub

    Private Sub LoadPdfPreview(path As String)
        Try
            Dim pdfViewer As New PdfViewer() With {.Dock = DockStyle.Fill}
            pdfViewer.LoadDocument(path)
            ShowDocumentControl(pdfViewer)
        Catch ex As Exception
            ShowPreviewMessage("PDF önizlemesi oluşturulamadı." & Environment.NewLine & ex.Message)
        End Try
    End Sub

    Private Sub LoadDocumentPreview(path As String)
        Try
            Dim richEditControl As New RichEditControl() With {.Dock = DockStyle.Fill, .ReadOnly = True}
            richEditControl.LoadDocument(path)
            ShowDocumentControl(richEditControl)
        Catch ex As Exception
            ShowPreviewMessage("Belge önizlemesi oluşturulamadı." & Environment.NewLine & ex.Message)
        End Try
    End Sub

    Private Sub LoadSpreadsheetPreview(path As String)
        Try
            Dim spreadsheetControl As New SpreadsheetControl() With {.Dock = DockStyle.Fill}
            spreadsheetControl.LoadDocument(path)
            ShowDocumentControl(spreadsheetControl)
        Catch ex As Exception
            ShowPreviewMessage("Tablo önizlemesi oluşturulamadı." & Environment.NewLine & ex.Message)
        End Try
    End Sub

    Private Sub LoadPresentationPreview(path As String)
        ' Set before the conversion call because that call runs on the UI thread; the Finally
        ' restores it on every exit, including the early Exit Sub.
        Cursor = Cursors.WaitCursor

        Try
            temporaryPreviewFile = DosyaOnizlemeServisi.ConvertPresentationToPdf(path)

            ' A blank result or a path that does not exist is treated as a failed conversion.
            If String.IsNullOrWhiteSpace(temporaryPreviewFile) OrElse Not File.Exists(temporaryPreviewFile) Then
                ShowPreviewMessage("Sunum önizlemesi oluşturulamadı." & Environment.NewLine & "PowerPoint önizlemesi için LibreOffice kurulumu gereklidir.")
                Exit Sub
            End If

            ' LoadPdfPreview catches its own errors, so a bad converted PDF shows the PDF message,
            ' not this method's.
            LoadPdfPreview(temporaryPreviewFile)
        Catch ex As Exception
            ShowPreviewMessage("Sunum önizlemesi oluşturulamadı." & Environment.NewLine & ex.Message)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Disposing the previous viewer also removes it from the panel, so at most one document
    ''' control stays inside previewPanel.
    ''' </summary>
    Private Sub ShowDocumentControl(control As Control)
        If documentPreviewControl IsNot Nothing Then
            documentPreviewControl.Dispose()
        End If

        documentPreviewControl = control
        picPreview.Visible = False
        lblPreviewMessage.Visible = False
        previewPanel.Controls.Add(documentPreviewControl)
        ' Brought to the front so it sits above the hidden picture box and message label that
        ' share the panel.
        documentPreviewControl.BringToFront()
    End Sub

    ''' <summary>
    ''' Clears any viewer so the label is not covered.
    ''' </summary>
    Private Sub ShowPreviewMessage(message As String)
        If documentPreviewControl IsNot Nothing Then
            documentPreviewControl.Dispose()
            documentPreviewControl = Nothing
        End If

        picPreview.Visible = False
        lblPreviewMessage.Text = message
        lblPreviewMessage.Visible = True
        lblPreviewMessage.BringToFront()
    End Sub

    ''' <summary>
    ''' Thresholds are powers of 1024 with up to two decimals, e.g. 1536 bytes gives 1.5 KB and 1000
    ''' bytes stays "1000 B".
    ''' </summary>
    Private Shared Function FormatFileSize(bytes As Long) As String
        Select Case bytes
            Case Is >= 1073741824L
                Return (bytes / 1073741824.0R).ToString("0.##") & " GB"
            Case Is >= 1048576L
                Return (bytes / 1048576.0R).ToString("0.##") & " MB"
            Case Is >= 1024L
                Return (bytes / 1024.0R).ToString("0.##") & " KB"
            Case Else
                Return bytes.ToString() & " B"
        End Select
    End Function

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The PDF document is closed before disposal so the viewer lets go of the file, including
        ' a converted file about to be deleted.
        Dim pdfViewer As PdfViewer = TryCast(documentPreviewControl, PdfViewer)
        If pdfViewer IsNot Nothing Then
            pdfViewer.CloseDocument()
        End If

        If documentPreviewControl IsNot Nothing Then
            documentPreviewControl.Dispose()
            documentPreviewControl = Nothing
        End If

        ' The picture box reference is cleared before the bitmap is disposed so it never paints a
        ' disposed image.
        picPreview.Image = Nothing

        If previewImage IsNot Nothing Then
            previewImage.Dispose()
            previewImage = Nothing
        End If

        If Not String.IsNullOrWhiteSpace(temporaryPreviewFile) Then
            Try
                Dim directoryPath = Path.GetDirectoryName(temporaryPreviewFile)
                ' The name check limits the recursive delete to a conversion folder; any error is
                ' ignored so closing still reaches the base handler.
                If Directory.Exists(directoryPath) AndAlso Path.GetFileName(directoryPath).StartsWith("sunum_", StringComparison.OrdinalIgnoreCase) Then
                    Directory.Delete(directoryPath, True)
                End If
            Catch
            End Try
        End If

        MyBase.OnFormClosed(e)
    End Sub
End Class
