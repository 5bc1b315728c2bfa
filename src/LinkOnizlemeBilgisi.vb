''' <summary>
''' Bir mesajdaki ilk bağlantının önizlemesi; ZenginMetinServisi.IlkBaglanti üretir.
''' </summary>
Friend NotInheritable Class LinkOnizlemeBilgisi
    Public Property Url As String
    Public Property Host As String
    Public Property Aciklama As String
End Class
