Imports System.IO
Imports System.Reflection
Imports DevExpress.XtraEditors

''' <summary>
''' FrmChat's conversation view: the message menu, choosing a file through the check window,
''' clearing it, the reply bar, the layout that stacks them above the text box, and what server
''' lines change in the open conversation. Private members are reached by reflection; the form is
''' started in the background (never shown) and has no connection.
''' </summary>
Public Class FrmChatGorunumTests
    Implements IDisposable

    Private Const Bayraklar As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    Private ReadOnly form As FrmChat

    Public Sub New()
        Environment.SetEnvironmentVariable("OBREDEX_UI_PREVIEW", "1")
        ' The p3 prefix plus eight hex digits gives each test its own user code.
        form = New FrmChat("p3" & Guid.NewGuid().ToString("N").Substring(0, 8), "anahtar", "Deneme", Nothing, Nothing, False)
        form.ArkaPlandaBaslat()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unlike FrmChatDispatchTests, the form is disposed without an explicit Close.
        form.Dispose()
    End Sub

    Private Function Alan(ad As String) As Object
        Return GetType(FrmChat).GetField(ad, Bayraklar).GetValue(form)
    End Function

    Private Function Cagir(ad As String, ParamArray args As Object()) As Object
        Return GetType(FrmChat).GetMethod(ad, Bayraklar).Invoke(form, args)
    End Function

    Private Function Ust(ad As String) As Integer
        ' Control tops show where txtMessage sits relative to the bars stacked above it.
        Return CType(Alan(ad), Control).Top
    End Function

    ''' <summary>
    ''' Runs islem on the window of type T as soon as it is open (the timer ticks inside its modal
    ''' loop).
    ''' </summary>
    Friend Shared Sub AcilincaYap(Of T As Form)(islem As Action(Of T), Optional turAdi As String = Nothing)
        ' The timer is started before the modal window opens. Its Tick keeps firing inside that
        ' window's message loop on the same thread and finds the window there.
        Dim zamanlayici As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler zamanlayici.Tick,
            Sub()
                ' Requiring DialogResult None skips windows already answered, which lets answers
                ' chain over boxes opened in turn. turAdi narrows the match by runtime type name
                ' when T is as broad as Form.
                Dim pencere = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.DialogResult = DialogResult.None AndAlso (turAdi Is Nothing OrElse f.GetType().Name = turAdi))
                If pencere Is Nothing Then Return
                ' The timer disposes itself on the first match, so islem runs once.
                zamanlayici.Dispose()
                islem(pencere)
            End Sub
        zamanlayici.Start()
    End Sub

    Private Sub Satir(ParamArray satirlar As String())
        For Each line In satirlar
            Cagir("HandleServerMessage", line, Date.MinValue)
        Next
    End Sub

    ''' <summary>Lists the conversations and picks kim's row, as a click in the list does.</summary>
    Private Sub SohbetiAc(kim As String)
        Cagir("KullaniciListesiniFiltrele", "")
        ' RawText is read late-bound, such as a contact key or "👥 Satış [GRP_7]". Setting
        ' SelectedIndex raises the selection change a click would; an unknown kim gives -1, which
        ' is no row.
        CType(Alan("lstusers"), ListBoxControl).SelectedIndex =
            CType(Alan("chatItems"), IEnumerable(Of Object)).ToList().FindIndex(Function(o) CStr(CObj(o).RawText) = kim)
    End Sub

    Private Function Balon(id As Integer) As HtmlContentControl
        ' Bubbles carry their message id in Tag. Single fails if the id is shown zero times or
        ' more than once.
        Return CType(Alan("flowMessage"), Control).Controls.OfType(Of HtmlContentControl)().Single(Function(c) Equals(c.Tag, id))
    End Function

    <Fact>
    Public Sub Acilis_AramaKutusuYeniSohbetDugmesininSolundaBiter()
        form.Show()
        ' Showing the form plus one DoEvents pass lets the layout run before the bounds are
        ' compared.
        Application.DoEvents()
        Dim ara = CType(Alan("txtKullaniciAra"), Control)
        Dim dugme = CType(Alan("buttonkisi"), Control)
        Assert.True(ara.Right <= dugme.Left, ara.Bounds.ToString() & " / " & dugme.Bounds.ToString())
    End Sub

    <Fact>
    Public Sub SagTik_OffersEditAndDeleteOnlyOnOwnText()
        Dim kod = CStr(Alan("kullaniciAdim"))
        ' Message 3 is this user's own file message, and message 4 is a text from ali.
        Satir(FrmChatDispatchTests.MesajSatiri(3, kod, "ali", "rapor.pdf", "file"), FrmChatDispatchTests.MesajSatiri(4, "ali", kod, "b"))
        SohbetiAc("ali")
        Dim sil = CType(Alan("silToolStripMenuItem"), DxMenuOgesi)
        Dim duzenle = CType(Alan("duzenleToolStripMenuItem"), DxMenuOgesi)

        ' A right-button MouseUp on a bubble opens its menu and records the bubble's id in
        ' seciliMesajId.
        Cagir("MessageContext_MouseUp", Balon(3), New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.Equal(3, Alan("seciliMesajId"))
        Assert.True(sil.Visible)
        ' On one's own file message, delete is offered but edit is not.
        Assert.False(duzenle.Visible)

        Cagir("MessageContext_MouseUp", Balon(4), New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.Equal(4, Alan("seciliMesajId"))
        ' On another user's message, neither delete nor edit is offered.
        Assert.False(sil.Visible OrElse duzenle.Visible)
    End Sub

    <Fact>
    Public Sub DosyaSecimi_GonderAttachesAboveTheTextBoxAndClearRemovesIt()
        Dim yol = Path.GetTempFileName()
        Try
            ' The answer must be queued before the call, since the preview window blocks
            ' SelectPendingAttachment while it is open.
            AcilincaYap(Of FrmDosyaOnizleme)(Sub(o) o.DialogResult = DialogResult.OK)
            Cagir("SelectPendingAttachment", yol)

            Assert.Equal(yol, Alan("pendingAttachmentPath"))
            Assert.Equal(Path.GetFileName(yol), CType(Alan("pendingAttachmentName"), LabelControl).Text)
            ' The text box is expected six pixels below the attachment bar; without a bar it
            ' returns to the resting top of 22.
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
            ' Cancelling the preview must leave nothing pending.
            AcilincaYap(Of FrmDosyaOnizleme)(Sub(o) o.DialogResult = DialogResult.Cancel)
            Cagir("SelectPendingAttachment", yol)

            Assert.Null(Alan("pendingAttachmentPath"))
        Finally
            File.Delete(yol)
        End Try
    End Sub

    <Fact>
    Public Sub Yanitla_ShowsThePreviewBarUntilCancelled()
        ' Message 5 goes straight into messagesById, bypassing server lines. Its ** markers and
        ' line feed are expected to flatten to "Toplantı saat 10" in the preview.
        CType(Alan("messagesById"), Dictionary(Of Integer, FrmChat.Mesaj))(5) =
            New FrmChat.Mesaj With {.mesajid = 5, .gonderen = "ali", .alici = "p3", .mesaj = "**Toplantı**" & vbLf & "saat 10"}
        GetType(FrmChat).GetField("seciliMesajId", Bayraklar).SetValue(form, 5)

        Cagir("ReplyMessage_Click", Nothing, EventArgs.Empty)

        Assert.Equal(5, CType(Alan("replyToMessageId"), Integer?))
        Assert.Equal("Toplantı saat 10", CType(Alan("replyComposerPreview"), LabelControl).Text)
        ' The reply bar takes the attachment bar's place above the text box, with the same
        ' six-pixel gap.
        Assert.Equal(CType(Alan("replyComposerBar"), Control).Bottom + 6, Ust("txtMessage"))

        Cagir("CancelReplyComposer")
        Assert.Null(Alan("replyToMessageId"))
        Assert.Equal(22, Ust("txtMessage"))
    End Sub

    <Fact>
    Public Sub SilinenDuzenlenmisMesaj_ShowsOnlyTheDeletedNotice()
        ' Message 6 is edited, then opened, then deleted, so the bubble starts with the edited
        ' text.
        Satir(FrmChatDispatchTests.MesajSatiri(6, CStr(Alan("kullaniciAdim")), "ali", "ilk"), "EDITED_B64|6|" & Kodla64("ikinci"))
        SohbetiAc("ali")

        Satir("DELETE|6")

        ' After the delete, only the deleted notice may remain, not the edited text.
        Assert.Equal("Bu mesaj silindi", CStr(CObj(Balon(6).DataContext).Message))
    End Sub

    <Fact>
    Public Sub SohbetIciArama_FindsTheEditedTextAndTheSender()
        ' Message 20 from ali is edited to "yeni kelime"; message 21 is this user's reply to ali.
        Satir(FrmChatDispatchTests.MesajSatiri(20, "ali", CStr(Alan("kullaniciAdim")), "ilk metin"), "EDITED_B64|20|" & Kodla64("yeni kelime"),
              FrmChatDispatchTests.MesajSatiri(21, CStr(Alan("kullaniciAdim")), "ali", "cevap"))
        Dim ara = CType(Alan("txtAra"), Control)
        ' Only bubbles whose Tag is an Integer count as messages; other HtmlContentControls are
        ' ignored.
        Dim gorunen = Function() CType(Alan("flowMessage"), Control).Controls.OfType(Of HtmlContentControl)().Where(Function(c) TypeOf c.Tag Is Integer).Select(Function(c) CInt(c.Tag)).ToArray()

        ara.Text = "kelime"
        SohbetiAc("ali")
        ' "kelime" exists only in the edited text, so a hit on 20 shows the search uses the
        ' current wording.
        Assert.Equal({20}, gorunen())

        ara.Text = "ali"
        ' The selection handler is called by hand to redraw the bubbles for the new search text.
        Cagir("lstusers_SelectedIndexChanged", Nothing, EventArgs.Empty)
        ' "ali" matches 20 through its sender. Message 21, sent to ali, is expected not to match.
        Assert.Equal({20}, gorunen())
    End Sub

    ''' <summary>Answers the next message boxes in turn and collects their captions.</summary>
    Private Shared Function KutulariYanitla(ParamArray yanitlar As DialogResult()) As List(Of String)
        Dim basliklar As New List(Of String)
        Dim sonraki As Action = Nothing
        ' Message boxes are matched by the type name MessageBoxForm. Each answered box arms the
        ' wait for the next, so boxes are answered in the order they open.
        sonraki = Sub() AcilincaYap(Of Form)(Sub(k)
                                                 basliklar.Add(k.Text)
                                                 ' Count - 1 is the index of the box just recorded,
                                                 ' so the first box gets yanitlar(0).
                                                 k.DialogResult = yanitlar(basliklar.Count - 1)
                                                 If basliklar.Count < yanitlar.Length Then sonraki()
                                             End Sub, "MessageBoxForm")
        sonraki()
        ' The list is filled while the later call runs, and read only after that call returns.
        Return basliklar
    End Function

    <Fact>
    Public Sub BekleyenDosyaSilinince_GonderimHataGosterirVeDosyaBekler()
        ' A path that is never created, so the send finds no file.
        Dim yol = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
        Satir(FrmChatDispatchTests.MesajSatiri(22, "ali", CStr(Alan("kullaniciAdim")), "dosyayı at"))
        SohbetiAc("ali")
        GetType(FrmChat).GetField("pendingAttachmentPath", Bayraklar).SetValue(form, yol)
        Dim kutular = KutulariYanitla(DialogResult.OK)

        Cagir("SendPendingAttachment")

        ' Exactly one box is expected, and the path must stay pending after the failure.
        Assert.Equal({"Obredex Tech Chat"}, kutular)
        Assert.Equal(yol, Alan("pendingAttachmentPath"))
    End Sub

    <Fact>
    Public Sub GrupUyeleri_BaglantiYokkenEklemeVeCikarmaHataGosterir()
        Dim kod = CStr(Alan("kullaniciAdim"))
        ' This user is creator and sole YONETICI, with veli as a member. ayse is registered but
        ' outside the group, so she is the one to add.
        Satir("GROUP_CREATED|GRP_7|Satış|" & kod & "|2026-01-02T10:00:00|" & kod & ",veli|True|" & kod & ":YONETICI")
        CType(Alan("kayitliKullanicilar"), List(Of String)).Add("ayse")
        SohbetiAc("👥 Satış [GRP_7]")

        ' The member picker is answered by checking its first entry and pressing its action
        ' button.
        AcilincaYap(Of FrmUyeSecimi)(Sub(f)
                                         CType(GetType(FrmUyeSecimi).GetField("checkedUyeler", Bayraklar).GetValue(f), CheckedListBoxControl).SetItemChecked(0, True)
                                         GetType(FrmUyeSecimi).GetMethod("ButtonIslem_Click", Bayraklar).Invoke(f, {Nothing, EventArgs.Empty})
                                     End Sub)
        Dim kutular = KutulariYanitla(DialogResult.OK)
        Cagir("uyeEkleToolStripMenuItem_Click", Nothing, EventArgs.Empty)
        ' With no connection, adding must end in one box captioned Hata.
        Assert.Equal({"Hata"}, kutular)

        AcilincaYap(Of FrmUyeCikar)(Sub(f)
                                        CType(GetType(FrmUyeCikar).GetField("listBoxUyeler", Bayraklar).GetValue(f), ListBoxControl).SelectedIndex = 0
                                        GetType(FrmUyeCikar).GetMethod("buttoncikar_Click", Bayraklar).Invoke(f, {Nothing, EventArgs.Empty})
                                    End Sub)
        ' Removing first asks for confirmation, answered Yes, then shows Hata.
        kutular = KutulariYanitla(DialogResult.Yes, DialogResult.OK)
        Cagir("uyeCikarToolStripMenuItem_Click", Nothing, EventArgs.Empty)
        Assert.Equal({"Onay", "Hata"}, kutular)
    End Sub

    <Fact>
    Public Sub TeslimBildirimi_MarksTheOwnBubbleDelivered()
        Satir(FrmChatDispatchTests.MesajSatiri(8, CStr(Alan("kullaniciAdim")), "ali", "Selam"))
        SohbetiAc("ali")
        ' An own message starts with the sent status before any receipt.
        Assert.Equal("✓ Gönderildi", CStr(CObj(Balon(8).DataContext).Status))

        ' A delivery receipt for id 8 is expected to change the bubble's status to delivered.
        Satir("DELIVERY_RECEIPT|8")

        Assert.Equal("✓✓ Teslim edildi", CStr(CObj(Balon(8).DataContext).Status))
    End Sub

    <Fact>
    Public Sub MesajBilgisi_ShowsTheTextAndEachStepOfTheRecipient()
        Satir(FrmChatDispatchTests.MesajSatiri(9, CStr(Alan("kullaniciAdim")), "ali", "Rapor hazır"))
        Dim metinler As New List(Of String)
        Dim topla As Action(Of Control) = Nothing
        ' Walks the whole control tree, so texts of labels nested in panels are collected too.
        topla = Sub(kok)
                    For Each c As Control In kok.Controls
                        metinler.Add(c.Text)
                        topla(c)
                    Next
                End Sub
        ' The window is read and closed in the same tick, so the modal call returns.
        AcilincaYap(Of FrmMesajBilgisi)(Sub(f)
                                            topla(f)
                                            f.Close()
                                        End Sub)

        ' Message 9 with a False flag and a send time in ticks, then ali's entry with a later tick
        ' value and a trailing 0. The window must show the text, delivered, and not yet read.
        Satir("MESSAGE_INFO|9|False|" & New Date(2026, 1, 2, 10, 0, 0).Ticks & "|" & Kodla64("ali") & "," & New Date(2026, 1, 2, 10, 1, 0).Ticks & ",0")

        Assert.Contains("Rapor hazır", metinler)
        Assert.Contains("Teslim edildi", metinler)
        Assert.Contains("Henüz okunmadı", metinler)
    End Sub
End Class
