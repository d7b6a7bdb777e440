' Themed WinForms controls that paint themselves. Each reads its colours from UiTheme.Current when
' it paints and first clears to its parent's BackColor, so corners outside its rounded shape blend
' in. Shapes, icons and fonts come from Gfx.RoundRect, Gfx.DrawGlyph and Gfx.UiFont. FlatControl
' holds the hover flag and the repaint triggers shared by the buttons, nav row and drive card, and
' its DrawCenteredContent lays out glyph plus caption for the buttons. Because colours are read
' only at paint time, a theme switch appears once a control is invalidated; most auto-properties
' also wait for the next repaint.
Imports System.Drawing.Drawing2D

''' Surface panel (the UI library "card"): filled surface with a theme border,
''' optional dashed border and optional accent-tinted selected state.
Class RoundPanel
    Inherits Panel
    ''' <summary>
    ''' Corner radius in pixels. Gfx.RoundRect caps it at half the shorter side, so a large value on
    ''' a small panel gives round ends rather than an error.
    ''' </summary>
    Public Property Radius As Single = 10.0F
    ''' <summary>
    ''' Unrecognised role names fall back to the plain surface colour in Fill.
    ''' </summary>
    Public Property FillRole As String = "surface"
    Public Property Dashed As Boolean = False
    Public Property ShowBorder As Boolean = True
    Public Property Selected As Boolean = False

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
                 Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    ''' <summary>
    ''' Selected wins over FillRole: a selected panel takes the nav-active tint whatever its role,
    ''' matching the selected look of DriveCard.
    ''' </summary>
    Public ReadOnly Property Fill As Color
        Get
            If Selected Then Return UiTheme.Current.NavActive
            Select Case FillRole
                Case "warn" : Return UiTheme.Current.WarnBg
                Case "surface2" : Return UiTheme.Current.Surface2
                Case "bg" : Return UiTheme.Current.Bg
                Case Else : Return UiTheme.Current.Surface
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The whole card is painted in the background pass, so child controls and Paint handlers draw
    ''' on top of the finished surface.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        Dim G As Graphics = e.Graphics
        ' Clearing to the parent's colour, or the theme background when unparented, hides the
        ' square corners left outside the rounded path.
        G.Clear(If(Me.Parent IsNot Nothing, Me.Parent.BackColor, UiTheme.Current.Bg))
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' The half-pixel inset puts a 1 px border on pixel centres, and Width - 1.5 keeps the
        ' right and bottom stroke inside the client area. For a 200 px wide panel the path spans x
        ' 0.5 to 199.0.
        Using Path As GraphicsPath = Gfx.RoundRect(New RectangleF(0.5F, 0.5F, Me.Width - 1.5F, Me.Height - 1.5F), Radius),
                    Fb As New SolidBrush(Fill),
                    Pn As New Pen(If(Me.Selected, UiTheme.Current.A2, UiTheme.Current.Border), If(Dashed OrElse Me.Selected, 1.5F, 1.0F))
            ' Dashed and selected borders also get the 1.5 px pen chosen above, so the dashes stay
            ' visible.
            If Dashed Then Pn.DashStyle = DashStyle.Dash
            G.FillPath(Fb, Path)
            ' With ShowBorder off, the path is still filled, giving a borderless surface of the
            ' same shape.
            If ShowBorder Then G.DrawPath(Pn, Path)
        End Using
    End Sub
End Class

