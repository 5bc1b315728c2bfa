' Parses the chat server's line-based replies for the user directory and single profiles, and
' sends those requests and profile photo uploads over TCP. Directory rows and profile fields
' arrive as Base64 text, and each parser decodes them and then passes the photos through a shared
' filter. The filter keeps a module-wide set of SHA-256 summaries of photos that appeared more
' than once within one directory reply. Once a summary is in that set, any later photo with the
' same bytes is emptied, including photos in single-profile replies. The set only grows and is
' guarded by a lock on itself, so parsing on different threads sees a consistent set.
Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text

Module SohbetKullaniciRehberServisi

    ''' <summary>
    ''' Never cleared, and also used as the lock object. Keys are Base64 hashes, so they are
    ''' compared ordinally and case matters.
    ''' </summary>
    Private ReadOnly ortakYerTutucuFotografOzetleri As New HashSet(Of String)(StringComparer.Ordinal)

    ''' <summary>
    ''' Expects "REGISTERED_USERS_V2|" followed by ';'-separated rows of comma-separated Base64
    ''' fields: code, display name, department, job title and an optional photo. Any other prefix
    ''' throws with the server's ERROR text or a default message.
    ''' </summary>
    Friend Function RehberYanitiniCoz(response As String) As List(Of KullaniciProfilBilgisi)
        If Not response.StartsWith("REGISTERED_USERS_V2|", StringComparison.Ordinal) Then
            Throw New InvalidOperationException(SunucuHatasiniAl(response))
        End If

        Dim result As New List(Of KullaniciProfilBilgisi)
        Dim payload = response.Substring("REGISTERED_USERS_V2|".Length)
        For Each row In payload.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = row.Split(","c)
            ' A short row is skipped rather than failing the whole list.
            If parts.Length < 4 Then
                Continue For
            End If
            Dim code = Decode(parts(0))
            ' A missing code, or one that is not valid Base64, decodes to empty, so the row is
            ' dropped.
            If String.IsNullOrWhiteSpace(code) Then
                Continue For
            End If

            result.Add(New KullaniciProfilBilgisi With {
                .Code = code,
                .DisplayName = Decode(parts(1)),
                .Department = Decode(parts(2)),
                .JobTitle = Decode(parts(3)),
                .Photo = If(parts.Length >= 5, DecodePhoto(parts(4)), New Byte() {})
            })
        Next

        ' This runs only after every row is collected, because repeated photos can only be found
        ' across the whole list.
        RehberFotograflariniDuzelt(result)
        Return result
    End Function

    ''' <summary>
    ''' A not-found reply returns Nothing, and any other non-profile prefix throws. After the tag
    ''' come code, display name, department, e-mail, job title, description and photo.
    ''' </summary>
    Friend Function ProfilYanitiniCoz(response As String) As KullaniciProfilBilgisi
        If response.StartsWith("USER_PROFILE_NOT_FOUND|", StringComparison.Ordinal) Then
            Return Nothing
        End If

        If Not response.StartsWith("USER_PROFILE|", StringComparison.Ordinal) Then
            Throw New InvalidOperationException(SunucuHatasiniAl(response))
        End If

        ' parts(0) is the tag itself, and fields beyond index 7 are ignored.
        Dim parts = response.Split(New Char() {"|"c})
        If parts.Length < 8 Then
            Throw New InvalidDataException("Profil yanıtı eksik alındı.")
        End If

        Dim photo As Byte()
        Try
            ' A malformed photo becomes empty instead of failing the whole profile.
            photo = If(String.IsNullOrEmpty(parts(7)), New Byte() {}, Convert.FromBase64String(parts(7)))
        Catch ex As FormatException
            photo = New Byte() {}
        End Try
        ' Profile replies never add summaries. They only drop photos already recorded from
        ' directory replies, or photos under 4096 bytes.
        photo = ProfilFotografiniDuzelt(photo)

        Return New KullaniciProfilBilgisi With {
            .Code = Decode(parts(1)),
            .DisplayName = Decode(parts(2)),
            .Department = Decode(parts(3)),
            .Email = Decode(parts(4)),
            .JobTitle = Decode(parts(5)),
            .Description = Decode(parts(6)),
            .Photo = photo
        }
    End Function

    ''' <summary>
    ''' Example: if three users share one 10,000-byte photo, its summary is recorded and all three
    ''' photos become empty. A unique 10,000-byte photo is kept, and a 3,000-byte photo is always
    ''' emptied. The profile objects are changed in place.
    ''' </summary>
    Friend Sub RehberFotograflariniDuzelt(users As IEnumerable(Of KullaniciProfilBilgisi))
        If users Is Nothing Then
            Return
        End If

        ' The list is materialized once so the input is not enumerated twice, and null entries are
        ' skipped.
        Dim profiller As List(Of KullaniciProfilBilgisi) = users.
            Where(Function(user) user IsNot Nothing).
            ToList()
        Dim duplicatePhotoSummaries As List(Of String) = profiller.
            Where(Function(user) user.HasPhoto AndAlso user.Photo.Length >= 4096).
            GroupBy(Function(user) FotografOzetiniHesapla(user.Photo), StringComparer.Ordinal).
            Where(Function(group) group.Count() > 1).
            Select(Function(group) group.Key).
            ToList()

        ' Recording the summaries and filtering the photos happen under one lock, so a concurrent
        ' profile parse cannot interleave with them.
        SyncLock ortakYerTutucuFotografOzetleri
            For Each summary In duplicatePhotoSummaries
                ortakYerTutucuFotografOzetleri.Add(summary)
            Next
            For Each user In profiller
                user.Photo = ProfilFotografiniDuzeltKilitsiz(user.Photo)
            Next
        End SyncLock
    End Sub

    Private Function ProfilFotografiniDuzelt(photo As Byte()) As Byte()
        SyncLock ortakYerTutucuFotografOzetleri
            Return ProfilFotografiniDuzeltKilitsiz(photo)
        End SyncLock
    End Function

    ''' <summary>
    ''' The caller must hold the lock. The 4096-byte threshold matches the one used when grouping
    ''' photos.
    ''' </summary>
    Private Function ProfilFotografiniDuzeltKilitsiz(photo As Byte()) As Byte()
        If photo Is Nothing OrElse photo.Length < 4096 Then
            Return New Byte() {}
        End If

        Return If(ortakYerTutucuFotografOzetleri.Contains(FotografOzetiniHesapla(photo)),
            New Byte() {},
            photo)
    End Function

    Private Function FotografOzetiniHesapla(photo As Byte()) As String
        Using sha As SHA256 = SHA256.Create()
            Return Convert.ToBase64String(sha.ComputeHash(photo))
        End Using
    End Function

    ''' <summary>
    ''' Every text field goes through this, so malformed input yields empty strings instead of
    ''' exceptions.
    ''' </summary>
    Private Function Decode(value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If

        Try
            Return Encoding.UTF8.GetString(Convert.FromBase64String(value))
        Catch ex As FormatException
            Return String.Empty
        End Try
    End Function

    Private Function DecodePhoto(value As String) As Byte()
        If String.IsNullOrEmpty(value) Then
            Return New Byte() {}
        End If

        Try
            Return Convert.FromBase64String(value)
        Catch ex As FormatException
            Return New Byte() {}
        End Try
    End Function

    ''' <summary>
    ''' Text after the "ERROR|" tag is surfaced. A null or otherwise unexpected reply yields the
    ''' default message.
    ''' </summary>
    Private Function SunucuHatasiniAl(response As String, Optional varsayilanMesaj As String = "Sunucudan kullanıcı bilgisi alınamadı.") As String
        If response IsNot Nothing AndAlso response.StartsWith("ERROR|", StringComparison.Ordinal) Then
            Return response.Substring("ERROR|".Length)
        End If
        Return varsayilanMesaj
    End Function

    ''' <summary>
    ''' Sends one request line per connection and reads exactly one reply line. The writer's UTF-8
    ''' encoding emits no byte-order mark ahead of the request.
    ''' </summary>
    Private Async Function IstekGonderAsync(request As String) As Task(Of String)
        Using client As TcpClient = Await SohbetSunucuBaglantisi.ConnectAsync(8000).ConfigureAwait(False)
            Using stream As NetworkStream = client.GetStream()
                Using reader As New StreamReader(stream, Encoding.UTF8)
                    Using writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.AutoFlush = True}
                        Await writer.WriteLineAsync(request).ConfigureAwait(False)
                        Dim responseTask As Task(Of String) = reader.ReadLineAsync()
                        ' The reply has 15 seconds to arrive. On timeout, leaving the Using blocks
                        ' disposes the connection.
                        Dim completed As Task = Await Task.WhenAny(responseTask, Task.Delay(15000)).ConfigureAwait(False)
                        If completed IsNot responseTask Then
                            Throw New TimeoutException("Kullanıcı bilgileri alınırken zaman aşımı oluştu.")
                        End If
                        Dim response As String = Await responseTask.ConfigureAwait(False)
                        ' A connection closed before a line arrives yields an empty string, which
                        ' the parsers reject with their default error.
                        Return If(response, String.Empty)
                    End Using
                End Using
            End Using
        End Using
    End Function

    Friend Async Function RehberiYukleAsync(token As String) As Task(Of List(Of KullaniciProfilBilgisi))
        Return RehberYanitiniCoz(Await IstekGonderAsync("DIRECTORY|" & token).ConfigureAwait(False))
    End Function

    Friend Async Function ProfiliYukleAsync(token As String, userCode As String) As Task(Of KullaniciProfilBilgisi)
        Return ProfilYanitiniCoz(Await IstekGonderAsync("PROFILE|" & token.ToString() & "|" & userCode).ConfigureAwait(False))
    End Function

    ''' <summary>
    ''' The upload has two phases. A header line carries the session key and byte count, the code
    ''' waits for "READY", then sends the raw bytes and waits for "UPLOAD_OK". Empty photos and
    ''' photos over 5,242,880 bytes are rejected before connecting.
    ''' </summary>
    Friend Async Function ProfilFotografiYukleAsync(oturumAnahtari As String, fotograf As Byte()) As Task
        If fotograf Is Nothing OrElse fotograf.Length = 0 OrElse fotograf.Length > 5 * 1024 * 1024 Then
            Throw New InvalidOperationException("Profil fotoğrafı geçersiz.")
        End If

        ' The blocking socket calls run on a pool thread.
        Await Task.Run(
            Sub()
                Using client As TcpClient = SohbetBaglantiServisi.ConnectClient(5000)
                    Using stream As NetworkStream = client.GetStream()
                        ' leaveOpen is True, so the outer Using owns the stream that the writer
                        ' and reader share.
                        Using writer As New StreamWriter(stream, New UTF8Encoding(False), 1024, True) With {.AutoFlush = True}
                            Using reader As New StreamReader(stream, Encoding.UTF8, False, 1024, True)
                                writer.WriteLine("USER_PHOTO_UPLOAD|" & oturumAnahtari & "|" & fotograf.Length.ToString())
                                Dim hazirlik As String = reader.ReadLine()
                                ' Object.Equals also covers a null reply when the server closes
                                ' the connection.
                                If Not Object.Equals(hazirlik, "READY") Then
                                    Throw New InvalidOperationException(SunucuHatasiniAl(hazirlik, "Sunucu yüklemeyi başlatmadı."))
                                End If

                                ' AutoFlush has already sent the header line, so the raw bytes
                                ' follow it directly on the stream.
                                stream.Write(fotograf, 0, fotograf.Length)
                                stream.Flush()
                                Dim sonuc As String = reader.ReadLine()
                                If Not Object.Equals(sonuc, "UPLOAD_OK") Then
                                    Throw New InvalidOperationException(SunucuHatasiniAl(sonuc, "Profil fotoğrafı kaydedilemedi."))
                                End If
                            End Using
                        End Using
                    End Using
                End Using
            End Sub).ConfigureAwait(False)
    End Function
End Module
