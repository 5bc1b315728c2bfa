''' <summary>
''' Checks the rich-text helpers: HTML building, stripping markers to plain text, and picking the
''' first link for a preview.
''' </summary>
Public Class ZenginMetinTests

    <Fact>
    Public Sub MesajMetniBicimlenir()
        Assert.Equal("<b class='rich-bold'>Merhaba</b> <span class='mention'>@ali</span>", ZenginMetinServisi.HtmlOlustur("**Merhaba** @ali"))
    End Sub

    <Theory>
    <InlineData("<i>&", "&lt;i&gt;&#38;")>
    <InlineData("**a** ve **b**", "<b class='rich-bold'>a</b> ve <b class='rich-bold'>b</b>")>
    <InlineData("**a" & vbLf & "b**", "<b class='rich-bold'>a<br>b</b>")>
    <InlineData("my_var_name _bu_", "my_var_name <span class='rich-italic'>bu</span>")>
    <InlineData("`x` ali@ornek", "<span class='inline-code'>x</span> ali@ornek")>
    <InlineData("- a" & vbCrLf & " - b", "<span class='bullet'>•</span> a<br> - b")>
    Public Sub HtmlBicimKurallari(metin As String, beklenen As String)
        ' The cases require escaping before formatting, bold that spans a line break, no italics
        ' for underscores inside words, no mention for e-mail-like text, and bullets only at the
        ' true start of a line.
        Assert.Equal(beklenen, ZenginMetinServisi.HtmlOlustur(metin))
    End Sub

    <Theory>
    <InlineData("**a** _b_ `c` my_var_name @ali", "a b c my_var_name @ali")>
    <InlineData("`**x**`", "x")>
    Public Sub DuzMetinIsaretleriSiler(metin As String, beklenen As String)
        ' Markers inside a code span are stripped as well, and mid-word underscores and mentions
        ' are kept.
        Assert.Equal(beklenen, ZenginMetinServisi.DuzMetin(metin))
    End Sub

    <Theory>
    <InlineData("bak (https://Ornek.com/a/b).", "https://ornek.com/a/b", "ornek.com", "/a/b")>
    <InlineData("http://a.com ve http://b.com/x", "http://a.com/", "a.com", "Bağlantıyı görüntüle")>
    <InlineData("https://h.com/aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa", "https://h.com/aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa", "h.com", "/aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa...")>
    <InlineData("bağlantı yok", Nothing, Nothing, Nothing)>
    Public Sub IlkBaglantiOnizlenir(metin As String, url As String, host As String, aciklama As String)
        ' Trailing punctuation and brackets are dropped, the host is lowercased, only the first
        ' URL counts, a bare host gets "/" with a fallback description, and long paths end in
        ' "...".
        Dim b = ZenginMetinServisi.IlkBaglanti(metin)
        ' The null-conditional lets the no-link case expect Nothing for all three values.
        Assert.Equal(url, b?.Url)
        Assert.Equal(host, b?.Host)
        Assert.Equal(aciklama, b?.Aciklama)
    End Sub
End Class