''' A flat list row separated by a single hairline.
Class ListRow
    Inherits Panel
    ''' <summary>
    ''' Only the top edge is drawn, so stacked rows get one hairline between each pair. Clearing it
    ''' on a row drops the line above that row.
    ''' </summary>
    Public Property TopLine As Boolean = True

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Paint handlers run inside the base call, so the hairline is drawn over anything they
        ' draw.
        MyBase.OnPaint(e)
        If Me.TopLine Then
            Using Pen As New Pen(UiTheme.Current.Border)
                e.Graphics.DrawLine(Pen, 0, 0, Me.Width, 0)
            End Using
        End If
    End Sub
End Class

''' Shared rendering base for the flat button variants (UserPaint control
''' that clears to the parent's background color).
Class FlatControl
    Inherits Control
    ''' <summary>
    ''' Set by the mouse enter and leave overrides. Subclasses read it in OnPaint to choose hover
    ''' colours.
    ''' </summary>
    Protected Hover As Boolean

    Public Sub New()
        ' SupportsTransparentBackColor only permits a transparent BackColor. The subclasses still
        ' clear to BackFill, so what shows is the parent's colour.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
                 Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.SupportsTransparentBackColor _
                 Or ControlStyles.ResizeRedraw, True)
        Cursor = Cursors.Hand
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        ' The hover look exists only in OnPaint, so each state change must repaint.
        Hover = True : Invalidate() : MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        Hover = False : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub

    ''' <summary>
    ''' Disabled GradientButtons paint washed-out colours, so toggling Enabled must repaint.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        Invalidate() : MyBase.OnEnabledChanged(e)
    End Sub

    ''' <summary>
    ''' The caption is measured on every paint to centre it, so a new text needs a repaint to
    ''' re-centre.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        Invalidate() : MyBase.OnTextChanged(e)
    End Sub

    ''' <summary>
    ''' Used both to clear the control and as the wash-out target for disabled colours, so faded
    ''' shapes drift toward whatever the parent shows.
    ''' </summary>
    Protected Function BackFill() As Color
        Return If(Parent Is Nothing, UiTheme.Current.Bg, Parent.BackColor)
    End Function

    ''' Center glyph (optional) + text as a group.
    Protected Sub DrawCenteredContent(ByVal G As Graphics, ByVal Glyph As String, ByVal GlyphSize As Single, ByVal Fnt As Font, ByVal Col As Color, ByVal Stroke As Single)
        G.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Dim T As SizeF = G.MeasureString(Me.Text, Fnt)
        ' An 8 px gap separates glyph and text, and both count toward the width being centred. An
        ' empty glyph adds nothing.
        Dim GlyphPart As Single = If(String.IsNullOrEmpty(Glyph), 0.0F, GlyphSize + 8)
        ' Example: a 160 px control with 60 px of text and an 18 px glyph gives a group of 18 + 8
        ' + 60 = 86 px and X = 37. The glyph sits at 37 and the text at 63. A group wider than the
        ' control makes X negative, clipping both ends equally.
        Dim X As Single = (Me.Width - (GlyphPart + T.Width)) / 2
        If Not String.IsNullOrEmpty(Glyph) Then
            ' The glyph square is centred vertically on its own, independent of the text height.
            Gfx.DrawGlyph(G, Glyph, New RectangleF(X, (Me.Height - GlyphSize) / 2, GlyphSize, GlyphSize), Col, Stroke)
        End If
        Using TB As New SolidBrush(Col)
            G.DrawString(Me.Text, Fnt, TB, X + GlyphPart, (Me.Height - T.Height) / 2)
        End Using
    End Sub
End Class

''' Gradient call-to-action button.
Class GradientButton
    Inherits FlatControl
    ''' <summary>
    ''' A name outside the set Gfx.DrawGlyph knows draws no icon, but its width and gap are still
    ''' reserved in the centred layout.
    ''' </summary>
    Public Property Glyph As String = "refresh"

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim T As UiTheme = UiTheme.Current
        Dim G As Graphics = e.Graphics
        G.Clear(BackFill())
        G.SmoothingMode = SmoothingMode.AntiAlias
        Dim C1 As Color = T.A1, C2 As Color = T.A2
        ' Disabled takes priority over hover. Disabled colours move 35% toward the parent
        ' background, and hovering an enabled button lifts them 15% toward white. Example: an
        ' accent channel of 200 hovered becomes 200 + 55 × 0.15 = 208.
        If Not Me.Enabled Then
            C1 = Gfx.Blend(C1, BackFill(), 0.35)
            C2 = Gfx.Blend(C2, BackFill(), 0.35)
        ElseIf Me.Hover Then
            C1 = Gfx.Blend(C1, Color.White, 0.15)
            C2 = Gfx.Blend(C2, Color.White, 0.15)
        End If
        ' The gradient runs corner to corner, A1 at the top-left to A2 at the bottom-right. The 8
        ' px radius path limits the fill to the button shape.
        Using Path As GraphicsPath = Gfx.RoundRect(New RectangleF(0, 0, Me.Width - 1, Me.Height - 1), 8),
                    B As New LinearGradientBrush(New PointF(0, 0), New PointF(Me.Width, Me.Height), C1, C2)
            G.FillPath(B, Path)
        End Using
        DrawCenteredContent(G, Me.Glyph, 18.0F, Gfx.UiFont(11.25F, "semibold"), T.OnAccent, 2.4F)
    End Sub
End Class

''' Neutral bordered button.
Class FlatButton
    Inherits FlatControl
    ''' <summary>
    ''' Empty by default, so the caption is centred alone with no glyph gap.
    ''' </summary>
    Public Property Glyph As String = ""

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim T As UiTheme = UiTheme.Current
        Dim G As Graphics = e.Graphics
        G.Clear(BackFill())
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' Hover swaps the Surface2 fill for the nav-active tint. The border stays the theme Border
        ' colour in both states.
        Using Path As GraphicsPath = Gfx.RoundRect(New RectangleF(0.5F, 0.5F, Me.Width - 1.5F, Me.Height - 1.5F), 7),
                    Bg As New SolidBrush(If(Me.Hover, T.NavActive, T.Surface2)),
                    Pn As New Pen(T.Border)
            G.FillPath(Bg, Path)
            G.DrawPath(Pn, Path)
        End Using
        DrawCenteredContent(G, Me.Glyph, 16.0F, Gfx.UiFont(9.75F), T.Text, 2.0F)
    End Sub
End Class

''' Dashed "add" placeholder card.
Class DashedButton
    Inherits FlatControl
    Public Property Glyph As String = "plus"

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim T As UiTheme = UiTheme.Current
        Dim G As Graphics = e.Graphics
        G.Clear(BackFill())
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' Inset 1 px and shrunk by 2.5 px because the dashed pen is 1.5 px wide, keeping the whole
        ' stroke inside the client area.
        Using Path As GraphicsPath = Gfx.RoundRect(New RectangleF(1.0F, 1.0F, Me.Width - 2.5F, Me.Height - 2.5F), 8),
                    Pn As New Pen(If(Me.Hover, T.A2, T.Border), 1.5F)
            Pn.DashStyle = DashStyle.Dash
            ' Only hovering fills the card. At rest it is just the dashed outline over the
            ' parent's colour.
            If Me.Hover Then
                Using Bg As New SolidBrush(T.NavActive)
                    G.FillPath(Bg, Path)
                End Using
            End If
            G.DrawPath(Pn, Path)
        End Using
        DrawCenteredContent(G, Me.Glyph, 16.0F, Gfx.UiFont(10.0F, "semibold"), T.AccentText, 2.4F)
    End Sub
End Class

''' Sidebar / tree navigation row with optional badge.
Class NavItem
    Inherits FlatControl
    Public Property Glyph As String = "home"
    Public Property Badge As String = ""
    Private _Active As Boolean

    Public Property Active As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal V As Boolean)
            ' Repaints immediately, so the highlight follows the flag with no separate Invalidate
            ' call.
            _Active = V : Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim T As UiTheme = UiTheme.Current
        Dim G As Graphics = e.Graphics
        G.Clear(BackFill())
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' Active rows get the full nav-active tint. Hovered inactive rows get half of it, blended
        ' toward the background.
        If Me.Active OrElse Me.Hover Then
            Using Path As GraphicsPath = Gfx.RoundRect(New RectangleF(0, 0, Me.Width - 1, Me.Height - 1), 6),
                        Bg As New SolidBrush(If(Me.Active, T.NavActive, Gfx.Blend(T.NavActive, BackFill(), 0.5)))
                G.FillPath(Bg, Path)
            End Using
        End If
        If Me.Active Then
            ' A 3 px accent rail on the left edge, inset 9 px top and bottom. On a 40 px row it
            ' runs from y 9 to 31, 22 px tall, with the gradient following it top to bottom.
            Using Rail As GraphicsPath = Gfx.RoundRect(New RectangleF(0, 9, 3, Me.Height - 18), 1.5F),
                        RB As New LinearGradientBrush(New PointF(0, 9), New PointF(0, Me.Height - 9), T.A1, T.A2)
                G.FillPath(RB, Rail)
            End Using
        End If
        Dim FG As Color = If(Me.Active, T.Text, T.Muted)
        ' The 18 px glyph starts 14 px in. The text starts at 44, leaving a 12 px gap after the
        ' glyph.
        Gfx.DrawGlyph(G, Me.Glyph, New RectangleF(14, (Me.Height - 18) / 2, 18, 18), FG, 2.0F)
        G.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Dim F As Font = Gfx.UiFont(10.0F, If(Me.Active, "semibold", ""))
        Using TB As New SolidBrush(FG)
            G.DrawString(Me.Text, F, TB, 44, (Me.Height - G.MeasureString(Me.Text, F).Height) / 2)
        End Using
        If Not String.IsNullOrEmpty(Me.Badge) Then
            Dim BF As Font = Gfx.UiFont(7.5F, "bold")
            ' At least 18 px wide, so very short badges form a circle; longer text gets 4 px
            ' padding each side. Example: text measuring 30 px gives a 38 px badge ending 10 px
            ' before the right edge.
            Dim BW As Single = Math.Max(18.0F, G.MeasureString(Me.Badge, BF).Width + 8)
            Dim BR As New RectangleF(Me.Width - BW - 10, (Me.Height - 18) / 2, BW, 18)
            ' Radius 9 on an 18 px height makes both ends fully round.
            Using BP As GraphicsPath = Gfx.RoundRect(BR, 9),
                        BB As New SolidBrush(T.Warn)
                G.FillPath(BB, BP)
            End Using
            Windows.Forms.TextRenderer.DrawText(G, Me.Badge, BF, Rectangle.Round(BR), Color.White, Windows.Forms.TextFormatFlags.HorizontalCenter Or Windows.Forms.TextFormatFlags.VerticalCenter)
        End If
    End Sub
