Imports System.IO
Imports System.Reflection
Imports EvraVik

''' <summary>
''' The conversation list of FrmChat, driven through its own (private) members.
''' </summary>
Public Class ConversationListTests

    ''' <summary>
    ''' Public is left out, so these helpers reach only non-public members of FrmChat. Static lets
    ''' shared members resolve too.
    ''' </summary>
    Private Const Bayraklar As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    ''' <summary>A chat window for a fresh user (no roster file), with a refresh timer as Load makes it.</summary>
    Private Shared Function Olustur() As FrmChat
        ' The random suffix gives each call its own user code.
        Dim form As New FrmChat("p2_" & Guid.NewGuid().ToString("N"), Nothing, "Ben", Nothing, Nothing, False)
        ' Later tests read this timer's Enabled state, so a timer must exist before any activity
        ' is registered.
        Ayarla(form, "conversationListRefreshTimer", New Timer())
        ' As GROUP_CREATED does: the name is stored, then the list entry is made.
        Uye(Of Dictionary(Of String, String))(form, "grupAdlari")("GRP_1") = "Ekip"
        ' GRP_1 named Ekip is the one group in every list built here. The search test finds it
        ' through the text "ek".
        Cagir(form, "GrupListeKaydiniGuncelle", "GRP_1", "Ekip")
        ' With the support row destek and GRP_1, these two contacts make up the four rows of the
        ' default list.
        Uye(Of HashSet(Of String))(form, "eklenenKullanicilar").UnionWith({"ali", "veli"})
        Return form
    End Function

    Private Shared Function Uye(Of T)(form As FrmChat, ad As String) As T
        Dim alan = GetType(FrmChat).GetField(ad, Bayraklar)
        ' A field is tried first and a property of the same name second. If neither exists,
        ' GetProperty returns Nothing and the call fails with NullReferenceException.
        Return CType(If(alan IsNot Nothing, alan.GetValue(form), GetType(FrmChat).GetProperty(ad, Bayraklar).GetValue(form)), T)
    End Function

    Private Shared Sub Ayarla(form As FrmChat, ad As String, deger As Object)
        ' Only fields can be set this way; a property name makes GetField return Nothing and the
        ' call throws.
        GetType(FrmChat).GetField(ad, Bayraklar).SetValue(form, deger)
    End Sub

    Private Shared Function Cagir(form As FrmChat, ad As String, ParamArray args As Object()) As Object
        ' Lookup is by name alone, so an overloaded name throws AmbiguousMatchException.
        ' Exceptions raised inside the method come back wrapped in TargetInvocationException.
        Return GetType(FrmChat).GetMethod(ad, Bayraklar).Invoke(form, args)
    End Function

    Private Shared Function Filtre(ad As String) As Object
        ' The filter enum is nested and non-public, so its value is parsed from the member name. A
        ' wrong name throws ArgumentException.
        Return [Enum].Parse(GetType(FrmChat).GetNestedType("ConversationListFilter", Bayraklar), ad)
    End Function

    Private Shared Function Oz(satir As Object, ad As String) As Object
        ' Reads a public property of the row by name, whatever the row's runtime type is.
        Return satir.GetType().GetProperty(ad).GetValue(satir)
    End Function

    ''' <summary>Rows as "key", "#header" or "?search-result key", comma separated.</summary>
    Private Shared Function Liste(form As FrmChat) As String
        ' The header check runs before the search-result check, so a row flagged as both prints as
        ' a header.
        Return String.Join(",", Uye(Of IEnumerable(Of Object))(form, "chatItems").Select(
            Function(satir) If(CBool(Oz(satir, "IsSectionHeader")), "#" & CStr(Oz(satir, "DisplayName")),
                            If(CBool(Oz(satir, "IsSearchResult")), "?" & CStr(Oz(satir, "SearchConversationKey")), CStr(Oz(satir, "ConversationKey"))))))
    End Function

    <Fact>
    Public Sub Liste_EnYeniEtkinlikUsttedirVeYeniMesajGizliSohbetiGeriGetirir()
        Using form = Olustur()
            Dim ben = Uye(Of String)(form, "kullaniciAdim")
            Uye(Of HashSet(Of String))(form, "gizlenenSohbetler").Add("can")
            ' This records activity between veli and this user at 10:00 as id 1, and between this
            ' user and GRP_1 at 11:00 as id 2. The later GRP_1 activity is expected to rank above
            ' veli.
            Cagir(form, "RegisterConversationActivity", "veli", ben, False, New DateTime(2024, 1, 1, 10, 0, 0), 1)
            Cagir(form, "RegisterConversationActivity", ben, "GRP_1", False, New DateTime(2024, 1, 1, 11, 0, 0), 2)
            ' The list is rebuilt by hand with an empty filter, since the refresh timer never
            ' ticks in this test.
            Cagir(form, "KullaniciListesiniFiltrele", "")
            ' destek stays on top, then GRP_1 (11:00), then veli (10:00), then ali with no
            ' activity. The hidden conversation can is absent.
            Assert.Equal("destek,GRP_1,veli,ali", Liste(form))

            ' A 12:00 message from the hidden conversation can is expected to bring it back,
            ' directly under destek.
            Cagir(form, "RegisterConversationActivity", "can", ben, False, New DateTime(2024, 1, 1, 12, 0, 0), 3)
            ' Registering activity is expected to schedule a list refresh by enabling the timer.
            Assert.True(Uye(Of Timer)(form, "conversationListRefreshTimer").Enabled)
            Cagir(form, "KullaniciListesiniFiltrele", "")
            Assert.Equal("destek,can,GRP_1,veli,ali", Liste(form))
        End Using
    End Sub

    <Fact>
    Public Sub Filtreler_OkunmamisFavoriVeGrupSohbetleriniAyirir()
        Using form = Olustur()
            ' Initial roster batching is switched off before the counters and filters below are
            ' exercised.
            Ayarla(form, "initialRosterBatching", False)
            Dim sayaclar = Uye(Of OkunmamisMesajServisi)(form, "okunmamisMesajServisi").Sayaclar
            ' veli has 2 unread, and GRP_1 and destek have 1 each: 4 messages across 3
            ' conversations.
            sayaclar("veli") = 2
            sayaclar("GRP_1") = 1
            sayaclar("destek") = 1
            ' destek is also an added contact, which is how it appears among the plain rows under
            ' the Unread filter.
            Uye(Of HashSet(Of String))(form, "eklenenKullanicilar").Add("destek")
            Uye(Of HashSet(Of String))(form, "favoriSohbetler").Add("ali")

            ' The support conversation is a plain row wherever its front row is not shown.
            Cagir(form, "SetConversationFilter", Filtre("Unread"))
            ' ali has nothing unread and is left out. destek sits among the other rows here, not
            ' as the front row.
            Assert.Equal("GRP_1,destek,veli", Liste(form))
            ' The Unread button is expected to show 3, the number of conversations with unread
            ' messages, not the 4 messages. The Favorites button shows no number because ali, its
            ' only member, has none unread.
            Assert.Equal("Okunmamış 3", Uye(Of Control)(form, "btnFilterUnread").Text)
            Assert.Equal("Favoriler", Uye(Of Control)(form, "btnFilterFavorites").Text)
            Assert.Equal("Gruplar 1", Uye(Of Control)(form, "btnFilterGroups").Text)
            Cagir(form, "SetConversationFilter", Filtre("Favorites"))
            Assert.Equal("ali", Liste(form))
            Cagir(form, "SetConversationFilter", Filtre("Groups"))
            Assert.Equal("GRP_1", Liste(form))
            Cagir(form, "SetConversationFilter", Filtre("All"))
            ' Compared with the first list test, favourite ali moves from last place to directly
            ' under destek.
            Assert.Equal("destek,ali,GRP_1,veli", Liste(form))
        End Using
    End Sub

    <Fact>
    Public Sub KlasorFiltresi_YalnizcaEtkinKlasordekileriGosterir()
        Using form = Olustur()
            ' Only veli is placed in the folder İş, so the folder view must hold veli alone,
            ' without even the destek row.
            Uye(Of SohbetDurumDeposu)(form, "sohbetDurumDeposu").Klasorler("İş") = New HashSet(Of String)({"veli"}, StringComparer.OrdinalIgnoreCase)
            Ayarla(form, "activeConversationFolder", "İş")
            ' Folder and filter are written straight into the fields and the list is rebuilt by
            ' hand, bypassing SetConversationFilter.
            Ayarla(form, "activeConversationFilter", Filtre("Folders"))
            Cagir(form, "KullaniciListesiniFiltrele", "")
            Assert.Equal("veli", Liste(form))
            ' The folders button is expected to take the active folder's name as its caption.
            Assert.Equal("İş", Uye(Of Control)(form, "btnFilterFolders").Text)
        End Using
    End Sub

    <Fact>
    Public Sub Arama_AdaGoreSuzerVeSunucuSonuclariniYalnizcaAyniMetinleListeler()
        Using form = Olustur()
            Dim ben = Uye(Of String)(form, "kullaniciAdim")
            ' Only the group named Ekip is expected. destek is not listed even though its key
            ' contains "ek".
            Cagir(form, "KullaniciListesiniFiltrele", "ek")
            Assert.Equal("GRP_1", Liste(form))

            ' A server hit from veli whose text "ekran" contains the search text.
            Uye(Of List(Of FrmChat.Mesaj))(form, "serverSearchResults").Add(New FrmChat.Mesaj() With {.mesajid = 7, .gonderen = "veli", .alici = ben, .mesaj = "ekran"})
            ' Results are shown for the same text "ek" the list was filtered with, so the hit is
            ' listed under its own header.
            Cagir(form, "ShowGlobalMessageSearchResults", "ek")
            ' The result row of veli is no row of veli's conversation.
            Assert.Equal("#Sohbetler,GRP_1,#Mesajlar,?veli", Liste(form))
            ' "ekr" drops GRP_1, since Ekip lacks it. It also drops the stored "ekran" hit,
            ' because that hit belongs to the text "ek" it was fetched for.
            Cagir(form, "KullaniciListesiniFiltrele", "ekr")
            Assert.Equal("", Liste(form))
        End Using
    End Sub

    <Fact>
    Public Sub Yenileme_AcikSohbetiSeciliBirakirVeSecimOlayiAcmaz()
        Using form = Olustur()
            ' The open conversation is set without selecting any row, as if it were already open
            ' when the list is rebuilt.
            Ayarla(form, "aktifsohbetkullanicisi", "veli")
            Cagir(form, "KullaniciListesiniFiltrele", "")
            ' After the rebuild, the open conversation's row is expected to be the selected item.
            Dim secili = Uye(Of DevExpress.XtraEditors.ListBoxControl)(form, "lstusers").SelectedItem
            Assert.Equal("veli", CStr(Oz(secili, "ConversationKey")))
            ' The flag must be back to False once the rebuild returns.
            Assert.False(Uye(Of Boolean)(form, "sohbetSecimOlayiniBastir"))
        End Using
    End Sub

    <Fact>
    Public Sub GrupKaydi_KullanilamayanAdlaSakliAdiKorurVeTekKalir()
        Using form = Olustur()
            Uye(Of Dictionary(Of String, String))(form, "grupAdlari")("GRP_2") = "Satış"
            ' The name is stored first and the entry made second, in the same order Olustur uses
            ' for GRP_1.
            Cagir(form, "GrupListeKaydiniGuncelle", "GRP_2", "Satış")
            ' Passing the group's own code as the name must keep the stored name Satış and must
            ' not add a second entry.
            Cagir(form, "GrupListeKaydiniGuncelle", "GRP_2", "GRP_2")
            ' Entries read as icon, name and code in brackets; GRP_1 from Olustur stays first.
            Assert.Equal({"👥 Ekip [GRP_1]", "👥 Satış [GRP_2]"}, Uye(Of List(Of String))(form, "gruplistesi"))
        End Using
    End Sub

    <Fact>
    Public Sub AcikSohbeteGelenMesaj_OkunmamisRozetiniSiler()
        Using form = Olustur()
            Dim sayac = Uye(Of OkunmamisMesajServisi)(form, "okunmamisMesajServisi")
            sayac.Sayaclar("GRP_1") = 3
            ' A message from ali into the open GRP_1 is expected to clear its count from 3 to 0
            ' and schedule a refresh.
            Cagir(form, "KeepActiveConversationRead", "ali", "GRP_1")
            Assert.Equal(0, sayac.SayiyiGetir("GRP_1"))
            Assert.True(Uye(Of Timer)(form, "conversationListRefreshTimer").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub GecmisIstegi_EnYeniSayfaIcin0EskiSayfaIcinEnEskiKimligiYazar()
        ' The Using block disposes in reverse order: the writer, then the stream, then the form.
        Using form = Olustur(), akis As New MemoryStream(), yazici As New StreamWriter(akis)
            Ayarla(form, "writer", yazici)
            ' With False, the newest page is requested, so the line carries 0 instead of a message
            ' id.
            Cagir(form, "RequestHistoryPage", "ali", False)
            ' Completing ali's first page with 40 as the oldest loaded id makes 40 the id sent for
            ' the next, older page. The page size stays 50.
            Uye(Of SohbetGecmisDurumServisi)(form, "gecmisDurumServisi").CompletePage("ali", True, 40, 50, 120)
            Cagir(form, "RequestHistoryPage", "ali", True)
            ' Writes are chained on protocolWriteTail. Waiting on it, then flushing the writer
            ' without AutoFlush, puts both lines into the stream before it is read.
            Uye(Of Threading.Tasks.Task)(form, "protocolWriteTail").Wait()
            yazici.Flush()
            Assert.Equal("HISTORY_PAGE|ali|0|50" & Environment.NewLine & "HISTORY_PAGE|ali|40|50" & Environment.NewLine,
                         System.Text.Encoding.UTF8.GetString(akis.ToArray()))
        End Using
    End Sub

End Class
