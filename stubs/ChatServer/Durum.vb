' Replacement chat server for the EvraVik client (written from the client's code, since the real
' server cannot be had). This file: the in-memory records (messages, groups, polls, scheduled
' messages) and the wire helpers they share.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Friend Module Kodlama
    Friend ReadOnly UTF8Yaz As New UTF8Encoding(False)

    Friend Function B64(metin As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(If(metin, String.Empty)))
    End Function

    ''' <summary>Invalid Base64 gives "", as in the client.</summary>
    Friend Function B64Coz(deger As String) As String
        Try
            Return Encoding.UTF8.GetString(Convert.FromBase64String(If(deger, String.Empty)))
        Catch ex As FormatException
            Return String.Empty
        End Try
    End Function

    ''' <summary>Raw text fields are split on '|' by the client, so a '|' in them is shown as '¦'.</summary>
    Friend Function Alan(metin As String) As String
        Return If(metin, String.Empty).Replace("|"c, "¦"c)
    End Function

    ''' <summary>ISO local time parses in every culture (the client uses DateTime.TryParse).</summary>
    Friend Function TarihMetni(tarih As DateTime) As String
        Return tarih.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    Friend Function Ayni(a As String, b As String) As Boolean
        Return String.Equals(a, b, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function Ozet(veri As Byte()) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(veri)).Replace("-", String.Empty)
        End Using
    End Function

    ''' <summary>Reads up to LF (CR dropped); Nothing at end of stream.</summary>
    Friend Function SatirOku(akis As Stream) As String
        Dim tampon As New MemoryStream()
        Do
            Dim b = akis.ReadByte()
            If b < 0 AndAlso tampon.Length = 0 Then Return Nothing
            If b < 0 OrElse b = 10 Then Exit Do
            tampon.WriteByte(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(tampon.ToArray()).TrimEnd(ChrW(13))
    End Function

    Friend Function TamOku(akis As Stream, boyut As Integer) As Byte()
        Dim veri(boyut - 1) As Byte
        Dim okunan = 0
        While okunan < boyut
            Dim n = akis.Read(veri, okunan, boyut - okunan)
            If n <= 0 Then Throw New EndOfStreamException("Aktarım tamamlanmadan bağlantı kapandı.")
            okunan += n
        End While
        Return veri
    End Function

    Friend Sub SatirYaz(akis As Stream, satir As String)
        Dim veri = UTF8Yaz.GetBytes(satir & vbLf)
        akis.Write(veri, 0, veri.Length)
    End Sub
End Module

Friend NotInheritable Class Mesaj
    Public Id As Integer
    Public Gonderen As String
    Public Alici As String
    Public Metin As String
    Public Tarih As DateTime
    Public Tip As String
    Public YanitId As Integer
    Public Silindi As Boolean
    Public Duzenlendi As Boolean
    Public DuzenlenmisMetin As String = String.Empty
    Public Sabit As Boolean
    Public Dosya As Byte()
    Public DosyaHash As String
    Public ReadOnly Teslim As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Okuma As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)

    Public Function GrupMu() As Boolean
        Return Alici.StartsWith("GRP_", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Conversation key as the given user sees it: the group, or the other party.</summary>
    Public Function Anahtar(kod As String) As String
        Return If(GrupMu() OrElse Ayni(Gonderen, kod), Alici, Gonderen)
    End Function

    Public Function DosyaYolu() As String
        Return If(Tip = "file" AndAlso Not Silindi, "dosyalar/" & Id.ToString() & "/" & Alan(Metin), String.Empty)
    End Function

    ''' <summary>
    ''' id|sender|recipient|text|date|deleted|edited|editedText|read|readDate|readers|type|filePath|META|replyId|PIN|pinned,
    ''' "read" from the viewer's side: for the sender, read by anyone; for others, read by them. A
    ''' line with a line break goes inside MESSAGE_B64.
    ''' </summary>
    Public Function Satir(izleyen As String) As String
        Dim okunma As DateTime? = Nothing
        If Ayni(izleyen, Gonderen) Then
            If Okuma.Count > 0 Then okunma = Okuma.Values.Min()
        ElseIf Okuma.ContainsKey(izleyen) Then
            okunma = Okuma(izleyen)
        End If
        Dim cikti = String.Join("|", Id, Gonderen, Alici, Alan(If(Silindi, "Bu mesaj silindi.", Metin)), TarihMetni(Tarih),
            Silindi, Duzenlendi AndAlso Not Silindi, If(Silindi, String.Empty, Alan(DuzenlenmisMetin)), okunma.HasValue,
            If(okunma.HasValue, TarihMetni(okunma.Value), String.Empty), String.Join(",", Okuma.Keys),
            If(Silindi AndAlso Tip = "file", "text", Tip), DosyaYolu(), "META", YanitId, "PIN", Sabit)
        Return If(cikti.IndexOfAny(New Char() {ChrW(13), ChrW(10)}) >= 0, "MESSAGE_B64|" & B64(cikti), cikti)
    End Function
End Class

Friend NotInheritable Class Grup
    Public Id As String
    Public Ad As String
    Public Kurucu As String
    Public Olusturma As DateTime
    Public Duyuru As Boolean
    Public YalnizcaYonetici As Boolean
    Public Fotograf As Byte() = New Byte() {}
    ''' <summary>Member code → KURUCU, YONETICI or UYE.</summary>
    Public ReadOnly Roller As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Function YoneticiMi(kod As String) As Boolean
        Dim rol As String = Nothing
        Return Roller.TryGetValue(kod, rol) AndAlso rol <> "UYE"
    End Function

    Public Function YazabilirMi(kod As String) As Boolean
        Return Roller.ContainsKey(kod) AndAlso (Not YalnizcaYonetici OrElse YoneticiMi(kod))
    End Function

    ''' <summary>GROUP_CREATED|gid|name|creator|createdDate|members|adminOnly|roles|photo|type.</summary>
    Public Function Satir() As String
        Return String.Join("|", "GROUP_CREATED", Id, Ad, Kurucu, TarihMetni(Olusturma), String.Join(",", Roller.Keys), YalnizcaYonetici,
            String.Join(",", Roller.Select(Function(r) r.Key & ":" & r.Value)), Convert.ToBase64String(Fotograf), If(Duyuru, "DUYURU", "SOHBET"))
    End Function
End Class

Friend NotInheritable Class Anket
    Public Id As Integer
    Public MesajId As Integer
    Public Olusturan As String
    Public Soru As String
    Public Coklu As Boolean
    Public Anonim As Boolean
    Public Kapali As Boolean
    ''' <summary>Option id = position + 1.</summary>
    Public Secenekler As List(Of String)
    Public ReadOnly Oylar As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' POLL_STATE_B64|msgId|pollId|b64(creator)|b64(question)|multi|anonymous|closed|total|options; an
    ''' option is id,b64(text),votes,selectedByViewer,b64(voter codes, comma-separated; empty when anonymous).
    ''' </summary>
    Public Function DurumSatiri(izleyen As String) As String
        Dim satirlar = Secenekler.Select(
            Function(metin, i)
                Dim oyVerenler = Oylar.Where(Function(o) o.Value.Contains(i + 1)).Select(Function(o) o.Key).ToList()
                Dim secti = Oylar.ContainsKey(izleyen) AndAlso Oylar(izleyen).Contains(i + 1)
                Return String.Join(",", i + 1, B64(metin), oyVerenler.Count, secti, If(Anonim, String.Empty, B64(String.Join(",", oyVerenler))))
            End Function)
        Return String.Join("|", "POLL_STATE_B64", MesajId, Id, B64(Olusturan), B64(Soru), Coklu, Anonim, Kapali,
            Oylar.Values.Sum(Function(o) o.Count), String.Join(";", satirlar))
    End Function
End Class

Friend NotInheritable Class PlanliMesaj
    Public Gonderen As String
    Public Hedef As String
    Public Metin As String
    Public YanitId As Integer
    Public ZamanUtc As DateTime
End Class
