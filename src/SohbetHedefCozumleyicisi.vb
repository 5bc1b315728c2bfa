''' <summary>
''' Turns the text of a chat list entry into a chat target, and derives conversation keys from
''' sender and recipient codes. Coz first strips a leading status emoji, then decides between a bare
''' group code, a "name [GRP_...]" group entry and a direct user code. The key helpers build on
''' GrupKoduMu's case-insensitive GRP_ prefix test.
''' </summary>
Friend NotInheritable Class SohbetHedefCozumleyicisi
    Private Sub New()
    End Sub

    Public Shared Function Coz(listeMetni As String) As SohbetHedefBilgisi
        Dim hedef As New SohbetHedefBilgisi With {
            .HedefKodu = String.Empty,
            .GrupAdi = String.Empty
        }

        If String.IsNullOrWhiteSpace(listeMetni) Then
            Return hedef
        End If

        Dim metin As String = listeMetni.Trim()
        ' Section headers (case-sensitive match) yield an invalid target with an empty code and
        ' name.
        If metin.StartsWith("__SECTION__", StringComparison.Ordinal) Then
            Return hedef
        End If

        Dim temizMetin = DurumSimgesiniKaldir(metin)
        ' A lone code such as "🟢 grp_abc" becomes "GRP_abc". It is valid only when longer than the
        ' four-character prefix, so a bare "GRP_" is rejected.
        If GrupKoduMu(temizMetin) AndAlso
           temizMetin.IndexOf(" "c) < 0 AndAlso
           temizMetin.IndexOf("["c) < 0 AndAlso
           temizMetin.IndexOf("]"c) < 0 Then
            hedef.GrupMu = True
            hedef.HedefKodu = GrupKodunuKanoniklestir(temizMetin)
            hedef.GrupAdi = String.Empty
            hedef.Gecerli = hedef.HedefKodu.Length > 4
            Return hedef
        End If

        ' Searched in the text before the emoji is stripped: "👥 Team [GRP_7]" yields code GRP_7
        ' and group name Team. A missing closing bracket makes IndexOf return -1, so the entry
        ' comes back invalid.
        Dim grupAcilisIndex = metin.IndexOf("[GRP_", StringComparison.OrdinalIgnoreCase)
        If grupAcilisIndex >= 0 Then
            Dim grupKapanisIndex = metin.IndexOf("]"c, grupAcilisIndex)
            If grupKapanisIndex <= grupAcilisIndex Then
                Return hedef
            End If

            hedef.GrupMu = True
            hedef.HedefKodu = GrupKodunuKanoniklestir(metin.Substring(grupAcilisIndex + 1, grupKapanisIndex - grupAcilisIndex - 1).Trim())

            Dim grupAdi = metin.Substring(0, grupAcilisIndex).Trim()
            If grupAdi.StartsWith("👥", StringComparison.Ordinal) Then
                grupAdi = grupAdi.Substring("👥".Length).Trim()
            End If

            hedef.GrupAdi = grupAdi
            hedef.Gecerli = hedef.HedefKodu.Length > 4
            Return hedef
        End If

        ' Anything else is taken as a user code; only an entry holding just a status emoji ends up
        ' empty and invalid.
        hedef.HedefKodu = temizMetin
        hedef.Gecerli = hedef.HedefKodu.Length > 0
        Return hedef
    End Function

    Public Shared Function ListeMetnindenHedefKodu(listeMetni As String) As String
        Return Coz(listeMetni).HedefKodu
    End Function

    ''' <summary>
    ''' Groups are keyed by the group code. Otherwise the key is the other party: the sender when it
    ''' differs from the current user (case-insensitive), else the recipient. With current "ali",
    ''' sender "veli" gives "veli", and sender "ALI" with recipient "veli" also gives "veli".
    ''' </summary>
    Public Shared Function MesajSohbetAnahtari(mevcutKullanici As String, gonderen As String, alici As String) As String
        If GrupKoduMu(alici) Then
            Return alici
        End If

        Return If(Not String.Equals(gonderen, mevcutKullanici, StringComparison.OrdinalIgnoreCase), If(gonderen, String.Empty), If(alici, String.Empty))
    End Function

    Public Shared Function BildirimSohbetAnahtari(gonderen As String, alici As String) As String
        ' Notifications use the group code for group messages and the sender otherwise, with null
        ' becoming empty.
        Return If(Not GrupKoduMu(alici), If(gonderen, String.Empty), alici)
    End Function

    Public Shared Function GrupKoduMu(deger As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(deger) AndAlso
               deger.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function GrupKodunuKanoniklestir(deger As String) As String
        If String.IsNullOrWhiteSpace(deger) Then
            Return String.Empty
        End If

        Dim temizDeger = deger.Trim()
        If Not temizDeger.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
            Return temizDeger
        End If

        ' Only the prefix is normalized: "grp_Abc" becomes "GRP_Abc", and the rest keeps its case.
        Return "GRP_" & temizDeger.Substring(4)
    End Function

    Private Shared Function DurumSimgesiniKaldir(metin As String) As String
        Dim durumSimgeleri() As String = {"🟢", "🔵", "🔴", "🟡"}
        ' Removes at most one leading emoji, the first match in this list.
        For Each durumSimgesi In durumSimgeleri
            If metin.StartsWith(durumSimgesi, StringComparison.Ordinal) Then
                Return metin.Substring(durumSimgesi.Length).Trim()
            End If
        Next

        Return metin.Trim()
    End Function
End Class
