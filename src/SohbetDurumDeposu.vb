' Keeps one user's chat-list state in memory (added users, favourites, hidden chats, named folders
' with members, last activity time and message id per chat, drafts) and persists it to one UTF-8
' text file. Each line is a tag letter followed by pipe-separated Base64 fields. The constructor
' fixes the file path. Yukle merges the file into the collections without clearing them first.
' Kaydet rewrites the whole file from the collections.
Imports System.Collections.Generic
Imports System.IO

Friend NotInheritable Class SohbetDurumDeposu
    Private ReadOnly durumDosyasiYolu As String

    ''' <summary>
    ''' A null code becomes "user", and each invalid file-name character becomes an underscore, so
    ''' "a/b" gives roster_a_b.txt. An empty code is kept and gives roster_.txt.
    ''' </summary>
    Public Sub New(userCode As String, Optional storageFolder As String = Nothing)
        Dim hedefKlasor = storageFolder
        If String.IsNullOrWhiteSpace(hedefKlasor) Then
            hedefKlasor = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldaNor", "Chat")
        End If

        Dim guvenliKod = If(userCode, "user")
        Dim invalidChars = Path.GetInvalidFileNameChars()
        Dim compactCode = New String(guvenliKod.Select(Function(character) If(invalidChars.Contains(character), "_"c, character)).ToArray())
        Me.durumDosyasiYolu = Path.Combine(hedefKlasor, "roster_" & compactCode & ".txt")
    End Sub

    Public ReadOnly Property EtkinlikZamanlari As New Dictionary(Of String, DateTime)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property EtkinlikMesajKimlikleri As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Taslaklar As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property EklenenKullanicilar As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property Favoriler As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Property GizlenenSohbetler As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Folder names compare with current-culture rules ignoring case. The member sets created by
    ''' LoadFolder compare ordinally ignoring case.
    ''' </summary>
    Public ReadOnly Property Klasorler As New Dictionary(Of String, HashSet(Of String))(StringComparer.CurrentCultureIgnoreCase)

    ''' <summary>
    ''' A missing file leaves the collections unchanged. A read failure is logged under ROSTER_LOAD,
    ''' and lines applied before it stay in place.
    ''' </summary>
    Public Sub Yukle()
        Try
            If Not File.Exists(durumDosyasiYolu) Then Exit Sub
            For Each line In File.ReadAllLines(durumDosyasiYolu)
                If line.StartsWith("D|", StringComparison.Ordinal) Then
                    LoadDraft(line)
                ElseIf line.StartsWith("A|", StringComparison.Ordinal) Then
                    LoadActivity(line)
                ElseIf line.StartsWith("N|", StringComparison.Ordinal) OrElse line.StartsWith("K|", StringComparison.Ordinal) Then
                    LoadFolder(line)
                Else
                    ' Every other line goes here, and LoadConversationFlag acts only on C, F and
                    ' H, so unknown tags and blank lines are ignored.
                    LoadConversationFlag(line)
                End If
            Next
        Catch ex As Exception
            IstemciTanilamaKaydi.Write("ROSTER_LOAD", ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Lines are written in a fixed order: C, F and H flags, then folders sorted by name with each
    ''' N line followed by its sorted K lines, then activities newest first, then drafts. Failures
    ''' are logged under ROSTER_SAVE.
    ''' </summary>
    Public Sub Kaydet()
        Try
            Directory.CreateDirectory(Path.GetDirectoryName(durumDosyasiYolu))
            Dim lines As New List(Of String)()
            lines.AddRange(EklenenKullanicilar.Select(Function(value) "C|" & Encode(value)))
            lines.AddRange(Favoriler.Select(Function(value) "F|" & Encode(value)))
            lines.AddRange(GizlenenSohbetler.Select(Function(value) "H|" & Encode(value)))
            For Each pair In Klasorler.OrderBy(Function(klasor) klasor.Key)
                ' The N line is what lets a folder with no members survive a reload.
                lines.Add("N|" & Encode(pair.Key))
                lines.AddRange(pair.Value.OrderBy(Function(value) value).Select(Function(value) "K|" & Encode(pair.Key) & "|" & Encode(value)))
            Next
            lines.AddRange(EtkinlikZamanlari.OrderByDescending(Function(pair) pair.Value).
                Select(Function(pair)
                    Dim mesajKimligi As Integer
                    EtkinlikMesajKimlikleri.TryGetValue(pair.Key, mesajKimligi)
                    ' The message id is 0 when the chat has none. For example, ticks
                    ' 638000000000000000, id 42 and chat "ali" give A|638000000000000000|42|YWxp.
                    ' The DateTime kind is not saved, and LoadActivity restores it as Local.
                    Return "A|" & pair.Value.Ticks.ToString() & "|" & mesajKimligi.ToString() & "|" & Encode(pair.Key)
                End Function))
            ' Whitespace-only drafts are dropped here, so a cleared draft is gone after the next
            ' load.
            lines.AddRange(Taslaklar.Where(Function(pair) Not String.IsNullOrWhiteSpace(pair.Value)).
                Select(Function(pair) "D|" & Encode(pair.Key) & "|" & Encode(pair.Value)))

            ' The lines go to a .tmp file first, so if that write throws, the existing state file
            ' is left as it was.
            Dim geciciDosyaYolu = durumDosyasiYolu & ".tmp"
            File.WriteAllLines(geciciDosyaYolu, lines, New System.Text.UTF8Encoding(False))
            If File.Exists(durumDosyasiYolu) Then File.Delete(durumDosyasiYolu)
            File.Move(geciciDosyaYolu, durumDosyasiYolu)
        Catch ex As Exception
            IstemciTanilamaKaydi.Write("ROSTER_SAVE", ex, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' A line that is not valid Base64 is silently skipped. A whitespace-only draft is ignored, and
    ''' a later draft for the same recipient overwrites an earlier one.
    ''' </summary>
    Private Sub LoadDraft(line As String)
        Dim parts = line.Split({"|"c}, 3)
        If parts.Length <> 3 Then Exit Sub

        Try
            Dim recipient = Decode(parts(1))
            Dim draftText = Decode(parts(2))
            If Not String.IsNullOrWhiteSpace(draftText) Then Taslaklar(recipient) = draftText
        Catch
        End Try
    End Sub

    Private Sub LoadActivity(line As String)
        Dim parts = line.Split("|"c)
        Dim ticks As Long
        ' Accepts A|ticks|key, which keeps message id 0, and A|ticks|id|key. Any other field
        ' count, or ticks that do not parse, skips the line.
        If Not (parts.Length = 3 OrElse parts.Length = 4) OrElse Not Long.TryParse(parts(1), ticks) Then Exit Sub

        Dim lastMessageId As Integer
        Try
            Dim encodedRecipient As String
            If parts.Length = 4 Then
                ' An unparsable id leaves lastMessageId at 0 rather than rejecting the line.
                Integer.TryParse(parts(2), lastMessageId)
                encodedRecipient = parts(3)
            Else
                encodedRecipient = parts(2)
            End If

            Dim recipient = Decode(encodedRecipient)

            ' Ticks outside the DateTime range throw here, and the catch skips the line.
            EtkinlikZamanlari(recipient) = New DateTime(ticks, DateTimeKind.Local)
            EtkinlikMesajKimlikleri(recipient) = lastMessageId
        Catch
        End Try
    End Sub

    Private Sub LoadFolder(line As String)
        If line.StartsWith("N|", StringComparison.Ordinal) Then
            Dim folderEncoded = line.Split({"|"c}, 2)
            If folderEncoded.Length <> 2 Then Exit Sub
            Try
                Dim folder = Decode(folderEncoded(1)).Trim()
                ' The ContainsKey check stops an N line that follows K lines from replacing their
                ' members with an empty set.
                If Not String.IsNullOrWhiteSpace(folder) AndAlso Not Klasorler.ContainsKey(folder) Then
                    Klasorler(folder) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                End If
            Catch
            End Try
            Exit Sub
        End If

        Dim parts = line.Split({"|"c}, 3)
        If parts.Length <> 3 Then Exit Sub

        Try
            Dim folder = Decode(parts(1)).Trim()
            Dim recipient = Decode(parts(2)).Trim()
            ' Folder and member names are trimmed, and a blank one drops the line. A K line
            ' creates its folder if no N line did, so N and K lines may come in any order.
            If String.IsNullOrWhiteSpace(folder) OrElse String.IsNullOrWhiteSpace(recipient) Then Exit Sub
            Dim members As HashSet(Of String) = Nothing
            If Not Klasorler.TryGetValue(folder, members) Then
                members = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Klasorler(folder) = members
            End If
            members.Add(recipient)
        Catch
        End Try
    End Sub

    Private Sub LoadConversationFlag(line As String)
        Dim parts = line.Split({"|"c}, 2)
        If parts.Length <> 2 Then Exit Sub

        Dim recipient As String
        Try
            recipient = Decode(parts(1))
        Catch
            Exit Sub
        End Try

        Select Case parts(0)
            Case "C"
                EklenenKullanicilar.Add(recipient)
            Case "F"
                Favoriler.Add(recipient)
            Case "H"
                GizlenenSohbetler.Add(recipient)
        End Select
    End Sub

    ''' <summary>
    ''' Base64 keeps pipes and line breaks in values out of the line format. A null value is written
    ''' as an empty string.
    ''' </summary>
    Private Shared Function Encode(value As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(If(value, String.Empty)))
    End Function

    ''' <summary>
    ''' Throws FormatException on malformed input, and every caller catches it so that the line is
    ''' skipped.
    ''' </summary>
    Private Shared Function Decode(value As String) As String
        Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(value))
    End Function
End Class
