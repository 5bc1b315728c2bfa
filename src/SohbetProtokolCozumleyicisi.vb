' Parses chat wire packets into message objects and supplies the Base64 field encoding they use.
' ParseMessagePayload first unwraps a MESSAGE_B64 packet, then splits the pipe-separated fields.
' It reads the optional fields by position and finds the META and PIN tokens by scanning.
Imports System.Text

Friend NotInheritable Class SohbetProtokolCozumleyicisi
    Private Sub New()
    End Sub

    Public Shared Function EncodeField(value As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(If(value, String.Empty)))
    End Function

    ''' <summary>
    ''' Returns empty for null, empty or malformed Base64 instead of throwing; only FormatException
    ''' is caught.
    ''' </summary>
    Public Shared Function DecodeField(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If

        Try
            Return Encoding.UTF8.GetString(Convert.FromBase64String(value))
        Catch ex As FormatException
            Return String.Empty
        End Try
    End Function

    Public Shared Function UnwrapWirePacket(packet As String) As String
        If String.IsNullOrEmpty(packet) Then
            Return String.Empty
        End If

        ' Packets without the prefix are passed through as plain text.
        If Not packet.StartsWith("MESSAGE_B64|", StringComparison.Ordinal) Then
            Return packet
        End If

        Return DecodeField(packet.Substring("MESSAGE_B64|".Length))
    End Function

    ''' <summary>
    ''' Finds the first "META" token followed by a positive integer, so "META","12" gives 12. "META"
    ''' in the last element, or followed by "0", is passed over, giving Nothing unless a later META
    ''' matches.
    ''' </summary>
    Public Shared Function ExtractReplyMessageId(parts As String()) As Integer?
        If parts Is Nothing Then
            Return Nothing
        End If

        For index As Integer = 0 To parts.Length - 2
            If Not String.Equals(parts(index), "META", StringComparison.Ordinal) Then
                Continue For
            End If

            Dim replyMessageId As Integer
            If Integer.TryParse(parts(index + 1), replyMessageId) AndAlso replyMessageId > 0 Then
                Return replyMessageId
            End If
        Next

        Return Nothing
    End Function

    Public Shared Function ParseMessagePayload(payload As String) As FrmChat.Mesaj
        If String.IsNullOrWhiteSpace(payload) Then
            Return Nothing
        End If

        payload = UnwrapWirePacket(payload)
        If String.IsNullOrWhiteSpace(payload) Then
            Return Nothing
        End If

        ' Fields are 0 id, 1 sender, 2 recipient, 3 text and 4 date, then optional 5 deleted, 6
        ' edited, 7 edited text, 8 read, 11 type and 12 file path. The first five are required,
        ' and the id and date (parsed with the current culture) must parse, else Nothing is
        ' returned.
        Dim data = payload.Split("|"c)
        Dim messageId As Integer
        Dim messageDate As DateTime
        If data.Length < 5 OrElse
           Not Integer.TryParse(data(0), messageId) OrElse
           Not DateTime.TryParse(data(4), messageDate) Then
            Return Nothing
        End If

        Dim message As New FrmChat.Mesaj With {
            .mesajid = messageId,
            .gonderen = data(1),
            .alici = data(2),
            .mesaj = data(3),
            .tarih = messageDate,
            .yanitmesajid = ExtractReplyMessageId(data)
        }

        If data.Length > 5 Then
            ' Boolean.TryParse writes False when the text is not "True" or "False", so an
            ' unparsable flag ends up cleared.
            Boolean.TryParse(data(5), message.silindi)
        End If

        If data.Length > 6 Then
            Boolean.TryParse(data(6), message.duzenlendi)
        End If

        If data.Length > 7 Then
            message.duzenlenmismesaj = data(7)
        End If

        If data.Length > 8 Then
            Boolean.TryParse(data(8), message.okundu)
        End If

        If data.Length > 11 Then
            ' The type is compared lowercased, so "FILE" counts; any other type leaves mesajtipi
            ' as it was.
            Dim messageType As String = data(11).Trim().ToLowerInvariant()
            If String.Equals(messageType, "file", StringComparison.Ordinal) Then
                message.mesajtipi = "file"
                If data.Length > 12 AndAlso Not String.IsNullOrWhiteSpace(data(12)) Then
                    message.dosyayolu = data(12)
                End If
            ElseIf String.Equals(messageType, "poll", StringComparison.Ordinal) Then
                message.mesajtipi = "poll"
            End If
        End If

        ' The first "PIN" token sets the pinned flag from the field after it; a PIN in the last
        ' field is ignored.
        For index As Integer = 0 To data.Length - 2
            If String.Equals(data(index), "PIN", StringComparison.Ordinal) Then
                Boolean.TryParse(data(index + 1), message.sabitlenmis)
                Exit For
            End If
        Next

        Return message
    End Function
End Class
