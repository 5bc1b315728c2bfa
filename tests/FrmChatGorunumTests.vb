Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports DevExpress.XtraEditors

''' <summary>
''' FrmChat's conversation view: the message menu, choosing a file through the check window,
''' clearing it, the reply bar, the layout that stacks them above the text box, and the file upload.
''' Private members are reached by reflection; the form is never shown and has no connection.
''' </summary>
<Collection("SohbetSunucusu")>
Public Class FrmChatGorunumTests
    Implements IDisposable

    Private Const Bayraklar As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    Private ReadOnly form As FrmChat

    Public Sub New()
        Environment.SetEnvironmentVariable("OBREDEX_UI_PREVIEW", "1")
        form = New FrmChat("p3" & Guid.NewGuid().ToString("N").Substring(0, 8), "anahtar", "Deneme", Nothing, Nothing, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Private Function Alan(ad As String) As Object
        Return GetType(FrmChat).GetField(ad, Bayraklar).GetValue(form)
    End Function

    Private Function Cagir(ad As String, ParamArray args As Object()) As Object
        Return GetType(FrmChat).GetMethod(ad, Bayraklar).Invoke(form, args)
    End Function

    Private Function Ust(ad As String) As Integer
        Return CType(Alan(ad), Control).Top
    End Function

    ''' <summary>
    ''' Answers the check window with sonuc as soon as it is open (the timer ticks inside its modal
    ''' loop).
    ''' </summary>
    Private Shared Sub OnizlemeyiYanitla(sonuc As DialogResult)
        Dim zamanlayici As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler zamanlayici.Tick,
            Sub()
                Dim onizleme = Application.OpenForms.OfType(Of FrmDosyaOnizleme)().FirstOrDefault()
                If onizleme Is Nothing Then Return
                zamanlayici.Dispose()
                onizleme.DialogResult = sonuc
            End Sub
        zamanlayici.Start()
    End Sub

    <Fact>
    Public Sub SagTik_SelectsTheRowOfTheClickedPartAndOffersEditAndDeleteOnlyOnOwnText()
        Dim kod = CStr(Alan("kullaniciAdim"))
        Dim mesajlar = CType(Alan("messagesById"), Dictionary(Of Integer, FrmChat.Mesaj))
        mesajlar(3) = New FrmChat.Mesaj With {.mesajid = 3, .gonderen = kod, .alici = "ali", .mesaj = "a"}
        mesajlar(4) = New FrmChat.Mesaj With {.mesajid = 4, .gonderen = "ali", .alici = kod, .mesaj = "b"}
        Dim satir As New Panel With {.Tag = 3}
        Dim dosyaAdi As New Label With {.Tag = "rapor.pdf"}
        satir.Controls.Add(dosyaAdi)
        Dim sil = CType(Alan("silToolStripMenuItem1"), DxMenuOgesi)
        Dim duzenle = CType(Alan("duzenleToolStripMenuItem"), DxMenuOgesi)

        Cagir("MessageContext_MouseUp", dosyaAdi, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.Equal(3, Alan("seciliMesajId"))
        Assert.True(sil.Visible AndAlso duzenle.Visible)

        satir.Tag = 4
        Cagir("MessageContext_MouseUp", dosyaAdi, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.Equal(4, Alan("seciliMesajId"))
        Assert.False(sil.Visible OrElse duzenle.Visible)
    End Sub

    <Fact>
    Public Sub DosyaSecimi_GonderAttachesAboveTheTextBoxAndClearRemovesIt()
        Dim yol = Path.GetTempFileName()
        Try
            OnizlemeyiYanitla(DialogResult.OK)
            Cagir("SelectPendingAttachment", yol)

            Assert.Equal(yol, Alan("pendingAttachmentPath"))
            Assert.Equal(Path.GetFileName(yol), CType(Alan("pendingAttachmentName"), LabelControl).Text)
            Assert.Equal(CType(Alan("pendingAttachmentBar"), Control).Bottom + 6, Ust("txtMessage"))

            Cagir("ClearPendingAttachment")
            Assert.Null(Alan("pendingAttachmentPath"))
            Assert.Equal(22, Ust("txtMessage"))
        Finally
            File.Delete(yol)
        End Try
    End Sub

    <Fact>
    Public Sub DosyaSecimi_VazgecAttachesNothing()
        Dim yol = Path.GetTempFileName()
        Try
            OnizlemeyiYanitla(DialogResult.Cancel)
            Cagir("SelectPendingAttachment", yol)

            Assert.Null(Alan("pendingAttachmentPath"))
        Finally
            File.Delete(yol)
        End Try
    End Sub

    <Fact>
    Public Sub Yanitla_ShowsThePreviewBarUntilCancelled()
        CType(Alan("messagesById"), Dictionary(Of Integer, FrmChat.Mesaj))(5) =
            New FrmChat.Mesaj With {.mesajid = 5, .gonderen = "ali", .alici = "p3", .mesaj = "**Toplantı**" & vbLf & "saat 10"}
        GetType(FrmChat).GetField("seciliMesajId", Bayraklar).SetValue(form, 5)

        Cagir("ReplyMessage_Click", Nothing, EventArgs.Empty)

        Assert.Equal(5, CType(Alan("replyToMessageId"), Integer?))
        Assert.Equal("Toplantı saat 10", CType(Alan("replyComposerPreview"), LabelControl).Text)
        Assert.Equal(CType(Alan("replyComposerBar"), Control).Bottom + 6, Ust("txtMessage"))

        Cagir("CancelReplyComposer")
        Assert.Null(Alan("replyToMessageId"))
        Assert.Equal(22, Ust("txtMessage"))
    End Sub

    <Fact>
    Public Sub SilinenDuzenlenmisMesaj_ShowsOnlyTheDeletedNotice()
        form.ArkaPlandaBaslat()
        Dim kod = CStr(Alan("kullaniciAdim"))
        For Each satir In {String.Join("|", 6, kod, "ali", "ilk", "2026-01-02T10:00:00", False, False, "", False, "", "", "text", ""),
                           "EDITED_B64|6|" & Kodla64("ikinci")}
            Cagir("HandleServerMessage", satir, Date.MinValue)
        Next
        Cagir("KullaniciListesiniFiltrele", "")
        Dim liste = CType(Alan("lstusers"), ListBoxControl)
        liste.SelectedIndex = CType(Alan("chatItems"), IEnumerable(Of Object)).ToList().FindIndex(Function(o) CStr(CObj(o).RawText) = "ali")

        Cagir("HandleServerMessage", "DELETE|6", Date.MinValue)

        Dim balon = CType(Alan("flowMessage"), Control).Controls.OfType(Of HtmlContentControl)().Single(Function(c) Equals(c.Tag, 6))
        Assert.Equal("Bu mesaj silindi", CStr(CObj(balon.DataContext).Message))
    End Sub

    <Fact>
    Public Sub DosyaGonder_UploadsWithTheSessionTokenFirst()
        Dim yol = Path.GetTempFileName()
        File.WriteAllBytes(yol, {7, 8, 9})
        GetType(FrmChat).GetField("aktifsohbetkullanicisi", Bayraklar).SetValue(form, "ali")
        Try
            Dim gonderildi As Boolean
            Dim sonuc = GrupFotoServisiTests.SunucuylaCalistir("READY", 3, "UPLOAD_OK|1",
                Sub()
                    Dim gorev = CType(Cagir("DosyaGonder", yol, CancellationToken.None), Task(Of Boolean))
                    Dim sinir = DateTime.UtcNow.AddSeconds(10)
                    Do Until gorev.IsCompleted OrElse DateTime.UtcNow > sinir
                        Application.DoEvents()
                        Thread.Sleep(10)
                    Loop
                    gonderildi = gorev.Result
                End Sub)

            Dim ozet = BitConverter.ToString(SHA256.Create().ComputeHash(New Byte() {7, 8, 9})).Replace("-", String.Empty)
            Assert.True(gonderildi)
            Assert.Equal("FILE_UPLOAD_V3|anahtar|ali|" & Convert.ToBase64String(Encoding.UTF8.GetBytes(Path.GetFileName(yol))) & "|3|" & ozet, sonuc.Item1)
            Assert.Equal(New Byte() {7, 8, 9}, sonuc.Item2)
        Finally
            File.Delete(yol)
        End Try
    End Sub
End Class
