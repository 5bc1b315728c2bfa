''' <summary>
''' Builds and parses the pipe-delimited text commands for polls. Shared functions turn creation
''' data, vote selections, close requests and state requests into command strings, and turn a
''' POLL_STATE_B64 reply back into an AnketDurumu with its option rows. Free-text fields go through
''' SohbetProtokolCozumleyicisi.EncodeField when sent and DecodeField when read.
''' AnketOyIstegiEventArgs carries a message id and its chosen option ids as an event payload.
''' </summary>
Friend NotInheritable Class AnketOlusturmaBilgisi
    Public Property Soru As String
    Public Property CokluSecim As Boolean
    Public Property Anonim As Boolean
    Public Property Secenekler As New List(Of String)
End Class

Friend NotInheritable Class AnketSecenekDurumu
    Public Property SecenekId As Integer
    Public Property Metin As String
    Public Property OySayisi As Integer
    Public Property KullaniciSecti As Boolean
End Class

Friend NotInheritable Class AnketDurumu
    Public Property MesajId As Integer
    Public Property AnketId As Integer
    Public Property Olusturan As String
    Public Property Soru As String
    Public Property CokluSecim As Boolean
    Public Property Anonim As Boolean
    Public Property Kapali As Boolean
    Public Property ToplamOy As Integer
    Public Property Secenekler As New List(Of AnketSecenekDurumu)
End Class

Friend NotInheritable Class AnketOyIstegiEventArgs
    Inherits EventArgs

    Public Sub New(messageId As Integer, optionIds As IEnumerable(Of Integer))
        MesajId = messageId
        ' The ids are copied into a list the object owns, and a Nothing sequence gives an empty
        ' list rather than a null property.
        SecenekIdleri = New List(Of Integer)(If(optionIds, New Integer() {}))
    End Sub

    Public ReadOnly Property MesajId As Integer
    Public ReadOnly Property SecenekIdleri As List(Of Integer)
End Class

Friend NotInheritable Class AnketProtokolServisi
    Private Sub New()
    End Sub

    Public Shared Function OlusturmaKomutuOlustur(hedef As String, bilgi As AnketOlusturmaBilgisi) As String
        If bilgi Is Nothing Then Throw New ArgumentNullException(NameOf(bilgi))

        ' Field order is fixed: command, trimmed target, encoded question, then the two flags as
        ' "True"/"False". For example, target " genel " with multi-choice on and anonymity off
        ' gives CREATE_POLL_B64|genel|<question>|True|False.
        Dim parcalar As New List(Of String) From {
            "CREATE_POLL_B64",
            If(hedef, String.Empty).Trim(),
            SohbetProtokolCozumleyicisi.EncodeField(If(bilgi.Soru, String.Empty).Trim()),
            bilgi.CokluSecim.ToString(),
            bilgi.Anonim.ToString()
        }

        ' Blank options are dropped and the rest are trimmed and encoded, so {"A", " ", "B"}
        ' appends two fields; the option count is implied only by the field count.
        parcalar.AddRange((From secenek In bilgi.Secenekler
                           Where Not String.IsNullOrWhiteSpace(secenek)
                           Select SohbetProtokolCozumleyicisi.EncodeField(secenek.Trim())))

        Return String.Join("|", parcalar)
    End Function

    Public Shared Function OyKomutuOlustur(mesajId As Integer, secenekIdleri As IEnumerable(Of Integer)) As String
        ' Ids of zero or below and repeats are removed, so {3, 0, 3, 5} for message 7 gives
        ' POLL_VOTE|7|3,5. An empty or Nothing selection gives POLL_VOTE|7| with an empty list.
        Dim ids = From id In If(secenekIdleri, Enumerable.Empty(Of Integer)())
                  Where id > 0
                  Distinct
        Return $"POLL_VOTE|{mesajId}|{String.Join(",", ids)}"
    End Function

    Public Shared Function KapatmaKomutuOlustur(mesajId As Integer) As String
        Return $"POLL_CLOSE|{mesajId}"
    End Function

    Public Shared Function DurumIstemeKomutuOlustur(mesajId As Integer) As String
        Return $"GET_POLL|{mesajId}"
    End Function

    Public Shared Function DurumPaketiniCoz(paket As String) As AnketDurumu
        If String.IsNullOrWhiteSpace(paket) OrElse
           Not paket.StartsWith("POLL_STATE_B64|", StringComparison.Ordinal) Then
            Return Nothing
        End If

        Dim parts = paket.Split("|"c)
        ' Ten fields are needed: prefix, message id, poll id, creator, question, three flags,
        ' total votes and the option list; any further fields are ignored.
        If parts.Length < 10 Then Return Nothing

        Dim mesajId As Integer
        Dim anketId As Integer
        If Not Integer.TryParse(parts(1), mesajId) OrElse
           Not Integer.TryParse(parts(2), anketId) Then
            Return Nothing
        End If

        Dim coklu As Boolean
        Dim anonim As Boolean
        Dim kapali As Boolean
        Dim toplamOy As Integer
        ' Only the two ids are mandatory. An unparsable flag stays False, and an unparsable total
        ' stays 0 and is clamped below.
        Boolean.TryParse(parts(5), coklu)
        Boolean.TryParse(parts(6), anonim)
        Boolean.TryParse(parts(7), kapali)
        Integer.TryParse(parts(8), toplamOy)

        Dim durum As New AnketDurumu With {
            .MesajId = mesajId,
            .AnketId = anketId,
            .Olusturan = SohbetProtokolCozumleyicisi.DecodeField(parts(3)),
            .Soru = SohbetProtokolCozumleyicisi.DecodeField(parts(4)),
            .CokluSecim = coklu,
            .Anonim = anonim,
            .Kapali = kapali,
            .ToplamOy = Math.Max(0, toplamOy)
        }

        Dim secenekPaketi = parts(9)
        If String.IsNullOrWhiteSpace(secenekPaketi) Then Return durum

        ' Options are separated by ';' and each holds id, encoded text, vote count and the
        ' caller's selection flag separated by ','. For example, "2,<text>,5,True" becomes option
        ' 2 with 5 votes, selected. Entries with fewer than four parts or a non-numeric id are
        ' skipped.
        For Each item In secenekPaketi.Split(";"c)
            If String.IsNullOrWhiteSpace(item) Then Continue For
            Dim ayrik = item.Split(","c)
            If ayrik.Length < 4 Then Continue For

            Dim secenekId As Integer
            If Not Integer.TryParse(ayrik(0), secenekId) Then Continue For
            Dim oySayisi As Integer
            Integer.TryParse(ayrik(2), oySayisi)
            Dim seciliMi As Boolean
            Boolean.TryParse(ayrik(3), seciliMi)

            durum.Secenekler.Add(New AnketSecenekDurumu With {
                .SecenekId = secenekId,
                .Metin = SohbetProtokolCozumleyicisi.DecodeField(ayrik(1)),
                .OySayisi = Math.Max(0, oySayisi),
                .KullaniciSecti = seciliMi
            })
        Next

        Return durum
    End Function
End Class
