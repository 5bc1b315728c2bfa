' Stand-in for DevExpress (namespace DevExpress.XtraBars), written from EvraVik's call sites, not from DevExpress's code.
' A PopupMenu is shown as a ContextMenuStrip built from its item links (a BarSubItem as a drop-down,
' BeginGroup as a separator); clicking an entry raises the item's ItemClick. BarManager and BarDockControl only keep their settings.
Namespace DevExpress.XtraBars

    Public Enum BarItemVisibility
        Always
        Never
    End Enum

    Public Enum BarButtonStyle
        Check
    End Enum

    Public Class ItemClickEventArgs
        Inherits EventArgs

        Friend Sub New(item As BarItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As BarItem
    End Class

    Public Class BarItem
        Public Property Caption As String
        Public Property Name As String
        Public Property Visibility As BarItemVisibility
        Public Property Enabled As Boolean = True
        Public Event ItemClick(sender As Object, e As ItemClickEventArgs)

        Friend Sub PerformClick()
            RaiseEvent ItemClick(Me, New ItemClickEventArgs(Me))
        End Sub
    End Class

    Public Class BarButtonItem
        Inherits BarItem

        Public Property ButtonStyle As BarButtonStyle
        Public Property Down As Boolean
    End Class

    ''' <summary>An item's place in a menu; BeginGroup puts a separator before it.</summary>
    Public Class BarItemLink
        Friend Sub New(item As BarItem)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As BarItem
        Public Property BeginGroup As Boolean
    End Class

    ''' <summary>An entry that opens its own items as a sub-menu.</summary>
    Public Class BarSubItem
        Inherits BarItem

        Friend ReadOnly Links As New List(Of BarItemLink)

        Public Function AddItem(item As BarItem) As BarItemLink
            Links.Add(New BarItemLink(item))
            Return Links(Links.Count - 1)
        End Function
    End Class

    Public Class BarManager
        Inherits Component
        Implements ISupportInitialize

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Form As Control
        Public ReadOnly Property DockControls As New List(Of BarDockControl)

        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class BarDockControl
        Inherits Control

        Public Property Manager As BarManager
    End Class

    Public Class PopupMenu
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly links As New List(Of BarItemLink)

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Manager As BarManager
        Public Property Name As String

        Public Function AddItem(item As BarItem) As BarItemLink
            links.Add(New BarItemLink(item))
            Return links(links.Count - 1)
        End Function

        Public Sub ClearLinks()
            links.Clear()
        End Sub

        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Shows the visible items at a screen point; a checked-style button shows its Down state.</summary>
        Public Sub ShowPopup(p As Point)
            Dim strip As New ContextMenuStrip()
            AddEntries(strip.Items, links)
            AddHandler strip.Closed, Sub(s, e) strip.BeginInvoke(New Action(AddressOf strip.Dispose))
            strip.Show(p)
        End Sub

        ''' <summary>Disabled items show greyed out; a sub-item's links become its drop-down entries.</summary>
        Private Shared Sub AddEntries(target As ToolStripItemCollection, source As List(Of BarItemLink))
            For Each link In source.Where(Function(l) l.Item.Visibility = BarItemVisibility.Always)
                Dim item = link.Item
                If link.BeginGroup AndAlso target.Count > 0 Then target.Add(New ToolStripSeparator())
                Dim entry As New ToolStripMenuItem(item.Caption) With {.Name = item.Name, .Enabled = item.Enabled}
                Dim button = TryCast(item, BarButtonItem)
                If button IsNot Nothing AndAlso button.ButtonStyle = BarButtonStyle.Check Then entry.Checked = button.Down
                Dim subItem = TryCast(item, BarSubItem)
                If subItem IsNot Nothing Then AddEntries(entry.DropDownItems, subItem.Links)
                Dim clicked = item
                AddHandler entry.Click, Sub(s, e) clicked.PerformClick()
                target.Add(entry)
            Next
        End Sub
    End Class

End Namespace
