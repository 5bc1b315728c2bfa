''' <summary>
''' Checks the builders in MesajGonderimDenetleyicisi. A pending message gets a new 32-hex-digit
''' request id on each call, and its recipient is kept untrimmed while its text is trimmed. Edit
''' commands carry the message id and the trimmed text as Base64, and delete commands carry only the
''' id. A blank recipient, blank text, zero id or blank edit text throws an ArgumentException or a
''' subclass.
''' </summary>
Public Class MesajGonderimTests

    <Fact>
    Public Sub BekleyenMesajYeniKimlikVeKirpilmisMetinAlir()
        Dim a = MesajGonderimDenetleyicisi.BekleyenMesajOlustur(" ali ", " selam ", 4)
        Dim b = MesajGonderimDenetleyicisi.BekleyenMesajOlustur("ali", "selam", Nothing)
        Assert.Matches("^[0-9a-f]{32}$", a.RequestId)
        Assert.NotEqual(a.RequestId, b.RequestId)
        Assert.Equal(" ali |selam|4", $"{a.Recipient}|{a.Text}|{a.ReplyMessageId}")
    End Sub

    <Fact>
    Public Sub DuzenlemeVeSilmeKomutlariYazilir()
        Assert.Equal("EDIT_B64|7|aGk=", MesajGonderimDenetleyicisi.DuzenlemeKomutuOlustur(7, " hi "))
        Assert.Equal("DELETE|9", MesajGonderimDenetleyicisi.SilmeKomutuOlustur(9))
    End Sub

    <Theory>
    <InlineData("mesaj", " ", "x", 1)>
    <InlineData("mesaj", "ali", " ", 1)>
    <InlineData("duzenle", "", "x", 0)>
    <InlineData("duzenle", "", " ", 7)>
    <InlineData("sil", "", "", 0)>
    Public Sub GecersizGirdiKomutUretmez(islem As String, alici As String, metin As String, kimlik As Integer)
        ' Record.Exception returns Nothing when no exception occurs, so a builder that accepts bad
        ' input fails the assertion below.
        Dim hata = Record.Exception(
            Sub()
                Select Case islem
                    Case "mesaj" : MesajGonderimDenetleyicisi.BekleyenMesajOlustur(alici, metin, Nothing)
                    Case "duzenle" : MesajGonderimDenetleyicisi.DuzenlemeKomutuOlustur(kimlik, metin)
                    Case Else : MesajGonderimDenetleyicisi.SilmeKomutuOlustur(kimlik)
                End Select
            End Sub)
        Assert.IsAssignableFrom(Of ArgumentException)(hata)
    End Sub
End Class
