''' <summary>
''' Bir metin balonunun gönderen, gövde ve teslim durumu metinleri.
''' </summary>
Friend NotInheritable Class MesajBalonuBilgisi
    Public Property Gonderen As String
    Public Property Govde As String
    Public Property TeslimDurumu As String
End Class

Friend NotInheritable Class MesajBalonuServisi
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Group bubbles arrive as "Sender: text"; the part before the first ": " is the sender and the
    ''' rest the body. Direct bubbles have no sender. Only own messages get a delivery status: a
    ''' group message counts as read once it is flagged read or has a reader, a direct one only when
    ''' it is flagged read and has a read date; otherwise it is delivered or just sent.
    ''' </summary>
    Public Shared Function Olustur(mesaj As String, benimMesajim As Boolean, okundu As Boolean, okunmaTarihiVar As Boolean,
                                   grupMu As Boolean, okuyanSayisi As Integer, teslimEdildi As Boolean) As MesajBalonuBilgisi
        Dim metin = If(mesaj, String.Empty)
        Dim ayirac = If(grupMu, metin.IndexOf(": ", StringComparison.Ordinal), -1)
        Dim okunduMu = If(grupMu, okundu OrElse okuyanSayisi > 0, okundu AndAlso okunmaTarihiVar)
        Return New MesajBalonuBilgisi With {
            .Gonderen = If(ayirac > 0, metin.Substring(0, ayirac), String.Empty),
            .Govde = If(ayirac > 0, metin.Substring(ayirac + 2), metin),
            .TeslimDurumu = If(Not benimMesajim, String.Empty,
                               If(okunduMu, "✓✓ Okundu", If(teslimEdildi, "✓✓ Teslim edildi", "✓ Gönderildi")))
        }
    End Function
End Class
