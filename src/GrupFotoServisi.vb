Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Grup fotoğrafını kullanıcı fotoğrafı gibi kendi kısa bağlantısıyla yükler:
''' GROUP_PHOTO_UPLOAD|token|groupId|byteCount, READY, ham baytlar, UPLOAD_OK (ya da ERROR|metin).
''' Yeni fotoğraf üyelere GROUP_PHOTO_CHANGED ile geri gelir.
''' </summary>
Friend NotInheritable Class GrupFotoServisi
    Private ReadOnly oturumAnahtari As String

    Public Sub New(oturumAnahtari As String)
        Me.oturumAnahtari = oturumAnahtari
    End Sub

    ''' <summary>
    ''' Blocks until the server confirms; a reply other than READY or UPLOAD_OK throws with the
    ''' server's ERROR text.
    ''' </summary>
    Public Sub PreparePhoto(groupId As String, photo As FileInfo)
        Dim fotograf = File.ReadAllBytes(photo.FullName)
        Using client As TcpClient = SohbetSunucuBaglantisi.Connect(5000)
            Using stream As NetworkStream = client.GetStream()
                ' Both wrappers leave the stream open because the photo bytes are written to it
                ' directly after READY.
                Using writer As New StreamWriter(stream, New UTF8Encoding(False), 1024, True) With {.AutoFlush = True}
                    Using reader As New StreamReader(stream, Encoding.UTF8, False, 1024, True)
                        writer.WriteLine("GROUP_PHOTO_UPLOAD|" & oturumAnahtari & "|" & groupId & "|" & fotograf.Length.ToString())
                        Dim hazirlik As String = reader.ReadLine()
                        If Not Object.Equals(hazirlik, "READY") Then Throw New InvalidOperationException(HataMetni(hazirlik, "Sunucu yüklemeyi başlatmadı."))

                        stream.Write(fotograf, 0, fotograf.Length)
                        stream.Flush()
                        Dim sonuc As String = reader.ReadLine()
                        If Not Object.Equals(sonuc, "UPLOAD_OK") Then Throw New InvalidOperationException(HataMetni(sonuc, "Grup fotoğrafı kaydedilemedi."))
                    End Using
                End Using
            End Using
        End Using
    End Sub

    Private Shared Function HataMetni(yanit As String, varsayilan As String) As String
        Return If(yanit IsNot Nothing AndAlso yanit.StartsWith("ERROR|", StringComparison.Ordinal), yanit.Substring("ERROR|".Length), varsayilan)
    End Function
End Class
