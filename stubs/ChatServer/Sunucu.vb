' Replacement chat server for the EvraVik client (written from the client's code, since the real
' server cannot be had). This file: the listener, the short connections (sign-in, directory,
' profile, uploads, downloads) and the main session's connect burst and presence.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Start(port, usersFile) listens on 127.0.0.1 until Stop(). All state lives in memory and every
''' change happens under one lock; each main session writes through its own queue.
''' </summary>
Public NotInheritable Class Sunucu
    Private Const SunucuSurumu As String = "Yedek sohbet sunucusu 1.0"
    ''' <summary>SEND_B64 lines allowed per user in HizPenceresi seconds before RATE_LIMIT.</summary>
    Private Const HizSiniri As Integer = 10
    Private Const HizPenceresi As Integer = 10

    Private ReadOnly kilit As New Object()
    Private dinleyici As TcpListener
    Private zamanlayici As Timer
    Private ReadOnly kullanicilar As New Dictionary(Of String, Kullanici)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly anahtarlar As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private ReadOnly oturumlar As New List(Of Oturum)
    Private ReadOnly durumlar As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ozelDurumlar As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly sonGorulme As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Message id IlkMesajId + n is at index n - 1; messages are never removed.</summary>
    Private ReadOnly mesajlar As New List(Of Mesaj)
    ''' <summary>"user|requestId" of SEND_B64 and SCHEDULE_B64 lines already taken.</summary>
    Private ReadOnly istekler As New HashSet(Of String)(StringComparer.Ordinal)
    Private ReadOnly gruplar As New Dictionary(Of String, Grup)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly cikarilanlar As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly anketler As New Dictionary(Of Integer, Anket)
    Private ReadOnly planlananlar As New List(Of PlanliMesaj)
    ''' <summary>user → conversation key → NOTIFICATION_SETTINGS entry.</summary>
    Private ReadOnly bildirimler As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>"user|key" → id up to which the user cleared the conversation.</summary>
    Private ReadOnly temizlemeler As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly gonderimler As New Dictionary(Of String, Queue(Of DateTime))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly hataZamanlari As New List(Of DateTime)
    Private sonGrupId As Integer
    Private sonAnketId As Integer
    ''' <summary>Message ids go on after this one (0: from 1). The program sets it from the clock, so a
    ''' restarted server hands out no id a still running client already holds.</summary>
    Public IlkMesajId As Integer

    Private NotInheritable Class Oturum
        Public ReadOnly Kod As String
        Public ReadOnly Istemci As TcpClient
        Public ReadOnly Kuyruk As New BlockingCollection(Of String)

        Public Sub New(kod As String, istemci As TcpClient)
            Me.Kod = kod
            Me.Istemci = istemci
            Dim ag = istemci.GetStream()
            Dim yazici As New Thread(
                Sub()
                    Try
                        For Each satir In Kuyruk.GetConsumingEnumerable()
                            SatirYaz(ag, satir)
                        Next
                    Catch ex As Exception
                        Istemci.Close()
                    End Try
                End Sub) With {.IsBackground = True}
            yazici.Start()
        End Sub
    End Class

    Public Sub Start(port As Integer, kullaniciDosyasi As String)
        For Each k In Kullanici.DosyadanYukle(kullaniciDosyasi)
            kullanicilar(k.Kod) = k
            anahtarlar(k.Anahtar()) = k.Kod
        Next
        dinleyici = New TcpListener(IPAddress.Loopback, port)
        ' A restart (or the next test) can bind the port while old connections linger.
        dinleyici.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        dinleyici.Start()
        zamanlayici = New Timer(AddressOf PlanlananlariGonder, Nothing, 1000, 1000)
        Dim kabul As New Thread(AddressOf Dinle) With {.IsBackground = True}
        kabul.Start()
    End Sub

    Public Sub [Stop]()
        dinleyici.Stop()
        zamanlayici.Dispose()
        SyncLock kilit
            For Each o In oturumlar.ToList()
                o.Istemci.Close()
            Next
        End SyncLock
    End Sub

    Private Sub Dinle()
        Try
            Do
                Dim istemci = dinleyici.AcceptTcpClient()
                Dim t As New Thread(Sub() Baglanti(istemci)) With {.IsBackground = True}
                t.Start()
            Loop
        Catch ex As Exception
            ' Stop() closed the listener.
        End Try
    End Sub

    ''' <summary>The first line says what the connection is (protocol.md §1.1).</summary>
    Private Sub Baglanti(istemci As TcpClient)
        Using istemci
            Dim ag = istemci.GetStream()
            ' Lines and raw bytes are read through one buffer; writes go straight to the socket.
            Dim okuyucu As New BufferedStream(ag)
            Try
                Dim satir = SatirOku(okuyucu)
                If satir Is Nothing Then Return
                Dim p = satir.Split("|"c)
                Select Case p(0)
                    Case "AUTH"
                        Giris(ag, p(1), String.Join("|", p.Skip(2)))
                    Case "DIRECTORY"
                        SyncLock kilit
                            Yaz(ag, If(AnahtarSahibi(p(1)) Is Nothing, "ERROR|Oturum geçersiz. Lütfen yeniden giriş yapın.", RehberSatiri()))
                        End SyncLock
                    Case "PROFILE"
                        Dim kullanici As Kullanici = Nothing
                        SyncLock kilit
                            If AnahtarSahibi(p(1)) Is Nothing Then
                                Yaz(ag, "ERROR|Oturum geçersiz. Lütfen yeniden giriş yapın.")
                            ElseIf kullanicilar.TryGetValue(p(2).Trim(), kullanici) Then
                                Yaz(ag, kullanici.ProfilSatiri())
                            Else
                                Yaz(ag, "USER_PROFILE_NOT_FOUND|" & B64(p(2)))
                            End If
                        End SyncLock
                    Case "USER_PHOTO_UPLOAD", "GROUP_PHOTO_UPLOAD"
                        FotografYukle(ag, okuyucu, p)
                    Case "FILE_UPLOAD_V3"
                        DosyaYukle(ag, okuyucu, p)
                    Case "DOWNLOAD"
                        DosyaIndir(ag, p)
                    Case "SESSION"
                        OturumAc(istemci, okuyucu, p)
                    Case Else
                        Yaz(ag, "ERROR|Bilinmeyen bağlantı türü.")
                End Select
            Catch ex As Exception
                Console.WriteLine("Bağlantı hatası: " & ex.Message)
            End Try
        End Using
    End Sub

    Private Sub Yaz(ag As Stream, satir As String)
        HataSay(satir)
        SatirYaz(ag, satir)
    End Sub

    Private Sub Gonder(o As Oturum, satir As String)
        HataSay(satir)
        If Not o.Kuyruk.IsAddingCompleted Then o.Kuyruk.Add(satir)
    End Sub

    ''' <summary>Error replies of the last 24 hours feed ADMIN_SUMMARY.</summary>
    Private Sub HataSay(satir As String)
        Dim komut = satir.Split("|"c)(0)
        If komut = "ERROR" OrElse komut.EndsWith("_ERROR") OrElse komut.Contains("_FAIL") Then
            SyncLock hataZamanlari
                hataZamanlari.Add(DateTime.Now)
            End SyncLock
        End If
    End Sub

    Private Sub KullaniciyaGonder(kod As String, satir As String)
        For Each o In oturumlar.Where(Function(x) Ayni(x.Kod, kod)).ToList()
            Gonder(o, satir)
        Next
    End Sub

    Private Sub Yayinla(satir As String)
        For Each o In oturumlar.ToList()
            Gonder(o, satir)
        Next
    End Sub

    Private Function CevrimiciMi(kod As String) As Boolean
        Return oturumlar.Any(Function(o) Ayni(o.Kod, kod))
    End Function

    Private Function AnahtarSahibi(anahtar As String) As String
        Dim kod As String = Nothing
        anahtarlar.TryGetValue(If(anahtar, String.Empty), kod)
        Return kod
    End Function

    Private Function RehberSatiri() As String
        Return "REGISTERED_USERS_V2|" & String.Join(";", kullanicilar.Values.Select(Function(k) k.RehberSatiri()))
    End Function

    ''' <summary>AUTH_OK with the user's token, then the directory and the user's profile.</summary>
    Private Sub Giris(ag As Stream, kod As String, sifre As String)
        Dim kullanici As Kullanici = Nothing
        SyncLock kilit
            If Not kullanicilar.TryGetValue(kod.Trim(), kullanici) OrElse kullanici.Sifre <> sifre Then
                Yaz(ag, "AUTH_FAIL|Kullanıcı kodu veya şifre hatalı.")
                Return
            End If
            Dim anahtar = kullanici.Anahtar()
            Yaz(ag, "AUTH_OK|" & anahtar & "|" & kullanici.Kod & "|" & Alan(kullanici.Ad))
            Yaz(ag, RehberSatiri())
            Yaz(ag, kullanici.ProfilSatiri())
        End SyncLock
    End Sub

    ''' <summary>
    ''' SESSION|code|token then HELLO|2|instanceId; the burst follows, then one line at a time
    ''' until the client goes.
    ''' </summary>
    Private Sub OturumAc(istemci As TcpClient, okuyucu As Stream, p As String())
        Dim ag = istemci.GetStream()
        Dim merhaba = If(SatirOku(okuyucu), String.Empty).Split("|"c)
        Dim o As Oturum
        SyncLock kilit
            Dim kod = AnahtarSahibi(If(p.Length > 2, p(2), String.Empty))
            If kod Is Nothing OrElse Not Ayni(kod, p(1).Trim()) Then
                Yaz(ag, "ERROR|Oturum geçersiz. Lütfen yeniden giriş yapın.")
                Return
            End If
            If merhaba(0) <> "HELLO" OrElse merhaba.Length < 2 OrElse merhaba(1).Trim() <> "2" Then
                Yaz(ag, "PROTOCOL_UNSUPPORTED|2")
                Return
            End If
            o = New Oturum(kod, istemci)
            Baglandi(o)
        End SyncLock
        Console.WriteLine(o.Kod & " bağlandı.")
        Try
            Do
                Dim satir = SatirOku(okuyucu)
                If satir Is Nothing Then Exit Do
                If satir.Length = 0 Then Continue Do
                SyncLock kilit
                    Try
                        Isle(o, satir)
                    Catch ex As Exception
                        ' A known command with missing or unreadable fields.
                        Gonder(o, "ERROR|Geçersiz komut: " & satir.Split("|"c)(0))
                    End Try
                End SyncLock
            Loop
        Catch ex As Exception
            ' The connection dropped or Stop() closed it.
        Finally
            SyncLock kilit
                Ayrildi(o)
            End SyncLock
            Console.WriteLine(o.Kod & " ayrıldı.")
        End Try
    End Sub

    ''' <summary>The connect burst (protocol.md §1.3), presence and pending deliveries.</summary>
    Private Sub Baglandi(o As Oturum)
        Dim kod = o.Kod
        If Not CevrimiciMi(kod) Then durumlar(kod) = "CEVRIMICI"
        oturumlar.Add(o)
        Gonder(o, "PROTOCOL_OK|2")
        Gonder(o, "INITIAL_ROSTER_BEGIN")
        Gonder(o, RehberSatiri())
        For Each g In gruplar.Values.Where(Function(x) x.Roller.ContainsKey(kod))
            Gonder(o, g.Satir())
        Next
        For Each g In gruplar.Values.Where(Function(x) Cikarilan(kod).Contains(x.Id))
            Gonder(o, "REMOVED_GROUP|" & g.Id & "|" & B64(g.Ad))
        Next
        For Each kullanici In kullanicilar.Keys.Where(Function(k) Not Ayni(k, kod))
            Gonder(o, DurumSatiri(kullanici))
        Next
        Yayinla(DurumSatiri(kod))
        Gonder(o, BildirimSatiri(kod))
        Gonder(o, "ADMIN_ACCESS|" & kullanicilar(kod).Yonetici.ToString())
        Gonder(o, "POLL_CAPABILITIES|2|" & SunucuSurumu)
        Gonder(o, "CONVERSATION_ACTIVITY_BEGIN")
        Dim sonMesajlar As New Dictionary(Of String, Mesaj)(StringComparer.OrdinalIgnoreCase)
        For Each m In TumGorunur(kod)
            sonMesajlar(m.Anahtar(kod)) = m
        Next
        For Each g In gruplar.Values.Where(Function(x) x.Roller.ContainsKey(kod) AndAlso Not sonMesajlar.ContainsKey(x.Id))
            Gonder(o, "CONVERSATION_ACTIVITY|" & B64(g.Id) & "|" & g.Olusturma.Ticks.ToString() & "|0")
        Next
        For Each s In sonMesajlar
            Gonder(o, "CONVERSATION_ACTIVITY|" & B64(s.Key) & "|" & s.Value.Tarih.Ticks.ToString() & "|" & s.Value.Id.ToString())
        Next
        Gonder(o, "CONVERSATION_ACTIVITY_END")
        Gonder(o, OkunmamisSatiri(kod))
        Gonder(o, "HISTORY_END")
        Gonder(o, "INITIAL_ROSTER_END")
        ' Messages that waited for this user now reach a running client.
        For Each m In mesajlar.Where(Function(x) Not Ayni(x.Gonderen, kod) AndAlso Not x.Teslim.ContainsKey(kod) AndAlso KatilimciMi(kod, x))
            m.Teslim(kod) = DateTime.Now
            KullaniciyaGonder(m.Gonderen, "DELIVERY_RECEIPT|" & m.Id.ToString())
        Next
    End Sub

    Private Sub Ayrildi(o As Oturum)
        oturumlar.Remove(o)
        o.Kuyruk.CompleteAdding()
        If CevrimiciMi(o.Kod) Then Return
        durumlar.Remove(o.Kod)
        sonGorulme(o.Kod) = DateTime.Now
        Yayinla(DurumSatiri(o.Kod))
    End Sub

    ''' <summary>STATUS|code|status|b64(custom text)|lastSeen; anyone without a session is CEVRIMDISI.</summary>
    Private Function DurumSatiri(kod As String) As String
        Dim durum As String = Nothing
        Dim ozel As String = Nothing
        Dim gorulme As DateTime
        If Not durumlar.TryGetValue(kod, durum) Then durum = "CEVRIMDISI"
        ozelDurumlar.TryGetValue(kod, ozel)
        Return String.Join("|", "STATUS", kod, durum, B64(ozel), If(sonGorulme.TryGetValue(kod, gorulme), TarihMetni(gorulme), String.Empty))
    End Function

    Private Function BildirimSatiri(kod As String) As String
        Dim ayarlar As Dictionary(Of String, String) = Nothing
        bildirimler.TryGetValue(kod, ayarlar)
        Return "NOTIFICATION_SETTINGS|" & If(ayarlar Is Nothing, String.Empty, String.Join(";", ayarlar.Values))
    End Function

    ''' <summary>USER_PHOTO_UPLOAD|token|n or GROUP_PHOTO_UPLOAD|token|groupId|n → READY → n bytes → UPLOAD_OK.</summary>
    Private Sub FotografYukle(ag As Stream, okuyucu As Stream, p As String())
        Dim grupIcin = p(0) = "GROUP_PHOTO_UPLOAD"
        Dim boyut = Integer.Parse(p(If(grupIcin, 3, 2)))
        Dim kod As String
        Dim g As Grup = Nothing
        Dim hata As String = Nothing
        SyncLock kilit
            kod = AnahtarSahibi(p(1))
            If kod Is Nothing Then
                hata = "Oturum geçersiz. Lütfen yeniden giriş yapın."
            ElseIf grupIcin AndAlso (Not gruplar.TryGetValue(p(2), g) OrElse Not g.Roller.ContainsKey(kod)) Then
                hata = "Grup bulunamadı."
            ElseIf grupIcin AndAlso Not g.YoneticiMi(kod) Then
                hata = "Grup fotoğrafını yalnızca kurucu veya yöneticiler değiştirebilir."
            ElseIf boyut <= 0 OrElse boyut > 5 * 1024 * 1024 Then
                hata = "Fotoğraf en fazla 5 MB olabilir."
            End If
        End SyncLock
        If hata IsNot Nothing Then
            Yaz(ag, "ERROR|" & hata)
            Return
        End If
        Yaz(ag, "READY")
        Dim veri = TamOku(okuyucu, boyut)
        SyncLock kilit
            Yaz(ag, "UPLOAD_OK")
            If grupIcin Then
                g.Fotograf = veri
                GrubaGonder(g, "GROUP_PHOTO_CHANGED|" & g.Id & "|" & Convert.ToBase64String(veri))
            Else
                kullanicilar(kod).Fotograf = veri
                Yayinla("USER_PHOTO_CHANGED|" & B64(kod))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' FILE_UPLOAD_V3|token|recipient|b64(name)|size|SHA256 → READY → size bytes → UPLOAD_OK|id,
    ''' then a file message line to the participants.
    ''' </summary>
    Private Sub DosyaYukle(ag As Stream, okuyucu As Stream, p As String())
        Dim ad = B64Coz(p(3)).Trim()
        Dim boyut = Long.Parse(p(4))
        Dim kod As String
        Dim hata As String
        SyncLock kilit
            kod = AnahtarSahibi(p(1))
            hata = If(kod Is Nothing, "Oturum geçersiz. Lütfen yeniden giriş yapın.", YazmaHatasi(kod, p(2)))
        End SyncLock
        If hata Is Nothing AndAlso ad.Length = 0 Then hata = "Dosya adı boş olamaz."
        If hata Is Nothing AndAlso (boyut <= 0 OrElse boyut > 250 * 1024 * 1024) Then hata = "Dosya boş olamaz ve en fazla 250 MB olabilir."
        If hata IsNot Nothing Then
            Yaz(ag, "ERROR|" & hata)
            Return
        End If
        Yaz(ag, "READY")
        Dim veri = TamOku(okuyucu, CInt(boyut))
        Dim hash = Ozet(veri)
        If Not String.Equals(hash, p(5).Trim(), StringComparison.OrdinalIgnoreCase) Then
            Yaz(ag, "ERROR|Dosya SHA-256 doğrulaması başarısız.")
            Return
        End If
        SyncLock kilit
            Dim m = YeniMesaj(kod, KanonikHedef(p(2)), ad, "file", 0)
            m.Dosya = veri
            m.DosyaHash = hash
            Yaz(ag, "UPLOAD_OK|" & m.Id.ToString())
            MesajiDagit(m)
        End SyncLock
    End Sub

    ''' <summary>DOWNLOAD|token|messageId-or-name → FILE_SIZE|size|sha256 then the bytes.</summary>
    Private Sub DosyaIndir(ag As Stream, p As String())
        Dim m As Mesaj = Nothing
        SyncLock kilit
            Dim kod = AnahtarSahibi(p(1))
            Dim id As Integer
            If kod Is Nothing Then
                Yaz(ag, "ERROR|Oturum geçersiz. Lütfen yeniden giriş yapın.")
                Return
            End If
            m = If(Integer.TryParse(p(2), id), MesajBul(id),
                mesajlar.LastOrDefault(Function(x) x.Dosya IsNot Nothing AndAlso (Ayni(x.Metin, p(2)) OrElse x.DosyaYolu() = p(2)) AndAlso KatilimciMi(kod, x)))
            If m Is Nothing OrElse m.Dosya Is Nothing OrElse m.Silindi OrElse Not KatilimciMi(kod, m) Then
                Yaz(ag, "ERROR|Dosya bulunamadı veya erişim yetkiniz yok.")
                Return
            End If
        End SyncLock
        Yaz(ag, "FILE_SIZE|" & m.Dosya.Length.ToString() & "|" & m.DosyaHash)
        ag.Write(m.Dosya, 0, m.Dosya.Length)
    End Sub

    Private Sub PlanlananlariGonder(durum As Object)
        SyncLock kilit
            For Each pm In planlananlar.Where(Function(x) x.ZamanUtc <= DateTime.UtcNow).ToList()
                planlananlar.Remove(pm)
                If YazmaHatasi(pm.Gonderen, pm.Hedef) Is Nothing Then MesajiDagit(YeniMesaj(pm.Gonderen, KanonikHedef(pm.Hedef), pm.Metin, "text", pm.YanitId))
            Next
        End SyncLock
    End Sub
End Class
