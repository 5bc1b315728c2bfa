' Handles two chat-form menu actions: creating a new group or announcement, and adding people to
' the conversation list. Each handler first loads the user directory from the directory service
' when the local list is empty and a session token exists. It then offers known users except the
' current user and technical support users, using a code-only profile when no directory entry
' exists. Group creation records each chosen member's prior roster state before queueing a
' protocol command. Adding people updates the added and hidden lists, saves the roster and opens
' the first chosen conversation.
Imports DevExpress.XtraEditors

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Grup Menü"
    Private Async Sub buttongrup_Click(sender As Object, e As EventArgs)
        ' The directory is fetched only when the list is empty; a non-empty list or a blank token
        ' skips the load. On failure the handler returns after the warning, so no dialog opens.
        If kayitliKullanicilar.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(sessionToken) Then
            Try
                Dim rehberProfilleri = Await SohbetKullaniciRehberServisi.RehberiYukleAsync(sessionToken)
                For Each profil In rehberProfilleri
                    kullaniciProfilleri(profil.Code) = profil
                    kayitliKullanicilar.Add(profil.Code)
                Next

                KullaniciListesiniYenile()
            Catch ex As Exception
                XtraMessageBox.Show("Grup üyeleri yüklenemedi: " & ex.Message, "Yeni grup", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
        End If

        ' A user without a stored profile is shown with its code as the display name.
        Dim profiller = kayitliKullanicilar _
            .Where(Function(code) Not code.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) _
                AndAlso Not IsTechnicalSupportUser(code)) _
            .Select(Function(code)
                        Dim profil As KullaniciProfilBilgisi = Nothing
                        If Not kullaniciProfilleri.TryGetValue(code, profil) Then
                            profil = New KullaniciProfilBilgisi() With {
                                .Code = code,
                                .DisplayName = code
                            }
                        End If
                        Return profil
                    End Function) _
            .ToList()
        ' Case-insensitive copies taken before the dialog opens, so later lookups by selected code
        ' ignore letter case, e.g. "Ali" matches "ali".
        Dim eklenenSet As New HashSet(Of String)(eklenenKullanicilar, StringComparer.OrdinalIgnoreCase)
        Dim gizliSet As New HashSet(Of String)(gizlenenSohbetler, StringComparer.OrdinalIgnoreCase)
        Dim mesajIdSozlugu As New Dictionary(Of String, Integer)(sonKonusmaMesajIdleri, StringComparer.OrdinalIgnoreCase)

        Using frm As New FrmGrupOlustur(profiller)
            If frm.ShowDialog(Me) = DialogResult.OK Then
                ' Pending state is cleared and rebuilt on every confirmed creation. For each
                ' selected member it stores whether they were already added, whether their chat
                ' was hidden, and their last message id.
                bekleyenGrupOlusturmaKisiDurumu.Clear()

                For Each kullaniciAdi As String In frm.SelectedUserCodes
                    Dim mesajId As Integer = 0
                    ' When the member has no recorded last message, TryGetValue sets mesajId to 0.
                    mesajIdSozlugu.TryGetValue(kullaniciAdi, mesajId)
                    bekleyenGrupOlusturmaKisiDurumu(kullaniciAdi) = Tuple.Create(eklenenSet.Contains(kullaniciAdi), gizliSet.Contains(kullaniciAdi), mesajId)
                Next

                ' The command is pipe-separated: kind, group name, then comma-joined member codes,
                ' e.g. CREATE_GROUP|Team|ali,veli.
                QueueProtocolWrite((If(frm.IsAnnouncement, "CREATE_ANNOUNCEMENT|", "CREATE_GROUP|")) & frm.GroupName & "|" & String.Join(",", frm.SelectedUserCodes))
            End If
        End Using
    End Sub

    Private Async Sub AddPersonMenuItem_Click(sender As Object, e As EventArgs)
        If kayitliKullanicilar.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(sessionToken) Then
            Try
                Dim rehberProfilleri = Await SohbetKullaniciRehberServisi.RehberiYukleAsync(sessionToken)
                For Each profil In rehberProfilleri
                    kullaniciProfilleri(profil.Code) = profil
                    ' Codes are added case-insensitively only once, so repeated directory entries
                    ' do not appear twice in the list.
                    If Not kayitliKullanicilar.Contains(profil.Code, StringComparer.OrdinalIgnoreCase) Then
                        kayitliKullanicilar.Add(profil.Code)
                    End If
                Next
            Catch ex As Exception
                XtraMessageBox.Show("Kullanıcı rehberi yüklenemedi: " & ex.Message, "Kişi ekle", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
        End If

        Dim eklenebilirKullanicilar = kayitliKullanicilar _
            .Where(Function(code) Not code.Equals(kullaniciAdim, StringComparison.OrdinalIgnoreCase) _
                AndAlso Not IsTechnicalSupportUser(code) _
                AndAlso (Not eklenenKullanicilar.Contains(code) OrElse gizlenenSohbetler.Contains(code))) _
            .Select(Function(code)
                        Dim profil As KullaniciProfilBilgisi = Nothing
                        If Not kullaniciProfilleri.TryGetValue(code, profil) Then
                            profil = New KullaniciProfilBilgisi() With {
                                .Code = code,
                                .DisplayName = code
                            }
                        End If
                        Return profil
                    End Function) _
            .ToList()

        ' With nobody left to offer, a notice replaces the empty selection dialog.
        If eklenebilirKullanicilar.Count = 0 Then
            XtraMessageBox.Show("Eklenebilecek başka kullanıcı bulunmuyor.", "Kişi ekle", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using frm As New FrmUyeSecimi(eklenebilirKullanicilar, "Sohbet listesine kişi ekle", "Kişileri Ekle", False)
            If frm.ShowDialog(Me) = DialogResult.OK Then
                ' Blank entries and case-only duplicates are removed; if nothing remains the
                ' handler exits without changing any state.
                Dim seciliKullanicilar = frm.SeciliUyeler _
                    .Where(Function(code) Not String.IsNullOrWhiteSpace(code)) _
                    .Distinct(StringComparer.OrdinalIgnoreCase) _
                    .ToList()

                If seciliKullanicilar.Count = 0 Then
                    Return
                End If

                For Each kullanici As String In seciliKullanicilar
                    eklenenKullanicilar.Add(kullanici)
                    ' Adding also unhides, so a previously hidden chat reappears in the list.
                    gizlenenSohbetler.Remove(kullanici)
                Next

                Dim acilacakKullanici As String = seciliKullanicilar(0)
                ' Only the first selected user gets an activity entry stamped with the current
                ' time and is opened; the roster is saved before the conversation opens.
                sohbetSiralamasiServisi.EtkinlikKaydet(acilacakKullanici, DateTime.Now, 0)
                SaveRosterState()
                OpenNewlyAddedPersonConversation(acilacakKullanici)
            End If
        End Using
    End Sub

#End Region
End Class
