Imports System.IO
Imports System.Net.Sockets

Module SohbetKimlikDogrulamaServisi

    ''' <summary>
    ''' Turns the server's pipe-separated login line into a result. Success needs at least four
    ''' fields with "AUTH_OK" first, and these supply the session key, user code and display name in
    ''' that order. The optional directory and profile lines are parsed only on success, with
    ''' Nothing treated as empty.
    ''' </summary>
    Friend Function KimlikDogrulamaYanitiniCoz(yanit As String, Optional rehberYaniti As String = Nothing, Optional profilYaniti As String = Nothing) As KimlikDogrulamaSonucu
        If String.IsNullOrWhiteSpace(yanit) Then Return New KimlikDogrulamaSonucu With {.HataMesaji = "Sunucudan geçerli yanıt alınamadı."}
        Dim parcalar As String() = yanit.Split("|"c)
        If parcalar.Length >= 4 AndAlso Equals(parcalar(0), "AUTH_OK") Then Return New KimlikDogrulamaSonucu With {.Basarili = True, .OturumAnahtari = parcalar(1), .KullaniciKodu = parcalar(2), .GorunenAd = parcalar(3), .KullaniciRehberi = SohbetKullaniciRehberServisi.RehberYanitiniCoz(If(rehberYaniti, String.Empty)), .MevcutProfil = SohbetKullaniciRehberServisi.ProfilYanitiniCoz(If(profilYaniti, String.Empty))}
        ' On failure the second field becomes the error text when it is present, so
        ' "AUTH_FAIL|Locked" yields "Locked", while a bare "AUTH_FAIL" falls back to the default
        ' wrong-credentials message.
        Return New KimlikDogrulamaSonucu With {.HataMesaji = If(parcalar.Length > 1 AndAlso Not String.IsNullOrWhiteSpace(parcalar(1)), parcalar(1), "Kullanıcı kodu veya şifre hatalı.")}
    End Function

    ''' <summary>
    ''' Sends one AUTH line and waits for the reply. On success, two more lines are read from the
    ''' same connection, directory first and then profile, before everything is parsed together.
    ''' </summary>
    Friend Async Function KimlikDogrulaAsync(kullaniciKodu As String, sifre As String) As Task(Of KimlikDogrulamaSonucu)
        Using tcpClient As TcpClient = Await SohbetSunucuBaglantisi.ConnectAsync(8000)
            Using networkStream As NetworkStream = tcpClient.GetStream()
                Using reader As StreamReader = New StreamReader(networkStream)
                    Using writer As New StreamWriter(networkStream) With {.AutoFlush = True}
                        ' A Nothing password is sent as an empty field, so the line still carries
                        ' three fields.
                        Await writer.WriteLineAsync("AUTH|" & kullaniciKodu & "|" & If(sifre, String.Empty))
                        Dim satirTask As Task(Of String) = reader.ReadLineAsync()
                        Dim zamanAsimiTask As Task = Task.Delay(8000)
                        ' Races the reply read against an 8-second delay, and whichever finishes
                        ' first decides the outcome. A timeout returns a failure result instead of
                        ' throwing.
                        Dim tamamlanan As Task = Await Task.WhenAny(satirTask, zamanAsimiTask)
                        If tamamlanan IsNot satirTask Then
                            Return New KimlikDogrulamaSonucu With {.HataMesaji = "Giriş yanıtı zaman aşımına uğradı."}
                        End If

                        Dim yanit As String = Await satirTask
                        If String.IsNullOrWhiteSpace(yanit) Then
                            Return New KimlikDogrulamaSonucu With {.HataMesaji = "Sunucudan geçerli yanıt alınamadı."}
                        End If

                        Dim parcalar As String() = yanit.Split("|"c)
                        ' Repeats the parser's success test so that the two extra lines are read
                        ' only after a successful reply.
                        If parcalar.Length >= 4 AndAlso Equals(parcalar(0), "AUTH_OK") Then
                            Dim rehberYaniti As String = Await SatiriZamanAsimliOkuAsync(reader, 15000)
                            Dim profilYaniti As String = Await SatiriZamanAsimliOkuAsync(reader, 15000)
                            Return KimlikDogrulamaYanitiniCoz(yanit, rehberYaniti, profilYaniti)
                        End If

                        ' Failure replies are parsed without any extra lines.
                        Return KimlikDogrulamaYanitiniCoz(yanit)
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads one line with a time limit. Unlike the login read, a timeout here throws
    ''' TimeoutException, which propagates out of KimlikDogrulaAsync, and a closed stream yields an
    ''' empty string.
    ''' </summary>
    Private Async Function SatiriZamanAsimliOkuAsync(reader As StreamReader, timeoutMilliseconds As Integer) As Task(Of String)
        Dim satirTask As Task(Of String) = reader.ReadLineAsync()
        Dim zamanAsimiTask As Task = Task.Delay(timeoutMilliseconds)
        Dim tamamlanan As Task = Await Task.WhenAny(satirTask, zamanAsimiTask)
        If tamamlanan IsNot satirTask Then Throw New TimeoutException("Kullanıcı bilgileri alınırken zaman aşımı oluştu.")
        Dim yanit As String = Await satirTask
        Return If(yanit, String.Empty)
    End Function

End Module
