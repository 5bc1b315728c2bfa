' Replacement chat server for the EvraVik client (written from the client's code, since the real
' server cannot be had). This file: groups, announcement channels, their roles, and polls.

Partial Public NotInheritable Class Sunucu

    Private Sub GrubaGonder(g As Grup, satir As String)
        For Each kod In g.Roller.Keys.ToList()
            KullaniciyaGonder(kod, satir)
        Next
    End Sub

    ''' <summary>
    ''' CREATE_GROUP|name|code,code… and CREATE_ANNOUNCEMENT (admins only may write): the creator is
    ''' KURUCU, the listed users UYE; GROUP_CREATED goes to all of them.
    ''' </summary>
    Private Sub GrupOlustur(o As Oturum, p As String())
        Dim ad = p(1).Trim()
        If ad.Length < 2 OrElse ad.Length > 25 OrElse ad.IndexOfAny(New Char() {"["c, "]"c}) >= 0 Then
            Gonder(o, "ERROR|Grup adı 2-25 karakter olmalı ve köşeli parantez içermemelidir.")
            Return
        End If
        sonGrupId += 1
        Dim g As New Grup With {.Id = "GRP_" & sonGrupId.ToString(), .Ad = ad, .Kurucu = o.Kod, .Olusturma = DateTime.Now, .Duyuru = p(0) = "CREATE_ANNOUNCEMENT"}
        g.YalnizcaYonetici = g.Duyuru
        g.Roller(o.Kod) = "KURUCU"
        For Each kod In If(p.Length > 2, p(2), String.Empty).Split(","c)
            Dim kullanici As Kullanici = Nothing
            If kullanicilar.TryGetValue(kod.Trim(), kullanici) AndAlso Not g.Roller.ContainsKey(kullanici.Kod) Then g.Roller(kullanici.Kod) = "UYE"
        Next
        gruplar(g.Id) = g
        GrubaGonder(g, g.Satir())
    End Sub

    ''' <summary>
    ''' Member and role lines, with the rules the client's menus follow: founder or admin add and
    ''' remove members (an admin removes only plain members; nobody removes the founder) and set
    ''' admin-only; only the founder changes roles or deletes; the founder cannot leave.
    ''' </summary>
    Private Sub GrupIslemi(o As Oturum, p As String())
        Dim g As Grup = Nothing
        If Not gruplar.TryGetValue(p(1), g) OrElse Not g.Roller.ContainsKey(o.Kod) Then
            Gonder(o, "ERROR|Grup bulunamadı veya grubun üyesi değilsiniz.")
            Return
        End If
        Dim rol = g.Roller(o.Kod)
        Dim uye As Kullanici = Nothing
        If p.Length > 2 Then kullanicilar.TryGetValue(p(2).Trim(), uye)
        Dim uyeRolu As String = Nothing
        If uye IsNot Nothing Then g.Roller.TryGetValue(uye.Kod, uyeRolu)
        Dim hata As String = Nothing
        Select Case p(0)
            Case "ADD_MEMBER"
                hata = If(rol = "UYE", "Üye eklemek için grup yöneticisi olmalısınız.", If(uye Is Nothing, "Kullanıcı bulunamadı.", If(uyeRolu IsNot Nothing, "Kullanıcı zaten grupta.", Nothing)))
                If hata Is Nothing Then
                    GrubaGonder(g, "MEMBER_ADDED|" & g.Id & "|" & uye.Kod)
                    g.Roller(uye.Kod) = "UYE"
                    Cikarilan(uye.Kod).Remove(g.Id)
                    KullaniciyaGonder(uye.Kod, g.Satir())
                End If
            Case "REMOVE_MEMBER"
                hata = If(rol = "UYE", "Üye çıkarmak için grup yöneticisi olmalısınız.", If(uyeRolu Is Nothing, "Kullanıcı grupta değil.",
                    If(uyeRolu = "KURUCU" OrElse (uyeRolu = "YONETICI" AndAlso rol <> "KURUCU"), "Bu üyeyi çıkarma yetkiniz yok.", Nothing)))
                If hata Is Nothing Then
                    GrubaGonder(g, "MEMBER_REMOVED|" & g.Id & "|" & uye.Kod)
                    g.Roller.Remove(uye.Kod)
                    Cikarilan(uye.Kod).Add(g.Id)
                    KullaniciyaGonder(uye.Kod, "REMOVED_GROUP|" & g.Id & "|" & B64(g.Ad))
                End If
            Case "LEAVE_GROUP"
                hata = If(rol = "KURUCU", "Kurucu gruptan ayrılamaz; grubu silebilir.", Nothing)
                If hata Is Nothing Then
                    g.Roller.Remove(o.Kod)
                    KullaniciyaGonder(o.Kod, "GROUP_LEFT|" & g.Id)
                    GrubaGonder(g, "MEMBER_LEFT|" & g.Id & "|" & o.Kod)
                End If
            Case "DELETE_GROUP"
                hata = If(rol <> "KURUCU", "Grubu yalnızca kurucusu silebilir.", Nothing)
                If hata Is Nothing Then
                    GrubaGonder(g, "GROUP_DELETED|" & g.Id)
                    gruplar.Remove(g.Id)
                End If
            Case "PROMOTE_ADMIN", "DEMOTE_ADMIN"
                Dim yeniRol = If(p(0) = "PROMOTE_ADMIN", "YONETICI", "UYE")
                hata = If(rol <> "KURUCU", "Rolleri yalnızca grup kurucusu değiştirebilir.",
                    If(uyeRolu <> If(yeniRol = "YONETICI", "UYE", "YONETICI"), "Bu üyenin rolü değiştirilemez.", Nothing))
                If hata Is Nothing Then
                    g.Roller(uye.Kod) = yeniRol
                    GrubaGonder(g, "GROUP_ROLE_CHANGED|" & g.Id & "|" & uye.Kod & "|" & yeniRol)
                End If
            Case "SET_ADMIN_ONLY"
                hata = If(rol = "UYE", "Bu ayarı yalnızca grup yöneticileri değiştirebilir.", Nothing)
                If hata Is Nothing Then
                    g.YalnizcaYonetici = Boolean.Parse(p(2))
                    GrubaGonder(g, "GROUP_SETTINGS_CHANGED|" & g.Id & "|" & g.YalnizcaYonetici.ToString())
                End If
        End Select
        If hata IsNot Nothing Then Gonder(o, "ERROR|" & hata)
    End Sub

    ''' <summary>CREATE_POLL_B64|group|b64(question)|multi|anonymous|b64(option)… → POLL_CREATED|id and a poll message line.</summary>
    Private Sub AnketOlustur(o As Oturum, p As String())
        Dim soru = B64Coz(p(2)).Trim()
        Dim secenekler = p.Skip(5).Select(Function(s) B64Coz(s).Trim()).Where(Function(s) s.Length > 0).ToList()
        Dim hata = If(Not p(1).Trim().StartsWith("GRP_", StringComparison.OrdinalIgnoreCase), "Anket yalnızca gruplarda oluşturulabilir.", YazmaHatasi(o.Kod, p(1)))
        If hata Is Nothing AndAlso soru.Length = 0 Then hata = "Anket sorusu boş olamaz."
        If hata Is Nothing AndAlso (secenekler.Count < 2 OrElse secenekler.Count > 10) Then hata = "Ankette 2 ile 10 arasında seçenek olmalıdır."
        If hata IsNot Nothing Then
            Gonder(o, "POLL_ERROR|" & hata)
            Return
        End If
        Dim m = YeniMesaj(o.Kod, KanonikHedef(p(1)), soru, "poll", 0)
        sonAnketId += 1
        anketler(m.Id) = New Anket With {.Id = sonAnketId, .MesajId = m.Id, .Olusturan = o.Kod, .Soru = soru,
            .Coklu = Boolean.Parse(p(3)), .Anonim = Boolean.Parse(p(4)), .Secenekler = secenekler}
        Gonder(o, "POLL_CREATED|" & m.Id.ToString())
        MesajiDagit(m)
    End Sub

    ''' <summary>GET_POLL, POLL_VOTE (new state to every member, each with their own choices) and POLL_CLOSE (creator only).</summary>
    Private Sub AnketIslemi(o As Oturum, p As String())
        Dim m = MesajBul(Integer.Parse(p(1)))
        Dim a As Anket = Nothing
        If m Is Nothing OrElse Not KatilimciMi(o.Kod, m) OrElse Not anketler.TryGetValue(m.Id, a) Then
            Gonder(o, "POLL_ERROR|Anket bulunamadı.")
            Return
        End If
        Dim hata As String = Nothing
        Select Case p(0)
            Case "GET_POLL"
                Gonder(o, a.DurumSatiri(o.Kod))
            Case "POLL_VOTE"
                Dim secim = If(p.Length > 2, p(2), String.Empty).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Integer.Parse).Distinct().ToList()
                hata = If(a.Kapali, "Anket kapatıldı; oy kullanılamaz.", If(secim.Any(Function(i) i < 1 OrElse i > a.Secenekler.Count), "Geçersiz anket seçeneği.",
                    If(Not a.Coklu AndAlso secim.Count > 1, "Bu ankette yalnızca bir seçenek seçilebilir.", Nothing)))
                If hata Is Nothing Then
                    a.Oylar(o.Kod) = secim
                    If secim.Count = 0 Then a.Oylar.Remove(o.Kod)
                    For Each kod In Katilimcilar(m)
                        KullaniciyaGonder(kod, a.DurumSatiri(kod))
                    Next
                End If
            Case "POLL_CLOSE"
                hata = If(Not Ayni(a.Olusturan, o.Kod), "Anketi yalnızca oluşturan kapatabilir.", If(a.Kapali, "Anket zaten kapalı.", Nothing))
                If hata Is Nothing Then
                    a.Kapali = True
                    For Each kod In Katilimcilar(m)
                        KullaniciyaGonder(kod, "POLL_CLOSED|" & m.Id.ToString())
                    Next
                End If
        End Select
        If hata IsNot Nothing Then Gonder(o, "POLL_ERROR|" & hata)
    End Sub
End Class
