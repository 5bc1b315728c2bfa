Imports System.Text.RegularExpressions

''' <summary>
''' Metin biçimleri: balon metnini satırlara böler ve yanıt önizlemesini tek satıra indirger.
''' </summary>
Friend NotInheritable Class MesajSunumServisi
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Lines longer than satirUzunlugu are broken at the last space within the limit; a word longer
    ''' than the limit is cut at the limit. Existing line breaks are kept (CR is dropped), so the
    ''' result holds LF-separated lines of at most satirUzunlugu characters.
    ''' </summary>
    Public Shared Function MesajiSatirlaraBol(metin As String, satirUzunlugu As Integer) As String
        Dim satirlar As New List(Of String)()
        For Each satir In If(metin, String.Empty).Replace(vbCr, String.Empty).Split(ControlChars.Lf)
            Do While satir.Length > satirUzunlugu
                ' A space at index satirUzunlugu still ends a full-length line before it.
                Dim kesme = satir.LastIndexOf(" "c, satirUzunlugu)
                If kesme <= 0 Then kesme = satirUzunlugu
                satirlar.Add(satir.Substring(0, kesme).TrimEnd())
                satir = satir.Substring(kesme).TrimStart()
            Loop
            satirlar.Add(satir)
        Next
        Return String.Join(vbLf, satirlar)
    End Function

    ''' <summary>
    ''' The formatting markers are stripped and all whitespace, line breaks included, collapses to
    ''' single spaces. A longer text keeps maksimumUzunluk - 3 characters plus "...".
    ''' </summary>
    Public Shared Function YanitOnizlemesiniBicimlendir(metin As String, maksimumUzunluk As Integer) As String
        Dim onizleme = Regex.Replace(ZenginMetinServisi.DuzMetin(metin), "\s+", " ").Trim()
        If onizleme.Length <= maksimumUzunluk Then Return onizleme
        Return onizleme.Substring(0, Math.Max(0, maksimumUzunluk - 3)).TrimEnd() & "..."
    End Function
End Class
