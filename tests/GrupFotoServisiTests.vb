Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' The group photo upload over its own short connection, against a one-shot listener that the
''' client is pointed at for the test (the earlier server setting is put back afterwards).
''' </summary>
<Collection("SohbetSunucusu")>
Public Class GrupFotoServisiTests

    Private Shared Function SatirOku(ag As Stream) As String
        Dim baytlar As New List(Of Byte)()
        Dim b = ag.ReadByte()
        Do While b >= 0 AndAlso b <> 10
            If b <> 13 Then baytlar.Add(CByte(b))
            b = ag.ReadByte()
        Loop
        Return Encoding.UTF8.GetString(baytlar.ToArray())
    End Function

    ''' <summary>
    ''' Runs yukle against a listener that answers the header with cevap; after READY it reads boyut
    ''' bytes and answers son. Returns the header and the bytes received.
    ''' </summary>
    Friend Shared Function SunucuylaCalistir(cevap As String, boyut As Integer, son As String, yukle As Action) As Tuple(Of String, Byte())
        Dim oncekiHost = SohbetSunucuBaglantisi.Host
        Dim oncekiPort = SohbetSunucuBaglantisi.Port
        Dim dinleyici As New TcpListener(IPAddress.Loopback, 0)
        dinleyici.Start()
        Try
            SohbetSunucuBaglantisi.Ayarla("127.0.0.1", CType(dinleyici.LocalEndpoint, IPEndPoint).Port)
            Dim sunucu = Task.Run(
                Function()
                    Using istemci = dinleyici.AcceptTcpClient(), ag = istemci.GetStream()
                        Dim baslik = SatirOku(ag)
                        Dim gelen As Byte() = {}
                        Dim cevapBaytlari = Encoding.UTF8.GetBytes(cevap & vbLf)
                        ag.Write(cevapBaytlari, 0, cevapBaytlari.Length)
                        If cevap = "READY" Then
                            ReDim gelen(boyut - 1)
                            Dim okunan = 0
                            Do While okunan < boyut
                                okunan += ag.Read(gelen, okunan, boyut - okunan)
                            Loop
                            Dim tamam = Encoding.UTF8.GetBytes(son & vbLf)
                            ag.Write(tamam, 0, tamam.Length)
                        End If
                        Return Tuple.Create(baslik, gelen)
                    End Using
                End Function)
            Try
                yukle()
            Finally
                Assert.True(sunucu.Wait(10000))
            End Try
            Return sunucu.Result
        Finally
            dinleyici.Stop()
            SohbetSunucuBaglantisi.Ayarla(oncekiHost, oncekiPort)
        End Try
    End Function

    <Fact>
    Public Sub PreparePhoto_SendsHeaderThenBytesAfterReady()
        Dim yol = Path.GetTempFileName()
        File.WriteAllBytes(yol, {1, 2, 3, 4, 5})
        Try
            Dim sonuc = SunucuylaCalistir("READY", 5, "UPLOAD_OK", Sub() Call New GrupFotoServisi("anahtar").PreparePhoto("GRP_7", New FileInfo(yol)))

            Assert.Equal("GROUP_PHOTO_UPLOAD|anahtar|GRP_7|5", sonuc.Item1)
            Assert.Equal(New Byte() {1, 2, 3, 4, 5}, sonuc.Item2)
        Finally
            File.Delete(yol)
        End Try
    End Sub

    <Fact>
    Public Sub PreparePhoto_ServerErrorIsThrownWithItsText()
        Dim yol = Path.GetTempFileName()
        File.WriteAllBytes(yol, {9})
        Try
            Dim hata = Assert.Throws(Of InvalidOperationException)(
                Sub() SunucuylaCalistir("ERROR|Yetkiniz yok", 0, Nothing, Sub() Call New GrupFotoServisi("anahtar").PreparePhoto("GRP_7", New FileInfo(yol))))

            Assert.Equal("Yetkiniz yok", hata.Message)
        Finally
            File.Delete(yol)
        End Try
    End Sub
End Class
