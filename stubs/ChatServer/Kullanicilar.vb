' Replacement chat server for the EvraVik client (written from the client's code, since the real
' server cannot be had). This file: the users, read from the plain data file shipped beside it.
Imports System.IO
Imports System.Text

Public NotInheritable Class Kullanici
    Public Kod As String
    Public Sifre As String
    Public Ad As String
    Public Departman As String
    Public Unvan As String
    Public Eposta As String
    Public Aciklama As String
    Public Fotograf As Byte() = New Byte() {}
    Public Yonetici As Boolean

    ''' <summary>
    ''' One user a line: kod|şifre|ad|departman|unvan|e-posta|açıklama|fotoğraf dosyası|yönetici.
    ''' Blank lines and lines starting with '#' are skipped; the photo file is relative to the
    ''' users file and may be left empty.
    ''' </summary>
    Public Shared Function DosyadanYukle(yol As String) As List(Of Kullanici)
        Dim klasor = Path.GetDirectoryName(Path.GetFullPath(yol))
        Dim liste As New List(Of Kullanici)
        For Each satir In File.ReadAllLines(yol, Encoding.UTF8)
            If String.IsNullOrWhiteSpace(satir) OrElse satir.TrimStart().StartsWith("#") Then Continue For
            Dim p = satir.Split("|"c)
            Dim kullanici As New Kullanici With {.Kod = p(0).Trim(), .Sifre = p(1), .Ad = p(2).Trim(), .Departman = p(3).Trim(),
                .Unvan = p(4).Trim(), .Eposta = p(5).Trim(), .Aciklama = p(6).Trim()}
            If p(7).Trim().Length > 0 Then kullanici.Fotograf = File.ReadAllBytes(Path.Combine(klasor, p(7).Trim()))
            Boolean.TryParse(p(8).Trim(), kullanici.Yonetici)
            liste.Add(kullanici)
        Next
        Return liste
    End Function

    ''' <summary>A directory row: b64(code),b64(name),b64(department),b64(title),b64raw(photo).</summary>
    Public Function RehberSatiri() As String
        Return String.Join(",", B64(Kod), B64(Ad), B64(Departman), B64(Unvan), Convert.ToBase64String(Fotograf))
    End Function

    ''' <summary>The session token: fixed per user, so the client's reconnect (SESSION) still succeeds after a server restart.</summary>
    Public Function Anahtar() As String
        Return Ozet(Encoding.UTF8.GetBytes(Kod & "|" & Sifre))
    End Function

    Public Function ProfilSatiri() As String
        Return String.Join("|", "USER_PROFILE", B64(Kod), B64(Ad), B64(Departman), B64(Eposta), B64(Unvan), B64(Aciklama), Convert.ToBase64String(Fotograf))
    End Function
End Class
