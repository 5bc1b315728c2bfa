' Reads server lines until end of stream, passing each one to a callback. Any exception goes to an
' optional error callback, and the optional completion callback always runs last.
Imports System.IO

Friend Module SunucuMesajDinlemeServisi

    Friend Sub Dinle(okuyucu As TextReader, mesajAlindi As Action(Of String), hataOlustu As Action(Of Exception), dinlemeBitti As Action)
        If okuyucu Is Nothing Then Throw New ArgumentNullException(NameOf(okuyucu))
        If mesajAlindi Is Nothing Then Throw New ArgumentNullException(NameOf(mesajAlindi))

        Try
            Dim yanit As String = okuyucu.ReadLine()
            While yanit IsNot Nothing
                mesajAlindi(yanit)
                yanit = okuyucu.ReadLine()
            End While
        Catch hata As Exception
            If hataOlustu IsNot Nothing Then hataOlustu(hata)
        Finally
            If dinlemeBitti IsNot Nothing Then dinlemeBitti()
        End Try
    End Sub

End Module
