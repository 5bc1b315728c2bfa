''' <summary>
''' Unread message counts per conversation key, ignoring case. A key with no entry counts 0.
''' </summary>
Friend NotInheritable Class OkunmamisMesajServisi
    Public ReadOnly Property Sayaclar As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    Public Function SayiyiGetir(key As String) As Integer
        Dim sayi As Integer
        Sayaclar.TryGetValue(key, sayi)
        Return sayi
    End Function

    Public Sub Temizle(key As String)
        Sayaclar.Remove(key)
    End Sub
End Class
