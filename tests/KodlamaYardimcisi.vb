' Shared by the tests: a value as the protocol's UTF-8 Base64 field.
Friend Module KodlamaYardimcisi
    Friend Function Kodla64(metin As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(metin))
    End Function
End Module
