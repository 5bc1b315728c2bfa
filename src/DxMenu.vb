Imports System.ComponentModel
Imports DevExpress.XtraBars

''' <summary>
''' An entry of a DxAcilirMenu or of an item's sub-menu. Hidden entries are left out when the menu
''' is shown.
''' </summary>
Friend MustInherit Class DxMenuElemani
    Public Property Visible As Boolean = True
End Class

''' <summary>
''' Separates the visible items before it from the visible items after it.
''' </summary>
Friend NotInheritable Class DxMenuAyirici
    Inherits DxMenuElemani
End Class

''' <summary>
''' A menu item. An item with Children opens them as a sub-menu; any other item raises Click, with
''' its bar item's ItemClickEventArgs, when it is chosen.
''' </summary>
Friend NotInheritable Class DxMenuOgesi
    Inherits DxMenuElemani

    Public Sub New(text As String)
        Me.Text = text
    End Sub

    Public Property Text As String
    Public Property Enabled As Boolean = True
    Public ReadOnly Property Children As New List(Of DxMenuElemani)
    Public Event Click As EventHandler

    ''' <summary>
    ''' Adds the visible entries as bar items. A separator marks the next visible item as the start
    ''' of a group, so a separator with no item after it draws nothing.
    ''' </summary>
    Friend Shared Sub Bagla(elements As List(Of DxMenuElemani), addItem As Func(Of BarItem, BarItemLink))
        Dim yeniGrup = False
        For Each element In elements.Where(Function(entry) entry.Visible)
            Dim item = TryCast(element, DxMenuOgesi)
            If item Is Nothing Then
                yeniGrup = True
                Continue For
            End If
            addItem(item.BarOgesiOlustur()).BeginGroup = yeniGrup
            yeniGrup = False
        Next
    End Sub

    Private Function BarOgesiOlustur() As BarItem
        If Children.Count > 0 Then
            Dim altMenu As New BarSubItem With {.Caption = Text, .Enabled = Enabled}
            Bagla(Children, AddressOf altMenu.AddItem)
            Return altMenu
        End If

        Dim buton As New BarButtonItem With {.Caption = Text, .Enabled = Enabled}
        AddHandler buton.ItemClick, Sub(sender, e) RaiseEvent Click(Me, e)
        Return buton
    End Function
End Class

''' <summary>
''' A context menu on a DevExpress PopupMenu of Manager. Opening is raised on every Show, before
''' the entries are read, so its handlers can set Visible, Enabled, Text and Children or cancel.
''' </summary>
Friend NotInheritable Class DxAcilirMenu
    Private popup As PopupMenu

    Public Property Manager As BarManager
    Public ReadOnly Property Items As New List(Of DxMenuElemani)
    Public Event Opening As CancelEventHandler

    ''' <summary>
    ''' location is relative to control.
    ''' </summary>
    Public Sub Show(control As Control, location As Point)
        Dim args As New CancelEventArgs()
        RaiseEvent Opening(Me, args)
        If args.Cancel Then Return

        If popup Is Nothing Then popup = New PopupMenu(Manager.Container) With {.Manager = Manager}
        popup.ClearLinks()
        DxMenuOgesi.Bagla(Items, AddressOf popup.AddItem)
        popup.ShowPopup(control.PointToScreen(location))
    End Sub
End Class
