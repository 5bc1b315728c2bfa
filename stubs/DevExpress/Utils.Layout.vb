' Stand-in for DevExpress (namespace DevExpress.Utils.Layout), written from EvraVik's call sites, not from DevExpress's code.
' TablePanel is a TableLayoutPanel: its Columns/Rows (absolute px or relative weights) become the
' ColumnStyles/RowStyles before each layout.
Namespace DevExpress.Utils.Layout

    Public Enum TablePanelEntityStyle
        Absolute
        Relative
    End Enum

    Public Class TablePanelColumn
        Friend ReadOnly Style As TablePanelEntityStyle
        Friend ReadOnly Width As Single

        Public Sub New(style As TablePanelEntityStyle, width As Single)
            Me.Style = style
            Me.Width = width
        End Sub
    End Class

    Public Class TablePanelRow
        Friend ReadOnly Style As TablePanelEntityStyle
        Friend ReadOnly Height As Single

        Public Sub New(style As TablePanelEntityStyle, height As Single)
            Me.Style = style
            Me.Height = height
        End Sub
    End Class

    Public Class TablePanelColumnCollection
        Inherits List(Of TablePanelColumn)
    End Class

    Public Class TablePanelRowCollection
        Inherits List(Of TablePanelRow)
    End Class

    Public Class TablePanel
        Inherits TableLayoutPanel
        Implements ISupportInitialize

        Private border As DevExpress.XtraEditors.Controls.BorderStyles

        Public ReadOnly Property Columns As New TablePanelColumnCollection()
        Public ReadOnly Property Rows As New TablePanelRowCollection()
        Public ReadOnly Property Appearance As New AppearanceObject()

        Public Sub New()
            AddHandler Appearance.Changed, Sub(s, e) Appearance.ApplyTo(Me)
        End Sub

        Public Shadows Property BorderStyle As DevExpress.XtraEditors.Controls.BorderStyles
            Get
                Return border
            End Get
            Set(value As DevExpress.XtraEditors.Controls.BorderStyles)
                border = value
                MyBase.BorderStyle = If(value = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder, Windows.Forms.BorderStyle.None, Windows.Forms.BorderStyle.FixedSingle)
            End Set
        End Property

        Public Sub SetCell(control As Control, row As Integer, column As Integer)
            SetCellPosition(control, New TableLayoutPanelCellPosition(column, row))
        End Sub

        Private Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Private Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            SyncStyles()
            MyBase.OnLayout(levent)
        End Sub

        ''' <summary>Absolute entries are pixels, relative ones share what is left in proportion (as percent styles).</summary>
        Private Sub SyncStyles()
            If ColumnCount <> Math.Max(1, Columns.Count) Then ColumnCount = Math.Max(1, Columns.Count)
            If RowCount <> Math.Max(1, Rows.Count) Then RowCount = Math.Max(1, Rows.Count)
            For i = 0 To Columns.Count - 1
                Dim wanted As New ColumnStyle(If(Columns(i).Style = TablePanelEntityStyle.Absolute, SizeType.Absolute, SizeType.Percent), Columns(i).Width)
                If i >= ColumnStyles.Count Then
                    ColumnStyles.Add(wanted)
                ElseIf ColumnStyles(i).SizeType <> wanted.SizeType OrElse ColumnStyles(i).Width <> wanted.Width Then
                    ColumnStyles(i) = wanted
                End If
            Next
            For i = 0 To Rows.Count - 1
                Dim wanted As New RowStyle(If(Rows(i).Style = TablePanelEntityStyle.Absolute, SizeType.Absolute, SizeType.Percent), Rows(i).Height)
                If i >= RowStyles.Count Then
                    RowStyles.Add(wanted)
                ElseIf RowStyles(i).SizeType <> wanted.SizeType OrElse RowStyles(i).Height <> wanted.Height Then
                    RowStyles(i) = wanted
                End If
            Next
        End Sub
    End Class

End Namespace