End Class

''' Glyph in its role's colour on that role's tint, in a circle or a rounded square.
Class IconBox
    Inherits Control
    Public Property Glyph As String = ""
    ''' <summary>
    ''' Role picks both colours: T.RoleBack for the tint behind and T.Role for the glyph stroke.
    ''' </summary>
    Public Property Role As String = "accent"
    Public Property Circle As Boolean = False
    ''' <summary>
    ''' Given in the glyph's 24-unit design grid, and Gfx.DrawGlyph scales it with the glyph.
    ''' </summary>
    Public Property StrokeWidth As Single = 2.0F
    ''' The glyph's share of the box's shorter side.
    Public Property GlyphScale As Single = 0.6F

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
                 Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim T As UiTheme = UiTheme.Current
        Dim G As Graphics = e.Graphics
        G.Clear(If(Parent Is Nothing, T.Bg, Parent.BackColor))
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' One pixel less than the client size, so the shape's right and bottom edges stay inside.
        Dim Box As New RectangleF(0, 0, Me.Width - 1, Me.Height - 1)
        Using Bg As New SolidBrush(T.RoleBack(Me.Role))
            If Me.Circle Then
                G.FillEllipse(Bg, Box)
            Else
                ' A quarter of the side rounds the square without turning it into a circle.
                Using Path As GraphicsPath = Gfx.RoundRect(Box, Math.Min(Me.Width, Me.Height) / 4.0F)
                    G.FillPath(Bg, Path)
                End Using
            End If
        End Using
        ' Example: a 40 by 32 box with the default 0.6 scale gives a 19.2 px glyph square centred
        ' in the box.
        Dim S As Single = Math.Min(Me.Width, Me.Height) * Me.GlyphScale
        Gfx.DrawGlyph(G, Me.Glyph, New RectangleF((Me.Width - S) / 2, (Me.Height - S) / 2, S, S), T.Role(Me.Role), Me.StrokeWidth)
    End Sub
