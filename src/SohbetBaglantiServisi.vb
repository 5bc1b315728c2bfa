Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Friend NotInheritable Class SohbetBaglantiServisi

    ''' <summary>
    ''' The private constructor leaves only the shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared ReadOnly ReconnectDelayMilliseconds() As Integer = {1000, 2000, 5000, 10000}

    Public Shared Function ConnectClient(Optional ByVal timeoutMilliseconds As Integer = 5000) As TcpClient
        Return SohbetSunucuBaglantisi.Connect(timeoutMilliseconds)
    End Function

    ''' <summary>
    ''' Sends SESSION and then HELLO right after connecting, with null values sent as empty fields.
    ''' On success the socket, reader and writer pass to the returned object; on any failure the
    ''' socket is disposed and the error rethrown.
    ''' </summary>
    Public Shared Function OpenAuthenticated(ByVal userCode As String, ByVal sessionToken As String, ByVal protocolVersion As Integer, ByVal clientInstanceId As String, Optional ByVal timeoutMilliseconds As Integer = 5000) As SohbetAktarimBaglantisi
        Dim client = ConnectClient(timeoutMilliseconds)
        Try
            Dim stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.UTF8)
            ' No byte-order mark is written, so the first bytes on the wire are the SESSION
            ' command. AutoFlush sends each line at once.
            Dim writer As New StreamWriter(stream, New UTF8Encoding(False)) With {.AutoFlush = True}

            writer.WriteLine("SESSION|" & If(userCode, String.Empty) & "|" & If(sessionToken, String.Empty))
            writer.WriteLine("HELLO|" & protocolVersion.ToString() & "|" & If(clientInstanceId, String.Empty))

            Return New SohbetAktarimBaglantisi(client, reader, writer)
        Catch
            client.Dispose()
            Throw
        End Try
    End Function

    Public Shared Function GetReconnectDelay(ByVal attempt As Integer) As Integer
        ' Attempts past the end of the table repeat the last delay. Attempt 0 waits 1000 ms,
        ' attempt 2 waits 5000 ms and attempt 9 waits 10000 ms; negative attempts use the first
        ' entry.
        Dim index = Math.Max(0, Math.Min(attempt, ReconnectDelayMilliseconds.Length - 1))
        Return ReconnectDelayMilliseconds(index)
    End Function
End Class

''' <summary>
''' Bundles the socket with the reader and writer, which both wrap its single stream.
''' </summary>
Friend NotInheritable Class SohbetAktarimBaglantisi

    Public Sub New(ByVal client As TcpClient, ByVal reader As StreamReader, ByVal writer As StreamWriter)
        Me.Client = client
        Me.Reader = reader
        Me.Writer = writer
    End Sub

    Public ReadOnly Property Client As TcpClient
    Public ReadOnly Property Reader As StreamReader
    Public ReadOnly Property Writer As StreamWriter
End Class
