' Orders chat codes by latest activity, using the two dictionaries handed in by reference, so
' every change here is also seen by their owner. EtkinlikKaydet accepts only newer events and
' re-sorts at once. SunucuListesiniBaslat followed by SunucuEtkinligiEkle calls bulk-replaces the
' data without sorting, so SiralamayiYenile must run afterwards. OncelikHaritasiOlustur turns the
' current order into rank numbers.
Imports System
Imports System.Collections.Generic

Friend NotInheritable Class SohbetSiralamasiServisi
    Private ReadOnly etkinlikZamanlari As Dictionary(Of String, Date)
    Private ReadOnly etkinlikMesajKimlikleri As Dictionary(Of String, Integer)
    Private ReadOnly siraliKodlar As New List(Of String)()

    Public Sub New(zamanlar As Dictionary(Of String, Date), mesajKimlikleri As Dictionary(Of String, Integer))
        If zamanlar Is Nothing Then Throw New ArgumentNullException(NameOf(zamanlar))
        If mesajKimlikleri Is Nothing Then Throw New ArgumentNullException(NameOf(mesajKimlikleri))

        etkinlikZamanlari = zamanlar
        etkinlikMesajKimlikleri = mesajKimlikleri
    End Sub

    Public ReadOnly Property SiraliSohbetKodlari As IList(Of String)
        Get
            ' The wrapper is live, so callers see every later refresh without asking again.
            Return siraliKodlar.AsReadOnly()
        End Get
    End Property

    Public Function EtkinlikKaydet(sohbetKodu As String, Optional etkinlikZamani As Date? = Nothing, Optional mesajKimligi As Integer = 0) As Boolean
        Dim kod = (If(sohbetKodu, String.Empty)).Trim()
        If kod.Length = 0 Then Return False

        Dim zaman = If(etkinlikZamani, Date.Now)

        Dim mevcutZaman As Date
        Dim mevcutMesajKimligi As Integer
        etkinlikMesajKimlikleri.TryGetValue(kod, mevcutMesajKimligi)

        If etkinlikZamanlari.TryGetValue(kod, mevcutZaman) Then
            ' Rejects older events, and same-time events whose id is not higher, with a missing id
            ' counted as 0. For example, with 10:00 and id 5 stored, 10:00 with id 5 gives False,
            ' 10:00 with id 6 gives True, and 09:59 with id 99 gives False.
            If zaman < mevcutZaman OrElse (zaman = mevcutZaman AndAlso mesajKimligi <= mevcutMesajKimligi) Then Return False
        End If
        etkinlikZamanlari(kod) = zaman
        etkinlikMesajKimlikleri(kod) = mesajKimligi

        SiralamayiYenile()
        Return True
    End Function

    Public Sub SunucuListesiniBaslat()
        ' This empties the caller's shared dictionaries too, not just local copies.
        etkinlikZamanlari.Clear()
        etkinlikMesajKimlikleri.Clear()
        siraliKodlar.Clear()
    End Sub

    Public Sub SunucuEtkinligiEkle(sohbetKodu As String, etkinlikZamani As Date, mesajKimligi As Integer)
        Dim kod = (If(sohbetKodu, String.Empty)).Trim()
        If kod.Length = 0 Then Return

        ' Overwrites without the newer-than check and without re-sorting.
        etkinlikZamanlari(kod) = etkinlikZamani
        etkinlikMesajKimlikleri(kod) = mesajKimligi
    End Sub

    Public Sub SiralamayiYenile()
        siraliKodlar.Clear()
        ' Sorts newest time first, then higher message id (0 when absent), then code
        ' alphabetically ignoring case.
        siraliKodlar.AddRange(etkinlikZamanlari.
            OrderByDescending(Function(cift) cift.Value).
            ThenByDescending(Function(cift)
                Dim mesajKimligi As Integer
                etkinlikMesajKimlikleri.TryGetValue(cift.Key, mesajKimligi)
                Return mesajKimligi
            End Function).
            ThenBy(Function(cift) cift.Key, StringComparer.OrdinalIgnoreCase).
            Select(Function(cift) cift.Key))
    End Sub

    Public Function OncelikHaritasiOlustur() As Dictionary(Of String, Integer)
        ' Rank 0 is the most recent chat, and ranks reflect the last SiralamayiYenile or
        ' EtkinlikKaydet.
        Return siraliKodlar.
            Select(Function(kod, sira) New With {.Kod = kod, .Sira = sira}).
            ToDictionary(Function(kayit) kayit.Kod, Function(kayit) kayit.Sira, StringComparer.OrdinalIgnoreCase)
    End Function
End Class
