''' <summary>
''' Applies one visual theme to a DevExpress form. Apply sets the form's skin, icon, font, back
''' colour and minimum size, then ApplyControls walks the whole control tree recursively and
''' restyles panels, buttons, editors, list boxes, labels and groups by type. StyleButton picks a
''' button's colour role from the text of its Name, and StyleEditor gives every editor the same
''' appearance. The colour fields are read-only palette values shared by these routines.
''' </summary>
Friend Module ArayuzTemasi
    Friend ReadOnly Canvas As Color = Color.FromArgb(245, 247, 251)
    Friend ReadOnly Surface As Color = Color.White
    Friend ReadOnly SurfaceSoft As Color = Color.FromArgb(249, 250, 252)
    Friend ReadOnly Primary As Color = Color.FromArgb(24, 91, 158)
    Friend ReadOnly PrimarySoft As Color = Color.FromArgb(235, 244, 253)
    Friend ReadOnly TextStrong As Color = Color.FromArgb(20, 35, 55)
    Friend ReadOnly TextMuted As Color = Color.FromArgb(105, 119, 139)
    Friend ReadOnly Border As Color = Color.FromArgb(226, 232, 240)
    Friend ReadOnly Success As Color = Color.FromArgb(22, 163, 74)

    Friend Sub Apply(form As DevExpress.XtraEditors.XtraForm)
        ' A Nothing form is ignored rather than raising an error.
        If form Is Nothing Then Return

        form.LookAndFeel.UseDefaultLookAndFeel = False
        form.LookAndFeel.SetSkinStyle("WXI")
        form.LookAndFeel.CompactUIMode = DevExpress.Utils.DefaultBoolean.True

        ' The icon is loaded only for forms that show one, and a missing or unreadable icon file
        ' leaves the existing icon in place.
        If form.ShowIcon Then
            Dim icon = ArayuzVarliklari.LoadApplicationIcon()
            If icon IsNot Nothing Then form.Icon = icon
        End If

        form.Appearance.BackColor = Canvas
        form.Appearance.Options.UseBackColor = True
        form.Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
        ' The minimum size is capped at 420 x 360 but never exceeds the current size, so an 800 x
        ' 300 form gets a minimum of 420 x 300.
        form.MinimumSize = New Size(
            Math.Min(form.Width, 420),
            Math.Min(form.Height, 360))

        ApplyControls(form.Controls)
    End Sub

    Private Sub ApplyControls(controls As Control.ControlCollection)
        For Each control As Control In controls
            ' GroupControl is excluded here so that it reaches its own branch below; without this
            ' check, groups would be styled as plain panels. A transparent panel gets the Surface
            ' colour, and any other back colour is kept.
            If TypeOf control Is DevExpress.XtraEditors.PanelControl AndAlso Not TypeOf control Is DevExpress.XtraEditors.GroupControl Then
                Dim panel = DirectCast(control, DevExpress.XtraEditors.PanelControl)
                panel.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
                panel.Appearance.BackColor = If(panel.BackColor = Color.Transparent, Surface, panel.BackColor)
                panel.Appearance.Options.UseBackColor = True
            ElseIf TypeOf control Is DevExpress.XtraEditors.SimpleButton Then
                StyleButton(DirectCast(control, DevExpress.XtraEditors.SimpleButton))
            ElseIf TypeOf control Is DevExpress.XtraEditors.BaseEdit Then
                StyleEditor(DirectCast(control, DevExpress.XtraEditors.BaseEdit))
            ElseIf TypeOf control Is DevExpress.XtraEditors.ListBoxControl Then
                Dim list = DirectCast(control, DevExpress.XtraEditors.ListBoxControl)
                list.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
                list.Appearance.BackColor = Surface
                list.Appearance.ForeColor = TextStrong
                list.Appearance.Font = New Font("Segoe UI", 10.0F)
                list.Appearance.Options.UseBackColor = True
                list.Appearance.Options.UseForeColor = True
                list.Appearance.Options.UseFont = True
            ElseIf TypeOf control Is DevExpress.XtraEditors.LabelControl Then
                Dim label = DirectCast(control, DevExpress.XtraEditors.LabelControl)
                ' An existing label font is kept; only an unset one gets the default.
                If label.Appearance.Font Is Nothing Then label.Appearance.Font = New Font("Segoe UI", 9.5F)
                label.Appearance.Options.UseFont = True
            ElseIf TypeOf control Is DevExpress.XtraEditors.GroupControl Then
                Dim group = DirectCast(control, DevExpress.XtraEditors.GroupControl)
                group.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
                group.Appearance.BackColor = Surface
                group.Appearance.Options.UseBackColor = True
                group.AppearanceCaption.Font = New Font("Segoe UI Semibold", 11.0F, FontStyle.Bold)
                group.AppearanceCaption.ForeColor = TextStrong
                group.AppearanceCaption.Options.UseFont = True
                group.AppearanceCaption.Options.UseForeColor = True
            End If

            ' Children are visited for every control, whatever its type, so nested panels and
            ' groups are themed too.
            If control.HasChildren Then ApplyControls(control.Controls)
        Next
    End Sub

    Private Sub StyleEditor(editor As DevExpress.XtraEditors.BaseEdit)
        editor.Properties.Appearance.BackColor = SurfaceSoft
        editor.Properties.Appearance.ForeColor = TextStrong
        editor.Properties.Appearance.Font = New Font("Segoe UI", 10.0F)
        editor.Properties.Appearance.Options.UseBackColor = True
        editor.Properties.Appearance.Options.UseForeColor = True
        editor.Properties.Appearance.Options.UseFont = True
        editor.Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Default
    End Sub

    Private Sub StyleButton(button As DevExpress.XtraEditors.SimpleButton)
        ' The name is lowercased first, so the Contains checks match any casing; isOnline needs an
        ' exact match on buttonkisi.
        Dim name = If(button.Name, String.Empty).ToLowerInvariant()
        Dim isOnline = name.Equals("buttonkisi", StringComparison.OrdinalIgnoreCase)
        Dim isStatus = name.Contains("durum")
        Dim isPrimary = name.Contains("giris") OrElse
                        name.Contains("send") OrElse
                        name.Contains("create") OrElse
                        name.Contains("olustur") OrElse
                        name.Contains("kaydet") OrElse
                        name.Contains("onay") OrElse
                        isOnline

        ' The online button gets a large 17 pt bold font, and every other button shares 9.3 pt
        ' semibold.
        button.Appearance.Font = If(isOnline,
            New Font("Segoe UI", 17.0F, FontStyle.Bold),
            New Font("Segoe UI Semibold", 9.3F, FontStyle.Bold))
        button.Appearance.Options.UseFont = True

        button.LookAndFeel.UseDefaultLookAndFeel = True
        button.PaintStyle = DevExpress.XtraEditors.Controls.PaintStyles.Default

        ' The status role wins over primary, so a name like buttondurumolustur gets the green
        ' status style. Buttons matching neither role get the soft neutral colours, with no hover
        ' or pressed colours assigned here.
        If isStatus Then
            button.Appearance.BackColor = Color.FromArgb(236, 253, 245)
            button.Appearance.ForeColor = Success
            button.AppearanceHovered.BackColor = Success
            button.AppearanceHovered.ForeColor = Color.White
        ElseIf isPrimary Then
            button.Appearance.BackColor = Primary
            button.Appearance.ForeColor = Color.White
            button.AppearanceHovered.BackColor = Success
            button.AppearanceHovered.ForeColor = Color.White
            button.AppearancePressed.BackColor = Color.FromArgb(15, 79, 134)
            button.AppearancePressed.ForeColor = Color.White
        Else
            button.Appearance.BackColor = SurfaceSoft
            button.Appearance.ForeColor = TextStrong
        End If

        ' The Use flags are switched on for all three states in every branch, so the colours set
        ' above are applied by the appearance objects.
        button.Appearance.Options.UseBackColor = True
        button.Appearance.Options.UseForeColor = True
        button.AppearanceHovered.Options.UseBackColor = True
        button.AppearanceHovered.Options.UseForeColor = True
        button.AppearancePressed.Options.UseBackColor = True
        button.AppearancePressed.Options.UseForeColor = True
        button.Cursor = Cursors.Hand
    End Sub
End Module
