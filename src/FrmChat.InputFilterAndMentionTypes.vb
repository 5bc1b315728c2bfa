Imports System.Drawing.Imaging
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Threading.Thread

Partial Public Class FrmChat
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' Mirrors the Win32 LASTINPUTINFO layout in field order. cbSize is the structure size in
    ''' bytes, and dwTime is the tick count of the last input.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure LASTINPUTINFO
        Public cbSize As UInteger
        Public dwTime As UInteger
    End Structure

    Private Enum ConversationListFilter
        All
        Unread
        Favorites
        Groups
        Folders
    End Enum

End Class

NotInheritable Class MentionAdayi

    Public Property Kod As String = String.Empty
    Public Property GorunenAd As String = String.Empty
    Public Property AltBilgi As String = String.Empty

    Public Overrides Function ToString() As String
        If String.IsNullOrWhiteSpace(AltBilgi) Then
            Return GorunenAd & "  @" & Kod
        End If

        Return GorunenAd & "  @" & Kod & "  ·  " & AltBilgi
    End Function

End Class
