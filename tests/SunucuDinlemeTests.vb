Imports System.IO

''' <summary>
''' Checks the server message listener's callback order and the reconnect delay for a given attempt.
''' </summary>
Public Class SunucuDinlemeTests

    Private ReadOnly olaylar As New List(Of String)

    <Fact>
    Public Sub SatirlarSiraylaGelirVeBitisSonCalisir()
        ' Both lines arrive in order, and the completion callback runs last without any error
        ' call.
        SunucuMesajDinlemeServisi.Dinle(New StringReader("A" & vbLf & "B"), Sub(s) olaylar.Add(s), Sub(e) olaylar.Add("hata"), Sub() olaylar.Add("bitti"))
        Assert.Equal("A,B,bitti", String.Join(",", olaylar))
    End Sub

    <Fact>
    Public Sub IsleyiciHatasiDinlemeyiBitirir()
        ' The handler's exception goes to the error callback, which stops "B" from being read, but
        ' completion still runs.
        SunucuMesajDinlemeServisi.Dinle(New StringReader("A" & vbLf & "B"), Sub(s) Throw New InvalidOperationException(s), Sub(e) olaylar.Add(e.Message), Sub() olaylar.Add("bitti"))
        Assert.Equal("A,bitti", String.Join(",", olaylar))
    End Sub

    <Fact>
    Public Sub YenidenBaglanmaBeklemesiKademelidir()
        ' The second attempt is expected to wait 5000 ms.
        Assert.Equal(5000, SohbetBaglantiServisi.GetReconnectDelay(2))
    End Sub
End Class
