Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>
''' Starts the replacement chat server of stubs/ChatServer in-process on the configured port
''' (App.config) for each test; classes using it share one collection so they never overlap.
''' </summary>
Public MustInherit Class ChatServerTestTabani
    Implements IDisposable

    Private Shared ReadOnly KullaniciDosyasi As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "kullanicilar.txt")
    Private ReadOnly sunucu As New ChatServer.Sunucu()

    Protected Sub New()
        sunucu.Start(SohbetSunucuBaglantisi.Port, KullaniciDosyasi)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sunucu.Stop()
    End Sub

    ''' <summary>The user's password, as stubs/ChatServer/kullanicilar.txt gives it (code|password|…).</summary>
    Friend Shared Function Sifre(kod As String) As String
        Return File.ReadLines(KullaniciDosyasi).Select(Function(satir) satir.Split("|"c)).First(Function(alanlar) alanlar(0) = kod)(1)
    End Function

    Friend Shared Function GirisYapAsync(kod As String) As Task(Of KimlikDogrulamaSonucu)
        Return SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync(kod, Sifre(kod))
    End Function

    ''' <summary>
    ''' Runs a chat window's code with no synchronization context: Mono posts every Windows Forms
    ''' continuation to the thread that first made a control, which in a test run may be any
    ''' thread, so the window's awaits finish on the thread pool instead.
    ''' </summary>
    Friend Shared Sub BaglamsizCalistir(islem As Action)
        Dim onceki = SynchronizationContext.Current
        WindowsFormsSynchronizationContext.AutoInstall = False
        SynchronizationContext.SetSynchronizationContext(Nothing)
        Try
            islem()
        Finally
            WindowsFormsSynchronizationContext.AutoInstall = True
            SynchronizationContext.SetSynchronizationContext(onceki)
        End Try
    End Sub

    ''' <summary>Signs in and opens a main session; the burst is read up to INITIAL_ROSTER_END.</summary>
    Friend Shared Async Function AcAsync(kod As String) As Task(Of DenemeOturumu)
        Dim giris = Await GirisYapAsync(kod)
        Dim oturum As New DenemeOturumu(giris.KullaniciKodu, giris.OturumAnahtari)
        oturum.Bekle("INITIAL_ROSTER_END")
        Return oturum
    End Function
End Class

''' <summary>A main session opened by the client's SohbetBaglantiServisi.</summary>
Friend NotInheritable Class DenemeOturumu
    Implements IDisposable

    Public ReadOnly Anahtar As String
    Private ReadOnly baglanti As SohbetAktarimBaglantisi

    Public Sub New(kod As String, anahtar As String)
        Me.Anahtar = anahtar
        baglanti = SohbetBaglantiServisi.OpenAuthenticated(kod, anahtar, 2, Guid.NewGuid().ToString("N"))
    End Sub

    Public Sub Yaz(satir As String)
        baglanti.Writer.WriteLine(satir)
    End Sub

    ''' <summary>Reads up to the first line that starts with onEk, pumping the UI thread meanwhile.</summary>
    Public Function Bekle(onEk As String) As String
        Do
            Dim satir = baglanti.Reader.ReadLineAsync()
            FrmChatDispatchTests.Bekle(Function() satir.IsCompleted)
            If satir.Result Is Nothing Then Throw New IOException(onEk & " gelmedi, bağlantı kapandı")
            If satir.Result.StartsWith(onEk, StringComparison.Ordinal) Then Return satir.Result
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        baglanti.Client.Close()
    End Sub
End Class

