Friend Module GrupIslemServisi

    ''' <summary>
    ''' Example: registered [ali, Ayse, ALI, veli], members [veli], session user ayse gives [ali].
    ''' Distinct keeps the first spelling it sees, and null sequences count as empty.
    ''' </summary>
    Friend Function EklenecekUyeleriBul(kayitliKullanicilar As IEnumerable(Of String), mevcutUyeler As IEnumerable(Of String), oturumKullanicisi As String, yokSayilacakKullanici As String) As List(Of String)
        Dim mevcut As New HashSet(Of String)(If(mevcutUyeler, Enumerable.Empty(Of String)()), StringComparer.OrdinalIgnoreCase)
        Return If(kayitliKullanicilar, Enumerable.Empty(Of String)()) _
            .Where(Function(kod) Not String.IsNullOrWhiteSpace(kod) AndAlso _
                   Not String.Equals(kod, oturumKullanicisi, StringComparison.OrdinalIgnoreCase) AndAlso _
                   Not String.Equals(kod, yokSayilacakKullanici, StringComparison.OrdinalIgnoreCase) AndAlso _
                   Not mevcut.Contains(kod)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Only the session user and blanks are excluded, and input order is preserved.
    ''' </summary>
    Friend Function CikarilabilecekUyeleriBul(mevcutUyeler As IEnumerable(Of String), oturumKullanicisi As String) As List(Of String)
        Return If(mevcutUyeler, Enumerable.Empty(Of String)()) _
            .Where(Function(kod) Not String.IsNullOrWhiteSpace(kod) AndAlso _
                   Not String.Equals(kod, oturumKullanicisi, StringComparison.OrdinalIgnoreCase)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    Friend Function UyeEklemeKomutu(grupKimligi As String, kullaniciKodu As String) As String
        Return IkiDegerliKomut("ADD_MEMBER", grupKimligi, kullaniciKodu)
    End Function

    Friend Function UyeCikarmaKomutu(grupKimligi As String, kullaniciKodu As String) As String
        Return IkiDegerliKomut("REMOVE_MEMBER", grupKimligi, kullaniciKodu)
    End Function

    Friend Function GrupSilmeKomutu(grupKimligi As String) As String
        Return TekDegerliKomut("DELETE_GROUP", grupKimligi)
    End Function

    Friend Function GruptanAyrilmaKomutu(grupKimligi As String) As String
        Return TekDegerliKomut("LEAVE_GROUP", grupKimligi)
    End Function

    ''' <summary>
    ''' The user code is checked before the group id is, so a call where both are blank reports
    ''' kullaniciKodu.
    ''' </summary>
    Private Function IkiDegerliKomut(komut As String, grupKimligi As String, kullaniciKodu As String) As String
        If String.IsNullOrWhiteSpace(kullaniciKodu) Then Throw New ArgumentException("Kullanici kodu bos olamaz.", NameOf(kullaniciKodu))
        Return TekDegerliKomut(komut, grupKimligi) & "|" & kullaniciKodu
    End Function

    ''' <summary>
    ''' The result has the form COMMAND|groupId. The group id is inserted as given, with no
    ''' escaping.
    ''' </summary>
    Private Function TekDegerliKomut(komut As String, grupKimligi As String) As String
        If String.IsNullOrWhiteSpace(grupKimligi) Then Throw New ArgumentException("Grup kimligi bos olamaz.", NameOf(grupKimligi))
        Return komut & "|" & grupKimligi
    End Function

End Module
