' Drawing helpers for the custom controls: rounded-rectangle paths, colour blending, cached Segoe
' UI fonts, and a set of stroked icons drawn by name on a 24-unit grid. Controls build a path with
' RoundRect, fill or stroke it, then draw glyphs with DrawGlyph and text in fonts from UiFont.
' FontCache is the module's only state. It gains one Font per new weight and size pair and returns
' that same instance on every later request.
Imports System.Drawing.Drawing2D

''' Rounded rectangle path (shared by panels, buttons and nav items).
''' The radius is clamped so the path always remains a valid, non-degenerate
''' shape (a zero radius would otherwise produce overlapping, backwards arcs).
Module Gfx
    ''' <summary>
    ''' D is the corner diameter, capped at the shorter side. A 100 by 20 rectangle with radius 10
    ''' gives D = 20 and semicircular ends, and radius 30 is also held to 20. A radius of zero or
    ''' less, or an empty rectangle, yields a plain rectangle path. Callers own the returned path
    ''' and dispose it.
    ''' </summary>
    Public Function RoundRect(ByVal R As RectangleF, ByVal Radius As Single) As GraphicsPath
        Dim P As New GraphicsPath()
        Dim D As Single = Math.Min(Radius * 2, Math.Min(R.Width, R.Height))
        If D <= 0 Then
            P.AddRectangle(R)
            Return P
        End If
        ' Arcs run clockwise from the top-left corner at 180°, then top-right, bottom-right and
        ' bottom-left. GraphicsPath joins consecutive arcs with straight edges, and CloseFigure
        ' adds the final left edge.
        P.AddArc(R.X, R.Y, D, D, 180, 90)
        P.AddArc(R.Right - D, R.Y, D, D, 270, 90)
        P.AddArc(R.Right - D, R.Bottom - D, D, D, 0, 90)
        P.AddArc(R.X, R.Bottom - D, D, D, 90, 90)
        P.CloseFigure()
        Return P
    End Function

    ''' Linear blend between two colors.
    Public Function Blend(ByVal A As Color, ByVal B As Color, ByVal Amount As Double) As Color
        ' Each channel moves Amount of the way from A toward B: 0 returns A's colour, 1 returns
        ' B's. Example: red 100 toward 200 at 0.35 gives 135. Alpha is not carried over, so the
        ' result is always opaque.
        Return Color.FromArgb(CInt(A.R + (CInt(B.R) - A.R) * Amount), _
                              CInt(A.G + (CInt(B.G) - A.G) * Amount), _
                              CInt(A.B + (CInt(B.B) - A.B) * Amount))
    End Function

    ''' <summary>
    ''' Entries are never removed or disposed here, so every font handed out is shared by all its
    ''' callers.
    ''' </summary>
    Private ReadOnly FontCache As New Dictionary(Of String, Font)

    ''' Cached UI font pair (Segoe UI / Semibold).
    Public Function UiFont(ByVal Size As Single, Optional ByVal Weight As String = "") As Font
        ' The key joins weight and size with a bar, so each pair gets one Font. An unrecognised
        ' weight gets regular Segoe UI, cached under its own key. Callers share the returned Font
        ' and must not dispose it.
        Dim Key As String = Weight & "|" & Size
        Dim F As Font = Nothing
        If Not FontCache.TryGetValue(Key, F) Then
            Select Case Weight
                Case "semibold" : F = New Font("Segoe UI Semibold", Size)
                Case "bold" : F = New Font("Segoe UI", Size, FontStyle.Bold)
                Case Else : F = New Font("Segoe UI", Size)
            End Select
            FontCache(Key) = F
        End If
        Return F
    End Function

    ''' Draw a small stroked icon, normalized to a 24x24 design grid.
    Public Sub DrawGlyph(ByVal G As Graphics, ByVal Name As String, ByVal R As RectangleF, ByVal Col As Color, Optional ByVal Stroke As Single = 2.0F)
        ' Sc maps the 24-unit grid onto the rectangle's shorter side, and Ox and Oy centre that
        ' square. An 18 px box gives Sc = 0.75, and the pen width scales too, so stroke 2.0 draws
        ' 1.5 px.
        Dim Sc As Single = Math.Min(R.Width, R.Height) / 24.0F
        Dim Ox As Single = R.X + (R.Width - 24 * Sc) / 2
        Dim Oy As Single = R.Y + (R.Height - 24 * Sc) / 2
        ' P and C turn grid coordinates into device points and rectangles, so each icon below is
        ' written in grid units.
        Dim P = Function(X As Single, Y As Single) New PointF(Ox + X * Sc, Oy + Y * Sc)
        Dim C = Function(X As Single, Y As Single, W As Single, Hh As Single) New RectangleF(Ox + X * Sc, Oy + Y * Sc, W * Sc, Hh * Sc)
        G.SmoothingMode = SmoothingMode.AntiAlias
        Using Pen As New Pen(Col, Stroke * Sc), Fill As New SolidBrush(Col)
            Pen.StartCap = LineCap.Round : Pen.EndCap = LineCap.Round : Pen.LineJoin = LineJoin.Round
            ' A name not listed draws nothing and raises no error.
            Select Case Name
                Case "check"
                    G.DrawLines(Pen, {P(5, 12.5F), P(9.5F, 17), P(19, 7.5F)})
                Case "alert"
                    G.DrawLine(Pen, P(12, 6.5F), P(12, 13.5F))
                    G.FillEllipse(Fill, C(10.4F, 15.9F, 3.2F, 3.2F))
                Case "cross"
                    G.DrawLine(Pen, P(7, 7), P(17, 17))
                    G.DrawLine(Pen, P(17, 7), P(7, 17))
                ' An open circle from 20° sweeping 290° with an arrowhead at the top-right.
                ' History mirrors it with a negative sweep and adds clock hands.
                Case "refresh"
                    G.DrawArc(Pen, C(4, 4, 16, 16), 20, 290)
                    G.DrawLines(Pen, {P(19.5F, 3.5F), P(19.5F, 8), P(15, 8)})
                Case "history"
                    G.DrawArc(Pen, C(4, 4, 16, 16), 160, -290)
                    G.DrawLines(Pen, {P(4.5F, 3.5F), P(4.5F, 8), P(9, 8)})
                    G.DrawLines(Pen, {P(12, 8), P(12, 12), P(15, 14)})
                Case "folder"
                    G.DrawPolygon(Pen, {P(3, 6.5F), P(9, 6.5F), P(11, 8.5F), P(21, 8.5F), P(21, 19), P(3, 19)})
                Case "home"
                    G.DrawLines(Pen, {P(3.5F, 11), P(12, 4), P(20.5F, 11)})
                    G.DrawLines(Pen, {P(5.5F, 9.5F), P(5.5F, 20), P(18.5F, 20), P(18.5F, 9.5F)})
                Case "gear"
                    G.DrawEllipse(Pen, C(9, 9, 6, 6))
                    G.DrawEllipse(Pen, C(5.5F, 5.5F, 13, 13))
                    ' Eight spokes, one every 45°, from radius 6.5 to 9.5 around the grid centre
                    ' (12, 12).
                    For I As Integer = 0 To 7
                        Dim Ang As Double = I * Math.PI / 4
                        G.DrawLine(Pen, P(12 + 6.5F * Math.Cos(Ang), 12 + 6.5F * Math.Sin(Ang)), P(12 + 9.5F * Math.Cos(Ang), 12 + 9.5F * Math.Sin(Ang)))
                    Next
                Case "db" ' database
                    G.DrawEllipse(Pen, C(4, 2.5F, 16, 5))
                    G.DrawLine(Pen, P(4, 5), P(4, 19))
                    G.DrawLine(Pen, P(20, 5), P(20, 19))
                    G.DrawArc(Pen, C(4, 16.5F, 16, 5), 0, 180)
                    G.DrawArc(Pen, C(4, 9.5F, 16, 5), 0, 180)
                Case "disk"
                    G.DrawRectangle(Pen, Ox + 3 * Sc, Oy + 13 * Sc, 18 * Sc, 7 * Sc)
                    G.DrawLines(Pen, {P(5, 13), P(7, 5), P(17, 5), P(19, 13)})
                    G.FillEllipse(Fill, C(15.5F, 15.5F, 2, 2))
                Case "usb"
                    G.DrawRectangle(Pen, Ox + 7 * Sc, Oy + 9 * Sc, 10 * Sc, 12.5F * Sc)
                    G.DrawRectangle(Pen, Ox + 9 * Sc, Oy + 3 * Sc, 6 * Sc, 6 * Sc)
                Case "cloud"
                    ' Three arcs with negative sweeps trace one outline: right lobe, top dome,
                    ' then left lobe. CloseFigure draws the flat base.
                    Using Pa As New GraphicsPath()
                        Pa.AddArc(C(13, 11, 8, 8), 90, -180)
                        Pa.AddArc(C(6, 5, 12, 12), -10, -160)
                        Pa.AddArc(C(3, 11, 8, 8), -90, -180)
                        Pa.CloseFigure()
                        G.DrawPath(Pen, Pa)
                    End Using
                Case "restore" ' box with upload arrow
                    G.DrawRectangle(Pen, Ox + 3.5F * Sc, Oy + 8 * Sc, 17 * Sc, 12 * Sc)
                    G.DrawRectangle(Pen, Ox + 2 * Sc, Oy + 4 * Sc, 20 * Sc, 4 * Sc)
                    G.DrawLine(Pen, P(12, 17.5F), P(12, 11))
                    G.DrawLines(Pen, {P(9, 13.5F), P(12, 10.5F), P(15, 13.5F)})
                Case "plus"
                    G.DrawLine(Pen, P(12, 5), P(12, 19))
                    G.DrawLine(Pen, P(5, 12), P(19, 12))
                Case "arrow"
                    G.DrawLine(Pen, P(5, 12), P(19, 12))
                    G.DrawLines(Pen, {P(13, 6), P(19, 12), P(13, 18)})
            End Select
        End Using
    End Sub
End Module
