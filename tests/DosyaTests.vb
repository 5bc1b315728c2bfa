Imports System.IO

Public Class DosyaTests

    ''' <summary>
    ''' The rows cover a valid file, a deleted one, a blank recipient and a zero size. Each names
    ''' its expected exception type, or Nothing for none.
    ''' </summary>
    <Theory>
    <InlineData(True, "ali", 10, Nothing)>
    <InlineData(False, "ali", 10, GetType(FileNotFoundException))>
    <InlineData(True, " ", 10, GetType(ArgumentException))>
    <InlineData(True, "ali", 0, GetType(InvalidDataException))>
    Public Sub GonderilecekDosyaDenetlenir(varMi As Boolean, alici As String, boyut As Integer, hataTuru As Type)
        Dim yol = Path.GetTempFileName()
        ' GetTempFileName creates the file, so the missing-file row deletes it first. File.Delete
        ' in Finally does not throw on a missing file.
        If Not varMi Then File.Delete(yol)
        Try
            Dim hata = Record.Exception(Sub() DosyaAktarimServisi.DosyaBilgisiniDogrula(yol, alici, boyut))
            Assert.Equal(hataTuru, hata?.GetType())
        Finally
            File.Delete(yol)
        End Try
    End Sub

    <Fact>
    Public Sub IndirmeYazilamayanHedefeBaglanmadanReddedilir()
        ' A one-byte read-only stream cannot be written, so the download must be refused before
        ' any connection is made.
        Using akis As New MemoryStream(New Byte(0) {}, False)
            Assert.Throws(Of ArgumentException)(Sub() DosyaAktarimServisi.AkisaIndir("t", 1, "a.txt", akis, 0))
        End Using
    End Sub
End Class
