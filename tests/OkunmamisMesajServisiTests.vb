Public Class OkunmamisMesajServisiTests

    <Fact>
    Public Sub Sayac_AnahtarBuyukKucukHarfeBakmaz_TemizlenenSifirOlur()
        Dim servis As New OkunmamisMesajServisi()
        servis.Sayaclar("GRP_Satis") = 4
        Assert.Equal(4, servis.SayiyiGetir("grp_satis"))
        servis.Temizle("GRP_SATIS")
        Assert.Equal(0, servis.SayiyiGetir("GRP_Satis"))
    End Sub

End Class
