' Mutable record of an outgoing message: request id, recipient, text, optional reply id and send
' time, attempt count.
Imports System

Friend NotInheritable Class BekleyenGidenMesaj
    Public Sub New()
    End Sub

    Public Property RequestId As String
    Public Property Recipient As String
    Public Property Text As String
    Public Property ReplyMessageId As Integer?
    Public Property SentAt As DateTime?
    Public Property Attempts As Integer
End Class
