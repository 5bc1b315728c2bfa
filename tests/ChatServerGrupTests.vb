Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks

<Collection("SohbetSunucusu")>
Public Class ChatServerGrupTests
    Inherits ChatServerTestTabani

    <Fact>
    Public Async Function GrupRolKurallari() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya"), z = Await AcAsync("zdemir")
            a.Yaz("CREATE_GROUP|Satış Ekibi|mkaya")
            Assert.StartsWith("GROUP_CREATED|GRP_1|Satış Ekibi|ayilmaz|", m.Bekle("GROUP_CREATED|"))
            m.Yaz(GrupIslemServisi.UyeEklemeKomutu("GRP_1", "zdemir"))
            Assert.Equal("ERROR|Üye eklemek için grup yöneticisi olmalısınız.", m.Bekle("ERROR|"))
            a.Yaz(GrupIslemServisi.UyeEklemeKomutu("GRP_1", "zdemir"))
            Assert.Equal("MEMBER_ADDED|GRP_1|zdemir", m.Bekle("MEMBER_ADDED|"))
            Assert.Contains("|ayilmaz:KURUCU,mkaya:UYE,zdemir:UYE|", z.Bekle("GROUP_CREATED|"))
            a.Yaz("PROMOTE_ADMIN|GRP_1|mkaya")
            Assert.Equal("GROUP_ROLE_CHANGED|GRP_1|mkaya|YONETICI", z.Bekle("GROUP_ROLE_CHANGED|"))
            m.Yaz(GrupIslemServisi.GrupSilmeKomutu("GRP_1"))
            Assert.Equal("ERROR|Grubu yalnızca kurucusu silebilir.", m.Bekle("ERROR|"))
            m.Yaz(GrupIslemServisi.UyeCikarmaKomutu("GRP_1", "ayilmaz"))
            Assert.Equal("ERROR|Bu üyeyi çıkarma yetkiniz yok.", m.Bekle("ERROR|"))
            m.Yaz(GrupIslemServisi.UyeCikarmaKomutu("GRP_1", "zdemir"))
            z.Bekle("MEMBER_REMOVED|GRP_1|zdemir")
            Assert.Equal("REMOVED_GROUP|GRP_1|" & B64("Satış Ekibi"), z.Bekle("REMOVED_GROUP|"))
            a.Yaz(GrupIslemServisi.GruptanAyrilmaKomutu("GRP_1"))
            Assert.StartsWith("ERROR|Kurucu gruptan ayrılamaz", a.Bekle("ERROR|"))
            a.Yaz(GrupIslemServisi.GrupSilmeKomutu("GRP_1"))
            Assert.Equal("GROUP_DELETED|GRP_1", m.Bekle("GROUP_DELETED|"))
        End Using
    End Function

    <Fact>
    Public Async Function DuyuruKanalindaYalnizcaYoneticilerYazar() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            a.Yaz("CREATE_ANNOUNCEMENT|Duyurular|mkaya")
            Dim grup = m.Bekle("GROUP_CREATED|").Split("|"c)
            Assert.Equal({"True", "DUYURU"}, {grup(6), grup(9)})
            m.MesajYaz("GRP_1", "Merhaba")
            Assert.EndsWith("|Bu grupta yalnızca yöneticiler mesaj gönderebilir.", m.Bekle("SEND_FAILED|"))
            a.Yaz("SET_ADMIN_ONLY|GRP_1|False")
            m.Bekle("GROUP_SETTINGS_CHANGED|GRP_1|False")
            m.MesajYaz("GRP_1", "Teşekkürler")
            Assert.StartsWith("1|mkaya|GRP_1|Teşekkürler|", a.Bekle("1|"))
        End Using
    End Function

    <Fact>
    Public Async Function AnketOyuVeKapatma() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            a.Yaz("CREATE_GROUP|Proje|mkaya")
            m.Bekle("GROUP_CREATED|")
            a.Yaz(AnketProtokolServisi.OlusturmaKomutuOlustur("GRP_1", New AnketOlusturmaBilgisi With {.Soru = "Toplantı günü?", .Secenekler = New List(Of String) From {"Pazartesi", "Salı", " "}}))
            Assert.Equal("POLL_CREATED|1", a.Bekle("POLL_CREATED|"))
            Assert.Contains("|poll|", m.Bekle("1|"))
            m.Yaz(AnketProtokolServisi.OyKomutuOlustur(1, {1, 2}))
            Assert.Equal("POLL_ERROR|Bu ankette yalnızca bir seçenek seçilebilir.", m.Bekle("POLL_ERROR|"))
            m.Yaz(AnketProtokolServisi.OyKomutuOlustur(1, {2}))
            Dim durum = AnketProtokolServisi.DurumPaketiniCoz(a.Bekle("POLL_STATE_B64|"))
            Assert.Equal({0, 1}, durum.Secenekler.Select(Function(s) s.OySayisi))
            Assert.False(durum.Secenekler(1).KullaniciSecti)
            Assert.True(AnketProtokolServisi.DurumPaketiniCoz(m.Bekle("POLL_STATE_B64|")).Secenekler(1).KullaniciSecti)
            m.Yaz(AnketProtokolServisi.KapatmaKomutuOlustur(1))
            Assert.Equal("POLL_ERROR|Anketi yalnızca oluşturan kapatabilir.", m.Bekle("POLL_ERROR|"))
            a.Yaz(AnketProtokolServisi.KapatmaKomutuOlustur(1))
            m.Bekle("POLL_CLOSED|1")
            m.Yaz(AnketProtokolServisi.DurumIstemeKomutuOlustur(1))
            Assert.True(AnketProtokolServisi.DurumPaketiniCoz(m.Bekle("POLL_STATE_B64|")).Kapali)
            m.Yaz(AnketProtokolServisi.OyKomutuOlustur(1, {1}))
            Assert.StartsWith("POLL_ERROR|Anket kapatıldı", m.Bekle("POLL_ERROR|"))
        End Using
    End Function

    <Fact>
    Public Async Function DosyaYuklemeIndirmeVeOzetDenetimi() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            Dim yol = Path.GetTempFileName()
            File.WriteAllText(yol, String.Concat(Enumerable.Repeat("Fatura satırı" & vbLf, 500)))
            DosyaAktarimServisi.Yukle(a.Anahtar, yol, "mkaya", "fatura.txt", New FileInfo(yol).Length, CancellationToken.None, Nothing)
            Assert.StartsWith("1|ayilmaz|mkaya|fatura.txt|", m.Bekle("1|"))
            Using hedef As New MemoryStream()
                DosyaAktarimServisi.AkisaIndir(m.Anahtar, 1, Nothing, hedef, 0)
                Assert.Equal(File.ReadAllBytes(yol), hedef.ToArray())
            End Using
            DosyaAktarimServisi.AkisaIndir(m.Anahtar, 0, "fatura.txt", New MemoryStream(), 0)
            Dim yabanci = Await SohbetKimlikDogrulamaServisi.KimlikDogrulaAsync("zdemir", "Zeynep.2024")
            Assert.Throws(Of InvalidOperationException)(Sub() DosyaAktarimServisi.AkisaIndir(yabanci.OturumAnahtari, 1, Nothing, New MemoryStream(), 0))
            Using istemci = SohbetBaglantiServisi.ConnectClient()
                Dim okuyucu As New StreamReader(istemci.GetStream())
                Dim yazici As New StreamWriter(istemci.GetStream()) With {.AutoFlush = True}
                yazici.WriteLine("FILE_UPLOAD_V3|" & a.Anahtar & "|mkaya|" & B64("x.txt") & "|3|" & New String("0"c, 64))
                Assert.Equal("READY", okuyucu.ReadLine())
                istemci.GetStream().Write({1, 2, 3}, 0, 3)
                Assert.Equal("ERROR|Dosya SHA-256 doğrulaması başarısız.", okuyucu.ReadLine())
            End Using
        End Using
    End Function

    <Fact>
    Public Async Function ProfilVeGrupFotografi() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            Dim foto = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray()
            Await SohbetKullaniciRehberServisi.ProfilFotografiYukleAsync(m.Anahtar, foto)
            Assert.Equal("USER_PHOTO_CHANGED|" & B64("mkaya"), a.Bekle("USER_PHOTO_CHANGED|"))
            Assert.Equal(foto, (Await SohbetKullaniciRehberServisi.ProfiliYukleAsync(a.Anahtar, "mkaya")).Photo)
            a.Yaz("CREATE_GROUP|Tasarım|mkaya")
            m.Bekle("GROUP_CREATED|")
            Dim dosya As New FileInfo(Path.GetTempFileName())
            File.WriteAllBytes(dosya.FullName, foto)
            Dim hata = Assert.Throws(Of InvalidOperationException)(Sub() Call New GrupFotoServisi(m.Anahtar).PreparePhoto("GRP_1", dosya))
            Assert.StartsWith("Grup fotoğrafını yalnızca", hata.Message)
            Call New GrupFotoServisi(a.Anahtar).PreparePhoto("GRP_1", dosya)
            Assert.Equal("GROUP_PHOTO_CHANGED|GRP_1|" & Convert.ToBase64String(foto), m.Bekle("GROUP_PHOTO_CHANGED|"))
        End Using
    End Function

    <Fact>
    Public Async Function PlanliMesajBildirimYonetimOzetiVeHizSiniri() As Task
        Using a = Await AcAsync("ayilmaz"), m = Await AcAsync("mkaya")
            Dim zaman = DateTime.UtcNow.AddSeconds(2).Ticks
            a.Yaz("SCHEDULE_B64|p1|mkaya|0|" & B64("Hatırlatma") & "|" & zaman.ToString())
            Assert.Equal("SCHEDULED_OK|p1|mkaya|" & zaman.ToString(), a.Bekle("SCHEDULED_OK|"))
            a.Yaz("SCHEDULE_B64|p2|mkaya|0|" & B64("Geç") & "|" & DateTime.UtcNow.AddMinutes(-1).Ticks.ToString())
            Assert.Equal("SCHEDULE_FAILED|p2|Planlanan zaman geçmişte olamaz.", a.Bekle("SCHEDULE_FAILED|"))
            Assert.StartsWith("1|ayilmaz|mkaya|Hatırlatma|", m.Bekle("1|"))
            a.Yaz("SET_NOTIFICATION|" & B64("mkaya") & "|0|True|True")
            Assert.Equal("NOTIFICATION_SETTINGS|" & B64("mkaya") & ",,True,True", a.Bekle("NOTIFICATION_SETTINGS|"))
            m.Yaz("GET_ADMIN_SUMMARY")
            m.Bekle("ERROR|Yönetim özeti için yetkiniz yok.")
            a.Yaz("GET_ADMIN_SUMMARY")
            Assert.Equal("ADMIN_SUMMARY|1|1|0|2|0|2", a.Bekle("ADMIN_SUMMARY|"))
            For i = 1 To 11
                m.MesajYaz("ayilmaz", "Mesaj " & i.ToString())
            Next
            m.Bekle("RATE_LIMIT|")
            m.Bekle("SEND_RETRY|")
        End Using
    End Function
End Class
