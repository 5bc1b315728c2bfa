' Replacement chat server for the EvraVik client (written from the client's code, since the real
' server cannot be had). Start: mono ChatServer.exe [port]; it listens on 127.0.0.1.
Imports System.Configuration
Imports System.IO
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim port As Integer
        If args.Length = 0 OrElse Not Integer.TryParse(args(0), port) Then port = Integer.Parse(If(ConfigurationManager.AppSettings("Port"), "3080"))
        Dim dosya = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, If(ConfigurationManager.AppSettings("UsersFile"), "kullanicilar.txt"))
        Dim sunucu As New Sunucu() With {.IlkMesajId = CInt((DateTime.UtcNow - New DateTime(2024, 1, 1)).TotalSeconds)}
        sunucu.Start(port, dosya)
        Console.WriteLine("Sohbet sunucusu 127.0.0.1:" & port.ToString() & " adresinde dinliyor. Kullanıcılar: " & dosya)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
