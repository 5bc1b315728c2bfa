' Nested data classes that FrmChat uses to carry chat state and feed its views. Mesaj holds one
' message with its delivery, read, edit, delete, reply and pin state. The other classes hold
' prepared text and images for list rows, the conversation header and message bubbles, plus an
' attachment's message id and file name. None of them has behavior except ChatListItem, which
' derives its conversation key and display text from RawText.
Imports System.Collections.Concurrent
Imports System.Drawing.Drawing2D
Imports System.Security.Cryptography
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraSpreadsheet
Imports EvraVik.My.Resources

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    Public Class Mesaj
        ''' <summary>
        ''' mesajid and tarih are public fields, not properties, so code that reads only properties
        ''' through reflection or data binding will not see them.
        ''' </summary>
        Public mesajid As Integer
        Public Property gonderen As String
        Public Property alici As String
        Public Property mesaj As String
        ''' <summary>
        ''' These start as empty strings rather than Nothing, so their length can be tested without
        ''' a null check until something assigns Nothing.
        ''' </summary>
        Public Property duzenlenmismesaj As String = ""
        Public Property dosyayolu As String = ""
        Public Property teslimedildi As Boolean = False
        Public Property okundu As Boolean = False
        ''' <summary>
        ''' Set from the local clock when the object is constructed, so it holds the construction
        ''' time unless overwritten.
        ''' </summary>
        Public tarih As DateTime = DateTime.Now
        Public Property okunmatarihi As DateTime? ' Nullable DateTime
        Public Property mesajtipi As String = "text"
        Public Property duzenlendi As Boolean = False
        Public Property duzenlenmetarihi As DateTime? ' Nullable DateTime
        Public Property silindi As Boolean = False
        Public Property silinmetarihi As DateTime? ' Nullable DateTime
        ''' <summary>
        ''' Each instance starts with its own empty list, so readers can be added without first
        ''' creating one.
        ''' </summary>
        Public Property okuyanlar As New List(Of String)()
        Public Property yanitmesajid As Integer?
        Public Property sabitlenmis As Boolean
    End Class

    Private NotInheritable Class ChatListItem
        Public Property RawText As String
        Public Property DisplayName As String
        Public Property Subtitle As String
        Public Property ActivityTime As String
        Public Property Initials As String
        Public Property AvatarImage As Image
        Public Property PresenceImage As Image
        Public Property BadgeImage As Image
        Public Property IsSectionHeader As Boolean
        Public Property IsSearchResult As Boolean
        Public Property IsTechnicalSupportEntry As Boolean
        Public Property SearchMessageId As Integer
        Public Property SearchConversationKey As String

        ''' <summary>
        ''' The conversation a row opens, parsed from RawText. Search rows and section headers
        ''' give an empty key, so a lookup by key finds only the conversation's own row.
        ''' </summary>
        Public ReadOnly Property ConversationKey As String
            Get
                Return If(IsSearchResult, String.Empty, SohbetHedefCozumleyicisi.ListeMetnindenHedefKodu(RawText))
            End Get
        End Property

        ''' <summary>
        ''' List controls that show items through ToString display the raw list text, not
        ''' DisplayName.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return RawText
        End Function
    End Class

    Private NotInheritable Class HeaderViewModel
        Public Property Title As String
        Public Property Subtitle As String
        Public Property PresenceImage As Image
    End Class

    Private NotInheritable Class MessageBubbleViewModel
        Public Property Sender As String
        Public Property AvatarImage As Image
        Public Property Message As String
        Public Property Time As String
        Public Property Status As String
        Public Property StatusClass As String
        Public Property FileName As String
        Public Property FileIcon As String
        Public Property PreviewClass As String
        Public Property HighlightClass As String
    End Class

    ''' <summary>
    ''' Pairs the id of the message carrying an attachment with the attachment's file name.
    ''' </summary>
    Private NotInheritable Class AttachmentActionInfo
        Public Property MessageId As Integer
        Public Property FileName As String
    End Class

End Class
