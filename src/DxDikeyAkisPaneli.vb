''' <summary>
''' Dikey akış paneli: eklenen denetimleri eklenme sırasıyla, her birinin Margin değerine uyarak
''' yukarıdan aşağıya dizer (mesaj alanı, anket seçenekleri, durum düğmeleri). İçeriğin toplam
''' yüksekliği AutoScrollMinSize.Height olarak okunur; kaydırma DevExpress panelinin Scroll olayıyla bildirilir.
''' </summary>
Friend Class DxDikeyAkisPaneli
    Inherits DevExpress.XtraEditors.PanelControl

    Private yerlesimSuruyor As Boolean

    Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
        If Not yerlesimSuruyor Then
            yerlesimSuruyor = True
            Try
                Dim ust = Padding.Top + AutoScrollPosition.Y
                Dim y = ust
                For Each denetim As Control In Controls
                    If Not denetim.Visible Then Continue For
                    y += denetim.Margin.Top
                    denetim.Location = New Point(Padding.Left + AutoScrollPosition.X + denetim.Margin.Left, y)
                    y += denetim.Height + denetim.Margin.Bottom
                Next
                Dim icerikYuksekligi = y - ust + Padding.Bottom
                If AutoScrollMinSize.Height <> icerikYuksekligi Then AutoScrollMinSize = New Size(0, icerikYuksekligi)
            Finally
                yerlesimSuruyor = False
            End Try
        End If
        MyBase.OnLayout(levent)
    End Sub

    ''' <summary>Görünümü içeriğin en üstüne götürür.</summary>
    Public Sub SnapToLogicalTop()
        AutoScrollPosition = Point.Empty
        PerformLayout()
    End Sub
End Class
