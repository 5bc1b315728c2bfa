''' <summary>
''' Loads the application's images and icon. Logo and icon files are read through GetAssetPath from
''' an Assets folder next to the assembly, while the small chat icons come from embedded resources.
''' Each loader returns a fresh copy, and the file-based loaders return Nothing when the file is
''' absent.
''' </summary>
Friend Module ArayuzVarliklari
    Friend Function LoadLogo() As Image
        Return LoadImage("tfontechlogo.png")
    End Function

    Friend Function LoadNotificationLogo() As Image
        ' Falls back to the main logo when the transparent one is missing, so the result is
        ' Nothing only when both files are absent.
        Return If(LoadImage("tfontech-transparent.png"), LoadLogo())
    End Function

    Private Function LoadImage(fileName As String) As Image
        Dim path = GetAssetPath(fileName)
        If Not IO.File.Exists(path) Then Return Nothing

        ' Copying into a new Bitmap lets the source image, which keeps the file open, be disposed
        ' before returning.
        Using source = Image.FromFile(path)
            Return New Bitmap(source)
        End Using
    End Function

    Friend Function LoadApplicationIcon() As Icon
        Dim path = GetAssetPath("tfontechlogo.ico")
        If Not IO.File.Exists(path) Then Return Nothing

        Try
            Using source As New Icon(path)
                Return CType(source.Clone(), Icon)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Friend Function LoadChatAddIcon() As Image
        Return New Bitmap(My.Resources.Resources.ekle16)
    End Function

    Friend Function LoadChatCalendarIcon() As Image
        Return New Bitmap(My.Resources.Resources.tarih16)
    End Function

    Friend Function LoadChatPollIcon() As Image
        Return New Bitmap(My.Resources.Resources.anket16)
    End Function

    Friend Function LoadChatAttachmentIcon() As Image
        Return New Bitmap(My.Resources.Resources.dosya16)
    End Function

    Friend Function LoadChatSendIcon() As Image
        Return New Bitmap(My.Resources.Resources.gonder16)
    End Function

    Private Function GetAssetPath(fileName As String) As String
        Dim baseDirectory = IO.Path.GetDirectoryName(GetType(ArayuzVarliklari).Assembly.Location)
        ' If the assembly location has no directory part, the application base directory is used
        ' instead.
        Return IO.Path.Combine(If(baseDirectory, AppDomain.CurrentDomain.BaseDirectory), "Assets", fileName)
    End Function
End Module
