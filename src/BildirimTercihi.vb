''' <summary>
''' Sohbet bazlı bildirim ayarlarını UI'den bağımsız taşır.
''' </summary>
Friend NotInheritable Class BildirimTercihi

    Public Property MutedUntil As Date?
    Public Property MentionsOnly As Boolean
    Public Property DesktopEnabled As Boolean = True
End Class
