Imports System.Drawing.Drawing2D
Imports DevExpress.XtraEditors

Partial Public Class FrmChat
    Inherits XtraForm

    ''' <summary>
    ''' The query whose server results are in serverSearchResults. The list shows them only while
    ''' the search box holds the same text.
    ''' </summary>
    Private genelAramaSorgusu As String

    ''' <summary>
    ''' Rebuilds chatItems: the support row (All filter, no search), then groups from gruplistesi
    ''' and the people added or with activity, newest activity first, under the active filter and
    ''' the search text; then the server's message results for that text. Hidden conversations,
    ''' the user's own code and, while the support row is shown, the support account are left
    ''' out. The rebuild raises no selection event; the active conversation stays selected.
    ''' </summary>
    Private Sub KullaniciListesiniFiltrele(searchText As String)
        Dim arama = If(searchText, String.Empty).Trim()
        Dim destekSatiriGorunur = TECHNICAL_SUPPORT_VISIBLE AndAlso activeConversationFilter = ConversationListFilter.All AndAlso arama.Length = 0
        Dim sira = sohbetSiralamasiServisi.OncelikHaritasiOlustur()
        Dim anahtarlar = gruplistesi.Select(Function(etiket) HedefKoduAl(etiket)).
            Concat(eklenenKullanicilar).
            Concat(sonKonusmaZamanlari.Keys.Where(Function(kod) Not SohbetHedefCozumleyicisi.GrupKoduMu(kod))).
            Where(Function(kod) Not String.IsNullOrWhiteSpace(kod) AndAlso
                                Not kod.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) AndAlso
                                Not gizlenenSohbetler.Contains(kod)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            OrderBy(Function(kod) If(sira.ContainsKey(kod), sira(kod), Integer.MaxValue)).
            ThenBy(Function(kod) GetConversationDisplayName(kod), StringComparer.CurrentCultureIgnoreCase).
            ToList()

        ' The button counts are conversations with unread messages, whatever filter is active.
        Dim okunmamislar = anahtarlar.Where(Function(kod) okunmamisMesajServisi.SayiyiGetir(kod) > 0)
        UpdateConversationFilterButtons(okunmamislar.Count(),
                                        okunmamislar.Count(Function(kod) favoriSohbetler.Contains(kod)),
                                        okunmamislar.Count(Function(kod) SohbetHedefCozumleyicisi.GrupKoduMu(kod)))

        Dim gorunenler = anahtarlar.Where(
            Function(kod)
                If destekSatiriGorunur AndAlso IsTechnicalSupportUser(kod) Then Return False
                Select Case activeConversationFilter
                    Case ConversationListFilter.Unread
                        If okunmamisMesajServisi.SayiyiGetir(kod) = 0 Then Return False
                    Case ConversationListFilter.Favorites
                        If Not favoriSohbetler.Contains(kod) Then Return False
                    Case ConversationListFilter.Groups
                        If Not SohbetHedefCozumleyicisi.GrupKoduMu(kod) Then Return False
                    Case ConversationListFilter.Folders
                        If Not ConversationIsInActiveFolder(kod) Then Return False
                End Select
                Return arama.Length = 0 OrElse
                       kod.IndexOf(arama, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                       GetConversationDisplayName(kod).IndexOf(arama, StringComparison.OrdinalIgnoreCase) >= 0
            End Function).ToList()
        Dim aramaSonuclari = If(arama.Length > 0 AndAlso String.Equals(arama, genelAramaSorgusu, StringComparison.OrdinalIgnoreCase),
                                serverSearchResults.ToList(), New List(Of Mesaj)())

        Dim satirOlustur =
            Function(kod As String) As ChatListItem
                Dim grup = SohbetHedefCozumleyicisi.GrupKoduMu(kod)
                Dim ad = GetConversationDisplayName(kod)
                Dim profil As KullaniciProfilBilgisi = Nothing
                Dim foto As Byte() = Nothing
                Dim zaman As Date
                If grup AndAlso grupFotograflari.TryGetValue(kod, foto) Then
                    profil = New KullaniciProfilBilgisi() With {.Code = kod, .DisplayName = ad, .Photo = foto}
                ElseIf Not grup Then
                    kullaniciProfilleri.TryGetValue(kod, profil)
                End If
                ' Today's activity shows the time, yesterday's "Dün", older ones the date.
                Dim zamanMetni = If(Not sonKonusmaZamanlari.TryGetValue(kod, zaman), String.Empty,
                                    If(zaman.Date = Date.Today, zaman.ToString("HH:mm"),
                                       If(zaman.Date = Date.Today.AddDays(-1), "Dün", zaman.ToString("dd.MM.yyyy"))))
                ' Group rows carry "👥 name [GRP_id]", the form the group handlers search for.
                Return New ChatListItem() With {
                    .RawText = If(grup, "👥 " & ad & " [" & kod & "]", kod),
                    .DisplayName = ad,
                    .Subtitle = If(grup, "Grup sohbeti",
                                   If(profil IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(profil.JobTitle),
                                      profil.JobTitle & " · " & GetPresenceText(kod), GetPresenceText(kod))),
                    .ActivityTime = zamanMetni,
                    .AvatarImage = CreateProfileImage(profil, ad, 46, 46),
                    .PresenceImage = If(grup, Nothing, CreatePresenceIndicatorImage(durumServisi.GetStatus(kod))),
                    .BadgeImage = CreateUnreadBadgeImage(okunmamisMesajServisi.SayiyiGetir(kod))
                }
            End Function
        Dim bolumOlustur =
            Function(baslik As String, altBaslik As String, simge As String) New ChatListItem() With {
                .RawText = "__SECTION__" & baslik,
                .DisplayName = baslik,
                .Subtitle = altBaslik,
                .AvatarImage = CreateSectionIcon(simge),
                .IsSectionHeader = True
            }

        Dim eskiSatirlar = chatItems.ToList()
        Dim ustSatir = lstusers.TopIndex
        Dim oncekiBastirma = sohbetSecimOlayiniBastir
        sohbetSecimOlayiniBastir = True
        Try
            chatItems.RaiseListChangedEvents = False
            chatItems.Clear()
            If destekSatiriGorunur Then AddTechnicalSupportFrontItem()
            If aramaSonuclari.Count > 0 AndAlso gorunenler.Count > 0 Then chatItems.Add(bolumOlustur("Sohbetler", gorunenler.Count.ToString() & " sohbet", "☰"))
            For Each kod In gorunenler
                chatItems.Add(satirOlustur(kod))
            Next
            If aramaSonuclari.Count > 0 Then
                chatItems.Add(bolumOlustur("Mesajlar", aramaSonuclari.Count.ToString() & " mesaj", "✉"))
                For Each sonuc In aramaSonuclari
                    Dim kod = SohbetHedefCozumleyicisi.MesajSohbetAnahtari(kullaniciAdim, sonuc.gonderen, sonuc.alici)
                    Dim satir = satirOlustur(kod)
                    satir.Subtitle = GetDisplayName(sonuc.gonderen) & ": " & If(sonuc.duzenlendi AndAlso Not String.IsNullOrWhiteSpace(sonuc.duzenlenmismesaj), sonuc.duzenlenmismesaj, sonuc.mesaj)
                    satir.ActivityTime = sonuc.tarih.ToString("dd.MM.yyyy")
                    satir.IsSearchResult = True
                    satir.SearchMessageId = sonuc.mesajid
                    satir.SearchConversationKey = kod
                    chatItems.Add(satir)
                Next
            End If
        Finally
            chatItems.RaiseListChangedEvents = True
            chatItems.ResetBindings()
            lstusers.SelectedIndex = -1
            RestoreConversationSelectionWithoutOpening(aktifsohbetkullanicisi)
            If chatItems.Count > 0 Then lstusers.TopIndex = Math.Min(ustSatir, chatItems.Count - 1)
            sohbetSecimOlayiniBastir = oncekiBastirma
        End Try

        ' Each rebuild draws new images, so the replaced rows' images are released.
        For Each eski In eskiSatirlar
            If eski.AvatarImage IsNot Nothing Then eski.AvatarImage.Dispose()
            If eski.PresenceImage IsNot Nothing Then eski.PresenceImage.Dispose()
            If eski.BadgeImage IsNot Nothing Then eski.BadgeImage.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Starting a running timer changes nothing, so a burst of changes gives one refresh.
    ''' ConversationListRefreshTimer_Tick stops the timer and refreshes the list.
    ''' </summary>
    Private Sub ScheduleConversationListRefresh()
        conversationListRefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Replaces the group's "👥 name [GRP_id]" entry in gruplistesi. An unusable name falls back
    ''' to the stored one.
    ''' </summary>
    Private Sub GrupListeKaydiniGuncelle(groupId As String, groupName As String)
        gruplistesi.RemoveAll(Function(etiket) String.Equals(HedefKoduAl(etiket), groupId, StringComparison.OrdinalIgnoreCase))
        gruplistesi.Add("👥 " & If(KullanilabilirGrupAdiMi(groupName), groupName.Trim(), GetConversationDisplayName(groupId)) & " [" & groupId & "]")
    End Sub

    ''' <summary>
    ''' Records a message as its conversation's latest activity. Only newer activity counts; it
    ''' brings a hidden conversation back and puts a person into the chat list.
    ''' </summary>
    Private Sub RegisterConversationActivity(sender As String, receiver As String, outgoing As Boolean, timestamp As DateTime, messageId As Integer)
        Dim key = SohbetHedefCozumleyicisi.MesajSohbetAnahtari(kullaniciAdim, sender, receiver)
        If Not sohbetSiralamasiServisi.EtkinlikKaydet(key, timestamp, messageId) Then Return

        gizlenenSohbetler.Remove(key)
        If Not SohbetHedefCozumleyicisi.GrupKoduMu(key) Then eklenenKullanicilar.Add(key)
        ' During the start-up load HISTORY_END saves once for all messages.
        If Not mesajGecmisiYukleniyor Then SaveRosterState()
        ScheduleConversationListRefresh()
    End Sub

    ''' <summary>
    ''' Groups show their stored name, or the group code while no usable name is known. People
    ''' show their profile name.
    ''' </summary>
    Private Function GetConversationDisplayName(key As String) As String
        If Not SohbetHedefCozumleyicisi.GrupKoduMu(key) Then Return GetDisplayName(key)
        Dim grupAdi As String = Nothing
        Return If(grupAdlari.TryGetValue(key.Trim(), grupAdi) AndAlso KullanilabilirGrupAdiMi(grupAdi), grupAdi, key.Trim())
    End Function

    ''' <summary>
    ''' Names longer than maxLength keep maxLength - 1 characters plus "…".
    ''' </summary>
    Private Shared Function CompactGroupName(name As String, maxLength As Integer) As String
        Dim ad = If(name, String.Empty).Trim()
        Return If(ad.Length > maxLength, ad.Substring(0, maxLength - 1).TrimEnd() & "…", ad)
    End Function

    ''' <summary>
    ''' A blank name or a group code ("GRP_…") is not a usable group name.
    ''' </summary>
    Private Shared Function KullanilabilirGrupAdiMi(name As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(name) AndAlso Not SohbetHedefCozumleyicisi.GrupKoduMu(name.Trim())
    End Function

    ''' <summary>
    ''' A 14 px dot with a white ring, coloured like the status icons: green online, red busy,
    ''' yellow away, blue for offline and anything else.
    ''' </summary>
    Private Shared Function CreatePresenceIndicatorImage(statusCode As String) As Image
        Dim renk As Color
        Select Case statusCode
            Case SohbetDurumServisi.Online
                renk = Color.FromArgb(34, 197, 94)
            Case SohbetDurumServisi.Busy
                renk = Color.FromArgb(239, 68, 68)
            Case SohbetDurumServisi.Away
                renk = Color.FromArgb(234, 179, 8)
            Case Else
                renk = Color.FromArgb(59, 130, 246)
        End Select

        Dim resim As New Bitmap(14, 14)
        Using cizim = Graphics.FromImage(resim), firca As New SolidBrush(renk)
            cizim.SmoothingMode = SmoothingMode.AntiAlias
            cizim.FillEllipse(Brushes.White, 0, 0, 13, 13)
            cizim.FillEllipse(firca, 2, 2, 9, 9)
        End Using
        Return resim
    End Function

    ''' <summary>
    ''' A 46 px round avatar with the glyph in the middle, for rows that are not a person or group.
    ''' </summary>
    Private Shared Function CreateSectionIcon(glyph As String) As Image
        Dim resim As New Bitmap(46, 46)
        Using cizim = Graphics.FromImage(resim),
              zemin As New SolidBrush(Color.FromArgb(232, 241, 251)),
              yaziFircasi As New SolidBrush(Color.FromArgb(37, 99, 235)),
              yazi As New Font("Segoe UI Emoji", 16.0F),
              bicim As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            cizim.SmoothingMode = SmoothingMode.AntiAlias
            cizim.FillEllipse(zemin, 0, 0, 45, 45)
            cizim.DrawString(If(glyph, String.Empty), yazi, yaziFircasi, New RectangleF(0, 0, 46, 46), bicim)
        End Using
        Return resim
    End Function

    ''' <summary>
    ''' No badge for 0. Otherwise a blue pill at the right of a 34x24 image; counts above 99 show
    ''' "99+".
    ''' </summary>
    Private Shared Function CreateUnreadBadgeImage(count As Integer) As Image
        If count <= 0 Then Return Nothing
        Dim metin = If(count > 99, "99+", count.ToString())
        Dim genislik = If(metin.Length = 1, 22, 32)
        Dim sol = 33 - genislik
        Dim resim As New Bitmap(34, 24)
        Using cizim = Graphics.FromImage(resim),
              yol As New GraphicsPath(),
              zemin As New SolidBrush(Color.FromArgb(37, 99, 235)),
              yazi As New Font("Segoe UI", 8.0F, FontStyle.Bold),
              bicim As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            cizim.SmoothingMode = SmoothingMode.AntiAlias
            yol.AddArc(sol, 1, 22, 22, 90, 180)
            yol.AddArc(sol + genislik - 22, 1, 22, 22, 270, 180)
            yol.CloseFigure()
            cizim.FillPath(zemin, yol)
            cizim.DrawString(metin, yazi, Brushes.White, New RectangleF(sol, 1, genislik, 22), bicim)
        End Using
        Return resim
    End Function

    ''' <summary>
    ''' The list is redrawn only when there was a count to clear.
    ''' </summary>
    Private Sub ClearUnreadBadge(key As String)
        If okunmamisMesajServisi.SayiyiGetir(key) = 0 Then Return
        okunmamisMesajServisi.Temizle(key)
        ScheduleConversationListRefresh()
    End Sub

    ''' <summary>
    ''' Online first, then busy, away and offline.
    ''' </summary>
    Private Function GetPresenceSortPriority(userCode As String) As Integer
        Return Array.IndexOf({SohbetDurumServisi.Online, SohbetDurumServisi.Busy, SohbetDurumServisi.Away, SohbetDurumServisi.Offline},
                             durumServisi.GetStatus(userCode))
    End Function

    ''' <summary>
    ''' Posted, so the list is not rebuilt inside its own selection event. The search is cleared and
    ''' the filter reset so the conversation's own row is listed, that row is opened, and the view
    ''' goes to the message.
    ''' </summary>
    Private Sub NavigateToSearchResult(item As ChatListItem)
        If item Is Nothing OrElse String.IsNullOrWhiteSpace(item.SearchConversationKey) Then Return
        BeginInvoke(New Action(
            Sub()
                activeConversationFilter = ConversationListFilter.All
                txtKullaniciAra.Text = String.Empty
                KullaniciListesiniYenile()
                RestoreConversationSelectionWithoutOpening(item.SearchConversationKey)
                lstusers_SelectedIndexChanged(lstusers, EventArgs.Empty)
                ScrollToSearchedMessage(item.SearchMessageId)
            End Sub))
    End Sub

    ''' <summary>
    ''' Called at SEARCH_END with the search box text; the results are listed under the matching
    ''' conversations.
    ''' </summary>
    Private Sub ShowGlobalMessageSearchResults(query As String)
        genelAramaSorgusu = query
        KullaniciListesiniFiltrele(query)
    End Sub

    ''' <summary>
    ''' A burst of live messages gives one redraw of the open conversation. The tick redraws only
    ''' if the last message still belongs to the open, selected conversation.
    ''' </summary>
    Private Sub AktifSohbetCanliYenilemesiniPlanla(sender As String, receiver As String)
        aktifSohbetCanliYenilemeGondereni = sender
        aktifSohbetCanliYenilemeAlicisi = receiver
        If aktifSohbetCanliYenilemeZamanlayicisi Is Nothing Then
            aktifSohbetCanliYenilemeZamanlayicisi = New System.Windows.Forms.Timer With {.Interval = 150}
            AddHandler aktifSohbetCanliYenilemeZamanlayicisi.Tick,
                Sub()
                    aktifSohbetCanliYenilemeZamanlayicisi.Stop()
                    If lstusers.SelectedItem IsNot Nothing AndAlso IsActiveConversation(aktifSohbetCanliYenilemeGondereni, aktifSohbetCanliYenilemeAlicisi) Then
                        lstusers_SelectedIndexChanged(Nothing, EventArgs.Empty)
                    End If
                End Sub
        End If
        aktifSohbetCanliYenilemeZamanlayicisi.Start()
    End Sub

    ''' <summary>
    ''' A message arriving in the conversation on screen leaves no unread badge behind.
    ''' </summary>
    Private Sub KeepActiveConversationRead(sender As String, receiver As String)
        ClearUnreadBadge(SohbetHedefCozumleyicisi.MesajSohbetAnahtari(kullaniciAdim, sender, receiver))
    End Sub

End Class