''' <summary>The client's own sign-in, directory, file and photo code against the replacement server.</summary>
<Collection("SohbetSunucusu")>
Public Class ChatServerOturumTests
    Inherits ChatServerTestTabani

    <Fact>
    Public Async Function GirisRehberVeProfilKullaniciDosyasindanGelir() As Task
        Dim giris = Await GirisYapAsync("mkaya")
        Assert.True(giris.Basarili)
        Assert.Equal("Mehmet Kaya", giris.GorunenAd)
        Assert.Equal("mehmet.kaya@firma.example", giris.MevcutProfil.Email)
        Dim rehber = Await SohbetKullaniciRehberServisi.RehberiYukleAsync(giris.OturumAnahtari)
        Assert.Contains(rehber, Function(k) k.Code = "zdemir" AndAlso k.Department = "İnsan Kaynakları")
        Assert.Equal("İK Uzmanı", (Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(giris.OturumAnahtari, "zdemir")).JobTitle)
        Assert.Null(Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(giris.OturumAnahtari, "yok"))
    End Function

    <Fact>
    Public Async Function YanlisSifreVeGecersizAnahtarReddedilir() As Task
        Assert.Equal("Kullanıcı kodu veya şifre hatalı.", (Await SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync("mkaya", "yanlis")).HataMesaji)
        Dim hata = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() SohbetKullaniciRehberServisi.RehberiYukleAsync("gecersiz"))
        Assert.StartsWith("Oturum geçersiz", hata.Message)
    End Function

    ''' <summary>The chat window uploads a file to its open conversation; the recipient downloads it.</summary>
    <Fact>
    Public Sub DosyaGonderVeIndir()
        Environment.SetEnvironmentVariable("OBREDEX_UI_PREVIEW", "1")
        Dim giris = GirisYapAsync("ayilmaz").Result
        Dim alici = GirisYapAsync("mkaya").Result
        Dim yol = Path.GetTempFileName()
        File.WriteAllText(yol, String.Concat(Enumerable.Repeat("Fatura satırı" & vbLf, 500)))
        BaglamsizCalistir(
            Sub()
                Using form As New FrmChat(giris.KullaniciKodu, giris.OturumAnahtari, giris.GorunenAd, Nothing, Nothing, False)
                    GetType(FrmChat).GetField("aktifsohbetkullanicisi", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(form, "mkaya")
                    Dim gorev = CType(GetType(FrmChat).GetMethod("DosyaGonder", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form, {yol, CancellationToken.None}), Task(Of Boolean))
                    FrmChatDispatchTests.Bekle(Function() gorev.IsCompleted)
                    Assert.True(gorev.Result)
                End Using
            End Sub)
        Using hedef As New MemoryStream()
            DosyaAktarimServisi.AkisaIndir(alici.OturumAnahtari, 1, Nothing, hedef, 0)
            Assert.Equal(File.ReadAllBytes(yol), hedef.ToArray())
        End Using
        File.Delete(yol)
    End Sub

    <Fact>
    Public Async Function ProfilVeGrupFotografi() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            Dim foto = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray()
            Await SohbetKullaniciRehberServisi.ProfilFotografiYukleAsync(m.Anahtar, foto)
            Assert.Equal(foto, (Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(a.Anahtar, "mkaya")).Photo)
            a.Yaz("CREATE_GROUP|Tasarım|mkaya")
            m.Bekle("GROUP_CREATED|")
            Dim dosya As New FileInfo(Path.GetTempFileName())
            File.WriteAllBytes(dosya.FullName, foto)
            ' The server's refusal reaches the caller with its own text.
            Dim hata = Assert.Throws(Of InvalidOperationException)(Sub() Call New GrupFotoServisi(m.Anahtar).PreparePhoto("GRP_1", dosya))
            Assert.StartsWith("Grup fotoğrafını yalnızca", hata.Message)
            Call New GrupFotoServisi(a.Anahtar).PreparePhoto("GRP_1", dosya)
            Assert.Equal("GROUP_PHOTO_CHANGED|GRP_1|" & Convert.ToBase64String(foto), m.Bekle("GROUP_PHOTO_CHANGED|"))
            dosya.Delete()
        End Using
    End Function

    ''' <summary>A host program's calls, as examples/HostOrnegi makes them.</summary>
    <Fact>
    Public Sub HostCagrilari_PencereyiAcarVeOturumuKapatir()
        Environment.SetEnvironmentVariable("OBREDEX_UI_PREVIEW", Nothing)
        Using a = AcAsync("ayilmaz").Result
            Dim giris = GirisYapAsync("mkaya").Result
            BaglamsizCalistir(
                Sub()
                    Dim sohbet As New FrmChat(giris.KullaniciKodu, giris.OturumAnahtari, giris.GorunenAd, Nothing, Nothing, False)
                    sohbet.ArkaPlandaBaslat()
                    sohbet.SohbetEkraniniAc()
                    Assert.True(sohbet.Visible)
                    a.Bekle("STATUS|mkaya|CEVRIMICI")
                    ' The window takes its connection once Load's connect step has finished.
                    Dim baglanti = GetType(FrmChat).GetField("writer", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                    FrmChatDispatchTests.Bekle(Function() baglanti.GetValue(sohbet) IsNot Nothing)

                    sohbet.EntegrasyonOturumunuKapat()
                    Assert.True(sohbet.IsDisposed)
                    a.Bekle("STATUS|mkaya|CEVRIMDISI")
                End Sub)
        End Using
    End Sub
End Class