End Class

''' Small rounded badge: its text in its role's colour on that role's tint.
Class Pill
    Inherits Control
    ''' <summary>
    ''' Role selects the tint behind and the text colour, as in IconBox.
    ''' </summary>
    Public Property Role As String = "info"

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
                 Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
    End Sub

    ''' <summary>
    ''' The text exists only in OnPaint, so a new caption must repaint.
    ''' </summary>
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        Invalidate() : MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim T As UiTheme = UiTheme.Current
        Dim G As Graphics = e.Graphics
        G.Clear(If(Parent Is Nothing, T.Bg, Parent.BackColor))
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' Half the height as radius gives fully round ends.
        Using Path As GraphicsPath = Gfx.RoundRect(New RectangleF(0, 0, Me.Width - 1, Me.Height - 1), Me.Height / 2.0F),
                    Bg As New SolidBrush(T.RoleBack(Me.Role))
            G.FillPath(Bg, Path)
        End Using
        ' NoPrefix shows an ampersand literally instead of treating it as a mnemonic marker.
        TextRenderer.DrawText(G, Me.Text, Gfx.UiFont(7.5F, "bold"), Me.ClientRectangle, T.Role(Me.Role),
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
    End Sub
End Class

''' The setup wizard's three steps, the current one marked and the ones before it done.
Class StepBar
    Inherits Control
    ''' <summary>
    ''' Exactly three names. The loop in OnPaint and the one-third layout are fixed to this count.
    ''' </summary>
    Private Shared ReadOnly Steps As String() = {"Where to save", "What to back up", "When to back up"}
    ''' <summary>
    ''' Zero-based index of the current step; steps with a lower index are drawn as done.
    ''' </summary>
    Private _Current As Integer

    Public Property Current As Integer
        Get
            Return _Current
        End Get
        Set(ByVal V As Integer)
            ' Repaints right away, so the wizard only has to set the index.
            _Current = V : Invalidate()
        End Set
    End Property

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint _
                 Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
        ' Default height fits the 26 px dots with 3 px to spare above and below.
        Height = 32
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim T As UiTheme = UiTheme.Current
        Dim G As Graphics = e.Graphics
        G.Clear(If(Parent Is Nothing, T.Bg, Parent.BackColor))
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' Each step owns a third of the width: a 26 px dot, its name, then a line to the next step.
        Dim Part As Single = Me.Width / 3.0F
        Dim Dot As Single = 26.0F
        Dim Y As Single = (Me.Height - Dot) / 2
        For I As Integer = 0 To 2
            Dim X As Single = I * Part
            Dim DotBox As New RectangleF(X, Y, Dot, Dot)
            ' Example with Current = 1: step 0 is reached and done, a gradient dot with a check.
            ' Step 1 is reached, a gradient dot showing 2. Step 2 is not reached, an outlined
            ' muted dot showing 3. Current above 2 marks all three done; a negative Current
            ' reaches none.
            Dim Reached As Boolean = I <= Me.Current
            If Reached Then
                Using B As New LinearGradientBrush(DotBox, T.A1, T.A2, LinearGradientMode.ForwardDiagonal)
                    G.FillEllipse(B, DotBox)
                End Using
            Else
                Using B As New SolidBrush(T.Surface2), Pn As New Pen(T.Border, 1.5F)
                    G.FillEllipse(B, DotBox)
                    G.DrawEllipse(Pn, DotBox)
                End Using
            End If
            If I < Me.Current Then
                Gfx.DrawGlyph(G, "check", New RectangleF(X + 5, Y + 5, Dot - 10, Dot - 10), T.OnAccent, 3.0F)
            Else
                TextRenderer.DrawText(G, CStr(I + 1), Gfx.UiFont(9.0F, "bold"), Rectangle.Round(DotBox),
                                      If(Reached, T.OnAccent, T.Muted), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            End If
            Dim F As Font = Gfx.UiFont(10.0F, If(I = Me.Current, "semibold", ""))
            ' The name box is exactly as wide as the measured text, so the connector can start
            ' right after it.
            Dim NameW As Integer = TextRenderer.MeasureText(Steps(I), F).Width
            TextRenderer.DrawText(G, Steps(I), F, New Rectangle(CInt(X + Dot + 8), 0, NameW, Me.Height),
                                  If(Reached, T.Text, T.Muted), TextFormatFlags.VerticalCenter Or TextFormatFlags.NoPrefix)
            If I < 2 Then
                ' The line runs from after the name to 12 px before the next dot, accent once that step is reached.
                Dim LineX As Single = X + Dot + 8 + NameW + 12
                Using Pn As New Pen(If(I < Me.Current, T.A2, T.Border), 2.0F)
                    ' Example: at 600 px wide Part is 200, and a 90 px first name gives a line
                    ' from x 136 to 188. If a name is long enough that LineX passes the end point,
                    ' no line is drawn.
                    If LineX < X + Part - 12 Then G.DrawLine(Pn, LineX, Me.Height / 2.0F, X + Part - 12, Me.Height / 2.0F)
                End Using
            End If
        Next
    End Sub
End Class

''' Clickable drive card of the setup wizard: glyph, title, detail and a usage bar.
Class DriveCard
    Inherits FlatControl
    Public Property Glyph As String = "disk"
    Public Property Title As String = ""
    Public Property Detail As String = ""
    ''' Share of the drive in use, 0 to 1; negative draws no bar.
    Public Property UsedRatio As Double = -1.0
    Public Property TargetPath As String = ""
    Private _Selected As Boolean

    Public Property Selected As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal V As Boolean)
            ' Repaints at once, so selecting one card and clearing the others shows without extra
            ' calls.
            _Selected = V : Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim T As UiTheme = UiTheme.Current
        Dim G As Graphics = e.Graphics
        G.Clear(BackFill())
        G.SmoothingMode = SmoothingMode.AntiAlias
        ' Filled and outlined like a selected RoundPanel; hover gets half the selected tint.
        Dim Fill As Color = If(Me.Selected, T.NavActive, If(Me.Hover, Gfx.Blend(T.NavActive, T.Surface, 0.5), T.Surface))
        Using Path As GraphicsPath = Gfx.RoundRect(New RectangleF(0.5F, 0.5F, Me.Width - 1.5F, Me.Height - 1.5F), 10),
                    Bg As New SolidBrush(Fill),
                    Pn As New Pen(If(Me.Selected, T.A2, T.Border), If(Me.Selected, 1.5F, 1.0F))
            G.FillPath(Bg, Path)
            G.DrawPath(Pn, Path)
        End Using
        ' A 40 px tinted square holds the glyph, 14 px in from the left and centred in height.
        Dim IconRect As New RectangleF(14, (Me.Height - 40) / 2.0F, 40, 40)
        Using IconPath As GraphicsPath = Gfx.RoundRect(IconRect, 10), IconBg As New SolidBrush(T.RoleBack("accent"))
            G.FillPath(IconBg, IconPath)
        End Using
        ' Shrinking the 40 px square by 9 px each side gives a 22 px glyph area centred in the
        ' tint.
        Gfx.DrawGlyph(G, Me.Glyph, RectangleF.Inflate(IconRect, -9, -9), T.AccentText, 2.0F)
        ' 66 = 14 px margin + 40 px icon + 12 px gap. TextW keeps a 14 px right margin and never
        ' drops below 10 px on narrow cards.
        Dim TextX As Integer = 66
        Dim TextW As Integer = Math.Max(10, Me.Width - TextX - 14)
        Dim HasBar As Boolean = Me.UsedRatio >= 0
        ' Title 20 and detail 18 high; with the bar (6 high, 4 gap) the block is 48, else 38.
        Dim Top As Integer = (Me.Height - If(HasBar, 48, 38)) \ 2
        ' EndEllipsis trims long titles and details to TextW instead of letting them run past the
        ' card edge.
        Dim Flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix
        TextRenderer.DrawText(G, Me.Title, Gfx.UiFont(10.5F, "semibold"), New Rectangle(TextX, Top, TextW, 20), T.Text, Flags)
        TextRenderer.DrawText(G, Me.Detail, Gfx.UiFont(9.0F), New Rectangle(TextX, Top + 20, TextW, 18), T.Muted, Flags)
        If HasBar Then
            Dim Bar As New RectangleF(TextX, Top + 42, TextW, 6)
            Using Track As GraphicsPath = Gfx.RoundRect(Bar, 3), TrackBg As New SolidBrush(T.Border)
                G.FillPath(TrackBg, Track)
            End Using
            ' The used part is at least one bar height wide so a nearly empty drive still shows a dot.
            Dim UsedW As Single = Math.Max(6.0F, CSng(Bar.Width * Math.Min(1.0, Me.UsedRatio)))
            ' The gradient brush spans the whole bar, so a point along it keeps its colour
            ' whatever the ratio. Ratios above 1 are capped at full width. Example: a 200 px bar
            ' at 0.02 gives 4 px, raised to 6.
            Using Used As GraphicsPath = Gfx.RoundRect(New RectangleF(Bar.X, Bar.Y, UsedW, Bar.Height), 3),
                        UsedBg As New LinearGradientBrush(Bar, T.A1, T.A2, LinearGradientMode.Horizontal)
                G.FillPath(UsedBg, Used)
            End Using
        End If
    End Sub
End Class
