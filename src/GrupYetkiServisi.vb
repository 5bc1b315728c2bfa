''' <summary>
''' Holds each group's member roles (KURUCU, YONETICI, UYE) and its admins-only sending setting.
''' Group ids and user codes ignore case; role names are compared exactly, as the server sends them.
''' </summary>
Friend NotInheritable Class GrupYetkiServisi
    Public ReadOnly Property GrupRolleri As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property YalnizcaYoneticiMesajAyarlari As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    Public Function KurucuMu(groupId As String, userCode As String) As Boolean
        Return String.Equals(RolunuGetir(groupId, userCode), "KURUCU")
    End Function

    Public Function YoneticiVeyaKurucuMu(groupId As String, userCode As String) As Boolean
        Dim rol = RolunuGetir(groupId, userCode)
        Return String.Equals(rol, "KURUCU") OrElse String.Equals(rol, "YONETICI")
    End Function

    ''' <summary>
    ''' A group without a recorded setting lets every member send.
    ''' </summary>
    Public Function YalnizcaYoneticilerMesajAtabilir(groupId As String) As Boolean
        Dim ayar As Boolean
        Return YalnizcaYoneticiMesajAyarlari.TryGetValue(groupId, ayar) AndAlso ayar
    End Function

    Public Function BelirliRoldekiUyeler(groupId As String, role As String) As IEnumerable(Of String)
        Dim roller As Dictionary(Of String, String) = Nothing
        If Not GrupRolleri.TryGetValue(groupId, roller) Then Return Enumerable.Empty(Of String)()
        Return roller.Where(Function(kayit) String.Equals(kayit.Value, role)).Select(Function(kayit) kayit.Key).ToList()
    End Function

    Public Function MesajGonderebilir(groupId As String, userCode As String) As Boolean
        Return Not YalnizcaYoneticilerMesajAtabilir(groupId) OrElse YoneticiVeyaKurucuMu(groupId, userCode)
    End Function

    Public Sub GrubuTemizle(groupId As String)
        GrupRolleri.Remove(groupId)
        YalnizcaYoneticiMesajAyarlari.Remove(groupId)
    End Sub

    Private Function RolunuGetir(groupId As String, userCode As String) As String
        Dim roller As Dictionary(Of String, String) = Nothing
        Dim rol As String = Nothing
        If GrupRolleri.TryGetValue(groupId, roller) Then roller.TryGetValue(userCode, rol)
        Return rol
    End Function
End Class
