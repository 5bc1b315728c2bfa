' Replacement chat server for the EvraVik client (written from the client's code, since the real
' server cannot be had). This file: the main session's lines about presence, typing, messages,
' receipts, history, search, notifications and the admin summary.
Imports System.Text

Partial Public NotInheritable Class Sunucu

    ''' <summary>One main-session line; called under the lock. Unknown lines are ignored (protocol.md §6.13).</summary>
    Private Sub Isle(o As Oturum, satir As String)
        Dim p = satir.Split("|"c)
        Select Case p(0)
            Case "HEARTBEAT"
                sonGorulme(o.Kod) = DateTime.Now
            Case "SET_STATUS"
                DurumAyarla(o, p)
            Case "TYPING", "STOP_TYPING"
                YazmaIlet(o, p)
            Case "SEND_B64"
                MesajGonder(o, p)
            Case "SCHEDULE_B64"
                Planla(o, p)
            Case "EDIT_B64", "DELETE", "PIN_MESSAGE"
                MesajDegistir(o, p)
            Case "READ"
                Oku(o, {Integer.Parse(p(1))})
            Case "READ_BATCH"
                Oku(o, p(1).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Integer.Parse).ToList())
            Case "READ_CONVERSATION"
                Oku(o, SohbetMesajlari(o.Kod, p(1)).Select(Function(m) m.Id).ToList())
            Case "FORWARD_MESSAGE"
                Ilet(o, p)
            Case "CLEAR_CONVERSATION"
                Temizle(o, p)
            Case "HISTORY_PAGE"
                GecmisGonder(o, p)
            Case "SEARCH", "CHAT_SEARCH"
                Ara(o, p)
            Case "GET_MESSAGE_INFO"
                MesajBilgisi(o, p)
            Case "SET_NOTIFICATION"
                BildirimAyarla(o, p)
            Case "GET_ADMIN_SUMMARY"
                YonetimOzeti(o)
            Case "CREATE_GROUP", "CREATE_ANNOUNCEMENT"
                GrupOlustur(o, p)
            Case "ADD_MEMBER", "REMOVE_MEMBER", "LEAVE_GROUP", "DELETE_GROUP", "PROMOTE_ADMIN", "DEMOTE_ADMIN", "SET_ADMIN_ONLY"
                GrupIslemi(o, p)
            Case "CREATE_POLL_B64"
                AnketOlustur(o, p)
            Case "GET_POLL", "POLL_VOTE", "POLL_CLOSE"
                AnketIslemi(o, p)
            Case Else
                Console.WriteLine("Yok sayılan satır (" & o.Kod & "): " & satir)
        End Select
    End Sub

    ''' <summary>A group id or a user code in its stored form, or Nothing when neither exists.</summary>
    Private Function KanonikHedef(hedef As String) As String
        Dim g As Grup = Nothing
        Dim kullanici As Kullanici = Nothing
        If gruplar.TryGetValue(If(hedef, String.Empty).Trim(), g) Then Return g.Id
        If kullanicilar.TryGetValue(If(hedef, String.Empty).Trim(), kullanici) Then Return kullanici.Kod
        Return Nothing
    End Function

    ''' <summary>Why the user may not write to the target, or Nothing when they may.</summary>
    Private Function YazmaHatasi(kod As String, hedef As String) As String
        If String.IsNullOrWhiteSpace(hedef) Then Return "Alıcı boş olamaz."
        Dim g As Grup = Nothing
        If hedef.Trim().StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
            If Not gruplar.TryGetValue(hedef.Trim(), g) OrElse Not g.Roller.ContainsKey(kod) Then Return "Grup bulunamadı veya grubun üyesi değilsiniz."
            If Not g.YazabilirMi(kod) Then Return "Bu grupta yalnızca yöneticiler mesaj gönderebilir."
            Return Nothing
        End If
        Return If(KanonikHedef(hedef) Is Nothing, "Alıcı bulunamadı: " & hedef.Trim(), Nothing)
    End Function

    Private Function YeniMesaj(gonderen As String, alici As String, metin As String, tip As String, yanitId As Integer) As Mesaj
        Dim m As New Mesaj With {.Id = IlkMesajId + mesajlar.Count + 1, .Gonderen = gonderen, .Alici = alici, .Metin = metin, .Tip = tip, .YanitId = yanitId, .Tarih = DateTime.Now}
        mesajlar.Add(m)
        Return m
    End Function

    Private Function MesajBul(id As Integer) As Mesaj
        Dim sira = id - IlkMesajId
        Return If(sira >= 1 AndAlso sira <= mesajlar.Count, mesajlar(sira - 1), Nothing)
    End Function

    Private Function Katilimcilar(m As Mesaj) As List(Of String)
        Dim g As Grup = Nothing
        If m.GrupMu() Then Return If(gruplar.TryGetValue(m.Alici, g), g.Roller.Keys.ToList(), New List(Of String))
        Return {m.Gonderen, m.Alici}.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Function KatilimciMi(kod As String, m As Mesaj) As Boolean
        Return Katilimcilar(m).Contains(kod, StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>The user's messages, less those in conversations they cleared.</summary>
    Private Function TumGorunur(kod As String) As IEnumerable(Of Mesaj)
        Return mesajlar.Where(Function(m) KatilimciMi(kod, m) AndAlso m.Id > TemizlenenId(kod, m.Anahtar(kod)))
    End Function

    Private Function SohbetMesajlari(kod As String, anahtar As String) As IEnumerable(Of Mesaj)
        Return TumGorunur(kod).Where(Function(m) Ayni(m.Anahtar(kod), If(anahtar, String.Empty).Trim()))
    End Function

    Private Function TemizlenenId(kod As String, anahtar As String) As Integer
        Dim id As Integer
        temizlemeler.TryGetValue(kod & "|" & anahtar, id)
        Return id
    End Function

    Private Function Cikarilan(kod As String) As HashSet(Of String)
        If Not cikarilanlar.ContainsKey(kod) Then cikarilanlar(kod) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Return cikarilanlar(kod)
    End Function

    ''' <summary>Each participant gets the line in their own view, recipients their new UNREAD_COUNTS; online recipients count as delivered.</summary>
    Private Sub MesajiDagit(m As Mesaj)
        Dim teslimEdildi = False
        For Each kod In Katilimcilar(m)
            KullaniciyaGonder(kod, m.Satir(kod))
            If Not Ayni(kod, m.Gonderen) Then KullaniciyaGonder(kod, OkunmamisSatiri(kod))
            If Not Ayni(kod, m.Gonderen) AndAlso CevrimiciMi(kod) AndAlso Not m.Teslim.ContainsKey(kod) Then
                m.Teslim(kod) = DateTime.Now
                teslimEdildi = True
            End If
        Next
        If teslimEdildi Then KullaniciyaGonder(m.Gonderen, "DELIVERY_RECEIPT|" & m.Id.ToString())
    End Sub

    ''' <summary>UNREAD_COUNTS|b64(key),count;… for others' unread, undeleted messages.</summary>
    Private Function OkunmamisSatiri(kod As String) As String
        Dim sayilar = TumGorunur(kod).
            Where(Function(m) Not Ayni(m.Gonderen, kod) AndAlso Not m.Silindi AndAlso Not m.Okuma.ContainsKey(kod)).
            GroupBy(Function(m) m.Anahtar(kod), StringComparer.OrdinalIgnoreCase).
            Select(Function(g) B64(g.Key) & "," & g.Count().ToString())
        Return "UNREAD_COUNTS|" & String.Join(";", sayilar)
    End Function

    Private Sub DurumAyarla(o As Oturum, p As String())
        Dim durum = p(1).Trim().ToUpperInvariant()
        If Not {"CEVRIMICI", "CEVRIMDISI", "MESGUL", "DISARIDA"}.Contains(durum) Then
            Gonder(o, "ERROR|Geçersiz durum: " & p(1))
            Return
        End If
        durumlar(o.Kod) = durum
        ' The third field is taken as b64(custom status text), the form STATUS carries it in.
        ozelDurumlar(o.Kod) = If(p.Length > 2, B64Coz(p(2)), String.Empty)
        sonGorulme(o.Kod) = DateTime.Now
        Yayinla(DurumSatiri(o.Kod))
    End Sub

    ''' <summary>TYPING|me|target is relayed as TYPING|me|target to the other side of the conversation.</summary>
    Private Sub YazmaIlet(o As Oturum, p As String())
        Dim hedef = KanonikHedef(p(2))
        Dim g As Grup = Nothing
        If hedef Is Nothing Then Return
        Dim alicilar = If(gruplar.TryGetValue(hedef, g), If(g.Roller.ContainsKey(o.Kod), g.Roller.Keys.ToList(), New List(Of String)), New List(Of String) From {hedef})
        For Each kod In alicilar.Where(Function(k) Not Ayni(k, o.Kod))
            KullaniciyaGonder(kod, p(0) & "|" & o.Kod & "|" & hedef)
        Next
    End Sub

    ''' <summary>Seconds to wait when the user sent HizSiniri lines in the last HizPenceresi seconds, else 0.</summary>
    Private Function HizAsimi(kod As String) As Integer
        If Not gonderimler.ContainsKey(kod) Then gonderimler(kod) = New Queue(Of DateTime)
        Dim zamanlar = gonderimler(kod)
        While zamanlar.Count > 0 AndAlso (DateTime.Now - zamanlar.Peek()).TotalSeconds >= HizPenceresi
            zamanlar.Dequeue()
        End While
        If zamanlar.Count >= HizSiniri Then Return Math.Max(1, CInt(Math.Ceiling(HizPenceresi - (DateTime.Now - zamanlar.Peek()).TotalSeconds)))
        zamanlar.Enqueue(DateTime.Now)
        Return 0
    End Function

    ''' <summary>SEND_B64|requestId|recipient|replyId|b64(text)|byteCount.</summary>
    Private Sub MesajGonder(o As Oturum, p As String())
        Dim istekId = p(1)
        If istekler.Contains(o.Kod & "|" & istekId) Then
            ' A resend of a line already taken: acknowledged again, not posted again.
            Gonder(o, "SEND_ACK|" & istekId)
            Return
        End If
        Dim bekleme = HizAsimi(o.Kod)
        If bekleme > 0 Then
            Gonder(o, "RATE_LIMIT|" & bekleme.ToString())
            Gonder(o, "SEND_RETRY|" & istekId)
            Return
        End If
        Dim metin = B64Coz(p(4))
        Dim hata = YazmaHatasi(o.Kod, p(2))
        If hata Is Nothing AndAlso metin.Trim().Length = 0 Then hata = "Mesaj boş olamaz."
        If hata Is Nothing AndAlso Encoding.UTF8.GetByteCount(metin) <> Integer.Parse(p(5)) Then hata = "Mesaj eksik alındı, tekrar gönderin."
        If hata IsNot Nothing Then
            Gonder(o, "SEND_FAILED|" & istekId & "|" & hata)
            Return
        End If
        Dim yanitId As Integer
        Integer.TryParse(p(3), yanitId)
        istekler.Add(o.Kod & "|" & istekId)
        Gonder(o, "SEND_ACK|" & istekId)
        MesajiDagit(YeniMesaj(o.Kod, KanonikHedef(p(2)), metin.Trim(), "text", yanitId))
    End Sub

    ''' <summary>SCHEDULE_B64|requestId|target|replyId|b64(text)|utcTicks; posted by the timer when due.</summary>
    Private Sub Planla(o As Oturum, p As String())
        Dim zaman = New DateTime(Long.Parse(p(5)), DateTimeKind.Utc)
        Dim metin = B64Coz(p(4)).Trim()
        Dim anahtar = o.Kod & "|" & p(1)
        Dim hata As String = Nothing
        If Not istekler.Contains(anahtar) Then
            hata = YazmaHatasi(o.Kod, p(2))
            If hata Is Nothing AndAlso metin.Length = 0 Then hata = "Mesaj boş olamaz."
            If hata Is Nothing AndAlso zaman <= DateTime.UtcNow Then hata = "Planlanan zaman geçmişte olamaz."
        End If
        If hata IsNot Nothing Then
            Gonder(o, "SCHEDULE_FAILED|" & p(1) & "|" & hata)
            Return
        End If
        If istekler.Add(anahtar) Then
            Dim yanitId As Integer
            Integer.TryParse(p(3), yanitId)
            planlananlar.Add(New PlanliMesaj With {.Gonderen = o.Kod, .Hedef = KanonikHedef(p(2)), .Metin = metin, .YanitId = yanitId, .ZamanUtc = zaman})
        End If
        Gonder(o, "SCHEDULED_OK|" & p(1) & "|" & KanonikHedef(p(2)) & "|" & zaman.Ticks.ToString())
    End Sub

    ''' <summary>EDIT_B64 and DELETE (own messages only) and PIN_MESSAGE, each sent to all participants.</summary>
    Private Sub MesajDegistir(o As Oturum, p As String())
        Dim m = MesajBul(Integer.Parse(p(1)))
        If m Is Nothing OrElse m.Silindi OrElse Not KatilimciMi(o.Kod, m) Then
            Gonder(o, "ERROR|Mesaj bulunamadı.")
            Return
        End If
        Dim satir As String
        If p(0) = "PIN_MESSAGE" Then
            m.Sabit = Boolean.Parse(p(2))
            satir = "PIN_CHANGED|" & m.Id.ToString() & "|" & m.Sabit.ToString()
        ElseIf Not Ayni(m.Gonderen, o.Kod) Then
            Gonder(o, "ERROR|Yalnızca kendi mesajlarınızı düzenleyebilir veya silebilirsiniz.")
            Return
        ElseIf p(0) = "DELETE" Then
            m.Silindi = True
            satir = "DELETE|" & m.Id.ToString()
        Else
            Dim metin = B64Coz(p(2)).Trim()
            If metin.Length = 0 OrElse m.Tip <> "text" Then
                Gonder(o, "ERROR|Yalnızca metin mesajları boş olmayan bir metinle düzenlenebilir.")
                Return
            End If
            m.Duzenlendi = True
            m.DuzenlenmisMetin = metin
            satir = "EDITED_B64|" & m.Id.ToString() & "|" & B64(metin)
        End If
        For Each kod In Katilimcilar(m)
            KullaniciyaGonder(kod, satir)
        Next
    End Sub

    ''' <summary>Marks others' messages read by this user: READ_RECEIPT to each sender, new UNREAD_COUNTS to the reader.</summary>
    Private Sub Oku(o As Oturum, idler As IEnumerable(Of Integer))
        For Each id In idler
            Dim m = MesajBul(id)
            If m Is Nothing OrElse Ayni(m.Gonderen, o.Kod) OrElse Not KatilimciMi(o.Kod, m) OrElse m.Okuma.ContainsKey(o.Kod) Then Continue For
            If Not m.Teslim.ContainsKey(o.Kod) Then m.Teslim(o.Kod) = DateTime.Now
            m.Okuma(o.Kod) = DateTime.Now
            KullaniciyaGonder(m.Gonderen, "READ_RECEIPT|" & m.Id.ToString() & "|" & o.Kod)
        Next
        KullaniciyaGonder(o.Kod, OkunmamisSatiri(o.Kod))
    End Sub

    ''' <summary>FORWARD_MESSAGE|id|target: a copy (text or file) from the forwarder.</summary>
    Private Sub Ilet(o As Oturum, p As String())
        Dim m = MesajBul(Integer.Parse(p(1)))
        Dim hata = If(m Is Nothing OrElse m.Silindi OrElse Not KatilimciMi(o.Kod, m), "İletilecek mesaj bulunamadı.", YazmaHatasi(o.Kod, p(2)))
        If hata IsNot Nothing Then
            Gonder(o, "ERROR|" & hata)
            Return
        End If
        Dim kopya = YeniMesaj(o.Kod, KanonikHedef(p(2)), If(m.Duzenlendi, m.DuzenlenmisMetin, m.Metin), If(m.Tip = "file", "file", "text"), 0)
        kopya.Dosya = m.Dosya
        kopya.DosyaHash = m.DosyaHash
        MesajiDagit(kopya)
    End Sub

    ''' <summary>CLEAR_CONVERSATION|b64(key): only this user's view, up to the newest message id now.</summary>
    Private Sub Temizle(o As Oturum, p As String())
        Dim hedef = KanonikHedef(B64Coz(p(1)))
        If hedef Is Nothing OrElse (hedef.StartsWith("GRP_") AndAlso Not gruplar(hedef).Roller.ContainsKey(o.Kod) AndAlso Not Cikarilan(o.Kod).Contains(hedef)) Then
            Gonder(o, "CONVERSATION_CLEAR_FAILED|" & p(1) & "|" & B64("Sohbet bulunamadı."))
            Return
        End If
        ' Sent as the id to clear up to, which is how the client uses this field (protocol.md §6.4).
        Dim sonId = SohbetMesajlari(o.Kod, hedef).Select(Function(m) m.Id).DefaultIfEmpty(TemizlenenId(o.Kod, hedef)).Max()
        temizlemeler(o.Kod & "|" & hedef) = sonId
        KullaniciyaGonder(o.Kod, "CONVERSATION_CLEARED|" & B64(hedef) & "|" & sonId.ToString())
        KullaniciyaGonder(o.Kod, OkunmamisSatiri(o.Kod))
    End Sub

    ''' <summary>
    ''' HISTORY_PAGE|target|beforeId|size → HISTORY_PAGE_BEGIN, the page oldest first,
    ''' HISTORY_PAGE_END|target|hasMore|oldestId (the id the client asks before next time).
    ''' </summary>
    Private Sub GecmisGonder(o As Oturum, p As String())
        Dim hedef = KanonikHedef(p(1))
        If hedef Is Nothing OrElse (hedef.StartsWith("GRP_") AndAlso Not gruplar(hedef).Roller.ContainsKey(o.Kod)) Then
            Gonder(o, "HISTORY_PAGE_ERROR|" & p(1) & "|" & B64("Sohbet bulunamadı veya görme yetkiniz yok."))
            Return
        End If
        Dim onceki = Integer.Parse(p(2))
        Dim boyut = Math.Max(1, Integer.Parse(p(3)))
        Dim adaylar = SohbetMesajlari(o.Kod, hedef).Where(Function(m) onceki <= 0 OrElse m.Id < onceki).ToList()
        Dim sayfa = adaylar.Skip(Math.Max(0, adaylar.Count - boyut)).ToList()
        Gonder(o, "HISTORY_PAGE_BEGIN|" & p(1))
        For Each m In sayfa
            Gonder(o, m.Satir(o.Kod))
        Next
        Gonder(o, "HISTORY_PAGE_END|" & p(1) & "|" & (adaylar.Count > sayfa.Count).ToString() & "|" & If(sayfa.Count > 0, sayfa(0).Id, 0).ToString())
        ' The line's read flag also stands for "delivered"; delivered-but-unread own messages get their receipt.
        For Each m In sayfa.Where(Function(x) Ayni(x.Gonderen, o.Kod) AndAlso x.Teslim.Count > 0 AndAlso x.Okuma.Count = 0)
            Gonder(o, "DELIVERY_RECEIPT|" & m.Id.ToString())
        Next
        ' The client takes pins only from PIN_CHANGED, not from the line's PIN field.
        For Each m In sayfa.Where(Function(x) x.Sabit)
            Gonder(o, "PIN_CHANGED|" & m.Id.ToString() & "|True")
        Next
    End Sub

    ''' <summary>SEARCH|b64(q) and CHAT_SEARCH|target|b64(q) → _BEGIN, _RESULT|b64(message line)*, _END.</summary>
    Private Sub Ara(o As Oturum, p As String())
        Dim sohbetIci = p(0) = "CHAT_SEARCH"
        Dim sorgu = B64Coz(p(If(sohbetIci, 2, 1))).Trim()
        Dim kume = If(sohbetIci, SohbetMesajlari(o.Kod, p(1)), TumGorunur(o.Kod))
        Dim bulunanlar = kume.Where(Function(m) sorgu.Length > 0 AndAlso Not m.Silindi AndAlso
            If(m.Duzenlendi, m.DuzenlenmisMetin, m.Metin).IndexOf(sorgu, StringComparison.CurrentCultureIgnoreCase) >= 0).ToList()
        Gonder(o, p(0) & "_BEGIN")
        For Each m In bulunanlar.Skip(Math.Max(0, bulunanlar.Count - 100))
            Gonder(o, p(0) & "_RESULT|" & B64(m.Satir(o.Kod)))
        Next
        Gonder(o, p(0) & "_END")
    End Sub

    ''' <summary>
    ''' MESSAGE_INFO|id|isGroup|sentTicks|b64(user),deliveredTicks,readTicks;… for the sender's own
    ''' message. The flag is sent as "is a group message", which is how the client's dialog uses it
    ''' (protocol.md §6.2); ticks are local DateTime ticks, 0 = not yet.
    ''' </summary>
    Private Sub MesajBilgisi(o As Oturum, p As String())
        Dim m = MesajBul(Integer.Parse(p(1)))
        If m Is Nothing OrElse m.Silindi OrElse Not Ayni(m.Gonderen, o.Kod) Then
            Gonder(o, "MESSAGE_INFO_ERROR|" & p(1) & "|" & B64("Mesaj bilgisi yalnızca kendi mesajlarınız için görüntülenebilir."))
            Return
        End If
        Dim kayitlar = Katilimcilar(m).Where(Function(k) Not Ayni(k, o.Kod)).Select(
            Function(k) String.Join(",", B64(k), If(m.Teslim.ContainsKey(k), m.Teslim(k).Ticks, 0L), If(m.Okuma.ContainsKey(k), m.Okuma(k).Ticks, 0L)))
        Gonder(o, "MESSAGE_INFO|" & m.Id.ToString() & "|" & m.GrupMu().ToString() & "|" & m.Tarih.Ticks.ToString() & "|" & String.Join(";", kayitlar))
    End Sub

    ''' <summary>SET_NOTIFICATION|b64(key)|muteMinutes|mentionsOnly|desktop → the user's whole NOTIFICATION_SETTINGS.</summary>
    Private Sub BildirimAyarla(o As Oturum, p As String())
        Dim hedef = KanonikHedef(B64Coz(p(1)))
        If hedef Is Nothing Then
            Gonder(o, "ERROR|Bildirim ayarı için sohbet bulunamadı.")
            Return
        End If
        Dim dakika = Integer.Parse(p(2))
        If Not bildirimler.ContainsKey(o.Kod) Then bildirimler(o.Kod) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        bildirimler(o.Kod)(hedef) = String.Join(",", B64(hedef), B64(If(dakika > 0, TarihMetni(DateTime.Now.AddMinutes(dakika)), String.Empty)),
            Boolean.Parse(p(3)), Boolean.Parse(p(4)))
        KullaniciyaGonder(o.Kod, BildirimSatiri(o.Kod))
    End Sub

    ''' <summary>ADMIN_SUMMARY|total|today|files|activeUsers|activeGroups|errors24h, for users marked admin.</summary>
    Private Sub YonetimOzeti(o As Oturum)
        If Not kullanicilar(o.Kod).Yonetici Then
            Gonder(o, "ERROR|Yönetim özeti için yetkiniz yok.")
            Return
        End If
        Dim hatalar As Integer
        SyncLock hataZamanlari
            hatalar = hataZamanlari.Where(Function(t) t > DateTime.Now.AddHours(-24)).Count()
        End SyncLock
        Gonder(o, String.Join("|", "ADMIN_SUMMARY", mesajlar.Count, mesajlar.Where(Function(m) m.Tarih >= DateTime.Today).Count(),
            mesajlar.Where(Function(m) m.Tip = "file").Count(), oturumlar.Select(Function(x) x.Kod).Distinct(StringComparer.OrdinalIgnoreCase).Count(),
            gruplar.Count, hatalar))
    End Sub
End Class
