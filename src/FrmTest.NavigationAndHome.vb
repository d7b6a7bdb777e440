' Builds the form's left navigation column and its Home page, and keeps both in step with the
' settings, the theme and the backup history. BuildNav creates one nav entry per page key and
' wires it to ShowPage, which shows only the matching entry of Pages, marks the matching nav item
' active and refreshes the History or destination views when they are reached. A theme change runs
' from the toggle through ThemeSwitch_Toggled into ApplyTheme. ApplyTheme swaps the shared UiTheme
' palette, sets the skin and walks the control tree with ApplyColors, which colours each control
' by its type and its string Tag. The Home status card is filled only through SetStatus, which
' RefreshHomeStatus and ShowHomeRunning call with texts built from Setting, the schedule and the
' first history row, and every SetStatus call lays the card out again. LoadingSettings is shared
' state that stops the toggle handler from saving while the switch is changed by code.
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid

Partial Public Class FrmTest

    Inherits DevExpress.XtraEditors.XtraForm

#Region " Navigation "

    ''' <summary>
    ''' Places the brand block at fixed pixel positions, then stacks the nav entries from Y=84 in
    ''' 42-pixel steps (38 tall plus a 4-pixel gap), so the fifth entry starts at 84+4*42=252.
    ''' </summary>
    Private Sub BuildNav()
        Dim Logo As New PictureBox With {
            .Image = New Icon(My.Resources.MiveNix, 48, 48).ToBitmap,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Bounds = New Rectangle(20, 20, 38, 38)
        }
        Dim Brand As Label = NewLabel("GarroTix Backup", Nothing, 11, "semibold")
        Brand.Bounds = New Rectangle(66, 18, 140, 24)
        Dim Ver = GetType(FrmTest).Assembly.GetName().Version
        Dim VerLabel As Label = NewLabel("Free · v" & Ver.Major & "." & Ver.Minor, "muted", 8.25, "")
        VerLabel.Bounds = New Rectangle(66, 40, 140, 18)
        NavPanel.Controls.AddRange(New Control() {Logo, Brand, VerLabel})

        ' Item1 is the page key given to ShowPage, Item2 the glyph name and Item3 the caption. A
        ' key that is not also in Pages gives an entry whose clicks ShowPage ignores.
        Dim Items() As Tuple(Of String, String, String) = {
            Tuple.Create("Home", "home", "Home"),
            Tuple.Create("Folders", "folder", "What to back up"),
            Tuple.Create("History", "history", "History"),
            Tuple.Create("SQL", "db", "SQL Server"),
            Tuple.Create("Settings", "gear", "Settings")
        }
        Dim Y As Integer = 84
        For Each Item In Items
            ' Key is declared inside the loop body, so each click handler captures the key of its
            ' own entry rather than a shared loop value.
            Dim Key As String = Item.Item1
            Dim Entry As New NavItem With {.Glyph = Item.Item2, .Text = Item.Item3, .Bounds = New Rectangle(10, Y, 190, 38)}
            AddHandler Entry.Click, Sub() ShowPage(Key)
            ' Assigning through the indexer replaces an entry with the same key instead of
            ' throwing as Add would.
            NavItems(Key) = Entry
            NavPanel.Controls.Add(Entry)
            Y += 42
        Next

        ' The bottom strip is docked, so it stays against the lower edge of the nav column
        ' whatever the form height. Its children are placed relative to the strip.
        Dim Bottom As New Panel With {.Dock = DockStyle.Bottom, .Height = 96}
        ThemeSwitch = New ToggleSwitch With {.Bounds = New Rectangle(14, 10, 186, 28)}
        ThemeSwitch.Properties.OnText = "Dark mode"
        ThemeSwitch.Properties.OffText = "Dark mode"
        ThemeSwitch.Properties.Appearance.Font = UiFont(9.75, "")
        ThemeSwitch.Properties.Appearance.Options.UseFont = True
        AddHandler ThemeSwitch.Toggled, AddressOf ThemeSwitch_Toggled
        Dim Tray As Label = NewLabel("Runs in the background" & Environment.NewLine & "from the system tray.", "muted", 8.25, "")
        Tray.Bounds = New Rectangle(18, 50, 180, 34)
        Tray.AutoEllipsis = False
        Bottom.Controls.AddRange(New Control() {ThemeSwitch, Tray})
        NavPanel.Controls.Add(Bottom)

        ' This one-pixel panel is tagged "border", so ApplyColors paints it with the theme's
        ' border colour and it draws a separator along the right edge of the nav column.
        NavPanel.Controls.Add(New Panel With {.Dock = DockStyle.Right, .Width = 1, .Tag = "border"})
    End Sub

    ''' <summary>
    ''' An unknown key returns before anything changes, so CurrentPage, page visibility and nav
    ''' highlighting all stay as they were.
    ''' </summary>
    Private Sub ShowPage(ByVal Key As String)
        If Not Pages.ContainsKey(Key) Then Exit Sub
        CurrentPage = Key
        For Each Entry In Pages
            Entry.Value.Visible = (Entry.Key = Key)
        Next
        For Each NavEntry In NavItems
            NavEntry.Value.Active = (NavEntry.Key = Key)
        Next
        ' Some pages need fresh data on arrival: History reapplies its column widths, and both
        ' Home and Folders reload the destination display.
        Select Case Key
            Case "History"
                ApplyHistoryColumnWidths()
            Case "Home", "Folders"
                RefreshDestinations()
        End Select
    End Sub

    ''' <summary>
    ''' Returns the outer page and hands the fill area back through the ByRef Body, so the caller
    ''' can add content to it. All three panels are tagged "page", so ApplyColors gives them the
    ''' theme background.
    ''' </summary>
    Private Function NewPage(ByVal Title As String, ByVal Subtitle As String, ByRef Body As Panel) As Panel
        Dim Page As New Panel With {.Tag = "page"}
        Body = New Panel With {.Dock = DockStyle.Fill, .Tag = "page"}
        Dim Header As New Panel With {.Dock = DockStyle.Top, .Height = 66, .Tag = "page"}
        Dim TitleLabel As Label = NewLabel(Title, Nothing, 15, "semibold")
        TitleLabel.SetBounds(0, 0, 700, 32)
        Dim SubLabel As Label = NewLabel(Subtitle, "muted", 9.75, "")
        SubLabel.SetBounds(0, 32, 760, 22)
        Header.Controls.AddRange(New Control() {TitleLabel, SubLabel})
        ' WinForms docks controls in reverse collection order. Adding Header last makes it dock
        ' first and take the top 66 pixels, and Body then fills what remains.
        Page.Controls.Add(Body)
        Page.Controls.Add(Header)
        Return Page
    End Function

    Private Sub ThemeSwitch_Toggled(ByVal sender As Object, ByVal e As EventArgs)
        ' LoadingSettings is true while ApplyTheme moves the switch from code. Returning here then
        ' avoids a second save and a nested ApplyTheme.
        If LoadingSettings OrElse Setting Is Nothing Then Exit Sub
        Setting.DarkMode = ThemeSwitch.IsOn
        Try
            ' A failed save is only logged. The theme below is applied anyway, so the screen
            ' follows the switch even when the choice was not stored.
            Write()
        Catch Ex As Exception
            LogBackupActivity("Save theme error : " & Ex.Message, True)
        End Try
        ApplyTheme(Setting.DarkMode)
    End Sub

    ''' <summary>
    ''' UiTheme.Current is replaced first because ApplyColors reads its colours from that shared
    ''' palette.
    ''' </summary>
    Private Sub ApplyTheme(ByVal Dark As Boolean)
        UiTheme.Current = If(Dark, UiTheme.Dark, UiTheme.Light)
        If ThemeSwitch IsNot Nothing AndAlso ThemeSwitch.IsOn <> Dark Then
            ' The previous flag value is restored instead of being set to False, so a caller that
            ' is already loading settings keeps its suppression after this call.
            Dim Saved As Boolean = LoadingSettings
            LoadingSettings = True
            ThemeSwitch.IsOn = Dark
            LoadingSettings = Saved
        End If
        ' The skin gets the palette that matches the mode. If setting the named palette throws,
        ' the plain WXI skin is applied instead.
        Try
            If Dark Then
                UserLookAndFeel.Default.SetSkinStyle("WXI", "Darkness")
            Else
                UserLookAndFeel.Default.SetSkinStyle("WXI", "Freshness")
            End If
        Catch
            UserLookAndFeel.Default.SetSkinStyle(SkinStyle.WXI)
        End Try
        ' Layout is suspended while the whole tree is recoloured. ResumeLayout(True) then performs
        ' the pending layout, and Refresh repaints at once.
        SuspendLayout()
        ApplyColors(Me)
        ResumeLayout(True)
        Refresh()
    End Sub

    ''' <summary>
    ''' Recursive. The type checks run in order and the first match wins. Labels get their
    ''' foreground from the Tag role, and panels get their background from the Tag. Untagged panels,
    ''' pictures, flat controls and editors take the parent's background, which is already set
    ''' because each control is coloured before its children.
    ''' </summary>
    Private Sub ApplyColors(ByVal Parent As Control)
        Dim T As UiTheme = UiTheme.Current
        For Each C As Control In Parent.Controls
            Dim R As String = TryCast(C.Tag, String)
            If TypeOf C Is RoundPanel Then
                C.BackColor = CType(C, RoundPanel).Fill
            ElseIf TypeOf C Is FlatControl Then
                C.BackColor = Parent.BackColor
            ElseIf TypeOf C Is Label Then
                C.BackColor = Parent.BackColor
                C.ForeColor = T.Role(R)
            ElseIf TypeOf C Is ToggleSwitch OrElse TypeOf C Is CheckEdit Then
                Dim Edit As BaseEdit = CType(C, BaseEdit)
                Edit.Properties.Appearance.BackColor = Parent.BackColor
                Edit.Properties.Appearance.Options.UseBackColor = True
            ElseIf TypeOf C Is DevExpress.XtraEditors.XtraScrollableControl Then
                Dim Scroll As DevExpress.XtraEditors.XtraScrollableControl = CType(C, DevExpress.XtraEditors.XtraScrollableControl)
                Scroll.Appearance.BackColor = Parent.BackColor
                Scroll.Appearance.Options.UseBackColor = True
                Scroll.BackColor = Parent.BackColor
            ElseIf TypeOf C Is PictureBox Then
                C.BackColor = Parent.BackColor
            ElseIf TypeOf C Is Panel Then
                Select Case R
                    Case "nav"
                        C.BackColor = T.Nav
                    Case "page"
                        C.BackColor = T.Bg
                    Case "border"
                        C.BackColor = T.Border
                    Case Else
                        C.BackColor = Parent.BackColor
                End Select
            End If
            ' Editors and grids are not entered, because their inner controls are drawn by those
            ' controls. Every visited control is invalidated, so the new colours are painted.
            If C.HasChildren AndAlso Not TypeOf C Is BaseEdit AndAlso Not TypeOf C Is GridControl Then
                ApplyColors(C)
            End If
            C.Invalidate()
        Next
    End Sub

    ''' <summary>
    ''' Clears the editor and button back and fore colour overrides so the active skin supplies
    ''' those colours, and sets uniform fonts. Labels lose AutoSize, so their size must be set by
    ''' the caller.
    ''' </summary>
    Private Sub RestyleLegacy(ByVal C As Control)
        If TypeOf C Is BaseEdit Then
            Dim App As DevExpress.Utils.AppearanceObject = CType(C, BaseEdit).Properties.Appearance
            App.Options.UseBackColor = False
            App.Options.UseForeColor = False
            App.Font = UiFont(10, "")
            App.Options.UseFont = True
            If TypeOf C Is ToggleSwitch Then
                Dim Toggle As ToggleSwitch = CType(C, ToggleSwitch)
                Toggle.Properties.GlyphAlignment = DevExpress.Utils.HorzAlignment.Near
                Toggle.Properties.Appearance.Font = UiFont(10, "semibold")
            End If
        ElseIf TypeOf C Is SimpleButton Then
            Dim B As SimpleButton = CType(C, SimpleButton)
            B.LookAndFeel.UseDefaultLookAndFeel = True
            B.Appearance.Options.UseBackColor = False
            B.Appearance.Options.UseForeColor = False
            B.Appearance.Font = UiFont(10, "")
            B.Appearance.Options.UseFont = True
        ElseIf TypeOf C Is Label Then
            C.Font = UiFont(9.75, "")
            CType(C, Label).AutoSize = False
            CType(C, Label).TextAlign = ContentAlignment.MiddleLeft
        End If
    End Sub

