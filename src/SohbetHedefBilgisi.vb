''' <summary>
''' Result of resolving a chat list entry: validity, group flag, target code, group name.
''' </summary>
Friend NotInheritable Class SohbetHedefBilgisi
    Public Property Gecerli As Boolean
    Public Property GrupMu As Boolean
    Public Property HedefKodu As String
    Public Property GrupAdi As String
End Class
