''' <summary>
''' Checks the chat typing-status service: local typing is reported only when the target really
''' changes, and remote writers are added, shown and removed per conversation, with codes compared
''' ignoring case and surrounding spaces.
''' </summary>
Public Class SohbetYazmaDurumTests

    Private ReadOnly servis As New SohbetYazmaDurumServisi()

    <Fact>
    Public Sub YerelYazmaYalnizcaHedefDegisinceBildirilir()
        Assert.False(servis.BeginLocalTyping(" "))
        Assert.True(servis.BeginLocalTyping(" ali "))
        ' "ALI" counts as the same target as " ali ", so no new notification is expected.
        Assert.False(servis.BeginLocalTyping("ALI"))
        Assert.True(servis.BeginLocalTyping("GRP_1"))
        Assert.Equal("GRP_1", servis.EndLocalTyping())
        ' Ending twice returns an empty string the second time, so the target is cleared after the
        ' first end.
        Assert.Equal("", servis.EndLocalTyping())
    End Sub

    <Fact>
    Public Sub YazanKisiGosterilipKaldirilir()
        Assert.Equal("veli", servis.AddRemoteWriter(" veli ", "me"))
        ' With a blank writer code, the call returns the conversation code.
        Assert.Equal("GRP_1", servis.AddRemoteWriter(" ", "GRP_1"))
        Assert.Equal("Veli Can yazıyor...", servis.GetDisplayText("veli", Function(k) "Veli Can"))
        Assert.Equal("", servis.GetDisplayText("GRP_1", Nothing))
        ' Removal matches "veli" without regard to case but returns the code as passed.
        Assert.Equal("VELI", servis.RemoveRemoteWriter("VELI", "me"))
        Assert.Empty(servis.GetWriters("veli"))
    End Sub

    <Theory>
    <InlineData(2, "a, b yazıyor...")>
    <InlineData(4, "a, b ve 2 kişi yazıyor...")>
    Public Sub GruptaIkiAdGosterilir(sayi As Integer, beklenen As String)
        For Each kod In {"a", "b", "c", "d"}.Take(sayi)
            servis.AddRemoteWriter(kod, "grp_1")
        Next
        ' The blank resolver result makes raw codes appear; with four writers, two are named and
        ' the other two are counted.
        Assert.Equal(beklenen, servis.GetDisplayText("GRP_1", Function(k) " "))
    End Sub
End Class
