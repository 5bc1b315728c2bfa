Imports System.Configuration
Imports System.Net.Sockets

Friend Module SohbetSunucuBaglantisi

    ''' <summary>
    ''' Guards the configured host and port fields, which are written by Ayarla and read by Host and
    ''' Port from any thread.
    ''' </summary>
    Private ReadOnly ayarKilidi As New Object()
    Private ayarlanmisHost As String = String.Empty
    Private ayarlanmisPort As Integer

    ''' <summary>
    ''' Validates before taking the lock, so an invalid host or port leaves the earlier values
    ''' untouched. The host is stored trimmed.
    ''' </summary>
    Friend Sub Ayarla(ByVal host As String, ByVal port As Integer)
        If String.IsNullOrWhiteSpace(host) Then Throw New ArgumentException("Chat sunucu adresi boş olamaz.", NameOf(host))
        If port < 1 OrElse port > 65535 Then Throw New ArgumentOutOfRangeException(NameOf(port), "Chat sunucu portu 1-65535 arasında olmalıdır.")

        SyncLock ayarKilidi
            ayarlanmisHost = host.Trim()
            ayarlanmisPort = port
        End SyncLock
    End Sub

    ''' <summary>
    ''' A value set through Ayarla wins. Otherwise the ChatServerHost app setting is used, falling
    ''' back to a built-in default, and either value is trimmed.
    ''' </summary>
    Friend ReadOnly Property Host As String
        Get
            SyncLock ayarKilidi
                If Not String.IsNullOrWhiteSpace(ayarlanmisHost) Then
                    Return ayarlanmisHost
                End If
            End SyncLock

            Return If(ConfigurationManager.AppSettings("ChatServerHost"), "203.0.113.10").Trim()
        End Get
    End Property

    ''' <summary>
    ''' A port set above zero wins. Otherwise ChatServerPort is parsed from app settings, and a
    ''' missing or non-numeric value gives the built-in default.
    ''' </summary>
    Friend ReadOnly Property Port As Integer
        Get
            Dim parsedPort As Integer
            SyncLock ayarKilidi
                If ayarlanmisPort > 0 Then
                    Return ayarlanmisPort
                End If
            End SyncLock

            Return If(Integer.TryParse(ConfigurationManager.AppSettings("ChatServerPort"), parsedPort), parsedPort, 3080)
        End Get
    End Property

    Friend Function Connect(Optional ByVal timeoutMilliseconds As Integer = 5000) As TcpClient
        ' Blocks on the async connect. Because ConnectAsync uses ConfigureAwait(False), its
        ' continuations avoid the caller's synchronization context, so this wait does not stall on
        ' a UI thread. Connect passes its own 5000 ms default rather than ConnectAsync's 8000 ms.
        Return ConnectAsync(timeoutMilliseconds).GetAwaiter().GetResult()
    End Function

    Friend Async Function ConnectAsync(Optional ByVal timeoutMilliseconds As Integer = 8000) As Task(Of TcpClient)
        Dim client As New TcpClient() With {.NoDelay = True}

        Try
            ' Host and Port are read on every attempt, so a later Ayarla call applies to the next
            ' connection.
            Dim connectTask = client.ConnectAsync(Host, Port)
            Dim winner = Await Task.WhenAny(connectTask, Task.Delay(timeoutMilliseconds)).ConfigureAwait(False)
            ' If the delay finishes first, a TimeoutException is thrown and the Catch disposes the
            ' client, closing the pending attempt.
            If winner IsNot connectTask Then Throw New TimeoutException("Chat sunucusuna bağlantı zaman aşımına uğradı.")
            ' Awaiting the finished task rethrows any connection error, which the Catch handles
            ' the same way.
            Await connectTask.ConfigureAwait(False)
            Return client
        Catch
            client.Dispose()
            Throw
        End Try
    End Function
End Module
