Imports System.IO
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' Starts the replacement chat server of stubs/ChatServer in-process on the configured port
''' (App.config) for each test; classes using it share one collection so they never overlap.
''' </summary>
Public MustInherit Class ChatServerTestTabani
    Implements IDisposable

    Private ReadOnly sunucu As New ChatServer.Sunucu()
    Private Shared ReadOnly sifreler As New Dictionary(Of String, String) From {{"ayilmaz", "Ayse.2024"}, {"mkaya", "Mehmet.2024"}, {"zdemir", "Zeynep.2024"}}

    Protected Sub New()
        sunucu.Start(SohbetSunucuBaglantisi.Port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "kullanicilar.txt"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sunucu.Stop()
    End Sub

    Friend Shared Function B64(metin As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(metin))
    End Function

    ''' <summary>Signs in and opens a main session; the burst is read up to INITIAL_ROSTER_END.</summary>
    Friend Shared Async Function AcAsync(kod As String) As Task(Of DenemeOturumu)
        Dim giris = Await SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync(kod, sifreler(kod))
        Dim oturum As New DenemeOturumu(giris.KullaniciKodu, giris.OturumAnahtari)
        oturum.Bekle("INITIAL_ROSTER_END")
        Return oturum
    End Function
End Class

''' <summary>A main session opened by the client's SohbetBaglantiServisi.</summary>
Friend NotInheritable Class DenemeOturumu
    Implements IDisposable

    Public ReadOnly Kod As String
    Public ReadOnly Anahtar As String
    Private ReadOnly baglanti As SohbetAktarimBaglantisi
    ''' <summary>The lines the last Bekle passed over.</summary>
    Public Oncekiler As New List(Of String)

    Public Sub New(kod As String, anahtar As String)
        Me.Kod = kod
        Me.Anahtar = anahtar
        baglanti = SohbetBaglantiServisi.OpenAuthenticated(kod, anahtar, 2, Guid.NewGuid().ToString("N"))
    End Sub

    Public Sub Yaz(satir As String)
        baglanti.Writer.WriteLine(satir)
    End Sub

    ''' <summary>Sends a text the way the client's outbox builds it; returns the line.</summary>
    Public Function MesajYaz(alici As String, metin As String) As String
        Dim komut = New GidenMesajKuyrukServisi(Kod).BuildSendCommand(MesajGonderimDenetleyicisi.BekleyenMesajOlustur(alici, metin, Nothing))
        Yaz(komut)
        Return komut
    End Function

    Public Function Bekle(onEk As String) As String
        Oncekiler = New List(Of String)
        Do
            Dim satir = baglanti.Reader.ReadLineAsync()
            If Not satir.Wait(5000) OrElse satir.Result Is Nothing Then Throw New TimeoutException(onEk & " gelmedi: " & String.Join(" / ", Oncekiler))
            If satir.Result.StartsWith(onEk, StringComparison.Ordinal) Then Return satir.Result
            Oncekiler.Add(satir.Result)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        baglanti.Client.Close()
    End Sub
End Class

<Collection("SohbetSunucusu")>
Public Class ChatServerOturumTests
    Inherits ChatServerTestTabani

    <Fact>
    Public Async Function GirisRehberVeProfilKullaniciDosyasindanGelir() As Task
        Dim giris = Await SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync("mkaya", "Mehmet.2024")
        Assert.True(giris.Basarili)
        Assert.Equal("Mehmet Kaya", giris.GorunenAd)
        Assert.Equal("mehmet.kaya@firma.example", giris.MevcutProfil.Email)
        Dim rehber = Await SohbetKullaniciRehberServisi.RehberiYukleAsync(giris.OturumAnahtari)
        Assert.Contains(rehber, Function(k) k.Code = "zdemir" AndAlso k.Department = "İnsan Kaynakları")
        Assert.Equal("İK Uzmanı", (Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(giris.OturumAnahtari, "zdemir")).JobTitle)
        Assert.Null(Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(giris.OturumAnahtari, "yok"))
    End Function

    <Fact>
    Public Async Function YanlisSifreGecersizAnahtarVeBaskaProtokolReddedilir() As Task
        Assert.Equal("Kullanıcı kodu veya şifre hatalı.", (Await SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync("mkaya", "yanlis")).HataMesaji)
        Dim hata = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() SohbetKullaniciRehberServisi.RehberiYukleAsync("gecersiz"))
        Assert.StartsWith("Oturum geçersiz", hata.Message)
        Assert.StartsWith("ERROR|Oturum geçersiz", SohbetBaglantiServisi.OpenAuthenticated("mkaya", "gecersiz", 2, "x").Reader.ReadLine())
        Dim giris = Await SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync("mkaya", "Mehmet.2024")
        Assert.Equal("PROTOCOL_UNSUPPORTED|2", SohbetBaglantiServisi.OpenAuthenticated("mkaya", giris.OturumAnahtari, 3, "x").Reader.ReadLine())
    End Function

    <Fact>
    Public Async Function BaglantiPaketiDurumVeYazmaBildirimi() As Task
        Using a = Await AcAsync("ayilmaz")
            Dim paket = a.Oncekiler
            Assert.Equal("PROTOCOL_OK|2", paket(0))
            Assert.Equal(6, SohbetKullaniciRehberServisi.RehberYanitiniCoz(paket.First(Function(s) s.StartsWith("REGISTERED_USERS_V2|"))).Count)
            Assert.Contains("STATUS|mkaya|CEVRIMDISI||", paket)
            Assert.Contains("ADMIN_ACCESS|True", paket)
            Assert.Equal({"UNREAD_COUNTS|", "HISTORY_END"}, paket.Skip(paket.Count - 2))
            Using m = Await AcAsync("mkaya")
                Assert.Contains("ADMIN_ACCESS|False", m.Oncekiler)
                Assert.Equal("STATUS|mkaya|CEVRIMICI||", a.Bekle("STATUS|mkaya|"))
                m.Yaz("SET_STATUS|MESGUL|")
                Assert.StartsWith("STATUS|mkaya|MESGUL||", a.Bekle("STATUS|mkaya|"))
                m.Yaz("TYPING|mkaya|ayilmaz")
                Assert.Equal("TYPING|mkaya|ayilmaz", a.Bekle("TYPING|"))
            End Using
            Assert.StartsWith("STATUS|mkaya|CEVRIMDISI||", a.Bekle("STATUS|mkaya|"))
        End Using
    End Function

    <Fact>
    Public Async Function OturumSunucuYenidenBaslayincaGecerliKalir() As Task
        Dim giris = Await SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync("mkaya", "Mehmet.2024")
        Dispose()
        Dim yeni As New ChatServer.Sunucu()
        yeni.Start(SohbetSunucuBaglantisi.Port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "kullanicilar.txt"))
        Try
            Assert.Equal("PROTOCOL_OK|2", SohbetBaglantiServisi.OpenAuthenticated("mkaya", giris.OturumAnahtari, 2, "x").Reader.ReadLine())
        Finally
            yeni.Stop()
        End Try
    End Function

    <Fact>
    Public Async Function MesajOnayTeslimVeAyniIstegeTekMesaj() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            Dim komut = a.MesajYaz("mkaya", "Toplantı saat 14:00")
            Assert.Equal("SEND_ACK|" & komut.Split("|"c)(1), a.Bekle("SEND_ACK|"))
            Assert.StartsWith("1|ayilmaz|mkaya|Toplantı saat 14:00|", m.Bekle("1|"))
            Assert.Equal("UNREAD_COUNTS|" & B64("ayilmaz") & ",1", m.Bekle("UNREAD_COUNTS|"))
            a.Bekle("1|ayilmaz|mkaya|")
            a.Bekle("DELIVERY_RECEIPT|1")
            a.Yaz(komut)
            a.Bekle("SEND_ACK|" & komut.Split("|"c)(1))
            a.MesajYaz("yok", "Merhaba")
            Assert.EndsWith("|Alıcı bulunamadı: yok", a.Bekle("SEND_FAILED|"))
            Assert.Empty(a.Oncekiler)
        End Using
    End Function

    <Fact>
    Public Async Function OkunmamisSayisiOkumaBildirimiVeMesajBilgisi() As Task
        Using a = Await AcAsync("ayilmaz")
            a.MesajYaz("mkaya", "Birinci")
            a.MesajYaz("mkaya", "İkinci")
            a.Bekle("2|")
            Using m = Await AcAsync("mkaya")
                Assert.Contains("UNREAD_COUNTS|" & B64("ayilmaz") & ",2", m.Oncekiler)
                a.Bekle("DELIVERY_RECEIPT|2")
                m.Yaz("READ_CONVERSATION|ayilmaz")
                Assert.Equal("UNREAD_COUNTS|", m.Bekle("UNREAD_COUNTS|"))
                Assert.Equal("READ_RECEIPT|1|mkaya", a.Bekle("READ_RECEIPT|"))
                a.Bekle("READ_RECEIPT|2|mkaya")
                a.Yaz("GET_MESSAGE_INFO|2")
                Dim bilgi = a.Bekle("MESSAGE_INFO|").Split("|"c)
                Assert.Equal("False", bilgi(2))
                Assert.Equal(B64("mkaya"), bilgi(4).Split(","c)(0))
                Assert.True(Long.Parse(bilgi(4).Split(","c)(2)) > 0)
                m.Yaz("GET_MESSAGE_INFO|2")
                Assert.StartsWith("MESSAGE_INFO_ERROR|2|", m.Bekle("MESSAGE_INFO_ERROR|"))
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function GecmisSayfalariEnEskiKimlikleIlerler() As Task
        Using a = Await AcAsync("ayilmaz")
            For Each metin In {"Bir", "İki", "Üç"}
                a.MesajYaz("mkaya", metin)
            Next
            a.Bekle("3|")
            Dim sayfalar As New SohbetGecmisDurumServisi(12)
            Dim onceki As Integer
            Assert.True(sayfalar.TryBeginRequest("mkaya", False, 0, Date.UtcNow, onceki))
            a.Yaz(SohbetSecimServisi.GecmisKomutuOlustur("mkaya", onceki, 2))
            Dim son = a.Bekle("HISTORY_PAGE_END|").Split("|"c)
            Assert.Equal("HISTORY_PAGE_BEGIN|mkaya", a.Oncekiler(0))
            Assert.Equal({"2", "3"}, a.Oncekiler.Skip(1).Select(Function(s) s.Split("|"c)(0)))
            Assert.Equal({"True", "2"}, son.Skip(2))
            sayfalar.CompletePage("mkaya", Boolean.Parse(son(2)), Integer.Parse(son(3)), 2, 100)
            Assert.True(sayfalar.TryBeginRequest("mkaya", True, 2, Date.UtcNow, onceki))
            a.Yaz(SohbetSecimServisi.GecmisKomutuOlustur("mkaya", onceki, 2))
            Assert.Equal("HISTORY_PAGE_END|mkaya|False|1", a.Bekle("HISTORY_PAGE_END|"))
            Assert.StartsWith("1|ayilmaz|mkaya|Bir|", a.Oncekiler(1))
        End Using
    End Function

    <Fact>
    Public Async Function DuzenlemeVeSilmeYalnizcaKendiMesajinda() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            a.MesajYaz("mkaya", "Taslak")
            m.Bekle("1|")
            m.Yaz(MesajGonderimDenetleyicisi.SilmeKomutuOlustur(1))
            Assert.StartsWith("ERROR|Yalnızca kendi", m.Bekle("ERROR|"))
            m.Yaz("PIN_MESSAGE|1|True")
            Assert.Equal("PIN_CHANGED|1|True", a.Bekle("PIN_CHANGED|"))
            a.Yaz(MesajGonderimDenetleyicisi.DuzenlemeKomutuOlustur(1, "Son hali"))
            Assert.Equal("EDITED_B64|1|" & B64("Son hali"), m.Bekle("EDITED_B64|"))
            a.Yaz(MesajGonderimDenetleyicisi.SilmeKomutuOlustur(1))
            Assert.Equal("DELETE|1", m.Bekle("DELETE|"))
        End Using
    End Function

    <Fact>
    Public Async Function GecmisSayfasindanSonraSabitlerGelir() As Task
        Using a = Await AcAsync("ayilmaz")
            a.MesajYaz("mkaya", "Gündem")
            a.Bekle("1|")
            a.Yaz("PIN_MESSAGE|1|True")
            a.Bekle("PIN_CHANGED|")
            a.Yaz(SohbetSecimServisi.GecmisKomutuOlustur("mkaya", 0, 20))
            a.Bekle("HISTORY_PAGE_END|")
            Assert.Equal("PIN_CHANGED|1|True", a.Bekle("PIN_CHANGED|"))
        End Using
    End Function

    <Fact>
    Public Async Function TemizlenenSohbetYalnizcaTemizleyenIcinGizlenir() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            a.MesajYaz("mkaya", "Fatura hazır")
            m.Bekle("1|")
            m.Yaz("CLEAR_CONVERSATION|" & B64("ayilmaz"))
            Assert.Equal("CONVERSATION_CLEARED|" & B64("ayilmaz") & "|1", m.Bekle("CONVERSATION_CLEARED|"))
            m.Yaz("SEARCH|" & B64("fatura"))
            m.Bekle("SEARCH_END")
            Assert.Equal("SEARCH_BEGIN", m.Oncekiler.Last())
            a.Yaz("CHAT_SEARCH|mkaya|" & B64("fatura"))
            Dim sonuc = a.Bekle("CHAT_SEARCH_RESULT|").Substring("CHAT_SEARCH_RESULT|".Length)
            Assert.StartsWith("1|ayilmaz|mkaya|Fatura hazır|", Encoding.UTF8.GetString(Convert.FromBase64String(sonuc)))
        End Using
    End Function
End Class
