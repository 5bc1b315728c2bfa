' Validates outgoing message input and builds the data or command text sent to the server for new,
' edited and deleted messages.
Imports System.Text

Friend Module MesajGonderimDenetleyicisi

    ''' <summary>
    ''' Each pending message gets a new 32-character hex GUID request id. The text is trimmed, but
    ''' the recipient is kept exactly as given.
    ''' </summary>
    Friend Function BekleyenMesajOlustur(alici As String, metin As String, yanitlananMesajKimligi As Integer?) As BekleyenGidenMesaj
        If String.IsNullOrWhiteSpace(alici) Then
            Throw New ArgumentException("Alici bos olamaz.", NameOf(alici))
        End If

        If String.IsNullOrWhiteSpace(metin) Then
            Throw New ArgumentException("Mesaj metni bos olamaz.", NameOf(metin))
        End If

        Return New BekleyenGidenMesaj() With {
            .RequestId = Guid.NewGuid().ToString("N"),
            .Recipient = alici,
            .Text = metin.Trim(),
            .ReplyMessageId = yanitlananMesajKimligi
        }
    End Function

    Friend Function DuzenlemeKomutuOlustur(mesajKimligi As Integer, yeniMetin As String) As String
        If mesajKimligi <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(mesajKimligi))
        End If

        If String.IsNullOrWhiteSpace(yeniMetin) Then
            Throw New ArgumentException("Yeni mesaj metni bos olamaz.", NameOf(yeniMetin))
        End If

        ' The edited text is Base64-encoded so pipes and line breaks in it cannot split the
        ' protocol line.
        Dim kodlanmisMetin As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(yeniMetin.Trim()))
        Return "EDIT_B64|" & mesajKimligi.ToString() & "|" & kodlanmisMetin
    End Function

    Friend Function SilmeKomutuOlustur(mesajKimligi As Integer) As String
        If mesajKimligi <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(mesajKimligi))
        End If

        Return "DELETE|" & mesajKimligi.ToString()
    End Function

End Module
