' Stand-in for DevExpress (namespace DevExpress.XtraEditors), written from EvraVik's call sites, not from DevExpress's code.
' The list boxes: ListBoxControl is an owner-drawn ListBox (DrawItem lets the caller restyle a row;
' with HtmlTemplates each row is the first template filled from the item), CheckedListBoxControl is a
' CheckedListBox. A SearchControl whose Client is one of them filters its items (ListFilter).
Imports DevExpress.Utils
Imports DevExpress.Utils.Html
Imports DevExpress.XtraEditors.Controls

Namespace DevExpress.XtraEditors

    Public Class ListBoxDrawItemEventArgs
        Inherits EventArgs

        Friend Sub New(item As Object)
            Me.Item = item
        End Sub

        Public ReadOnly Property Item As Object
        ''' <summary>
        ''' Never read in this stub, so the row background is always filled. In DevExpress, setting
        ''' it to False leaves the skin background undrawn.
        ''' </summary>
        Public Property AllowDrawSkinBackground As Boolean = True
        Public ReadOnly Property Appearance As New AppearanceObject()
    End Class

    Public Class ListBoxControl
        Inherits ListBox
        Implements ISupportInitialize

        Friend ReadOnly Filter As ListFilter
        Private border As BorderStyles
        Private ReadOnly views As New Dictionary(Of HtmlTemplate, HtmlView)
        Private mouseUpIndex As Integer = -2

        Public Sub New()
            DrawMode = DrawMode.OwnerDrawFixed
            IntegralHeight = False
            ItemHeight = 24
            MyBase.BorderStyle = System.Windows.Forms.BorderStyle.None
            Filter = New ListFilter(Me)
            AddHandler Appearance.Changed, Sub(s, e) Appearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public ReadOnly Property HtmlTemplates As New List(Of HtmlTemplate)
        Public Shadows Event DrawItem(sender As Object, e As ListBoxDrawItemEventArgs)

        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return border
            End Get
            Set(value As BorderStyles)
                border = value
                MyBase.BorderStyle = ToWinForms(value)
            End Set
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Function GetItem(index As Integer) As Object
            Return Items(index)
        End Function

        ''' <summary>
        ''' Empty in this stub, so each setting takes effect as soon as it is made; DevExpress holds
        ''' back updates between BeginInit and EndInit.
        ''' </summary>
        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        ''' <summary>Mono's list box raises SelectedIndexChanged again on the mouse-up of a click on the
        ''' row already selected; like DevExpress, the event is raised only when the selection changes.</summary>
        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            mouseUpIndex = SelectedIndex
            Try
                MyBase.OnMouseUp(e)
            Finally
                mouseUpIndex = -2
            End Try
        End Sub

        Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
            If SelectedIndex <> mouseUpIndex Then MyBase.OnSelectedIndexChanged(e)
        End Sub

        Protected Overrides Sub OnDrawItem(e As DrawItemEventArgs)
            If e.Index < 0 OrElse e.Index >= Items.Count Then Return
            Dim item = Items(e.Index)
            Dim args As New ListBoxDrawItemEventArgs(item)
            RaiseEvent DrawItem(Me, args)
            Dim selected = (e.State And DrawItemState.Selected) <> 0
            Dim back = If(Not args.Appearance.BackColor.IsEmpty, args.Appearance.BackColor, If(selected, Color.FromArgb(219, 234, 254), BackColor))
            Using brush As New SolidBrush(back)
                e.Graphics.FillRectangle(brush, e.Bounds)
            End Using
            If HtmlTemplates.Count > 0 Then
                Dim view As HtmlView = Nothing
                If Not views.TryGetValue(HtmlTemplates(0), view) Then
                    view = New HtmlView(HtmlTemplates(0))
                    views(HtmlTemplates(0)) = view
                End If
                view.Layout(e.Graphics, item, e.Bounds.Width, e.Bounds.Height, Font, ForeColor)
                view.Paint(e.Graphics, e.Bounds.Location)
            Else
                Dim fore = If(args.Appearance.ForeColor.IsEmpty, ForeColor, args.Appearance.ForeColor)
                TextRenderer.DrawText(e.Graphics, GetItemText(item), If(args.Appearance.Font, Font), Rectangle.Inflate(e.Bounds, -6, 0), fore, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
            End If
        End Sub
    End Class

    ''' <summary>A CheckedListBox. CheckedItems hands out CheckedListBoxItems (the checked object in Value),
    ''' also those hidden by a search filter; ItemCheck is raised as the check changes.</summary>
    Public Class CheckedListBoxControl
        Inherits CheckedListBox
        Implements ISupportInitialize

        Friend ReadOnly Filter As ListFilter
        Private border As BorderStyles

        Public Sub New()
            IntegralHeight = False
            Filter = New ListFilter(Me)
            AddHandler Appearance.Changed, Sub(s, e) Appearance.ApplyTo(Me)
        End Sub

        Public ReadOnly Property Appearance As New AppearanceObject()
        Public Shadows Event ItemCheck(sender As Object, e As Controls.ItemCheckEventArgs)

        Public Shadows Property BorderStyle As BorderStyles
            Get
                Return border
            End Get
            Set(value As BorderStyles)
                border = value
                MyBase.BorderStyle = ToWinForms(value)
            End Set
        End Property

        Public Shadows ReadOnly Property CheckedItems As System.Collections.IList
            Get
                Return MyBase.CheckedItems.Cast(Of Object)().Concat(Filter.HiddenChecked()).Select(Function(o) New CheckedListBoxItem(o)).ToList()
            End Get
        End Property

        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnItemCheck(ice As System.Windows.Forms.ItemCheckEventArgs)
            MyBase.OnItemCheck(ice)
            ' Windows Forms calls OnItemCheck before the new check state is stored. A handler of
            ' this ItemCheck therefore still sees the old state through GetItemChecked or
            ' CheckedItems, while DevExpress raises ItemCheck after the state has changed. The
            ' index and new value in ice are not passed on.
            RaiseEvent ItemCheck(Me, New Controls.ItemCheckEventArgs())
        End Sub
    End Class

    ''' <summary>Filtering of a list box by a SearchControl: while a text is typed the list shows only the
    ''' items whose text contains it (case-insensitive); the rest are kept here, with their check state.</summary>
    Friend Class ListFilter
        Private ReadOnly list As ListBox
        Private all As List(Of Object)
        Private ReadOnly checkedSet As New HashSet(Of Object)

        Friend Sub New(list As ListBox)
            Me.list = list
        End Sub

        Friend Shared Function FromClient(client As Object) As ListFilter
            If TypeOf client Is ListBoxControl Then Return DirectCast(client, ListBoxControl).Filter
            If TypeOf client Is CheckedListBoxControl Then Return DirectCast(client, CheckedListBoxControl).Filter
            Return Nothing
        End Function

        Friend Function HiddenChecked() As IEnumerable(Of Object)
            If all Is Nothing Then Return Enumerable.Empty(Of Object)()
            Return all.Where(Function(o) checkedSet.Contains(o) AndAlso Not list.Items.Contains(o))
        End Function

        Friend Sub Apply(text As String)
            ' A data-bound list is never filtered in this stub, while DevExpress's SearchControl
            ' also filters bound list boxes.
            If list.DataSource IsNot Nothing Then Return
            text = If(text, String.Empty).Trim()
            Dim checks = TryCast(list, CheckedListBox)
            If all Is Nothing Then
                If text.Length = 0 Then Return
                all = list.Items.Cast(Of Object)().ToList()
                checkedSet.Clear()
            End If
            If checks IsNot Nothing Then
                For i = 0 To checks.Items.Count - 1
                    If checks.GetItemChecked(i) Then checkedSet.Add(checks.Items(i)) Else checkedSet.Remove(checks.Items(i))
                Next
            End If
            Dim selected = list.SelectedItem
            list.BeginUpdate()
            Try
                list.Items.Clear()
                For Each item In all
                    If text.Length = 0 OrElse list.GetItemText(item).IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                        Dim index = list.Items.Add(item)
                        If checks IsNot Nothing AndAlso checkedSet.Contains(item) Then checks.SetItemChecked(index, True)
                    End If
                Next
                If selected IsNot Nothing AndAlso list.Items.Contains(selected) Then list.SelectedItem = selected
            Finally
                list.EndUpdate()
            End Try
            If text.Length = 0 Then all = Nothing
        End Sub
    End Class

End Namespace
