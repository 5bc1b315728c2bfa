' Builds the chat form's visible pieces: the conversation header, the current-user header and
' status button, and the DevExpress HtmlContentControl rows (text bubbles, file cards, date
' separators, a start notice and a new-messages divider) that fill the flowMessage panel. Every
' row sizes itself from flowMessage's client width minus its horizontal padding and 24 pixels, and
' ResizeMessageRows reapplies that rule to rows already added. Headers read the shared
' kullaniciProfilleri and kullanicidurumlari dictionaries and are redrawn by replacing their
' DataContext and then calling RefreshDataContext. Message and file rows store the Integer message
' id in Tag, while the other rows store String markers.
Imports System.IO
Imports System.Net
Imports DevExpress.Utils
Imports DevExpress.Utils.Html
Imports DevExpress.XtraEditors

Partial Public Class FrmChat
    Inherits XtraForm

    ''' <summary>
    ''' Fills the conversation header's title and subtitle. Group conversations use an empty user
    ''' id, so the profile lookup is skipped for them.
    ''' </summary>
    Private Sub UpdateConversationHeader(rawText As String, isGroup As Boolean)
        Dim userId As String = If(isGroup, String.Empty, HedefKoduAl(rawText))

        Dim info As KullaniciProfilBilgisi = Nothing
        If Not isGroup Then
            kullaniciProfilleri.TryGetValue(userId, info)
        End If

        Dim title As String
        If isGroup Then
            ' HedefKoduAl can yield a blank key for a group. If the trimmed raw text itself starts
            ' with "GRP_" (any case), that trimmed text becomes the key.
            Dim conversationKey As String = HedefKoduAl(rawText)

            If String.IsNullOrWhiteSpace(conversationKey) AndAlso
            Not String.IsNullOrWhiteSpace(rawText) AndAlso
            rawText.Trim().StartsWith("GRP_", StringComparison.OrdinalIgnoreCase) Then
                conversationKey = rawText.Trim()
            End If

            ' The group's display name is passed through CompactGroupName with a limit of 17 so it
            ' fits the header.
            title = CompactGroupName(GetConversationDisplayName(conversationKey), 17)
        Else
            ' Direct chats show the profile's DisplayName and fall back to the bare user id when
            ' there is no profile or the name is blank.
            title = If(info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.DisplayName),
                   info.DisplayName,
                   userId)
        End If

        Dim presenceText As String

        Dim status As String = Nothing
        kullanicidurumlari.TryGetValue(userId, status)

        ' For groups this presence text is replaced by a fixed label. For direct chats the job
        ' title is prefixed, so "Analyst" and "Online" become "Analyst · Online".
        presenceText = GetPresenceText(userId)
        If isGroup Then
            presenceText = "Grup sohbeti"
        Else
            presenceText = If(info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.JobTitle),
                info.JobTitle & " · " & presenceText,
                presenceText)
        End If

        ' A new view model is assigned rather than the old one being mutated. RefreshDataContext
        ' must follow, or the template keeps showing the previous values.
        conversationTitle.DataContext = New HeaderViewModel() With {
            .Title = title,
            .Subtitle = presenceText
        }
        conversationTitle.RefreshDataContext()
    End Sub


    ''' <summary>
    ''' Redraws the brand header and the status button for the signed-in user. A missing entry in
    ''' kullanicidurumlari falls back to durumServisi.CurrentStatus.
    ''' </summary>
    Private Sub ApplyCurrentUserToLayout()
        Dim info As KullaniciProfilBilgisi = Nothing
        kullaniciProfilleri.TryGetValue(kullaniciAdim, info)
        Dim status As String = Nothing
        kullanicidurumlari.TryGetValue(kullaniciAdim, status)

        ' PresenceDisplayName feeds the button text. The header and the button each get their own
        ' indicator image from CreatePresenceIndicatorImage, so disposing one image never affects
        ' the other.
        Dim displayName = PresenceDisplayName(If(status, durumServisi.CurrentStatus))
        ' The previous model is captured before replacement so its presence image can be released
        ' after the header has switched to the new one.
        Dim oldModel = TryCast(brandHeader.DataContext, HeaderViewModel)
        ' Title falls back to currentDisplayName and subtitle to the login name kullaniciAdim when
        ' the profile or its field is missing or blank.
        brandHeader.DataContext = New HeaderViewModel() With {
            .Title = If(info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.DisplayName), info.DisplayName, currentDisplayName),
            .Subtitle = If(info IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(info.Department), info.Department, kullaniciAdim),
            .PresenceImage = CreatePresenceIndicatorImage(If(status, durumServisi.CurrentStatus))
        }

        If btnDurumGuncelle IsNot Nothing Then
            ' The old button image is disposed only after the new one is assigned, so the button
            ' never holds a disposed image.
            Dim oldButtonImage = btnDurumGuncelle.ImageOptions.Image
            btnDurumGuncelle.ImageOptions.Image = CreatePresenceIndicatorImage(If(status, durumServisi.CurrentStatus))
            btnDurumGuncelle.Text = displayName
            If oldButtonImage IsNot Nothing Then
                oldButtonImage.Dispose()
            End If
        End If

        brandHeader.RefreshDataContext()

        ' Disposal happens after RefreshDataContext, so the header is already rendering the new
        ' image when the old one is freed.
        If oldModel IsNot Nothing AndAlso oldModel.PresenceImage IsNot Nothing Then
            oldModel.PresenceImage.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Applies the shared row-width rule to every control in flowMessage. For example, a client
    ''' width of 800 with 10 pixels of padding on each side gives 800 - 20 - 24 = 756. A client
    ''' width of 300 drops below the floor, so the width is 320.
    ''' </summary>
    Private Sub ResizeMessageRows()
        Dim rowWidth = Math.Max(320, flowMessage.ClientSize.Width - flowMessage.Padding.Horizontal - 24)
        For Each rowControl As Control In flowMessage.Controls
            rowControl.Width = rowWidth
        Next
    End Sub

    ''' <summary>
    ''' Builds one text-message row. Only group messages from other people get an avatar or its
    ''' placeholder, only own messages show the status span, and only others' messages show the
    ''' sender name.
    ''' </summary>
    Private Function CreateMessageHtmlControl(messageId As Integer, sender As String, message As String, [date] As DateTime, mine As Boolean, status As String, Optional replyMessageId As Integer = 0, Optional replySender As String = Nothing, Optional replyPreview As String = Nothing, Optional groupMessage As Boolean = False, Optional showGroupAvatar As Boolean = False, Optional senderCode As String = Nothing) As HtmlContentControl

        Dim avatarImage As Image = Nothing

        Dim rowWidth = Math.Max(360, flowMessage.ClientSize.Width - flowMessage.Padding.Horizontal - 24)
        ' The bubble cap is clamped between 260 and 520. A row of 756 gives 656, capped to 520,
        ' and a 360 row gives 260.
        Dim bubbleMaxWidth = Math.Min(520, Math.Max(260, rowWidth - 100))
        ' The text is split into lines with a limit of 58 before it is converted to HTML. The link
        ' lookup uses the original text, and a found link reserves 72 pixels for the link card.
        Dim normalizedMessage = MesajSunumServisi.MesajiSatirlaraBol(message, 58)
        Dim htmlMessage = ZenginMetinServisi.HtmlOlustur(normalizedMessage)
        Dim linkInfo = ZenginMetinServisi.IlkBaglanti(message)
        Dim linkHeight = If(linkInfo Is Nothing, 0, 72)
        ' This text is spliced straight into the markup instead of being bound through ${...}, so
        ' it must be HTML-encoded. Ampersands are then rewritten as the numeric reference &#38;.
        ' Keep the same encoding for every spliced value below.
        Dim senderDisplayName As String = WebUtility.HtmlEncode(GetDisplayName(sender)).Replace("&amp;", "&#38;")
        Dim replySenderHtml As String = WebUtility.HtmlEncode(If(replySender, String.Empty)).Replace("&amp;", "&#38;")
        Dim replyPreviewHtml As String = WebUtility.HtmlEncode(If(replyPreview, String.Empty)).Replace("&amp;", "&#38;")

        If groupMessage AndAlso showGroupAvatar AndAlso Not mine Then
            Dim senderInfo As KullaniciProfilBilgisi = Nothing
            ' The trimmed senderCode is the profile key. When it is blank, no profile is looked up
            ' and the avatar name comes from sender instead.
            Dim senderKey As String = If(senderCode, String.Empty).Trim()

            If Not String.IsNullOrWhiteSpace(senderKey) Then
                kullaniciProfilleri.TryGetValue(senderKey, senderInfo)
            End If

            avatarImage = CreateProfileImage(
                senderInfo,
                GetDisplayName(If(String.IsNullOrWhiteSpace(senderKey), sender, senderKey)),
                36, 36
            )
        End If
        Dim textSize As Size
        Using measureFont As New Font("Segoe UI", 10.0F)
            ' The measuring width is the bubble cap minus 44, which matches the bubble's 15-pixel
            ' side padding plus a margin. WordBreak makes the height grow with wrapped lines.
            textSize = TextRenderer.MeasureText(normalizedMessage, measureFont, New Size(bubbleMaxWidth - 44, 0), TextFormatFlags.WordBreak)
        End Using
        ' Reserves room for the reply card only when the message replies to an id greater than
        ' zero.
        Dim replyHeight = If(replyMessageId > 0, 76, 0)
        Dim cachedMessage = GetCachedMessage(messageId)
        Dim statusClass = "sent"
        ' Read state takes precedence: okundu or at least one reader in okuyanlar gives "seen",
        ' then teslimedildi gives "delivered". A message missing from the cache stays "sent".
        If cachedMessage IsNot Nothing Then
            If cachedMessage.okundu OrElse (cachedMessage.okuyanlar IsNot Nothing AndAlso cachedMessage.okuyanlar.Count > 0) Then
                statusClass = "seen"
            ElseIf cachedMessage.teslimedildi Then
                statusClass = "delivered"
            Else
                statusClass = "sent"
            End If
        End If
        ' Height is the larger of a minimum (82 for own messages, 98 for others) and the measured
        ' text plus padding, reply and link space. For an own message with 34 pixels of text and a
        ' reply: 34 + 58 + 76 = 168, which exceeds 82, so the height is 168.
        Dim control = New HtmlContentControl() With {
            .Width = rowWidth,
            .Height = Math.Max(If(mine, 82, 98), textSize.Height + If(mine, 58, 76) + replyHeight + linkHeight),
            .Margin = New Padding(0, 3, 0, 3),
            .BackColor = Color.FromArgb(246, 248, 252),
            .AutoScroll = False,
            .AllowFocus = False,
            .AllowContentSelection = DefaultBoolean.True,
            .Tag = messageId,
            .DataContext = New MessageBubbleViewModel() With {
                .Sender = GetDisplayName(sender),
                .AvatarImage = avatarImage,
                .Message = normalizedMessage,
                .Time = [date].ToString("HH:mm"),
                .Status = status,
                .StatusClass = statusClass
            }
        }

        Dim replyHtml = String.Empty
        If replyMessageId > 0 Then
            ' The id 'reply' is the element id the click handler below matches on. Sender and
            ' preview are the pre-encoded values.
            replyHtml = "<div id='reply' class='reply-card'><div class='reply-accent'></div><div class='reply-copy'><div class='reply-caption'>YANITLANAN MESAJ</div><div class='reply-sender'>" &
                replySenderHtml & "</div><div class='reply-preview'>" & replyPreviewHtml & "</div></div></div>"
        End If
        Dim linkHtml As String = String.Empty

        If linkInfo IsNot Nothing Then
            ' Host and description are spliced into the markup, so they get the same encoding as
            ' the sender name.
            Dim linkHost = WebUtility.HtmlEncode(linkInfo.Host).Replace("&amp;", "&#38;")
            Dim linkDescription = WebUtility.HtmlEncode(linkInfo.Aciklama).Replace("&amp;", "&#38;")
            linkHtml = $"<div class='link-card'><div class='link-caption'>BAĞLANTI</div><div class='link-host'>{linkHost}</div><div class='link-desc'>{linkDescription}</div></div>"
        End If

        Dim avatarHtml As String = String.Empty
        ' In groups, others' messages without an avatar get a 36-pixel-wide placeholder, the same
        ' width as the avatar, so consecutive bubbles stay aligned.
        If groupMessage AndAlso Not mine Then
            avatarHtml = If(showGroupAvatar,
                "<img class='message-avatar' src='${AvatarImage}'/>",
                "<div class='message-avatar-placeholder'></div>")
        End If

        ' htmlMessage and the encoded fields are concatenated into the markup, while Time, Status,
        ' StatusClass, AvatarImage and HighlightClass are bound from the DataContext through
        ' ${...}.
        Dim markup = If(mine,
            "<div class='row mine ${HighlightClass}'><div class='bubble'>" & replyHtml & "<div class='message'>" & htmlMessage & "</div>" & linkHtml & "<div class='meta'>${Time}<span class='status ${StatusClass}'>${Status}</span></div></div></div>",
            "<div class='row other ${HighlightClass}'>" & avatarHtml & "<div class='bubble'><div class='sender'>" & senderDisplayName & "</div>" & replyHtml & "<div class='message'>" & htmlMessage & "</div>" & linkHtml & "<div class='meta'>${Time}</div></div></div>")
        ' Widths follow bubbleMaxWidth: the reply card is max(230, cap - 50) and its text column
        ' is max(170, cap - 115), so a 520 cap gives 470 and 405. The .focus rule applies when the
        ' bound HighlightClass yields focus.
        Dim style = ".row{display:flex;height:100%;padding:4px 6px;}.mine{justify-content:flex-end;} .other{justify-content:flex-start;}.message-avatar{width:36px;height:36px;border-radius:18px;object-fit:cover;background-color:#e8f1fb;margin-right:10px;margin-top:4px;} .message-avatar-placeholder{width:36px;height:1px;margin-right:10px;}.bubble{max-width:" & bubbleMaxWidth.ToString() & "px;padding:12px 15px;border-radius:16px;}.mine .bubble{background-color:#dcecff;color:#183653;border-bottom-right-radius:5px;}.other .bubble{background-color:white;color:#273449;border-bottom-left-radius:5px;}.focus .bubble{background-color:#fff4b8;border:2px solid #f3c33c;}.sender{font-size:11px;font-weight:700;color:#185b9e;margin-bottom:6px;}.reply-card{display:flex;align-items:center;width:" & Math.Max(230, bubbleMaxWidth - 50).ToString() & "px;padding:9px 10px 9px 0;margin-bottom:10px;border-radius:10px;background-color:#f4f8fd;}.mine .reply-card{background-color:#ffffff;}.reply-accent{width:4px;height:48px;background-color:#2484d8;margin-right:10px;}.reply-copy{display:flex;flex-direction:column;width:" & Math.Max(170, bubbleMaxWidth - 115).ToString() & "px;}.reply-caption{font-size:8px;font-weight:800;color:#70839a;margin-bottom:2px;}.reply-sender{font-size:11px;font-weight:800;color:#1766aa;margin-bottom:2px;}.reply-preview{font-size:10px;color:#51657b;}.message{font-size:13px;white-space:pre-wrap;overflow-wrap:anywhere;word-break:break-word;line-height:1.45;}b.rich-bold{font-family:'Segoe UI Semibold';font-weight:900;} .rich-bold{font-family:'Segoe UI Semibold';font-weight:900;} .rich-italic{font-style:italic;} .mention{background-color:#e8f1ff;color:#1d4ed8;font-weight:700;padding:1px 4px;border-radius:5px;} .inline-code{background-color:#eef2f7;color:#334155;padding:2px 5px;border-radius:5px;font-family:Consolas;} .bullet{color:#2563eb;font-weight:800;}.link-card{margin-top:10px;padding:9px 11px;border-radius:10px;background-color:#f7f9fc;border:1px solid #e2e8f0;} .mine .link-card{background-color:#f8fbff;} .link-caption{font-size:8px;font-weight:800;color:#94a3b8;} .link-host{font-size:11px;font-weight:800;color:#1d4ed8;margin-top:2px;} .link-desc{font-size:9px;color:#64748b;margin-top:2px;}.meta{font-size:10px;color:#60758e;text-align:right;margin-top:8px;} .other .meta{color:#60758e;font-weight:600;}.status{font-size:12px;font-weight:800;margin-left:5px;} .status.sent{color:#94a3b8;} .status.delivered{color:#2563eb;} .status.seen{color:#16a34a;}"

        control.HtmlTemplate.Set(markup, style)

        ' The avatar bitmap belongs to this row and is disposed together with the control.
        If avatarImage IsNot Nothing Then
            AddHandler control.Disposed, AddressOf avatarImage.Dispose
        End If

        AddHandler control.MouseUp, AddressOf MessageContext_MouseUp
        AddHandler control.Click, AddressOf MessageControl_Click
        ' A click on the reply card jumps to the replied-to message.
        If replyMessageId > 0 Then AddHandler control.ElementMouseClick, Sub(s As Object, e As DxHtmlElementMouseEventArgs) If e.ElementId = "reply" Then ScrollToSearchedMessage(replyMessageId)
        Return control
    End Function

    ''' <summary>
    ''' Builds a fixed-height (102) attachment card. Path.GetFileName removes any directory part,
    ''' and a blank name becomes "Dosya eki".
    ''' </summary>
    Private Function CreateFileHtmlControl(messageId As Integer, fileName As String, [date] As DateTime, mine As Boolean) As HtmlContentControl
        Dim safeFileName = Path.GetFileName(If(fileName, String.Empty).Trim())
        If String.IsNullOrWhiteSpace(safeFileName) Then
            safeFileName = "Dosya eki"
        End If

        Dim rowWidth = Math.Max(360, flowMessage.ClientSize.Width - flowMessage.Padding.Horizontal - 24)
        Dim control = New HtmlContentControl() With {
            .Width = rowWidth,
            .Height = 102,
            .Margin = New Padding(0, 3, 0, 10),
            .BackColor = Color.FromArgb(246, 248, 252),
            .AutoScroll = False,
            .AllowFocus = False,
            .Tag = messageId,
            .DataContext = New MessageBubbleViewModel() With {
                .FileName = safeFileName,
                .FileIcon = GetAttachmentIcon(safeFileName),
                .Time = [date].ToString("HH:mm")
            }
        }

        ' The two markup variants differ only in the row's mine or other class, which sets the
        ' card's alignment and colours.
        Dim markup = If(mine, "<div class='row mine'><div class='file-card'><div class='icon'>${FileIcon}</div><div class='file-copy'><div class='file-name'>${FileName}</div><div class='file-footer'><span class='time'>${Time}</span><span id='download' class='download'>İndir</span></div></div></div></div>", "<div class='row other'><div class='file-card'><div class='icon'>${FileIcon}</div><div class='file-copy'><div class='file-name'>${FileName}</div><div class='file-footer'><span class='time'>${Time}</span><span id='download' class='download'>İndir</span></div></div></div></div>")
        Dim style = ".row{display:flex;height:100%;padding:5px 6px 10px 6px;}.mine{justify-content:flex-end;} .other{justify-content:flex-start;}.file-card{display:flex;align-items:center;width:350px;padding:13px 16px;border-radius:16px;background-color:#ffffff;border:1px solid #e5eaf1;}.mine .file-card{background-color:#e5f0ff;border-color:#c9ddf7;}.icon{display:flex;align-items:center;justify-content:center;width:42px;height:42px;border-radius:12px;background-color:#f1f5f9;font-size:22px;margin-right:13px;}.file-copy{display:flex;flex-direction:column;flex-grow:1;}.file-name{font-size:12px;font-weight:700;color:#273449;line-height:1.35;}.file-footer{display:flex;align-items:center;margin-top:8px;}.time{font-size:10px;color:#64748b;font-weight:600;}.download{font-size:10px;color:#2563eb;cursor:pointer;font-weight:700;margin-left:14px;}"
        control.HtmlTemplate.Set(markup, style)

        ' The handler does not check e.ElementId, so a click on any element of the card opens the
        ' cached attachment for messageId.
        AddHandler control.ElementMouseClick,
            Sub(sender As Object, e As DxHtmlElementMouseEventArgs)
                OpenCachedMessageAttachment(messageId)
            End Sub

        AddHandler control.MouseUp, AddressOf MessageContext_MouseUp
        AddHandler control.Click, AddressOf MessageControl_Click

        Return control
    End Function

    ''' <summary>
    ''' Case-insensitive because the extension is lowercased. A null name or a name without an
    ''' extension gives an empty string and returns False.
    ''' </summary>
    Private Shared Function IsImageAttachment(fileName As String) As Boolean
        Dim ext = Path.GetExtension(If(fileName, String.Empty)).ToLowerInvariant()
        Return ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".gif" OrElse ext = ".bmp" OrElse
               ext = ".webp"
    End Function

    ''' <summary>
    ''' The image check runs first. Other known document and archive extensions map to their own
    ''' glyph, and anything else gets the generic attachment glyph.
    ''' </summary>
    Private Shared Function GetAttachmentIcon(fileName As String) As String
        Dim ext = Path.GetExtension(If(fileName, String.Empty)).ToLowerInvariant()
        If IsImageAttachment(fileName) Then Return "🖼"
        If ext = ".pdf" Then Return "📕"
        If ext = ".ppt" OrElse ext = ".pptx" Then Return "📊"
        If ext = ".doc" OrElse ext = ".docx" Then Return "📝"
        If ext = ".xls" OrElse ext = ".xlsx" Then Return "📈"
        If ext = ".zip" OrElse ext = ".rar" OrElse ext = ".7z" Then Return "🗜"
        Return "📎"
    End Function

    ''' <summary>
    ''' Compares calendar dates only, against the local DateTime.Today. Other days are formatted
    ''' with day, month name, year and weekday name in the tr-TR culture.
    ''' </summary>
    Private Shared Function GetDateSeparatorLabel(messageDate As DateTime) As String
        If messageDate.Date = DateTime.Today Then Return "Bugün"
        If messageDate.Date = DateTime.Today.AddDays(-1) Then Return "Dün"
        Return messageDate.ToString("dd MMMM yyyy dddd", New Globalization.CultureInfo("tr-TR"))
    End Function

    ''' <summary>
    ''' The Tag carries a "DATE_SEPARATOR|" prefix and a yyyy-MM-dd date, so code scanning
    ''' flowMessage can tell a separator and its day apart from message rows, which carry an Integer
    ''' id.
    ''' </summary>
    Private Function CreateDateSeparator([date] As DateTime) As HtmlContentControl
        Dim label = GetDateSeparatorLabel([date])
        Dim separatorWidth = Math.Max(320, flowMessage.ClientSize.Width - flowMessage.Padding.Horizontal - 24)
        Dim control = New HtmlContentControl() With {
            .Width = separatorWidth,
            .Height = 42,
            .Margin = New Padding(0, 7, 0, 10),
            .BackColor = Color.FromArgb(246, 248, 252),
            .AutoScroll = False,
            .AllowFocus = False,
            .Tag = "DATE_SEPARATOR|" & [date].ToString("yyyy-MM-dd"),
            .DataContext = New With {.Label = label}
        }
        control.HtmlTemplate.Set("<div class='date-row'><div class='line'></div><div class='date'>${Label}</div><div class='line'></div></div>",
                                 ".date-row{display:flex;align-items:center;justify-content:center;height:38px;padding:0 18px;} .line{height:1px;background-color:#dce3ed;flex-grow:1;} .date{font-size:10px;font-weight:600;color:#66758a;background-color:#eef2f7;border:1px solid #dde4ee;border-radius:12px;padding:4px 12px;margin:0 10px;}")
        Return control
    End Function

    Private Function CreateConversationStartNotice() As HtmlContentControl
        Dim rowWidth = Math.Max(320, flowMessage.ClientSize.Width - flowMessage.Padding.Horizontal - 24)
        ' The notice card is clamped between 320 and 560 pixels. A 756 row gives 656, capped to
        ' 560.
        Dim noticeWidth = Math.Min(560, Math.Max(320, rowWidth - 100))
        Dim control = New HtmlContentControl() With {
            .Width = rowWidth,
            .Height = 82,
            .Margin = New Padding(0, 0, 0, 14),
            .BackColor = Color.FromArgb(246, 248, 252),
            .AutoScroll = False,
            .AllowFocus = False,
            .Tag = "CONVERSATION_START_NOTICE"
        }
        Dim markup = "<div class='system-row'><div class='system-card'><div class='system-title'>GÜVENLİ İLETİŞİM</div><div class='system-copy'>Bu sohbet yalnızca yetkili katılımcılar içindir. Mesaj ve dosyaları kurum politikalarına uygun paylaşın.</div></div></div>"
        Dim style = ".system-row{display:flex;align-items:center;justify-content:center;height:76px;padding:0 18px;} .system-card{width:" & noticeWidth.ToString() & "px;background-color:#f8fafc;border:1px solid #dbe4ef;border-radius:12px;padding:10px 16px;text-align:center;} .system-title{font-size:9px;font-weight:800;color:#2563eb;margin-bottom:4px;} .system-copy{font-size:10px;color:#64748b;line-height:1.35;}"
        control.HtmlTemplate.Set(markup, style)
        Return control
    End Function

    ''' <summary>
    ''' A plain divider row whose Tag is the String "NEW_MESSAGES_SEPARATOR", which sets it apart
    ''' from message rows.
    ''' </summary>
    Private Function CreateNewMessagesSeparator() As HtmlContentControl
        Dim control = New HtmlContentControl() With {
            .Width = Math.Max(320, flowMessage.ClientSize.Width - flowMessage.Padding.Horizontal - 24),
            .Height = 40,
            .Margin = New Padding(0, 4, 0, 8),
            .BackColor = Color.FromArgb(246, 248, 252),
            .AutoScroll = False,
            .AllowFocus = False,
            .Tag = "NEW_MESSAGES_SEPARATOR"
        }
        control.HtmlTemplate.Set("<div class='new-row'><div class='line'></div><div class='label'>Yeni mesajlar</div><div class='line'></div></div>",
                                 ".new-row{display:flex;align-items:center;height:36px;padding:0 18px;} .line{height:1px;background-color:#60a5fa;flex-grow:1;} .label{font-size:11px;font-weight:700;color:#2563eb;padding:4px 12px;}")
        Return control
    End Function

End Class
