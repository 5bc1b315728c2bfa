' Runs the client side of file transfers over one fresh connection per transfer, opened with a
' 5000 argument. A download sends a DOWNLOAD line, reads a FILE_SIZE header, then copies exactly
' that many bytes into a stream and checks a SHA-256 hash if the server sent one. An upload checks
' its inputs first, hashes the whole file, announces it with FILE_UPLOAD_V3, waits for READY,
' streams the bytes and then expects UPLOAD_OK. Server lines that start with ERROR| become
' exception messages.
Imports System.Net.Sockets
Imports System.IO
Imports System.Threading

Friend Module DosyaAktarimServisi

    Friend Sub DosyayaIndir(oturumAnahtari As String, mesajKimligi As Integer, dosyaAdi As String, hedefYol As String)
        ' FileMode.Create truncates an existing file, and passing 0 as the last argument means the
        ' download has no size limit.
        Using akis As New FileStream(hedefYol, FileMode.Create, FileAccess.Write, FileShare.None)
            AkisaIndir(oturumAnahtari, mesajKimligi, dosyaAdi, akis, 0)
        End Using
    End Sub

    ''' <summary>
    ''' A zero or negative azamiBayt disables the size check. The caller keeps ownership of hedef:
    ''' it is written to but never disposed here.
    ''' </summary>
    Friend Sub AkisaIndir(oturumAnahtari As String, mesajKimligi As Integer, dosyaAdi As String, hedef As Stream, azamiBayt As Long)
        If hedef Is Nothing OrElse Not hedef.CanWrite Then
            Throw New ArgumentException("Hedef akis yazilabilir olmalidir.", NameOf(hedef))
        End If

        Using istemci As TcpClient = SohbetBaglantiServisi.ConnectClient(5000)
            Using ag As NetworkStream = istemci.GetStream()
                ' No BOM is written, so the first bytes on the wire are the command itself.
                ' leaveOpen keeps the network stream open when the writer is disposed.
                Using yazar As New StreamWriter(ag, New System.Text.UTF8Encoding(False), 1024, True) With {.AutoFlush = True}
                    ' A positive message id is sent as the download key. Zero or a negative value
                    ' falls back to the file name.
                    Dim indirmeKimligi As String = If(mesajKimligi > 0, mesajKimligi.ToString(), dosyaAdi)
                    yazar.WriteLine("DOWNLOAD|" & oturumAnahtari & "|" & indirmeKimligi)
                    ' The header is read byte by byte from the raw stream because a buffered
                    ' reader could read ahead and swallow the first file bytes that follow the
                    ' header line.
                    Dim boyutSatiri As String = AgSatiriOku(ag)
                    If boyutSatiri.StartsWith("ERROR|") Then
                        Throw New InvalidOperationException(boyutSatiri.Substring(6))
                    End If

                    If Not boyutSatiri.StartsWith("FILE_SIZE|") Then
                        Throw New InvalidDataException("Sunucudan gecersiz dosya yaniti alindi.")
                    End If

                    ' The expected layout is FILE_SIZE|size|hash, and the third field is optional.
                    Dim boyutParcalari() As String = boyutSatiri.Split("|"c)
                    Dim boyut As Long
                    If boyutParcalari.Length < 2 OrElse Not Long.TryParse(boyutParcalari(1), boyut) OrElse boyut < 0 Then
                        Throw New InvalidDataException("Dosya boyutu gecersiz.")
                    End If

                    If azamiBayt > 0 AndAlso boyut > azamiBayt Then
                        Throw New InvalidOperationException("Dosya izin verilen onizleme boyutundan buyuk.")
                    End If

                    Dim beklenenHash As String = If(boyutParcalari.Length >= 3, boyutParcalari(2).Trim(), String.Empty)
                    ' 81920-byte buffer. For a 100000-byte file the first read asks for up to
                    ' 81920 bytes and the next for at most the remaining 18080.
                    Dim tampon(81919) As Byte
                    Dim kalan As Long = boyut
                    Using hash As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                        While kalan > 0
                            ' The Math.Min cap keeps reads from consuming bytes past the declared
                            ' size. The narrowing is safe because the value never exceeds the
                            ' buffer length.
                            Dim okunan As Integer = ag.Read(tampon, 0, CInt(Math.Min(CLng(tampon.Length), kalan)))
                            If okunan <= 0 Then
                                Throw New EndOfStreamException("Dosya aktarimi tamamlanmadan baglanti kapandi.")
                            End If

                            ' Each chunk is written and hashed as it arrives, so the file is never
                            ' held in memory. Bytes already written stay in hedef even if a later
                            ' check throws.
                            hedef.Write(tampon, 0, okunan)
                            hash.TransformBlock(tampon, 0, okunan, Nothing, 0)
                            kalan -= okunan
                        End While

                        hash.TransformFinalBlock(Array.Empty(Of Byte)(), 0, 0)
                        Dim gelenHash As String = BitConverter.ToString(hash.Hash).Replace("-", String.Empty)
                        ' An absent or blank hash skips verification. Otherwise the uppercase hex
                        ' digest is compared with the server's hex without regard to case.
                        If Not String.IsNullOrWhiteSpace(beklenenHash) AndAlso Not String.Equals(gelenHash, beklenenHash, StringComparison.OrdinalIgnoreCase) Then
                            Throw New InvalidDataException("Indirilen dosyanin SHA-256 dogrulamasi basarisiz.")
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Sub

    Friend Sub Yukle(oturumAnahtari As String, dosyaYolu As String, alici As String, dosyaAdi As String, dosyaBoyutu As Long, iptal As CancellationToken, ilerleme As IProgress(Of Integer))
        ' Validation runs before any connection is opened, so bad input fails without contacting
        ' the server.
        DosyaBilgisiniDogrula(dosyaYolu, alici, dosyaBoyutu)
        Using istemci As TcpClient = SohbetBaglantiServisi.ConnectClient(5000)
            Using ag As NetworkStream = istemci.GetStream()
                Using yazar As New StreamWriter(ag, New System.Text.UTF8Encoding(False), 1024, True) With {.AutoFlush = True}
                    Using okuyucu As New StreamReader(ag, System.Text.Encoding.UTF8, False, 1024, True)
                        ' Base64 output never contains the | separator, so names with pipes or
                        ' non-ASCII characters cannot break the command fields.
                        Dim kodlanmisAd As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(dosyaAdi))
                        Dim dosyaHash As String
                        Using hash As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
                            Using kaynak As New FileStream(dosyaYolu, FileMode.Open, FileAccess.Read, FileShare.Read)
                                ' The file is read once here for the hash and opened again below
                                ' for sending, so the hash is in the header before any data goes
                                ' out.
                                dosyaHash = BitConverter.ToString(hash.ComputeHash(kaynak)).Replace("-", String.Empty)
                            End Using
                        End Using

                        yazar.WriteLine("FILE_UPLOAD_V3|" & oturumAnahtari & "|" & alici & "|" & kodlanmisAd & "|" & dosyaBoyutu.ToString() & "|" & dosyaHash)
                        Dim hazirYanit As String = okuyucu.ReadLine()
                        If Not String.Equals(hazirYanit, "READY", StringComparison.Ordinal) Then
                            Throw New InvalidOperationException(HataMetni(hazirYanit, "Sunucu dosya yuklemesini baslatmadi."))
                        End If

                        Using kaynak As New FileStream(dosyaYolu, FileMode.Open, FileAccess.Read, FileShare.Read)
                            Dim tampon(81919) As Byte
                            Dim gonderilen As Long = 0
                            Dim okunan As Integer = kaynak.Read(tampon, 0, tampon.Length)
                            While okunan > 0
                                ' Cancellation is checked before each chunk. Stopping midway
                                ' leaves the server with a partial upload and no final status is
                                ' read.
                                iptal.ThrowIfCancellationRequested()
                                ag.Write(tampon, 0, okunan)
                                gonderilen += okunan
                                ' Percent is computed with integer division. For a 200000-byte
                                ' file the reports are 40, 81 and then 100. Math.Min holds the
                                ' value at 100 if the file has grown, and Math.Max prevents
                                ' division by zero.
                                If ilerleme IsNot Nothing Then ilerleme.Report(CInt(Math.Min(100L, gonderilen * 100L \ Math.Max(1L, dosyaBoyutu))))
                                okunan = kaynak.Read(tampon, 0, tampon.Length)
                            End While

                            ag.Flush()
                        End Using

                        ' A null result, meaning the connection closed, is treated as a failure
                        ' just like any unexpected reply.
                        Dim sonuc As String = okuyucu.ReadLine()
                        If sonuc Is Nothing OrElse Not sonuc.StartsWith("UPLOAD_OK|", StringComparison.Ordinal) Then
                            Throw New InvalidOperationException(HataMetni(sonuc, "Sunucu dosya yuklemesini dogrulamadi."))
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Sub

    Friend Sub DosyaBilgisiniDogrula(dosyaYolu As String, alici As String, dosyaBoyutu As Long)
        If String.IsNullOrWhiteSpace(dosyaYolu) OrElse Not File.Exists(dosyaYolu) Then
            Throw New FileNotFoundException("Gonderilecek dosya bulunamadi.", dosyaYolu)
        End If

        If String.IsNullOrWhiteSpace(alici) Then
            Throw New ArgumentException("Alici bos olamaz.", NameOf(alici))
        End If

        ' Zero-byte files are rejected, so the upload header always announces a positive size.
        If dosyaBoyutu <= 0 Then
            Throw New InvalidDataException("Bos dosya gonderilemez.")
        End If
    End Sub

    Private Function AgSatiriOku(ag As NetworkStream) As String
        Dim tampon As New List(Of Byte)()
        ' Reading stops after 8192 bytes even without a newline and returns what has been
        ' collected. CR bytes are dropped so both LF and CRLF endings work.
        While tampon.Count < 8192
            Dim okunan As Integer = ag.ReadByte()
            If okunan < 0 Then
                Throw New EndOfStreamException("Sunucu yanit vermeden baglanti kapandi.")
            End If

            If okunan = 10 Then Exit While
            If okunan <> 13 Then tampon.Add(CByte(okunan))
        End While

        Return System.Text.Encoding.UTF8.GetString(tampon.ToArray())
    End Function

    Private Function HataMetni(yanit As String, varsayilan As String) As String
        ' The text after ERROR| becomes the message. A null reply or any other reply falls back to
        ' the default text.
        If yanit IsNot Nothing AndAlso yanit.StartsWith("ERROR|", StringComparison.Ordinal) Then
            Return yanit.Substring(6)
        End If

        Return varsayilan
    End Function

End Module
