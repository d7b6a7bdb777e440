Partial Public Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

    ''' <summary>
    ''' One list row (folder, destination or recent-backup row). The row's first control, its glyph
    ''' or pill, keeps the place it was built at; the row's labels not named in OwnWidth are its
    ''' text, stacked in the middle LineGap apart and filling the width left over. The controls in
    ''' AtRightEdge sit at the right edge and the other OwnWidth controls just left of them, each
    ''' keeping its width and centred in height, ColumnGap apart. A label at the right edge takes
    ''' half the width after the leading control instead, as its text can change later (a
    ''' destination's state), and any other label is widened to its text.
    ''' </summary>
    Private Sub LayoutColumns(ByVal Row As Control, ByVal OwnWidth As Control(), ByVal ColumnGap As Integer, ByVal LineGap As Integer, ByVal AtRightEdge As Control())
        Dim H As Integer = Row.ClientSize.Height
        Dim Leading As Control = Row.Controls(0)
        Dim TextX As Integer = Leading.Right + 2 * ColumnGap
        ' Right to left: the edge controls first, then the other own-width columns.
        Dim RightX As Integer = Row.ClientSize.Width
        For Each C As Control In AtRightEdge.Reverse().Concat(OwnWidth.Except(AtRightEdge).Where(Function(X) X IsNot Leading).Reverse())
            If TypeOf C Is Label AndAlso AtRightEdge.Contains(C) Then
                C.Width = Math.Max(0, (Row.ClientSize.Width - TextX) \ 2)
            ElseIf TypeOf C Is Label Then
                C.Width = Math.Max(C.Width, TextRenderer.MeasureText(C.Text, C.Font).Width + 4)
            End If
            RightX -= C.Width
            C.Location = New Point(RightX, (H - C.Height) \ 2)
            RightX -= ColumnGap
        Next
        Dim Lines As List(Of Label) = Row.Controls.OfType(Of Label)().Where(Function(L) Not OwnWidth.Contains(L)).ToList()
        ' A label needs a few pixels over its font's height or it draws no text; the first line
        ' starts below the row's top hairline.
        Dim Y As Integer = Math.Max(1, (H - Lines.Sum(Function(L) L.Font.Height + 3) - LineGap * (Lines.Count - 1)) \ 2)
        For Each L As Label In Lines
            L.SetBounds(TextX, Y, Math.Max(0, RightX - TextX), L.Font.Height + 3)
            Y = L.Bottom + LineGap
        Next
    End Sub

    ''' <summary>
    ''' The destination and recent-backups cards, with the margins of BuildFoldersCard: the title
    ''' at the top left, a "link" label at the top right, the rows' host below them and any other
    ''' label as the footer at the bottom.
    ''' </summary>
    Private Sub LayoutCard(ByVal Card As Control)
        Dim W As Integer = Card.ClientSize.Width
        Dim H As Integer = Card.ClientSize.Height
        Dim Labels As List(Of Label) = Card.Controls.OfType(Of Label)().ToList()
        Dim Title As Label = Labels(0)
        Dim Link As Label = Labels.Skip(1).FirstOrDefault(Function(L) CStr(L.Tag) = "link")
        Dim Footer As Label = Labels.Skip(1).FirstOrDefault(Function(L) L IsNot Link)
        Dim Host As Control = Card.Controls.OfType(Of Panel)().First()
        Dim LinkW As Integer = 0
        If Link IsNot Nothing Then
            LinkW = TextRenderer.MeasureText(Link.Text, Link.Font).Width + 4
            Link.SetBounds(W - 18 - LinkW, 16, LinkW, 22)
        End If
        Title.SetBounds(18, 16, W - 36 - If(LinkW > 0, LinkW + 8, 0), 22)
        ' The footer takes 20 px and an 8 px gap above the 12 px bottom margin.
        Dim FooterH As Integer = If(Footer Is Nothing, 0, 28)
        If Footer IsNot Nothing Then Footer.SetBounds(18, H - 12 - 20, W - 36, 20)
        Host.Bounds = New Rectangle(12, 46, W - 24, Math.Max(0, H - 46 - 12 - FooterH))
    End Sub

    Private Sub ShowSettings(ByVal sender As Object, ByVal e As EventArgs)
        ShowPage("Settings")
    End Sub

    Private Sub ShowHistory(ByVal sender As Object, ByVal e As EventArgs)
        ShowPage("History")
    End Sub

    ''' <summary>
    ''' A click on a recent-backup row.
    ''' </summary>
    Private Sub OpenHistory(ByVal sender As Object, ByVal e As EventArgs)
        ShowHistory(sender, e)
    End Sub

    Private Sub ToggleSkipDevFolder()
        If Not LoadingSettings Then SaveSettings()
    End Sub

    ''' <summary>
    ''' Runs on a worker thread: the bytes a backup would copy from the folder, or -1 when it does
    ''' not exist.
    ''' </summary>
    Private Function GetFolderSizeBytes(ByVal FolderPath As String) As Long
        If Not IO.Directory.Exists(FolderPath) Then Return -1
        Return GetDirectorySize(FolderPath, Setting.SkipDevFolders)
    End Function
End Class
