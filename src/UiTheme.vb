' Two fixed palettes, light and dark, each a set of named colours parsed from HTML hex strings,
' with Current holding the palette in use, starting as Light. Role and RoleBack turn a status word
' into a text or background colour, falling back to Text or NavActive for any name they do not
' list.
Imports System.Drawing
Imports System.Windows.Forms
Public NotInheritable Class UiTheme
    Public Shared ReadOnly Light As New UiTheme With {
        .IsDark = False,
        .Bg = H("#f3f5f8"),
        .Surface = H("#ffffff"), .Surface2 = H("#f7f9fb"), .Border = H("#e3e8ee"),
        .Text = H("#1f2d3d"), .Muted = H("#6a7b8c"),
        .Nav = H("#ffffff"), .NavActive = H("#e8f8fb"),
        .A1 = H("#34e8c4"), .A2 = H("#1ec4ff"), .AccentText = H("#0a8fb8"), .OnAccent = H("#062a36"),
        .Ok = H("#23a455"), .OkBg = H("#e5f6ec"), .Warn = H("#d98200"), .WarnBg = H("#fff3df"),
        .Danger = H("#dc3d3d"), .DangerBg = H("#fde8e8"), .Info = H("#1e9bd8"), .InfoBg = H("#e3f4fc")
    }

    Public Shared ReadOnly Dark As New UiTheme With {
        .IsDark = True,
        .Bg = H("#19212b"), .Surface = H("#222d3a"), .Surface2 = H("#293746"), .Border = H("#33435a"),
        .Text = H("#e7eef5"), .Muted = H("#94a6b8"), .Nav = H("#151c25"), .NavActive = H("#1f3340"),
        .A1 = H("#34e8c4"), .A2 = H("#1ec4ff"), .AccentText = H("#4fd6f2"), .OnAccent = H("#062a36"),
        .Ok = H("#3ccf74"), .OkBg = H("#173a2a"), .Warn = H("#f0a43a"), .WarnBg = H("#3d2f14"),
        .Danger = H("#f06262"), .DangerBg = H("#3e1f22"), .Info = H("#4fc3f7"), .InfoBg = H("#16344a")
    }

    ''' <summary>
    ''' Shared and writable, so assigning another palette here changes the colours every later
    ''' reader gets.
    ''' </summary>
    Public Shared Current As UiTheme = Light

    Public IsDark As Boolean
    Public Bg, Surface, Surface2, Border, Text, Muted, Nav, NavActive As Color
    Public A1, A2, AccentText, OnAccent As Color
    Public Ok, OkBg, Warn, WarnBg, Danger, DangerBg, Info, InfoBg As Color

    ''' <summary>
    ''' ColorTranslator.FromHtml parses the "#rrggbb" form used in both palettes.
    ''' </summary>
    Private Shared Function H(Hex As String) As Color
        Return ColorTranslator.FromHtml(Hex)
    End Function


    ''' <summary>
    ''' Both "accent" and "link" give AccentText, and any unlisted name gives Text.
    ''' </summary>
    Public Function Role(Name As String) As Color
        Select Case Name
            Case "muted" : Return Muted
            Case "accent", "link" : Return AccentText
            Case "ok" : Return Ok
            Case "warn" : Return Warn
            Case "err" : Return Danger
            Case "info" : Return Info
            Case Else : Return Text
        End Select
    End Function

    ''' <summary>
    ''' Only the four status words have their own tint; others fall to NavActive, so
    ''' RoleBack("link") gives NavActive while Role("link") gives AccentText.
    ''' </summary>
    Public Function RoleBack(Name As String) As Color
        Select Case Name
            Case "ok" : Return OkBg
            Case "warn" : Return WarnBg
            Case "err" : Return DangerBg
            Case "info" : Return InfoBg
            Case Else : Return NavActive
        End Select
    End Function
End Class
