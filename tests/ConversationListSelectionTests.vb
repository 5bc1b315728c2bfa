Imports EvraVik

Public Class ConversationListSelectionTests

    ''' <summary>
    ''' Each row gives the five row flags and the expected decision name. Rows three and four differ
    ''' only in destekTanimli. Rows two and five differ only in baslik, so the header flag turns a
    ''' search-result row into BolumBasligi.
    ''' </summary>
    <Theory>
    <InlineData(False, False, False, False, False, "SecimYok")>
    <InlineData(True, False, False, True, True, "BolumBasligi")>
    <InlineData(True, True, False, False, False, "TeknikDestekHazirDegil")>
    <InlineData(True, True, True, False, False, "SohbetiAc")>
    <InlineData(True, False, False, True, False, "AramaSonucunaGit")>
    Public Sub KararVer_SecilenSatiraGoreKararVerir(secimVar As Boolean, teknikDestek As Boolean, destekTanimli As Boolean,
                                                   aramaSonucu As Boolean, baslik As Boolean, beklenen As String)
        ' The decision is compared through ToString, so the rows hold its names as plain text.
        Assert.Equal(beklenen, SohbetSecimServisi.KararVer(secimVar, teknikDestek, destekTanimli, aramaSonucu, baslik).ToString())
    End Sub

End Class
