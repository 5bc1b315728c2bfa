Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPdfViewer
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraSpreadsheet

Friend Module DosyaOnizlemeServisi

    ''' <summary>
    ''' Extensions are compared after lowercasing, so each entry must be written in lower case with
    ''' its leading dot. A type listed in two arrays goes to whichever branch ShowPreview tests
    ''' first.
    ''' </summary>
    Private ReadOnly ImageExtensions() As String = {".png", ".jpg", ".jpeg", ".gif", ".bmp", ".tif", ".tiff"}
    Private ReadOnly DocumentExtensions() As String = {".doc", ".docx", ".rtf", ".txt", ".html", ".htm", ".xml", ".json", ".log"}
    Private ReadOnly SpreadsheetExtensions() As String = {".xls", ".xlsx", ".xlsm", ".csv"}
    Private ReadOnly PresentationExtensions() As String = {".ppt", ".pptx", ".odp"}
    Private ReadOnly ProgramAndScriptExtensions() As String = {".exe", ".com", ".bat", ".cmd", ".msi", ".scr", ".pif", ".cpl", ".lnk", ".ps1", ".vbs", ".vbe", ".js", ".jse", ".wsf", ".wsh", ".hta", ".jar", ".reg", ".sh"}

    ''' <summary>
    ''' Routes a file to a viewer by its extension in a fixed order: images, PDF, documents,
    ''' spreadsheets, presentations, then blocked program types, and anything else to the shell.
    ''' Each viewer shows a modal dialog, so the call returns only after the preview is closed.
    ''' </summary>
    Public Sub ShowPreview(ByVal owner As IWin32Window, ByVal filePath As String, ByVal displayName As String)
        ' Lowercasing lets "Photo.JPG" match ".jpg". A null path is treated as having no
        ' extension.
        Dim extension = Path.GetExtension(If(filePath, String.Empty)).ToLowerInvariant()

        If ImageExtensions.Contains(extension) Then
            ShowImage(owner, filePath, displayName)
        ElseIf extension = ".pdf" Then
            ShowPdf(owner, filePath, displayName)
        ElseIf DocumentExtensions.Contains(extension) Then
            ShowDocument(owner, filePath, displayName)
        ElseIf SpreadsheetExtensions.Contains(extension) Then
            ShowSpreadsheet(owner, filePath, displayName)
        ElseIf PresentationExtensions.Contains(extension) Then
            ' Presentations have no built-in viewer, so they are converted to PDF first. A null
            ' result covers every conversion failure, including a missing converter or a timeout,
            ' and in that case the original file is passed to the shell instead.
            Dim pdfPath = ConvertPresentationToPdf(filePath)
            If Not String.IsNullOrEmpty(pdfPath) AndAlso File.Exists(pdfPath) Then
                ShowPdf(owner, pdfPath, displayName & " - Önizleme")
                ' The converted copy's folder is removed once the preview closes.
                Try
                    ' Delete errors are swallowed, so a leftover temp folder never turns a
                    ' finished preview into an exception.
                    Directory.Delete(Path.GetDirectoryName(pdfPath), True)
                Catch
                End Try
            Else
                OpenWithSystem(filePath)
            End If
        ElseIf ProgramAndScriptExtensions.Contains(extension) Then
            ' A program or script is not handed to the shell, which would run it.
            XtraMessageBox.Show("Bu dosya türü güvenlik nedeniyle açılmaz.", "Obredex Tech Chat", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            OpenWithSystem(filePath)
        End If
    End Sub

    ''' <summary>
    ''' Every viewer uses this window. The caption gets a fixed suffix, and the form centres on its
    ''' owner, opens at 1050×740 client pixels and cannot shrink below 650×450.
    ''' </summary>
    Private Function CreatePreviewForm(ByVal title As String) As XtraForm
        Return New XtraForm() With {
            .Text = title & " - Obredex Tech Chat",
            .StartPosition = FormStartPosition.CenterParent,
            .ClientSize = New Size(1050, 740),
            .MinimumSize = New Size(650, 450),
            .ShowIcon = False
        }
    End Function

    Private Sub ShowImage(ByVal owner As IWin32Window, ByVal filePath As String, ByVal title As String)
        Using previewForm = CreatePreviewForm(title)
            Using imageEdit As New PictureEdit()
                Using sourceImage As Image = Image.FromFile(filePath)
                    ' The loaded image is copied into a separate bitmap, and that copy is what the
                    ' control displays. Both are disposed when the dialog closes.
                    Using previewBitmap = New Bitmap(sourceImage)
                        imageEdit.Dock = DockStyle.Fill
                        imageEdit.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
                        imageEdit.Properties.SizeMode = DevExpress.XtraEditors.Controls.PictureSizeMode.Zoom
                        imageEdit.Image = previewBitmap
                        previewForm.Controls.Add(imageEdit)
                        previewForm.ShowDialog(owner)
                        ' The control is detached from the bitmap before the inner Using disposes
                        ' it. The PictureEdit itself is disposed later and would otherwise still
                        ' hold a disposed image.
                        imageEdit.Image = Nothing
                    End Using
                End Using
            End Using
        End Using
    End Sub

    Private Sub ShowPdf(ByVal owner As IWin32Window, ByVal filePath As String, ByVal title As String)
        Using previewForm = CreatePreviewForm(title)
            Using viewer As New PdfViewer()
                viewer.Dock = DockStyle.Fill
                previewForm.Controls.Add(viewer)
                viewer.LoadDocument(filePath)
                previewForm.ShowDialog(owner)
                ' Closing the document after the dialog returns releases it from the viewer before
                ' a caller such as ShowPreview deletes the converted copy's folder.
                viewer.CloseDocument()
            End Using
        End Using
    End Sub

    Private Sub ShowDocument(ByVal owner As IWin32Window, ByVal filePath As String, ByVal title As String)
        Using previewForm = CreatePreviewForm(title)
            Using editor As New RichEditControl()
                editor.Dock = DockStyle.Fill
                ' Documents are shown read-only so the preview cannot edit the file. Because
                ' loading happens before ShowDialog, a load failure throws before any window
                ' appears.
                editor.ReadOnly = True
                editor.LoadDocument(filePath)
                previewForm.Controls.Add(editor)
                previewForm.ShowDialog(owner)
            End Using
        End Using
    End Sub

    Private Sub ShowSpreadsheet(ByVal owner As IWin32Window, ByVal filePath As String, ByVal title As String)
        Using previewForm = CreatePreviewForm(title)
            Using sheet As New SpreadsheetControl()
                sheet.Dock = DockStyle.Fill
                ' As with documents, the file is loaded before the dialog opens, so a load error
                ' propagates before a window is shown.
                sheet.LoadDocument(filePath)
                previewForm.Controls.Add(sheet)
                previewForm.ShowDialog(owner)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the path of the produced PDF, or Nothing in several cases: no converter exists at
    ''' either fixed path, the path contains a quote, the converter fails or times out, or no PDF
    ''' appears. The PDF is written into a fresh temp folder, and removing it is left to the caller.
    ''' </summary>
    Friend Function ConvertPresentationToPdf(ByVal sourcePath As String) As String
        Dim sofficeCandidates() As String = {
            "C:\Program Files\LibreOffice\program\soffice.exe",
            "C:\Program Files (x86)\LibreOffice\program\soffice.exe"
        }
        Dim sofficePath = sofficeCandidates.FirstOrDefault(AddressOf File.Exists)
        If sofficePath Is Nothing Then
            Return Nothing
        End If

        ' Both paths are wrapped in double quotes inside one argument string, so a path containing
        ' a quote character is refused rather than allowed to split the arguments.
        If If(sourcePath, String.Empty).Contains("""") Then
            Return Nothing
        End If

        ' A new GUID per call gives each conversion its own folder, so repeated or concurrent
        ' previews never pick up each other's output.
        Dim outputFolder = Path.Combine(Path.GetTempPath(), "EvraVikPreview", "sunum_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(outputFolder)

        Dim startInfo = New ProcessStartInfo() With {
            .FileName = sofficePath,
            .Arguments = "--headless --convert-to pdf --outdir """ & outputFolder & """ """ & sourcePath & """",
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .WindowStyle = ProcessWindowStyle.Hidden
        }

        Using converterProcess = Process.Start(startInfo)
            ' OrElse short-circuits, so ExitCode is read only after WaitForExit has confirmed the
            ' process ended within 60000 ms. Reading ExitCode on a running process would throw.
            If converterProcess Is Nothing OrElse Not converterProcess.WaitForExit(60000) OrElse converterProcess.ExitCode <> 0 Then
                ' A converter still running after sixty seconds is stopped, not left behind.
                If converterProcess IsNot Nothing AndAlso Not converterProcess.HasExited Then converterProcess.Kill()
                Return Nothing
            End If
        End Using

        ' The converter chooses the output name itself, so the first PDF found in the new folder
        ' is taken. If none is found, the result is Nothing.
        Return Directory.GetFiles(outputFolder, "*.pdf").FirstOrDefault()
    End Function

    Private Sub OpenWithSystem(ByVal filePath As String)
        ' UseShellExecute is set explicitly so the file opens in its associated application rather
        ' than being started directly as an executable.
        Process.Start(New ProcessStartInfo(filePath) With {.UseShellExecute = True})
    End Sub

End Module