#End Region

#Region " Home window "

    ''' <summary>
    ''' The grid has two 50% columns and three rows: 140 pixels fixed, the remaining height, and 172
    ''' pixels fixed. The status card and the recent card span both columns. The 7-pixel inner
    ''' margins of the two middle cards add up to a 14-pixel gutter between them.
    ''' </summary>
    Private Function BuildHomePage() As Control
        Dim Page As New TableLayoutPanel With {.Tag = "page", .ColumnCount = 2, .RowCount = 3, .Margin = New Padding(0)}
        Page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        Page.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        Page.RowStyles.Add(New RowStyle(SizeType.Absolute, 140))
        Page.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Page.RowStyles.Add(New RowStyle(SizeType.Absolute, 172))

        Dim Card As Control = BuildStatusCard()
        Card.Dock = DockStyle.Fill
        Card.Margin = New Padding(0, 0, 0, 14)
        Page.Controls.Add(Card, 0, 0)
        Page.SetColumnSpan(Card, 2)

        Dim Folders As Control = BuildFoldersCard(HomeFolderList, HomeFolderCount, "What's backed up")
        Folders.Dock = DockStyle.Fill
        Folders.Margin = New Padding(0, 0, 7, 14)
        Page.Controls.Add(Folders, 0, 1)

        Dim Dest As Control = BuildDestCard()
        Dest.Dock = DockStyle.Fill
        Dest.Margin = New Padding(7, 0, 0, 14)
        Page.Controls.Add(Dest, 1, 1)

        Dim Recent As Control = BuildRecentCard()
        Recent.Dock = DockStyle.Fill
        Recent.Margin = New Padding(0)
        Page.Controls.Add(Recent, 0, 2)
        Page.SetColumnSpan(Recent, 2)

        Return Page
    End Function

    ''' <summary>
    ''' The created controls are kept in form fields because SetStatus and LayoutStatusCard work on
    ''' them later. No positions are set here; they are recomputed on every Resize.
    ''' </summary>
    Private Function BuildStatusCard() As Control
        StatusCard = New RoundPanel
        StatusIcon = New IconBox With {.Circle = True, .Role = "info", .Glyph = "history", .Size = New Size(64, 64), .StrokeWidth = 2.6}
        StatusTitle = NewLabel("", Nothing, 15.75, "semibold")
        StatusLine1 = NewLabel("", "muted", 9.75, "")
        StatusLine2 = NewLabel("", "muted", 9.75, "")
        StatusLink = NewLabel("", "link", 9.75, "semibold")
        StatusLink.Cursor = Cursors.Hand
        StatusLink.AutoEllipsis = False
        ' The click runs whatever action the latest SetStatus call stored. When that action is
        ' Nothing, the null-conditional call does nothing.
        AddHandler StatusLink.Click, Sub() StatusLinkAction?.Invoke()
        BtnBackupNow = New GradientButton With {.Text = "Back up now", .Glyph = "refresh", .Size = New Size(200, 46)}
        AddHandler BtnBackupNow.Click, Sub() BackupNowClick()
        BtnRestore = New FlatButton With {.Text = "Open backups / Restore", .Glyph = "restore", .Size = New Size(200, 32)}
        AddHandler BtnRestore.Click, Sub() OpenBackups()

        StatusCard.Controls.AddRange(New Control() {StatusIcon, StatusTitle, StatusLine1, StatusLine2, StatusLink, BtnBackupNow, BtnRestore})
        AddHandler StatusCard.Resize, Sub() LayoutStatusCard()
        Return StatusCard
    End Function

    Private Sub LayoutStatusCard()
        Dim W As Integer = StatusCard.ClientSize.Width
        Dim H As Integer = StatusCard.ClientSize.Height
        StatusIcon.Location = New Point(24, (H - 64) \ 2)
        Dim ButtonX As Integer = W - 24 - BtnBackupNow.Width
        Dim ButtonY As Integer = (H - 86) \ 2
        BtnBackupNow.Location = New Point(ButtonX, ButtonY)
        BtnRestore.Location = New Point(ButtonX, ButtonY + 54)
        Dim TextX As Integer = 108
        Dim TextW As Integer = Math.Max(100, ButtonX - TextX - 16)
        StatusTitle.SetBounds(TextX, H \ 2 - 46, TextW, 34)
        StatusLine1.SetBounds(TextX, H \ 2 - 8, TextW, 22)
        StatusLine2.SetBounds(TextX, H \ 2 + 15, TextW, 22)
        If String.IsNullOrEmpty(StatusLink.Text) Then
            StatusLink.Visible = False
            Return
        End If
        Dim LinkW As Integer = TextRenderer.MeasureText(StatusLink.Text, StatusLink.Font).Width + 4
        Dim Line1W As Integer = Math.Min(TextRenderer.MeasureText(StatusLine1.Text, StatusLine1.Font).Width + 2, TextW - LinkW - 6)
        StatusLine1.Width = Math.Max(40, Line1W)
        StatusLink.SetBounds(StatusLine1.Right + 4, StatusLine1.Top, LinkW, StatusLine1.Height)
        StatusLink.Visible = True
    End Sub

    ''' <summary>
    ''' Every field is updated before the relayout, because the link's width and position depend on
    ''' the new texts. Leaving out LinkText hides the link.
    ''' </summary>
    Private Sub SetStatus(ByVal Role As String, ByVal Glyph As String, ByVal Title As String,
                          ByVal Line1 As String, ByVal Line2 As String, Optional ByVal LinkText As String = "", Optional ByVal LinkAction As Action = Nothing)
        StatusIcon.Role = Role
        StatusIcon.Glyph = Glyph
        StatusIcon.Invalidate()
        StatusTitle.Text = Title
        StatusLine1.Text = Line1
        StatusLine2.Text = Line2
        StatusLink.Text = LinkText
        StatusLinkAction = LinkAction
        LayoutStatusCard()
    End Sub

    Private Sub RefreshHomeStatus()
        ' Skipped before the card exists, and while a backup runs, so it does not overwrite the
        ' progress shown by ShowHomeRunning.
        If StatusTitle Is Nothing OrElse BackupRunning Then Exit Sub
        Try
            ' The checks are ordered. A missing backup folder shows setup first. Then no folders
            ' with SQL off asks for a folder. Then an empty history invites a first run. Only
            ' after that does the result of HistoryRows(0) decide the message.
            If Setting Is Nothing OrElse String.IsNullOrWhiteSpace(Setting.FolderBackup) Then
                SetStatus("warn", "alert", "Let's set up your backup",
                          "Three quick steps: where to save, what to back up, and when.",
                          "Or set everything yourself in Settings.", "Start setup",
                          New Action(AddressOf ShowSetupWizard))
                Exit Sub
            End If
            If (Setting.ListOfFolder Is Nothing OrElse Setting.ListOfFolder.Count = 0) AndAlso Not Setting.SQL Then
                SetStatus("warn", "alert", "Choose what to back up",
                          "Add the folders you want to protect.",
                          "Backups will be saved to " & Setting.FolderBackup, "Add folder",
                          New Action(AddressOf AddFolderClick))
                Exit Sub
            End If
            Dim Every As String = ScheduleText()
            Dim Due As DateTime = GetNextDueTime(DateTime.Now)
            ' A due time less than 30 seconds away, or already past, reads "in a moment" instead
            ' of a clock time.
            Dim NextText As String = If(Due <= DateTime.Now.AddSeconds(30), "in a moment", FriendlyTime(Due))
            Dim LastRow As ClsHistoryRow = If(HistoryRows.Count > 0, HistoryRows(0), Nothing)
            If LastRow Is Nothing Then
                SetStatus("info", "history", "No backup yet",
                          "Press Back up now to make your first backup.",
                          "Next automatic backup: " & NextText & " (" & Every & ")", "", Nothing)
                Exit Sub
            End If
            ' Only "SUCCESS" and "PARTIAL" are matched exactly. Any other result string, including
            ' an empty one, is shown as a failure.
            Select Case LastRow.Result
                Case "SUCCESS"
                    SetStatus("ok", "check", "Your files are protected",
                              "Last backup: " & FriendlyTime(LastRow.Start) & "  ·  " & RunSummary(LastRow) & "  ·  took " & LastRow.DurationText,
                              "Next backup: " & NextText & " (" & Every & ")", "", Nothing)
                Case "PARTIAL"
                    Dim Problem As String = FirstProblem(LastRow)
                    SetStatus("warn", "alert",
                              "Last backup finished with " & LastRow.Errors & " problem" & If(LastRow.Errors = 1, "", "s"),
                              If(Problem = "", "Some items were not backed up.", Problem),
                              "Last backup: " & FriendlyTime(LastRow.Start) & "  ·  Next: " & NextText & " (" & Every & ")",
                              "View details", Sub() ShowPage("History"))
                Case Else
                    Dim Problem As String = FirstProblem(LastRow)
                    SetStatus("err", "cross", "Last backup failed",
                              If(Problem = "", "The backup could not be completed.", Problem),
                              If(Setting.LastBackupTime = Nothing, "No successful backup yet", "Last good backup: " & FriendlyTime(Setting.LastBackupTime)) & "  ·  Next try: " & NextText,
                              "View details", Sub() ShowPage("History"))
            End Select
        Catch Ex As Exception
            ' A failure is only logged, so the card keeps whatever it showed before.
            LogBackupActivity("Home status error : " & Ex.Message, True)
        End Try
    End Sub

    Private Sub ShowHomeRunning(ByVal Percent As Integer, ByVal Status As String)
        If StatusTitle Is Nothing Then Exit Sub
        SetStatus("info", "refresh", "Backing up…  " & Percent & "%",
                  If(String.IsNullOrEmpty(Status), "Working…", Status),
                  "You can keep working — the backup runs in the background.", "", Nothing)
    End Sub

    ''' <summary>
    ''' In repeat mode the interval is first raised to MinRepeatInterval if needed. Examples: 45
    ''' minutes gives "every 45 min", 120 gives "every 2 hours", and 90 gives "every 1 h 30 min".
    ''' Otherwise the value is read as a time of day, so 1 day 7:30 gives "daily at 07:30".
    ''' </summary>
    Private Function ScheduleText() As String
        Dim Interval As TimeSpan = GetScheduleTime()
        If Setting.Repeat Then
            If Interval < MinRepeatInterval Then Interval = MinRepeatInterval
            If Interval.TotalMinutes < 60 Then
                Return "every " & CInt(Interval.TotalMinutes) & " min"
            ElseIf Interval.Minutes = 0 Then
                Dim Hours As Integer = CInt(Math.Floor(Interval.TotalHours))
                Return If(Hours = 1, "every hour", "every " & Hours & " hours")
            Else
                Return "every " & CInt(Math.Floor(Interval.TotalHours)) & " h " & Interval.Minutes & " min"
            End If
        End If
        Return "daily at " & New DateTime(Interval.Ticks Mod TimeSpan.TicksPerDay).ToString("HH:mm")
    End Function

    ''' <summary>
    ''' Zero counts are left out. For example, 3 folders, 1 database and a non-zero size give "3
    ''' folders · 1 database · " followed by the size text. If every count is zero, the result is an
    ''' empty string.
    ''' </summary>
    Private Shared Function RunSummary(ByVal Row As ClsHistoryRow) As String
        Dim Parts As New List(Of String)
        If Row.Folders > 0 Then Parts.Add(Row.Folders & If(Row.Folders = 1, " folder", " folders"))
        If Row.Databases > 0 Then Parts.Add(Row.Databases & If(Row.Databases = 1, " database", " databases"))
        If Row.ZipSizeMB > 0 Then Parts.Add(Row.SizeText)
        Return String.Join("  ·  ", Parts)
    End Function

    ''' <summary>
    ''' Results are cached by run start time, and an empty result is cached too, so a run whose log
    ''' shows no error is not read again.
    ''' </summary>
    Private Function FirstProblem(ByVal Row As ClsHistoryRow) As String
        Dim Cached As String = Nothing
        If ProblemCache.TryGetValue(Row.Start, Cached) Then Return Cached
        Dim Result As String = ""
        For Each Line As String In ReadLogLines(Row.Start, Row.EndTime)
            Dim Pos As Integer = Line.IndexOf("[ERROR]", StringComparison.Ordinal)
            If Pos < 0 Then Continue For
            ' Adding 7 skips the "[ERROR]" tag itself. Messages that start with "=====" are
            ' separator lines and are passed over to find the first real error.
            Dim Msg As String = Line.Substring(Pos + 7).Trim()
            If Msg.StartsWith("=====") Then Continue For
            Result = FriendlyMessage(Msg)
            Exit For
        Next
        ProblemCache(Row.Start) = Result
        Return Result
    End Function

    ''' <summary>
    ''' Removes the 21-character fatal prefix, then maps known messages. Prefix tests are
    ''' case-sensitive on Text, while the Contains tests use the lower-case copy. Each Substring
    ''' offset equals the length of the prefix it removes (15, 19, 12). Unmatched messages come back
    ''' unchanged apart from that first prefix.
    ''' </summary>
    Private Shared Function FriendlyMessage(ByVal Msg As String) As String
        Dim Text As String = Msg
        If Text.StartsWith("Backup Fatal Error : ") Then Text = Text.Substring(21)
        Dim Low As String = Text.ToLowerInvariant()
        If Text.StartsWith("File skipped : ") Then
            Dim Body As String = Text.Substring(15)
            Dim Pos As Integer = Body.IndexOf(" : ", StringComparison.Ordinal)
            ' "File skipped : C:\Data\a.docx : ... being used by another process" gives "File in
            ' use, skipped: a.docx". Without a " : " after the path, the whole remainder is used
            ' as the name.
            Dim FileName As String = If(Pos > 0, IO.Path.GetFileName(Body.Substring(0, Pos)), Body)
            If Low.Contains("being used by another process") Then Return "File in use, skipped: " & FileName
            Return "Could not copy: " & FileName
        ElseIf Text.StartsWith("Folder skipped : ") Then
            Return "A folder could not be read and was skipped."
        ElseIf Text.StartsWith("Folder not found : ") Then
            Return "Folder not found: " & Text.Substring(19)
        ElseIf Text.StartsWith("Secondary backup folder not found") Then
            Return "The extra copy drive is not connected."
        ElseIf Text.StartsWith("Cloud folder not found") Then
            Return "The cloud folder was not found."
        ElseIf Text.StartsWith("SQL Error : ") Then
            Return "A database backup failed: " & Text.Substring(12)
        ElseIf Text.StartsWith("SQL backup path not configured") Then
            Return "SQL backup is on, but no backup path is set."
        ElseIf Text.StartsWith("Backup folder not configured") Then
            Return "No backup folder has been chosen yet."
        ElseIf Low.Contains("network path was not found") OrElse Low.Contains("could not find a part of the path") OrElse Low.Contains("device is not ready") Then
            Return "The backup folder was not reachable (drive or network not connected)."
        ElseIf Low.Contains("not enough space") OrElse Low.Contains("disk full") Then
            Return "There is not enough free space on the backup drive."
        End If
        Return Text
    End Function

    ''' <summary>
    ''' With no folder set, the Settings page opens. An unreachable folder only gets a warning.
    ''' Otherwise Explorer selects the newest Backup.*.zip by write time, or simply opens the folder
    ''' when no zip exists. Any exception is shown as a message box.
    ''' </summary>
    Private Sub OpenBackups()
        Try
            If Setting Is Nothing OrElse String.IsNullOrWhiteSpace(Setting.FolderBackup) Then
                ShowPage("Settings")
                Exit Sub
            End If
            If Not IO.Directory.Exists(Setting.FolderBackup) Then
                MessageBox.Show("The backup folder is not reachable right now:" & Environment.NewLine & Setting.FolderBackup & Environment.NewLine & Environment.NewLine & "Connect the drive and try again.",
                                "GarroTix Backup", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim LastZip As IO.FileInfo = New IO.DirectoryInfo(Setting.FolderBackup).GetFiles("Backup.*.zip").OrderByDescending(Function(F) F.LastWriteTime).FirstOrDefault()
            If LastZip IsNot Nothing Then
                Process.Start("explorer.exe", "/select,""" & LastZip.FullName & """")
            Else
                Process.Start("explorer.exe", """" & Setting.FolderBackup & """")
            End If
        Catch Ex As Exception
            MessageBox.Show(Ex.Message, "GarroTix Backup", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub RefreshHomeLists()
        ' Runs only once the Home lists exist. ContentHost is recoloured at the end so anything
        ' the refreshes added follows the current theme.
        If HomeFolderList Is Nothing OrElse RecentList Is Nothing Then Exit Sub
        RefreshFolderLists()
        RefreshDestinations()
        RefreshRecent()
        RefreshHomeStatus()
        ApplyColors(ContentHost)
    End Sub

    ''' <summary>
    ''' The list and count label come from the caller, so this card layout can wrap different lists.
    ''' The count label is added first, which puts it on top of the full-width title where they
    ''' overlap.
    ''' </summary>
    Private Function BuildFoldersCard(ByVal List As Control, ByVal CountLabel As Label, ByVal Title As String) As Control
        Dim Card As New RoundPanel
        Dim TitleLabel As Label = NewLabel(Title, Nothing, 10.5, "semibold")
        CountLabel.TextAlign = ContentAlignment.MiddleRight
        Dim AddBtn As New DashedButton With {.Text = "Add folder", .Glyph = "plus", .Height = 38}
        AddHandler AddBtn.Click, Sub() AddFolderClick()
        Card.Controls.AddRange(New Control() {CountLabel, TitleLabel, List, AddBtn})
        AddHandler Card.Resize, Sub()
                                    TitleLabel.SetBounds(18, 16, Card.ClientSize.Width - 36, 22)
                                    CountLabel.SetBounds(Card.ClientSize.Width - 126, 16, 108, 22)
                                    ' The list gets the height left after a 46-pixel header, a
                                    ' 12-pixel bottom margin, the 38-pixel button and an 8-pixel
                                    ' gap. A 400x300 card gives a 376x196 list at (12,46) and the
                                    ' button at y 250.
                                    List.Bounds = New Rectangle(12, 46, Card.ClientSize.Width - 24, Card.ClientSize.Height - 46 - 12 - 38 - 8)
                                    AddBtn.Bounds = New Rectangle(12, Card.ClientSize.Height - 12 - 38, Card.ClientSize.Width - 24, 38)
                                End Sub
        Return Card
    End Function

#End Region

End Class
