Imports System.IO

''' <summary>
''' İstemcinin tanılama kaydı: başarısız bir işlemi, hatasını ve isteğe bağlı ayrıntıyı
''' kullanıcının yerel uygulama verisi klasöründeki günlüğe bir satır olarak ekler.
''' Günlük yazılamazsa işlem sessizce atlanır; tanılama hiçbir zaman asıl işi durdurmaz.
''' </summary>
Friend NotInheritable Class IstemciTanilamaKaydi
    Private Shared ReadOnly kilit As New Object()

    Friend Shared ReadOnly Property GunlukYolu As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "EvraVik", "istemci.log")

    Public Shared Sub Write(operation As String, ex As Exception, detail As String)
        Dim satir = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss}|{operation}|{If(ex Is Nothing, String.Empty, ex.GetType().Name & ": " & ex.Message)}|{detail}"
        Debug.WriteLine(satir)
        Try
            SyncLock kilit
                Directory.CreateDirectory(Path.GetDirectoryName(GunlukYolu))
                File.AppendAllText(GunlukYolu, satir.Replace(vbCr, " ").Replace(vbLf, " ") & Environment.NewLine)
            End SyncLock
        Catch
        End Try
    End Sub
End Class
