' Part of the stand-in for DevExpress (namespace DevExpress.Utils.Html), written from EvraVik's call sites, not from DevExpress's code.
' HtmlView is a small renderer for the templates the program uses: block and flex (row/column) boxes with
' width/height/margin/padding/border/border-radius/background, justify-content and align-items, text
' with font-size/weight/style/colour, text-align, line-height, white-space (pre-wrap, nowrap + ellipsis),
' and img boxes. Class selectors (also compound and descendant ones) are matched; :hover and other CSS is
' ignored. ${Name} is filled from the data object's property of that name (an Image property fills an img src;
' other img sources, such as SVG images, are not drawn).
Imports System.Drawing.Drawing2D
Imports System.Net
Imports System.Text.RegularExpressions

Namespace DevExpress.Utils.Html

    Friend Class HtmlNode
        Friend Tag As String
        Friend Text As String
        Friend ReadOnly Attrs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Children As New List(Of HtmlNode)
    End Class

    Friend Class CssRule
        Friend Parts As List(Of String())
        Friend Decls As Dictionary(Of String, String)
        Friend Weight As Integer
    End Class

    Friend Class Fragment
        Friend Text As String
        Friend Font As Font
        Friend Color As Color
        Friend Back As Color
        Friend Radius As Integer
        Friend Bounds As Rectangle
        Friend TextOffset As Integer
        Friend Ellipsis As Boolean
    End Class

    Friend Class HtmlBox
        Friend Tag As String
        Friend Id As String
        Friend Text As String
        Friend Classes As String()
        Friend Style As Dictionary(Of String, String)
        Friend Image As Image
        Friend Bounds As Rectangle
        Friend Margin As Padding
        Friend ReadOnly Children As New List(Of HtmlBox)
        Friend ReadOnly Fragments As New List(Of Fragment)

        Friend ReadOnly Property IsInline As Boolean
            Get
                ' Only b/strong and i/em get a matching style in Build; u and a count as inline
                ' but are drawn with no underline here, whereas HTML's default rendering
                ' underlines both.
                Return Tag = "#text" OrElse Tag = "span" OrElse Tag = "b" OrElse Tag = "i" OrElse Tag = "em" OrElse Tag = "strong" OrElse Tag = "a" OrElse Tag = "br" OrElse Tag = "u"
            End Get
        End Property

        Friend Function Css(name As String) As String
            Dim value As String = Nothing
            Return If(Style.TryGetValue(name, value), value, Nothing)
        End Function

        Friend ReadOnly Property IsAbsolute As Boolean
            Get
                Return Css("position") = "absolute"
            End Get
        End Property

        Friend Sub Offset(dx As Integer, dy As Integer)
            Bounds.Offset(dx, dy)
            For Each f In Fragments
                f.Bounds.Offset(dx, dy)
            Next
            For Each c In Children
                c.Offset(dx, dy)
            Next
        End Sub
    End Class

    Friend Class HtmlView
        Private Shared ReadOnly Inherited As String() = {"color", "font-size", "font-weight", "font-style", "font-family", "text-align", "line-height", "white-space"}
        Private ReadOnly template As HtmlTemplate
        Private parsedHtml, parsedCss As String
        Private root As HtmlNode
        Private rules As New List(Of CssRule)
        Private top As HtmlBox
        Private g As Graphics

        Friend Sub New(template As HtmlTemplate)
            Me.template = template
        End Sub

        ''' <summary>Lays the template out for the data object at the given width (and height, which percent heights
        ''' refer to); returns the height the content reaches.</summary>
        Friend Function Layout(graphics As Graphics, context As Object, width As Integer, height As Integer?, baseFont As Font, baseColor As Color) As Integer
            Parse()
            g = graphics
            Dim baseStyle As New Dictionary(Of String, String) From {
                {"font-size", (baseFont.SizeInPoints).ToString(Globalization.CultureInfo.InvariantCulture) & "pt"},
                {"font-family", baseFont.FontFamily.Name}, {"color", ColorTranslator.ToHtml(baseColor)}}
            If height.HasValue Then baseStyle("height") = height.Value & "px"
            top = New HtmlBox With {.Tag = "#root", .Style = baseStyle, .Classes = {}}
            For Each child In root.Children
                Dim box = Build(child, New List(Of HtmlBox) From {top}, context)
                If box IsNot Nothing Then top.Children.Add(box)
            Next
            GroupInline(top)
            LayoutBox(top, 0, 0, width, True, Nothing)
            g = Nothing
            Return Extent(top)
        End Function

        Private Shared Function Extent(box As HtmlBox) As Integer
            Dim bottom = box.Bounds.Bottom + box.Margin.Bottom
            For Each f In box.Fragments
                bottom = Math.Max(bottom, f.Bounds.Bottom)
            Next
            For Each c In box.Children
                bottom = Math.Max(bottom, Extent(c))
            Next
            Return bottom
        End Function

        Friend Sub Paint(graphics As Graphics, origin As Point)
            If top Is Nothing Then Return
            Dim state = graphics.Save()
            graphics.TranslateTransform(origin.X, origin.Y)
            graphics.SmoothingMode = SmoothingMode.AntiAlias
            PaintBox(graphics, top)
            graphics.Restore(state)
        End Sub

        ''' <summary>The id of the innermost element with an id under the point, "" over other content, Nothing outside.</summary>
        Friend Function HitTest(p As Point) As String
            If top Is Nothing OrElse Not top.Bounds.Contains(p) Then Return Nothing
            Dim found As String = String.Empty
            Dim box = top
            Do
                If Not String.IsNullOrEmpty(box.Id) Then found = box.Id
                Dim inner = box.Children.LastOrDefault(Function(c) c.Bounds.Contains(p))
                If inner Is Nothing Then Exit Do
                box = inner
            Loop
            Return found
        End Function

        ' ---- parsing ----

        Private Sub Parse()
            If root IsNot Nothing AndAlso parsedHtml Is template.Template AndAlso parsedCss Is template.Styles Then Return
            parsedHtml = template.Template
            parsedCss = template.Styles
            root = New HtmlNode With {.Tag = "#root"}
            Dim stack As New Stack(Of HtmlNode)
            stack.Push(root)
            For Each m As Match In Regex.Matches(parsedHtml, "<!--.*?-->|<(/?)([a-zA-Z0-9]+)((?:[^>""']|""[^""]*""|'[^']*')*)>|[^<]+", RegexOptions.Singleline)
                If m.Value.StartsWith("<!--") Then Continue For
                If Not m.Groups(2).Success Then
                    stack.Peek().Children.Add(New HtmlNode With {.Tag = "#text", .Text = m.Value})
                ElseIf m.Groups(1).Value = "/" Then
                    Dim name = m.Groups(2).Value.ToLowerInvariant()
                    If stack.Any(Function(n) n.Tag = name) Then
                        Do While stack.Pop().Tag <> name
                        Loop
                    End If
                Else
                    Dim node As New HtmlNode With {.Tag = m.Groups(2).Value.ToLowerInvariant()}
                    For Each a As Match In Regex.Matches(m.Groups(3).Value, "([\w-]+)\s*=\s*(?:'([^']*)'|""([^""]*)""|([^\s>/]+))")
                        node.Attrs(a.Groups(1).Value) = a.Groups(2).Value & a.Groups(3).Value & a.Groups(4).Value
                    Next
                    stack.Peek().Children.Add(node)
                    If Not m.Groups(3).Value.TrimEnd().EndsWith("/") AndAlso node.Tag <> "img" AndAlso node.Tag <> "br" Then stack.Push(node)
                End If
            Next
            rules = New List(Of CssRule)
            Dim order = 0
            For Each m As Match In Regex.Matches(Regex.Replace(parsedCss, "/\*.*?\*/", "", RegexOptions.Singleline), "([^{}]+)\{([^{}]*)\}")
                Dim decls As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each d In m.Groups(2).Value.Split(";"c)
                    Dim colon = d.IndexOf(":"c)
                    If colon > 0 Then decls(d.Substring(0, colon).Trim()) = d.Substring(colon + 1).Trim()
                Next
                For Each selector In m.Groups(1).Value.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0 AndAlso Not s.Contains(":"))
                    ' A selector is split on spaces into compound parts and each part on dots, so
                    ' the first piece of a part is read as a tag name. An id selector such as
                    ' #name is therefore compared with the tag and never matches. A selector using
                    ' the child combinator > never matches either, because > becomes a part of its
                    ' own that no element's tag equals.
                    Dim parts = selector.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split("."c)).ToList()
                    order += 1
                    ' Rules are applied in ascending Weight, so later ones win. Each class in the
                    ' selector adds 10000 and source order breaks ties: ".a .b" (20000 + order)
                    ' beats ".c" (10000 + order) wherever either appears. Tag names add nothing,
                    ' so div.a and .a weigh the same, unlike CSS specificity, where div.a outranks
                    ' .a.
                    rules.Add(New CssRule With {.Parts = parts, .Decls = decls, .Weight = parts.Sum(Function(p) p.Length - 1) * 10000 + order})
                Next
            Next
            rules.Sort(Function(a, b) a.Weight.CompareTo(b.Weight))
        End Sub

        Private Shared Function Bind(text As String, context As Object, decode As Boolean) As String
            Dim pieces = Regex.Split(text, "(\$\{\w+\})")
            Dim result As New Text.StringBuilder()
            For Each piece In pieces
                If piece.StartsWith("${") Then
                    Dim value = Lookup(context, piece.Substring(2, piece.Length - 3))
                    If value IsNot Nothing AndAlso Not TypeOf value Is Image Then result.Append(value.ToString())
                Else
                    result.Append(If(decode, WebUtility.HtmlDecode(piece), piece))
                End If
            Next
            Return result.ToString()
        End Function

        Private Shared Function Lookup(context As Object, name As String) As Object
            If context Is Nothing Then Return Nothing
            Dim prop = context.GetType().GetProperty(name)
            Return If(prop Is Nothing, Nothing, prop.GetValue(context))
        End Function

        Private Function Build(node As HtmlNode, ancestors As List(Of HtmlBox), context As Object) As HtmlBox
            Dim parent = ancestors(ancestors.Count - 1)
            Dim style As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each name In Inherited
                Dim value = parent.Css(name)
                If value IsNot Nothing Then style(name) = value
            Next
            If node.Tag = "#text" Then
                Return New HtmlBox With {.Tag = "#text", .Text = Bind(node.Text, context, True), .Style = style, .Classes = {}}
            End If
            Dim classAttr As String = Nothing
            node.Attrs.TryGetValue("class", classAttr)
            Dim box As New HtmlBox With {.Tag = node.Tag, .Style = style,
                .Classes = Bind(If(classAttr, ""), context, False).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)}
            node.Attrs.TryGetValue("id", box.Id)
            If node.Tag = "b" OrElse node.Tag = "strong" Then style("font-weight") = "700"
            If node.Tag = "i" OrElse node.Tag = "em" Then style("font-style") = "italic"
            For Each rule In rules
                If Matches(rule, box, ancestors) Then
                    For Each d In rule.Decls
                        style(d.Key) = d.Value
                    Next
                End If
            Next
            If node.Tag = "img" Then
                Dim src As String = Nothing
                node.Attrs.TryGetValue("src", src)
                Dim m = Regex.Match(If(src, ""), "^\$\{(\w+)\}$")
                If m.Success Then box.Image = TryCast(Lookup(context, m.Groups(1).Value), Image)
            End If
            ancestors.Add(box)
            For Each child In node.Children
                Dim childBox = Build(child, ancestors, context)
                If childBox IsNot Nothing Then box.Children.Add(childBox)
            Next
            ancestors.RemoveAt(ancestors.Count - 1)
            GroupInline(box)
            Return box
        End Function

        Private Shared Function MatchesCompound(part As String(), box As HtmlBox) As Boolean
            If part(0).Length > 0 AndAlso part(0) <> "*" AndAlso Not String.Equals(part(0), box.Tag, StringComparison.OrdinalIgnoreCase) Then Return False
            For i = 1 To part.Length - 1
                If Not box.Classes.Contains(part(i)) Then Return False
            Next
            Return True
        End Function

        Private Shared Function Matches(rule As CssRule, box As HtmlBox, ancestors As List(Of HtmlBox)) As Boolean
            If Not MatchesCompound(rule.Parts(rule.Parts.Count - 1), box) Then Return False
            Dim level = ancestors.Count - 1
            For p = rule.Parts.Count - 2 To 0 Step -1
                Do While level >= 0 AndAlso Not MatchesCompound(rule.Parts(p), ancestors(level))
                    level -= 1
                Loop
                If level < 0 Then Return False
                level -= 1
            Next
            Return True
        End Function

        ''' <summary>Puts runs of inline children (text, span, b, i, br) into anonymous paragraph boxes;
        ''' white space between block boxes is dropped.</summary>
        Private Shared Sub GroupInline(box As HtmlBox)
            Dim result As New List(Of HtmlBox)
            Dim para As HtmlBox = Nothing
            For Each child In box.Children
                If child.IsInline Then
                    If para Is Nothing Then
                        para = New HtmlBox With {.Tag = "#para", .Style = box.Style.Where(Function(kv) Inherited.Contains(kv.Key)).ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value), .Classes = {}}
                        result.Add(para)
                    End If
                    para.Children.Add(child)
                Else
                    para = Nothing
                    result.Add(child)
                End If
            Next
            result.RemoveAll(Function(b) b.Tag = "#para" AndAlso b.Children.All(Function(c) c.Tag = "#text" AndAlso c.Text.Trim().Length = 0) AndAlso result.Count > 1)
            box.Children.Clear()
            box.Children.AddRange(result)
        End Sub

        ' ---- values ----

        Private Shared Function Px(value As String, basis As Integer) As Integer?
            If String.IsNullOrEmpty(value) Then Return Nothing
            Dim m = Regex.Match(value.Trim(), "^(-?[\d.]+)(px|pt|%|em)?$")
            If Not m.Success Then Return Nothing
            Dim n = Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)
            Select Case m.Groups(2).Value
                Case "pt" : n = n * 4 / 3
                Case "%" : n = n * basis / 100
                ' One em is a fixed 16 pixels here. In CSS it is the element's own font size, so
                ' with font-size 12px a 2em margin would be 24px there but 32px here.
                Case "em" : n = n * 16
            End Select
            Return CInt(Math.Round(n))
        End Function

        Private Shared Function Edges(box As HtmlBox, name As String) As Padding
            Dim result As New Padding(0)
            Dim shorthand = box.Css(name)
            If shorthand IsNot Nothing Then
                ' Each value is read with basis 0, so a percent margin or padding comes out as 0.
                ' Auto does not match Px's pattern and also becomes 0. CSS takes percent margins
                ' and padding from the containing block's width and uses auto margins to centre a
                ' block.
                Dim v = shorthand.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) If(Px(s, 0), 0)).ToArray()
                If v.Length = 1 Then result = New Padding(v(0))
                If v.Length = 2 Then result = New Padding(v(1), v(0), v(1), v(0))
                If v.Length = 3 Then result = New Padding(v(1), v(0), v(1), v(2))
                If v.Length >= 4 Then result = New Padding(v(3), v(0), v(1), v(2))
            End If
            result.Left = If(Px(box.Css(name & "-left"), 0), result.Left)
            result.Top = If(Px(box.Css(name & "-top"), 0), result.Top)
            result.Right = If(Px(box.Css(name & "-right"), 0), result.Right)
            result.Bottom = If(Px(box.Css(name & "-bottom"), 0), result.Bottom)
            Return result
        End Function

        ''' <summary>Border width of one side ("left", "top", ...) from border / border-side.</summary>
        Private Shared Function BorderWidth(box As HtmlBox, side As String) As Integer
            Dim value = If(box.Css("border-" & side), box.Css("border"))
            If value Is Nothing OrElse value.Trim() = "none" OrElse value.Trim() = "0" Then Return 0
            Dim m = Regex.Match(value, "([\d.]+)px")
            Return If(m.Success, CInt(Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)), 1)
        End Function

        ''' <summary>The colour of one side: the last colour in border-side / border, else border-color.</summary>
        Private Shared Function BorderColor(box As HtmlBox, side As String) As Color
            Dim found = ParseColor(box.Css("border-color"))
            Dim value = box.Css("border-" & side)
            If value Is Nothing AndAlso found.IsEmpty Then value = box.Css("border")
            For Each word In If(value, "").Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim c = ParseColor(word)
                If Not c.IsEmpty Then found = c
            Next
            ' When neither border nor border-color names a colour, the side is drawn in this fixed
            ' colour; CSS instead uses the element's text colour (currentColor).
            Return If(found.IsEmpty, Color.FromArgb(226, 232, 240), found)
        End Function

        Private Shared Function BorderBox(box As HtmlBox) As Padding
            Return New Padding(BorderWidth(box, "left"), BorderWidth(box, "top"), BorderWidth(box, "right"), BorderWidth(box, "bottom"))
        End Function

        Private Shared Function ParseColor(value As String) As Color
            If String.IsNullOrEmpty(value) Then Return Color.Empty
            value = value.Trim()
            Dim m = Regex.Match(value, "^rgba?\(([^)]*)\)$")
            If m.Success Then
                Dim v = m.Groups(1).Value.Split(","c).Select(Function(s) Double.Parse(s.Trim(), Globalization.CultureInfo.InvariantCulture)).ToArray()
                Return Color.FromArgb(If(v.Length > 3, CInt(v(3) * 255), 255), CInt(v(0)), CInt(v(1)), CInt(v(2)))
            End If
            If value = "transparent" Then Return Color.Transparent
            If Not value.StartsWith("#") AndAlso Not Regex.IsMatch(value, "^[a-zA-Z]+$") Then Return Color.Empty
            Try
                Dim c = ColorTranslator.FromHtml(value)
                Return If(c.IsKnownColor OrElse value.StartsWith("#"), c, Color.Empty)
            Catch
                Return Color.Empty
            End Try
        End Function

        Private Shared Function FontOf(box As HtmlBox) As Font
            Dim size = Math.Max(4, If(Px(box.Css("font-size"), 16), 12)) * 0.75F
            Dim weight = box.Css("font-weight")
            Dim style = FontStyle.Regular
            Dim numeric As Integer
            If weight IsNot Nothing AndAlso (weight = "bold" OrElse (Integer.TryParse(weight, numeric) AndAlso numeric >= 600)) Then style = style Or FontStyle.Bold
            If box.Css("font-style") = "italic" Then style = style Or FontStyle.Italic
            Dim family = If(box.Css("font-family"), "Segoe UI").Split(","c)(0).Trim(" "c, "'"c, """"c)
            Return FontCache(family, size, style)
        End Function

        Private Shared ReadOnly Fonts As New Dictionary(Of String, Font)

        Private Shared Function FontCache(family As String, size As Single, style As FontStyle) As Font
            Dim key = family & "|" & size & "|" & CInt(style)
            Dim font As Font = Nothing
            If Not Fonts.TryGetValue(key, font) Then
                font = New Font(family, size, style)
                Fonts(key) = font
            End If
            Return font
        End Function

        Private Function TextWidth(text As String, font As Font) As Integer
            If text.Length = 0 Then Return 0
            Return TextRenderer.MeasureText(g, text, font, New Size(Integer.MaxValue, Integer.MaxValue), TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine).Width
        End Function

        ' ---- layout ----

        ''' <summary>The width the box would take without wrapping (margin box).</summary>
        Private Function Intrinsic(box As HtmlBox) As Integer
            Dim outer = Edges(box, "margin").Horizontal + Edges(box, "padding").Horizontal + BorderBox(box).Horizontal
            Dim w = Px(box.Css("width"), 0)
            If w.HasValue AndAlso Not box.Css("width").EndsWith("%") Then Return w.Value + outer
            Dim content As Integer
            If box.Tag = "img" Then
                content = If(box.Image IsNot Nothing, box.Image.Width, 0)
            ElseIf box.Tag = "#para" Then
                Dim words = InlineTokens(box)
                content = words.Sum(Function(t) t.Bounds.Width)
            ElseIf box.Css("display") = "flex" AndAlso box.Css("flex-direction") <> "column" Then
                content = box.Children.Where(Function(c) Not c.IsAbsolute).Sum(Function(c) Intrinsic(c))
            ElseIf box.Children.Any(Function(c) Not c.IsAbsolute) Then
                content = box.Children.Where(Function(c) Not c.IsAbsolute).Max(Function(c) Intrinsic(c))
            End If
            Dim maxW = Px(box.Css("max-width"), 0)
            If maxW.HasValue Then content = Math.Min(content, maxW.Value)
            Dim minW = Px(box.Css("min-width"), 0)
            If minW.HasValue Then content = Math.Max(content, minW.Value)
            Return content + outer
        End Function

        ''' <summary>Lays the box out with its margin box at (x, y). outerWidth is the room it has; with exact
        ''' the box takes all of it, else its own width (if any) applies. availHeight is the containing box's
        ''' height when it has one: a percent height is that share of it (padding included).</summary>
        Private Sub LayoutBox(box As HtmlBox, x As Integer, y As Integer, outerWidth As Integer, exact As Boolean, availHeight As Integer?)
            Dim m = Edges(box, "margin"), p = Edges(box, "padding"), b = BorderBox(box)
            box.Margin = m
            Dim room = Math.Max(0, outerWidth - m.Horizontal)
            Dim width = room
            Dim cssWidth = Px(box.Css("width"), room)
            If Not exact AndAlso cssWidth.HasValue Then width = cssWidth.Value + p.Horizontal + b.Horizontal
            Dim maxW = Px(box.Css("max-width"), room)
            If maxW.HasValue Then width = Math.Min(width, maxW.Value + p.Horizontal + b.Horizontal)
            Dim minW = Px(box.Css("min-width"), room)
            If minW.HasValue Then width = Math.Max(width, minW.Value + p.Horizontal + b.Horizontal)
            Dim cx = x + m.Left + b.Left + p.Left, cy = y + m.Top + b.Top + p.Top
            Dim cw = Math.Max(0, width - p.Horizontal - b.Horizontal)
            Dim cssHeight = Px(box.Css("height"), 0)
            If box.Css("height") IsNot Nothing AndAlso box.Css("height").EndsWith("%") Then
                cssHeight = If(availHeight.HasValue, Px(box.Css("height"), availHeight.Value - m.Vertical) - p.Vertical - b.Vertical, Nothing)
            End If
            Dim ch As Integer
            If box.Tag = "img" Then
                ch = If(box.Image IsNot Nothing AndAlso Not cssWidth.HasValue, box.Image.Height, 0)
            ElseIf box.Tag = "#para" Then
                ch = LayoutParagraph(box, cx, cy, cw)
            ElseIf box.Css("display") = "flex" AndAlso box.Css("flex-direction") <> "column" Then
                ch = LayoutRow(box, cx, cy, cw, cssHeight)
            Else
                ch = LayoutColumn(box, cx, cy, cw, cssHeight)
            End If
            If cssHeight.HasValue Then ch = cssHeight.Value
            Dim minH = Px(box.Css("min-height"), 0)
            If minH.HasValue Then ch = Math.Max(ch, minH.Value - p.Vertical - b.Vertical)
            ' position:absolute children sit by top/left/right/bottom in this box's content box.
            For Each child In box.Children.Where(Function(c) c.IsAbsolute)
                ' Offsets come from the parent's content box whatever the parent's position is.
                ' CSS measures them from the padding box of the nearest positioned ancestor, so
                ' inside a positioned parent with 8px padding, a top:0 child sits 8px lower here
                ' than there.
                LayoutBox(child, 0, 0, Intrinsic(child), False, ch)
                Dim left = Px(child.Css("left"), cw), right = Px(child.Css("right"), cw), top = Px(child.Css("top"), ch), bottom = Px(child.Css("bottom"), ch)
                Dim ax = If(left.HasValue, cx + left.Value, If(right.HasValue, cx + cw - right.Value - child.Bounds.Width, cx))
                Dim ay = If(top.HasValue, cy + top.Value, If(bottom.HasValue, cy + ch - bottom.Value - child.Bounds.Height, cy))
                child.Offset(ax - child.Bounds.X, ay - child.Bounds.Y)
            Next
            box.Bounds = New Rectangle(x + m.Left, y + m.Top, width, ch + p.Vertical + b.Vertical)
        End Sub

        Private Function LayoutColumn(box As HtmlBox, cx As Integer, cy As Integer, cw As Integer, cssHeight As Integer?) As Integer
            Dim isFlex = box.Css("display") = "flex"
            Dim align = If(isFlex, If(box.Css("align-items"), "stretch"), "stretch")
            Dim y = cy
            For Each child In box.Children.Where(Function(c) Not c.IsAbsolute)
                Dim hasWidth = child.Css("width") IsNot Nothing
                If align = "stretch" OrElse hasWidth Then
                    LayoutBox(child, cx, y, cw, False, cssHeight)
                Else
                    LayoutBox(child, cx, y, Math.Min(cw, Intrinsic(child)), True, cssHeight)
                End If
                Dim free = cw - child.Bounds.Width - child.Margin.Horizontal
                ' Outside flex, text-align:center also moves block children to the middle of the
                ' content box. In CSS it centres only inline content and leaves block boxes at the
                ' left.
                If align = "center" OrElse (Not isFlex AndAlso box.Css("text-align") = "center") Then child.Offset(free \ 2, 0)
                If align = "flex-end" Then child.Offset(free, 0)
                ' The next child starts after this child's bottom margin and then adds its own top
                ' margin, so margins of 10 and 20 leave a 30 pixel gap. CSS gives 20 between block
                ' siblings (margin collapsing), though inside a flex container it also keeps 30.
                y = child.Bounds.Bottom + child.Margin.Bottom
            Next
            Dim used = y - cy
            ' In a column, justify-content is used only as center and only when the height is
            ' known. With flex-end, space-between and the other values the children stay at the
            ' top, unlike CSS.
            If isFlex AndAlso cssHeight.HasValue AndAlso box.Css("justify-content") = "center" Then
                For Each child In box.Children.Where(Function(c) Not c.IsAbsolute)
                    child.Offset(0, (cssHeight.Value - used) \ 2)
                Next
            End If
            Return used
        End Function

        Private Function LayoutRow(box As HtmlBox, cx As Integer, cy As Integer, cw As Integer, cssHeight As Integer?) As Integer
            Dim items = box.Children.Where(Function(c) Not c.IsAbsolute).ToList()
            If items.Count = 0 Then Return 0
            Dim sizes = items.Select(Function(c) Math.Min(cw, Intrinsic(c))).ToArray()
            Dim grows = items.Select(Function(c) If(Px(c.Css("flex-grow"), 0), 0)).ToArray()
            Dim free = cw - sizes.Sum()
            If free > 0 AndAlso grows.Sum() > 0 Then
                Dim total = grows.Sum()
                For i = 0 To items.Count - 1
                    sizes(i) += free * grows(i) \ total
                Next
            ElseIf free < 0 Then
                ' Items without their own width and with flex-shrink give the room back in proportion.
                Dim shrinkable = Enumerable.Range(0, items.Count).Where(Function(i) items(i).Css("flex-shrink") <> "0" AndAlso (items(i).Css("width") Is Nothing OrElse items(i).Css("width").EndsWith("%"))).ToList()
                Dim pool = shrinkable.Sum(Function(i) sizes(i))
                If pool > 0 Then
                    Dim excess = -free
                    For Each i In shrinkable
                        sizes(i) = Math.Max(0, sizes(i) - CInt(CLng(excess) * sizes(i) \ pool))
                    Next
                End If
            End If
            Dim x = 0
            For i = 0 To items.Count - 1
                LayoutBox(items(i), cx + x, cy, sizes(i), True, cssHeight)
                x += sizes(i)
            Next
            Dim lineHeight = items.Max(Function(c) c.Bounds.Height + c.Margin.Vertical)
            If cssHeight.HasValue Then lineHeight = Math.Max(lineHeight, cssHeight.Value)
            Dim rest = cw - x
            Dim justify = box.Css("justify-content")
            Dim shift = If(justify = "flex-end", rest, If(justify = "center", rest \ 2, 0))
            For i = 0 To items.Count - 1
                Dim gap = If(justify = "space-between" AndAlso items.Count > 1, rest * i \ (items.Count - 1), shift)
                Dim align = box.Css("align-items")
                Dim itemHeight = items(i).Bounds.Height + items(i).Margin.Vertical
                ' Without align-items, or with stretch, items stay at the top of the line with
                ' their own height. CSS's default stretch makes items without a set height as tall
                ' as the line.
                items(i).Offset(gap, If(align = "center", (lineHeight - itemHeight) \ 2, If(align = "flex-end", lineHeight - itemHeight, 0)))
            Next
            Return lineHeight
        End Function

        ''' <summary>The words and spaces of a paragraph as fragments with their size (not yet placed);
        ''' an inline element with a background stays one piece.</summary>
        Private Function InlineTokens(para As HtmlBox) As List(Of Fragment)
            Dim tokens As New List(Of Fragment)
            Dim pre = If(para.Css("white-space"), "").StartsWith("pre")
            For Each child In para.Children
                AddTokens(child, tokens, pre)
            Next
            Return tokens
        End Function

        Private Sub AddTokens(box As HtmlBox, tokens As List(Of Fragment), pre As Boolean)
            If box.Tag = "br" Then
                tokens.Add(New Fragment With {.Text = vbLf})
                Return
            End If
            Dim back = ParseColor(box.Css("background-color"))
            If box.Tag <> "#text" AndAlso Not back.IsEmpty Then
                Dim p = Edges(box, "padding"), m = Edges(box, "margin")
                Dim text = String.Concat(Flatten(box))
                Dim font = FontOf(box)
                tokens.Add(New Fragment With {.Text = text, .Font = font, .Color = ParseColor(box.Css("color")), .Back = back, .Radius = If(Px(box.Css("border-radius"), 0), 0),
                    .TextOffset = p.Left, .Bounds = New Rectangle(0, 0, TextWidth(text, font) + p.Horizontal + m.Horizontal, font.Height + p.Vertical)})
                Return
            End If
            If box.Tag <> "#text" Then
                Dim marginLeft = Edges(box, "margin").Left
                If marginLeft > 0 Then tokens.Add(New Fragment With {.Text = "", .Bounds = New Rectangle(0, 0, marginLeft, 0)})
                For Each child In box.Children
                    AddTokens(child, tokens, pre)
                Next
                Return
            End If
            Dim f = FontOf(box)
            Dim color = ParseColor(box.Css("color"))
            Dim source = box.Text.Replace(vbCr, "")
            If Not pre Then source = Regex.Replace(source, "\s+", " ")
            Dim space = TextWidth("a a", f) - TextWidth("aa", f)
            For Each piece In Regex.Split(source, "(\n| +)")
                If piece.Length = 0 Then Continue For
                Dim width = If(piece = vbLf, 0, If(piece.StartsWith(" "), space * piece.Length, TextWidth(piece, f)))
                tokens.Add(New Fragment With {.Text = piece, .Font = f, .Color = color, .Bounds = New Rectangle(0, 0, width, f.Height)})
            Next
        End Sub

        Private Shared Iterator Function Flatten(box As HtmlBox) As IEnumerable(Of String)
            If box.Tag = "#text" Then Yield box.Text
            For Each child In box.Children
                For Each s In Flatten(child)
                    Yield s
                Next
            Next
        End Function

        Private Function LayoutParagraph(para As HtmlBox, cx As Integer, cy As Integer, cw As Integer) As Integer
            Dim tokens = InlineTokens(para)
            Dim noWrap = para.Css("white-space") = "nowrap"
            Dim baseFont = FontOf(para)
            Dim factor = 1.2
            Dim lh = para.Css("line-height")
            If lh IsNot Nothing AndAlso Not Double.TryParse(lh, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, factor) Then factor = If(Px(lh, 0), 0) / Math.Max(1, baseFont.Height)
            Dim lines As New List(Of List(Of Fragment)) From {New List(Of Fragment)}
            Dim x = 0
            For Each t In tokens
                If t.Text = vbLf Then
                    lines.Add(New List(Of Fragment)) : x = 0 : Continue For
                End If
                Dim isSpace = t.Text.Length > 0 AndAlso t.Text.Trim().Length = 0
                If Not noWrap AndAlso x > 0 AndAlso x + t.Bounds.Width > cw AndAlso Not isSpace Then
                    lines.Add(New List(Of Fragment)) : x = 0
                End If
                If isSpace AndAlso x = 0 AndAlso lines.Count > 1 Then Continue For
                t.Bounds.X = x
                x += t.Bounds.Width
                lines(lines.Count - 1).Add(t)
            Next
            Dim y = cy
            Dim align = para.Css("text-align")
            For Each line In lines
                Dim height = CInt(Math.Max(baseFont.Height, If(line.Count = 0, 0, line.Max(Function(t) t.Bounds.Height))) * factor)
                Dim used = If(line.Count = 0, 0, line.Max(Function(t) t.Bounds.Right))
                Dim shift = If(align = "right", cw - used, If(align = "center", (cw - used) \ 2, 0))
                For Each t In line
                    t.Bounds = New Rectangle(cx + Math.Max(0, shift) + t.Bounds.X, y + (height - t.Bounds.Height) \ 2, t.Bounds.Width, t.Bounds.Height)
                    If noWrap AndAlso t.Bounds.Right > cx + cw Then
                        ' Past the edge the line ends in an ellipsis; what follows is not drawn.
                        If t.Bounds.X >= cx + cw Then Continue For
                        t.Bounds.Width = cx + cw - t.Bounds.X
                        t.Ellipsis = True
                    End If
                    If t.Font IsNot Nothing Then para.Fragments.Add(t)
                Next
                y += height
            Next
            Return y - cy
        End Function

        ' ---- painting ----

        Private Shared Function RoundRect(r As Rectangle, radius As Integer) As GraphicsPath
            Dim path As New GraphicsPath()
            Dim d = Math.Min(radius * 2, Math.Min(r.Width, r.Height))
            If d <= 1 Then
                path.AddRectangle(r)
            Else
                path.AddArc(r.X, r.Y, d, d, 180, 90)
                path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
                path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
                path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
                path.CloseFigure()
            End If
            Return path
        End Function

        Private Shared Sub PaintBox(gr As Graphics, box As HtmlBox)
            Dim r = box.Bounds
            If r.Width > 0 AndAlso r.Height > 0 AndAlso box.Style IsNot Nothing Then
                ' A border-radius with two or more values fails Px's pattern and gives square
                ' corners; CSS rounds each corner by its own value.
                Dim radius = If(Px(box.Css("border-radius"), 0), 0)
                Dim back = ParseColor(box.Css("background-color"))
                Dim b = BorderBox(box)
                If Not back.IsEmpty AndAlso back.A > 0 Then
                    Using path = RoundRect(r, radius), brush As New SolidBrush(back)
                        gr.FillPath(brush, path)
                    End Using
                End If
                If b.All > 0 Then
                    ' When all four widths are equal, the whole border takes the top side's
                    ' colour; CSS would paint each side in its own border colour.
                    Using path = RoundRect(New Rectangle(r.X + b.All \ 2, r.Y + b.All \ 2, r.Width - b.All, r.Height - b.All), radius), pen As New Pen(BorderColor(box, "top"), b.All)
                        gr.DrawPath(pen, path)
                    End Using
                ElseIf b.Horizontal + b.Vertical > 0 Then
                    For Each side In {"left", "top", "right", "bottom"}
                        Dim w = BorderWidth(box, side)
                        If w = 0 Then Continue For
                        Using brush As New SolidBrush(BorderColor(box, side))
                            Select Case side
                                Case "left" : gr.FillRectangle(brush, r.X, r.Y + radius \ 2, w, r.Height - radius)
                                Case "top" : gr.FillRectangle(brush, r.X + radius \ 2, r.Y, r.Width - radius, w)
                                Case "right" : gr.FillRectangle(brush, r.Right - w, r.Y + radius \ 2, w, r.Height - radius)
                                Case Else : gr.FillRectangle(brush, r.X + radius \ 2, r.Bottom - w, r.Width - radius, w)
                            End Select
                        End Using
                    Next
                End If
                If box.Image IsNot Nothing Then PaintImage(gr, box, r, radius)
            End If
            For Each f In box.Fragments
                If Not f.Back.IsEmpty Then
                    Using path = RoundRect(f.Bounds, f.Radius), brush As New SolidBrush(f.Back)
                        gr.FillPath(brush, path)
                    End Using
                End If
                Dim flags = TextFormatFlags.NoPadding Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or If(f.Ellipsis, TextFormatFlags.EndEllipsis, 0)
                Dim textRect = New Rectangle(f.Bounds.X + f.TextOffset, f.Bounds.Y + (f.Bounds.Height - f.Font.Height) \ 2, f.Bounds.Width - f.TextOffset, f.Font.Height)
                TextRenderer.DrawText(gr, f.Text, f.Font, textRect, If(f.Color.IsEmpty, Color.Black, f.Color), flags)
            Next
            For Each child In box.Children
                PaintBox(gr, child)
            Next
        End Sub

        ''' <summary>object-fit cover fills the box (cropping), otherwise the image is fitted inside; a radius of
        ''' half the size or more clips to an ellipse.</summary>
        Private Shared Sub PaintImage(gr As Graphics, box As HtmlBox, r As Rectangle, radius As Integer)
            Dim img = box.Image
            If r.Width <= 0 OrElse r.Height <= 0 OrElse img.Width <= 0 OrElse img.Height <= 0 Then Return
            Dim scale = If(box.Css("object-fit") = "cover", Math.Max(r.Width / img.Width, r.Height / img.Height), Math.Min(r.Width / img.Width, r.Height / img.Height))
            Dim w = CInt(img.Width * scale), h = CInt(img.Height * scale)
            Dim target As New Rectangle(r.X + (r.Width - w) \ 2, r.Y + (r.Height - h) \ 2, w, h)
            Dim state = gr.Save()
            Using clip = If(radius * 2 >= Math.Min(r.Width, r.Height), New GraphicsPath(), RoundRect(r, radius))
                If clip.PointCount = 0 Then clip.AddEllipse(r)
                gr.SetClip(clip, CombineMode.Intersect)
                gr.InterpolationMode = InterpolationMode.HighQualityBicubic
                gr.DrawImage(img, target)
            End Using
            gr.Restore(state)
        End Sub
    End Class

End Namespace
