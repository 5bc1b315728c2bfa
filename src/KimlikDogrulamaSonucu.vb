''' <summary>
''' Holds the outcome of a login attempt, including a success flag, an error message, session and
''' user identity, a user directory and the current profile.
''' </summary>
Friend NotInheritable Class KimlikDogrulamaSonucu
    Public Property Basarili As Boolean
    Public Property HataMesaji As String
    Public Property OturumAnahtari As String
    Public Property KullaniciKodu As String
    Public Property GorunenAd As String
    Public Property KullaniciRehberi As List(Of KullaniciProfilBilgisi)
    Public Property MevcutProfil As KullaniciProfilBilgisi
End Class
