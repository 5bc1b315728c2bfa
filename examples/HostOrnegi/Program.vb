Imports System.Configuration
Imports System.IO
Imports System.Net.Sockets
Imports EvraVik

' A host program's part in embedding the chat: it signs its user in itself (the AUTH line), starts
' the chat window in the background, shows it, and ends the chat session when the window closes.
' Usage: HostOrnegi.exe <user code> <password>
Module Program

    <STAThread>
    Sub Main(args As String())
        Dim yanit As String
        Using istemci As New TcpClient(ConfigurationManager.AppSettings("ChatServerHost"), CInt(ConfigurationManager.AppSettings("ChatServerPort")))
            Dim akis = istemci.GetStream()
            Dim yazici As New StreamWriter(akis) With {.AutoFlush = True}
            yazici.WriteLine("AUTH|" & args(0) & "|" & args(1))
            yanit = New StreamReader(akis).ReadLine()
        End Using

        ' AUTH_OK|token|user code|display name
        Dim parcalar = If(yanit, "").Split("|"c)
        If parcalar(0) <> "AUTH_OK" Then
            Console.Error.WriteLine("Giriş yapılamadı: " & yanit)
            Environment.Exit(1)
        End If

        Dim sohbet As New FrmChat(parcalar(2), parcalar(1), parcalar(3))
        sohbet.ArkaPlandaBaslat()
        sohbet.SohbetEkraniniAc()
        Application.Run(sohbet)
        sohbet.EntegrasyonOturumunuKapat()
    End Sub
End Module
