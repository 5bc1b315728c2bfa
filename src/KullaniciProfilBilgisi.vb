''' <summary>
''' Two plain data holders: a user's full profile with optional photo bytes, and a lighter list item
''' whose ToString builds its display label.
''' </summary>
Friend NotInheritable Class KullaniciProfilBilgisi
    Public Property Code As String
    Public Property DisplayName As String
    Public Property Department As String
    Public Property Email As String
    Public Property JobTitle As String
    Public Property Description As String
    Public Property Photo As Byte()
    Public ReadOnly Property HasPhoto As Boolean
        Get
            Return Photo IsNot Nothing AndAlso Photo.Length > 0
        End Get
    End Property
End Class

Friend NotInheritable Class KullaniciSecimOgesi
    Public Property Code As String
    Public Property DisplayName As String
    Public Property Department As String

    Public Overrides Function ToString() As String
        ' A blank DisplayName falls back to Code. For example, Code "u1" with Department "IT"
        ' gives "u1  ·  IT".
        Dim displayLabel As String = If(String.IsNullOrWhiteSpace(DisplayName), Code, DisplayName)
        Return If(String.IsNullOrWhiteSpace(Department), displayLabel, displayLabel & "  ·  " & Department)
    End Function
End Class
