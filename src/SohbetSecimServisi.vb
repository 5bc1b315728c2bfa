''' <summary>
''' What selecting a row of the conversation list leads to.
''' </summary>
Friend Enum SohbetSecimKarari
    SohbetiAc
    SecimYok
    BolumBasligi
    TeknikDestekHazirDegil
    AramaSonucunaGit
End Enum

''' <summary>
''' UI-free rules of the conversation list selection and the history page request.
''' </summary>
Friend NotInheritable Class SohbetSecimServisi
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The checks run in this order: no selection, section header, a support row while no support
    ''' account is configured, search result. Anything else opens the conversation.
    ''' </summary>
    Public Shared Function KararVer(secimVar As Boolean, teknikDestekSatiri As Boolean, teknikDestekTanimli As Boolean,
                                    aramaSonucu As Boolean, bolumBasligi As Boolean) As SohbetSecimKarari
        If Not secimVar Then Return SohbetSecimKarari.SecimYok
        If bolumBasligi Then Return SohbetSecimKarari.BolumBasligi
        If teknikDestekSatiri AndAlso Not teknikDestekTanimli Then Return SohbetSecimKarari.TeknikDestekHazirDegil
        If aramaSonucu Then Return SohbetSecimKarari.AramaSonucunaGit
        Return SohbetSecimKarari.SohbetiAc
    End Function

    ''' <summary>
    ''' HISTORY_PAGE|target|beforeMessageId|pageSize. A beforeMessageId of 0 asks for the newest
    ''' page. The server answers HISTORY_PAGE_BEGIN|target, the page's lines oldest first and
    ''' HISTORY_PAGE_END|target|hasMore|oldestId.
    ''' </summary>
    Public Shared Function GecmisKomutuOlustur(hedef As String, oncekiMesajKimligi As Integer, sayfaBoyutu As Integer) As String
        Return "HISTORY_PAGE|" & hedef & "|" & oncekiMesajKimligi.ToString() & "|" & sayfaBoyutu.ToString()
    End Function
End Class
