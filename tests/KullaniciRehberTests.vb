Imports System.IO

Public Class KullaniciRehberTests

    ' Photos are unique per call: the module keeps shared-photo hashes for the whole run.
    Private Shared Function YeniFoto(Optional boyut As Integer = 5000) As Byte()
        ' Only the first 16 bytes carry the Guid and the rest stay zero. The default size is 5000
        ' bytes.
        Dim veri(boyut - 1) As Byte
        Guid.NewGuid().ToByteArray().CopyTo(veri, 0)
        Return veri
    End Function

    Private Shared Function Satir(kod As String, ad As String, Optional foto As Byte() = Nothing) As String
        ' A directory row has four Base64 fields (code, name, department, title) and an optional
        ' fifth field with the raw photo in Base64.
        Return String.Join(",", Kodla64(kod), Kodla64(ad), Kodla64("IT"), Kodla64("Uzman")) & If(foto Is Nothing, "", "," & Convert.ToBase64String(foto))
    End Function

    Private Shared Function ProfilYaniti(kod As String, foto As String) As String
        ' A profile reply is USER_PROFILE, six Base64 fields, then the photo field exactly as
        ' given, so a test can pass undecodable text there.
        Return String.Join("|", "USER_PROFILE", Kodla64(kod), Kodla64("Ali Veli"), Kodla64("IT"), Kodla64("ali@ornek.com"), Kodla64("Uzman"), Kodla64("Açıklama"), foto)
    End Function

    <Fact>
    Public Sub RehberSatirlariKullanicilariVerir()
        Dim foto = YeniFoto()
        Dim liste = SohbetKullaniciRehberServisi.RehberYanitiniCoz("REGISTERED_USERS_V2|" & Satir("ali", "Ali Veli", foto) & ";" & Satir("veli", "Veli Can"))
        Assert.Equal("ali|Ali Veli|IT|Uzman", String.Join("|", liste(0).Code, liste(0).DisplayName, liste(0).Department, liste(0).JobTitle))
        Assert.True(foto.SequenceEqual(liste(0).Photo))
        Assert.False(liste(1).HasPhoto)
    End Sub

    <Fact>
    Public Sub EksikAlanliVeKodsuzSatirAtlanir()
        ' The three-field row and the blank-code row are dropped. The last row keeps its code,
        ' though its name is not valid Base64 and its later fields are empty, and it gets an empty
        ' display name.
        Dim yanit = "REGISTERED_USERS_V2|" & Satir("ali", "Ali") & ";a,b,c;" & Satir(" ", "Boş") & ";" & Kodla64("veli") & ",!!!,,"
        Dim liste = SohbetKullaniciRehberServisi.RehberYanitiniCoz(yanit)
        Assert.Equal("ali,veli", String.Join(",", liste.Select(Function(k) k.Code)))
        Assert.Equal("", liste(1).DisplayName)
    End Sub

    <Theory>
    <InlineData("ERROR|Oturum geçersiz", "Oturum geçersiz")>
    <InlineData("USER_PROFILE|x", "Sunucudan kullanıcı bilgisi alınamadı.")>
    Public Sub RehberYerineBaskaYanitHataVerir(yanit As String, beklenen As String)
        ' Any header other than the directory's throws InvalidOperationException. ERROR passes its
        ' own text, and anything else gets a fixed message.
        Dim hata = Assert.Throws(Of InvalidOperationException)(Sub() SohbetKullaniciRehberServisi.RehberYanitiniCoz(yanit))
        Assert.Equal(beklenen, hata.Message)
    End Sub

    <Fact>
    Public Sub OrtakVeKucukFotograflarSilinir()
        Dim ortak = YeniFoto()
        ' The photo sent for both a and b is blanked for both. The 4095-byte photo is dropped,
        ' while the 5000-byte one survives.
        Dim liste = SohbetKullaniciRehberServisi.RehberYanitiniCoz("REGISTERED_USERS_V2|" & Satir("a", "A", ortak) & ";" & Satir("b", "B", ortak) & ";" & Satir("c", "C", YeniFoto(4095)) & ";" & Satir("d", "D", YeniFoto()))
        Assert.Equal("False,False,False,True", String.Join(",", liste.Select(Function(k) k.HasPhoto)))
        ' A photo once found shared stays blanked in later single-profile loads.
        Assert.False(SohbetKullaniciRehberServisi.ProfilYanitiniCoz(ProfilYaniti("a", Convert.ToBase64String(ortak))).HasPhoto)
    End Sub

    <Fact>
    Public Sub ProfilYanitiAlanlariVerir()
        Dim foto = YeniFoto()
        Dim p = SohbetKullaniciRehberServisi.ProfilYanitiniCoz(ProfilYaniti("ali", Convert.ToBase64String(foto)))
        Assert.Equal("ali|Ali Veli|IT|ali@ornek.com|Uzman|Açıklama", String.Join("|", p.Code, p.DisplayName, p.Department, p.Email, p.JobTitle, p.Description))
        Assert.True(foto.SequenceEqual(p.Photo))
        ' A photo field that is not valid Base64 gives a profile without a photo rather than an
        ' exception.
        Assert.False(SohbetKullaniciRehberServisi.ProfilYanitiniCoz(ProfilYaniti("ali", "!!!")).HasPhoto)
    End Sub

    <Theory>
    <InlineData("USER_PROFILE_NOT_FOUND|ali", Nothing)>
    <InlineData("USER_PROFILE|a|b", GetType(InvalidDataException))>
    <InlineData("ERROR|Yetki yok", GetType(InvalidOperationException))>
    Public Sub BulunamayanEksikVeHataliProfil(yanit As String, hataTuru As Type)
        ' Not-found gives Nothing, a short USER_PROFILE gives InvalidDataException, and ERROR
        ' gives InvalidOperationException.
        If hataTuru Is Nothing Then
            Assert.Null(SohbetKullaniciRehberServisi.ProfilYanitiniCoz(yanit))
        Else
            Assert.Throws(hataTuru, Sub() SohbetKullaniciRehberServisi.ProfilYanitiniCoz(yanit))
        End If
    End Sub

    <Theory>
    <InlineData("", "IT", "u01  ·  IT")>
    <InlineData("Ali", "", "Ali")>
    Public Sub UyeSecimEtiketiAdVeBirimdenOlusur(ad As String, birim As String, beklenen As String)
        ' With no name, the label joins the code and the department. With no department, the name
        ' stands alone.
        Dim oge As New KullaniciSecimOgesi With {.Code = "u01", .DisplayName = ad, .Department = birim}
        Assert.Equal(beklenen, oge.ToString())
    End Sub
End Class
