' Loads and saves the form's backup settings between MDL.Setting and the editors, decides on each
' timer tick whether a scheduled backup is due, and keeps the tray icon's menu, balloon and
' tooltip text up to date. Settings go one way on load (MDL.Read, then the controls) and the other
' way on save (the controls, then MDL.Write). The LoadingSettings flag is raised during load so
' the change handlers do not save half-filled values back. The history part reads
' Backup.History.csv newest first into HistoryRows and binds it to the grid. For the selected run,
' it pulls that run's lines from the daily log files by timestamp. HistoryRows(0) is treated as
' the latest run by both the details pane and the tray text.
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports DevExpress.XtraEditors
Imports Microsoft.Win32

Partial Public Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Settings, schedule and tray"
    Private Sub LoadSettings()
        ' Every change handler below checks this flag, so filling the controls here does not
        ' trigger SaveSettings with partly loaded values; Finally clears it even when reading
        ' fails.
        LoadingSettings = True
        Try
            MDL.Read()
            If MDL.Setting Is Nothing Then MDL.Setting = New ClsSettings()

            BtnBackupFolder.Text = MDL.Setting.FolderBackup
            BtnBackupFolder2.Text = MDL.Setting.FolderBackup2
            CloudFolderPath.Text = MDL.Setting.CloudFolderPath
            ToggleSwitchSQL.IsOn = MDL.Setting.SQL
            TextEditServer.Text = MDL.Setting.SQLServer
            TextEditUser.Text = MDL.Setting.SQLUser
            TextEditPassword.Text = MDL.Setting.SQLPass
            ButtonEditSERVERPATH.Text = MDL.Setting.SQLBackPath

            ToggleSwitch2.IsOn = MDL.Setting.Repeat
            ' A missing schedule falls back to one hour, stored as the TimeSpan text "01:00:00",
            ' which GetScheduleTime parses back.
            If String.IsNullOrWhiteSpace(MDL.Setting.EveryOrAt) Then
                MDL.Setting.EveryOrAt = New TimeSpan(1, 0, 0).ToString()
            End If
            TimeEditEveryTime.EditValue = MDL.Setting.EveryOrAt
            ' Negative stored values are clamped to 0 so the spin editor never gets a value below
            ' zero.
            SpinEditKeepDays.Value = Math.Max(0, MDL.Setting.KeepDays)
            CheckStartWithWindows.Checked = MDL.Setting.StartWithWindows
            ' These two controls are checked for Nothing before use; the other editors are assumed
            ' to exist.
            If ChkSkipDevFolders IsNot Nothing Then ChkSkipDevFolders.Checked = MDL.Setting.SkipDevFolders
            If ThemeSwitch IsNot Nothing Then ThemeSwitch.IsOn = MDL.Setting.DarkMode
            ' Run before the folder list and status refresh so the label text matches the repeat
            ' mode just loaded.
            UpdateScheduleLabel()

            If MDL.Setting.ListOfFolder Is Nothing Then MDL.Setting.ListOfFolder = New List(Of ClsFolder)

            ' Runs after ListOfFolder is guaranteed non-Nothing, because RefreshStatus reads its
            ' Count.
            RefreshStatus()
            RefreshHomeLists()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Load Settings", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            LoadingSettings = False
        End Try
    End Sub

    ''' <summary>
    ''' Copies every editor back into MDL.Setting and persists it. Any exception is shown to the
    ''' user instead of being thrown, so callers in event handlers continue.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            If MDL.Setting Is Nothing Then MDL.Setting = New ClsSettings()

            ' Paths and server fields are trimmed; the password on the next lines is stored
            ' exactly as typed, so leading or trailing spaces in it are kept.
            MDL.Setting.FolderBackup = BtnBackupFolder.Text.Trim
            MDL.Setting.FolderBackup2 = BtnBackupFolder2.Text.Trim
            MDL.Setting.CloudFolderPath = CloudFolderPath.Text.Trim
            MDL.Setting.SQL = ToggleSwitchSQL.IsOn
            MDL.Setting.SQLServer = TextEditServer.Text.Trim
            MDL.Setting.SQLUser = TextEditUser.Text.Trim
            MDL.Setting.SQLPass = TextEditPassword.Text
            MDL.Setting.SQLBackPath = ButtonEditSERVERPATH.Text.Trim
            MDL.Setting.Repeat = ToggleSwitch2.IsOn
            ' Stored as text so GetScheduleTime can parse it; the same string means an interval in
            ' repeat mode and a time of day otherwise.
            MDL.Setting.EveryOrAt = TimeEditEveryTime.EditValue.ToString()
            MDL.Setting.KeepDays = Math.Max(0, CInt(SpinEditKeepDays.Value))
            MDL.Setting.StartWithWindows = CheckStartWithWindows.Checked
            If ChkSkipDevFolders IsNot Nothing Then
                MDL.Setting.SkipDevFolders = ChkSkipDevFolders.Checked
            End If

            MDL.Write()
            ' Refreshes the tray text because the folder and SQL settings decide which status
            ' message RefreshStatus shows.
            RefreshStatus()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Save Settings", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Can be called from a background thread: Invoke moves the call to the UI thread that owns
    ''' NotifyIcon1. The icon is made visible first, because a balloon needs a visible tray icon.
    ''' Failures are ignored, so a notification never interrupts a backup.
    ''' </summary>
    Private Sub ShowNotify(ByVal title As String, ByVal message As String, ByVal icon As ToolTipIcon)
        Try
            If InvokeRequired Then
                Invoke(New MethodInvoker(Sub()
                                             NotifyIcon1.Visible = True
                                             NotifyIcon1.ShowBalloonTip(3000, title, message, icon)
                                         End Sub))
            Else
                NotifyIcon1.Visible = True
                NotifyIcon1.ShowBalloonTip(3000, title, message, icon)
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub ApplyStartWithWindows()
        ' Test runs leave the registry untouched.
        If MDL.IsTestRun Then Return
        Try
            ' CreateSubKey opens the per-user Run key, or creates it if it is missing, so the same
            ' call works for both adding and removing the entry.
            Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(RunKeyPath)
                If MDL.Setting.StartWithWindows Then
                    ' The executable path is quoted so paths with spaces survive, and
                    ' StartupArgument is appended so a launch at logon can be told apart from a
                    ' manual start.
                    Key.SetValue(Application.ProductName, """" & Application.ExecutablePath & """ " & StartupArgument)
                ElseIf Key.GetValue(Application.ProductName) IsNot Nothing Then
                    ' Deleted only when present; passing False also keeps DeleteValue from
                    ' throwing if the value vanished in between.
                    Key.DeleteValue(Application.ProductName, False)
                End If
            End Using
        Catch ex As Exception
            LogBackupActivity("Start with Windows error : " & ex.Message, True)
        End Try
    End Sub
    Private Sub CheckStartWithWindows_CheckedChanged(sender As Object, e As EventArgs) Handles CheckStartWithWindows.CheckedChanged
        If Not LoadingSettings Then
            SaveSettings()
            ' Settings are saved first because ApplyStartWithWindows reads the flag from
            ' MDL.Setting, not from the checkbox.
            ApplyStartWithWindows()
        End If
    End Sub

    ''' <summary>
    ''' An unparsable or empty schedule falls back to one hour, the same default LoadSettings
    ''' writes.
    ''' </summary>
    Private Function GetScheduleTime() As TimeSpan
        Dim RunTime As TimeSpan
        If Not TimeSpan.TryParse(MDL.Setting.EveryOrAt, Inv, RunTime) Then
            RunTime = New TimeSpan(1, 0, 0)
        End If
        Return RunTime
    End Function

    ''' <summary>
    ''' Decides whether a scheduled backup should start now; GetNextDueTime holds the matching rule
    ''' for displaying the next run.
    ''' </summary>
    Private Function IsBackupDue(ByVal NowTime As Date) As Boolean
        Dim LastBackup As Date = MDL.Setting.LastBackupTime
        Dim RunTime As TimeSpan = GetScheduleTime()
        ' A last-backup stamp in the future (for example after the clock moved back) counts as
        ' due, so the schedule cannot stall until that time arrives.
        If LastBackup > NowTime Then Return True
        If MDL.Setting.Repeat Then
            ' In repeat mode the schedule is an interval, raised to at least MinRepeatInterval.
            ' LastBackup = Nothing is the default Date, meaning a backup has never run, and makes
            ' the backup due at once.
            Dim Interval As TimeSpan = If(RunTime < MinRepeatInterval, MinRepeatInterval, RunTime)
            Return LastBackup = Nothing OrElse NowTime >= LastBackup.Add(Interval)
        Else
            ' In daily mode only hours and minutes are used. Example: schedule 02:30, now 01:00,
            ' so today's 02:30 is still ahead and the check uses yesterday's 02:30. The backup is
            ' due if the last one ran before that.
            Dim TodayRun As Date = NowTime.Date.Add(New TimeSpan(RunTime.Hours, RunTime.Minutes, 0))
            If NowTime < TodayRun Then TodayRun = TodayRun.AddDays(-1)
            Return LastBackup < TodayRun
        End If
    End Function

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        Try
            ' Never starts a second run while one is in progress, whether it was started by the
            ' scheduler or the worker is still busy.
            If BackupRunning OrElse BackgroundWorker1.IsBusy Then Exit Sub
            If MDL.Setting Is Nothing Then Exit Sub
            If Not IsConfigured() Then
                RefreshStatus()
                Exit Sub
            End If
            RefreshStatus()

            Dim NowTime As Date = Date.Now
            ' After a failure, no retry is made until RetryDelay has passed. The NowTime >=
            ' LastFailedAttempt test keeps a failure stamp in the future from blocking the
            ' schedule.
            If LastFailedAttempt <> Nothing AndAlso NowTime >= LastFailedAttempt AndAlso NowTime < LastFailedAttempt.Add(RetryDelay) Then Exit Sub
            If IsBackupDue(NowTime) Then StartBackup()
        Catch ex As Exception
            LogBackupActivity("Scheduler error : " & ex.Message, True)
        End Try
    End Sub

    Private Sub SimpleButton3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SimpleButton3.Click
        SaveSettings()
    End Sub
    ''' <summary>
    ''' Returns an empty string when the dialog is cancelled; callers treat "" as "no change".
    ''' </summary>
    Private Function SelectFolder() As String
        Using FolderDialog As New FolderBrowserDialog()
            If FolderDialog.ShowDialog() = DialogResult.OK Then Return FolderDialog.SelectedPath
        End Using
        Return ""
    End Function

    Private Sub ButtonEditSERVERPATH_ButtonClick(ByVal sender As Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles ButtonEditSERVERPATH.ButtonClick
        Dim SelectedPath As String = SelectFolder()
        If SelectedPath <> "" Then
            ButtonEditSERVERPATH.Text = SelectedPath
            SaveSettings()
        End If
    End Sub

    Private Sub BuildTrayMenu()
        ' The menu is added to components, so it is disposed together with the form.
        Dim Menu As New ContextMenuStrip(components)
        Dim OpenItem = Menu.Items.Add("Open", Nothing, AddressOf TrayOpen_Click)
        ' Bold marks Open as the main action, as in standard tray menus.
        OpenItem.Font = New Drawing.Font(OpenItem.Font, Drawing.FontStyle.Bold)
        Menu.Items.Add("Backup Now", Nothing, AddressOf TrayBackupNow_Click)
        Menu.Items.Add("Open Backup Folder", Nothing, AddressOf OpenBackups)
        Menu.Items.Add("Open Log Folder", Nothing, AddressOf TrayOpenLogs_Click)
        Menu.Items.Add(New ToolStripSeparator())
        Menu.Items.Add("Exit", Nothing, AddressOf TrayExit_Click)
        NotifyIcon1.ContextMenuStrip = Menu
    End Sub

    Private Sub TrayOpen_Click(ByVal sender As Object, ByVal e As EventArgs)
        ShowFromTray()
    End Sub

    Private Sub TrayOpenLogs_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Process.Start("explorer.exe", """" & MDL.LogFolder & """")
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Open Log Folder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Private Sub TrayBackupNow_Click(ByVal sender As Object, ByVal e As EventArgs)
        BackupNowClick()
    End Sub
    Private Sub TrayExit_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Exits only if ConfirmExitDuringBackup allows it, so a running backup is not cut off
        ' without asking.
        If ConfirmExitDuringBackup() Then Application.Exit()
    End Sub

    Private Sub ToggleSwitch2_Toggled(sender As Object, e As EventArgs) Handles ToggleSwitch2.Toggled
        ' The label is updated even while loading, so it always matches the toggle; saving is
        ' still suppressed during load.
        UpdateScheduleLabel()
        If Not LoadingSettings Then SaveSettings()
    End Sub
    Private Sub UpdateScheduleLabel()
        Label2.Text = If(ToggleSwitch2.IsOn, "Every :", "At :")
    End Sub
    ''' <summary>
    ''' One handler serves the interval editor, the keep-days spinner and the SQL toggle, so any
    ''' change to them is saved immediately.
    ''' </summary>
    Private Sub ScheduleField_EditValueChanged(sender As Object, e As EventArgs) Handles TimeEditEveryTime.EditValueChanged, SpinEditKeepDays.EditValueChanged, ToggleSwitchSQL.Toggled
        If Not LoadingSettings Then SaveSettings()
    End Sub

#End Region


#Region "History"

    ''' <summary>
    ''' Returns at most MaxHistoryRows runs, newest first, because the CSV is appended to and is
    ''' read from its end.
    ''' </summary>
    Private Function LoadHistoryRows() As List(Of ClsHistoryRow)
        Dim Result As New List(Of ClsHistoryRow)()
        Dim HistoryFile As String = Path.Combine(MDL.LogFolder, "Backup.History.csv")
        If Not File.Exists(HistoryFile) Then Return Result

        Dim Lines As New List(Of String)()
        ' FileShare.ReadWrite lets the file be read while another writer still has it open.
        Using Fs As New FileStream(HistoryFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using Reader As New StreamReader(Fs)
                Dim LineData As String = Reader.ReadLine()
                Do While LineData IsNot Nothing
                    Lines.Add(LineData)
                    LineData = Reader.ReadLine()
                Loop
            End Using
        End Using

        For I As Integer = Lines.Count - 1 To 0 Step -1
            If Result.Count >= MaxHistoryRows Then Exit For
            Dim Cells() As String = Lines(I).Split(","c)
            ' Lines with fewer than 8 cells are skipped. Cells are split on plain commas, so a
            ' Result containing a comma would shift the columns.
            If Cells.Length < 8 Then Continue For

            Dim Row As New ClsHistoryRow()
            Dim StartTime As Date
            ' The byte order mark is trimmed from the first cell because the file's first line may
            ' carry it. Lines whose start time does not parse, such as a header, are skipped.
            If Not Date.TryParseExact(Cells(0).Trim(ChrW(65279)), "yyyy-MM-dd HH:mm:ss", Inv, DateTimeStyles.None, StartTime) Then Continue For
            Dim EndTime As Date
            ' A missing or bad end time falls back to the start, so ReadLogLines still gets a
            ' valid range of one second.
            If Not Date.TryParseExact(Cells(1), "yyyy-MM-dd HH:mm:ss", Inv, DateTimeStyles.None, EndTime) Then EndTime = StartTime

            Row.Start = StartTime
            Row.EndTime = EndTime
            ' Failed numeric parses leave the field at 0 rather than dropping the row.
            Double.TryParse(Cells(2), NumberStyles.Float, Inv, Row.DurationSeconds)
            Integer.TryParse(Cells(3), Row.Folders)
            Integer.TryParse(Cells(4), Row.Databases)
            Integer.TryParse(Cells(5), Row.Errors)
            Double.TryParse(Cells(6), NumberStyles.Float, Inv, Row.ZipSizeMB)
            Row.Result = Cells(7).Trim()
            Result.Add(Row)
        Next
        Return Result
    End Function

    Private Sub ApplyHistoryColumnWidths()
        ' HistoryColumns entries hold the field name in Item1, the caption in Item2 and the width
        ' in Item3.
        For Each Pair In HistoryColumns
            Dim Column = GridViewHistory.Columns.ColumnByFieldName(Pair.Item1)
            If Column IsNot Nothing Then Column.Width = Pair.Item3
        Next
    End Sub
    Private Sub GridControlHistory_VisibleChanged(sender As Object, e As EventArgs) Handles GridControlHistory.VisibleChanged
        ' Widths are applied again each time the grid becomes visible.
        If GridControlHistory.Visible Then ApplyHistoryColumnWidths()
    End Sub

    Private Sub SetupHistoryGrid()
        With GridViewHistory
            .Columns.Clear()
            For Each Pair In HistoryColumns
                Dim Column = .Columns.AddVisible(Pair.Item1, Pair.Item2)
                ' Sorting is turned off so the grid keeps the newest-first order from
                ' LoadHistoryRows.
                Column.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.False
            Next
            ApplyHistoryColumnWidths()
            .OptionsSelection.EnableAppearanceFocusedCell = False
        End With
    End Sub

    Private Sub RefreshHistory()
        Try
            HistoryRows = LoadHistoryRows()
            GridControlHistory.DataSource = HistoryRows
            GridControlHistory.RefreshDataSource()
            If HistoryRows.Count > 0 Then
                ' Row 0 is the newest run. ShowRunDetails is called directly so the details show
                ' even when the focused handle does not change.
                GridViewHistory.FocusedRowHandle = 0
                ShowRunDetails(HistoryRows(0))
            Else
                MemoHistoryDetails.Text = "No backups yet." & Environment.NewLine & "Every backup (automatic or 'Backup Now') will be listed here with its result and details."
            End If
        Catch ex As Exception
            MemoHistoryDetails.Text = "Could not read the backup history : " & ex.Message
        End Try
        ' Both run even when reading failed, because they read HistoryRows for the home lists and
        ' the tray text.
        RefreshHomeLists()
        RefreshStatus()
    End Sub
    Private Sub GridViewHistory_FocusedRowChanged(sender As Object, e As DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventArgs) Handles GridViewHistory.FocusedRowChanged
        Dim Row As ClsHistoryRow = TryCast(GridViewHistory.GetRow(e.FocusedRowHandle), ClsHistoryRow)
        If Row IsNot Nothing Then ShowRunDetails(Row)
    End Sub
    Private Sub GridViewHistory_RowCellStyle(sender As Object, e As DevExpress.XtraGrid.Views.Grid.RowCellStyleEventArgs) Handles GridViewHistory.RowCellStyle
        If e.Column.FieldName = "Result" Then
            Dim Value As String = TryCast(e.CellValue, String)
            e.Appearance.ForeColor = ResultColor(Value)
            e.Appearance.Font = Gfx.UiFont(9F, "bold")
        End If
    End Sub

    Private Sub ShowRunDetails(ByVal Row As ClsHistoryRow)
        Dim S As New StringBuilder()
        S.AppendLine("Backup " & Row.Result & "  —  " & Row.Start.ToString("yyyy-MM-dd HH:mm:ss") & "  (" & Row.DurationText & ")")
        S.AppendLine(Row.Folders & " folder(s), " & Row.Databases & " database(s), " & Row.Errors & " error(s), ZIP " & Row.SizeText)
        S.AppendLine(New String("-"c, 70))
        ' The run's own log lines are selected by timestamp between its start and end.
        Dim Lines As List(Of String) = ReadLogLines(Row.Start, Row.EndTime)
        If Lines.Count = 0 Then
            S.AppendLine("(Detailed log is not available for this backup.)")
        Else
            For Each LineData As String In Lines
                S.AppendLine(LineData)
            Next
        End If
        MemoHistoryDetails.Text = S.ToString()
    End Sub

    Private Function ReadLogLines(ByVal FromTime As Date, ByVal ToTime As Date) As List(Of String)
        Dim Result As New List(Of String)()
        ' Cuts the start down to a whole second, because log stamps have second precision.
        ' Example: a start of 10:15:30.700 becomes 10:15:30, so a line stamped 10:15:30 is
        ' included.
        FromTime = FromTime.AddTicks(-(FromTime.Ticks Mod TimeSpan.TicksPerSecond))
        If ToTime < FromTime Then ToTime = FromTime

        ' Looks in MDL.LogFolder and in a Logs folder beside the executable; Distinct with
        ' OrdinalIgnoreCase reads one folder only once when both paths are the same.
        Dim LogFolders() As String = {MDL.LogFolder, Path.Combine(Application.StartupPath, "Logs")}
        Dim DayDate As Date = FromTime.Date
        ' One log file per day from the start date to the end date, so a run that crosses midnight
        ' reads both days.
        Do While DayDate <= ToTime.Date
            For Each LogFolder As String In LogFolders.Distinct(StringComparer.OrdinalIgnoreCase)
                Dim LogPath As String = Path.Combine(LogFolder, "Backup." & DayDate.ToString("yyyy-MM-dd", Inv) & ".log")
                If Not File.Exists(LogPath) Then Continue For
                Try
                    Using Fs As New FileStream(LogPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Using Reader As New StreamReader(Fs)
                            Dim LineData As String = Reader.ReadLine()
                            Do While LineData IsNot Nothing
                                LineData = LineData.TrimStart(ChrW(65279))
                                ' Only lines starting with a 19-character "yyyy-MM-dd HH:mm:ss"
                                ' stamp can match; continuation lines without a stamp are not
                                ' included.
                                If LineData.Length >= 19 Then
                                    Dim Stamp As Date
                                    If Date.TryParseExact(LineData.Substring(0, 19), "yyyy-MM-dd HH:mm:ss", Inv, DateTimeStyles.None, Stamp) Then
                                        If Stamp >= FromTime AndAlso Stamp <= ToTime Then Result.Add(LineData)
                                    End If
                                End If
                                LineData = Reader.ReadLine()
                            Loop
                        End Using
                    End Using
                Catch
                End Try
                ' Result counts lines from all days so far, so once any line is found, the
                ' remaining folders are skipped for this day and every later day.
                If Result.Count > 0 Then Exit For
            Next
            DayDate = DayDate.AddDays(1)
        Loop
        Return Result
    End Function

    ''' <summary>
    ''' Any other value, including Nothing, is shown in gray.
    ''' </summary>
    Private Shared Function ResultColor(ByVal Result As String) As Color
        Select Case Result
            Case "SUCCESS" : Return Color.FromArgb(46, 170, 80)
            Case "PARTIAL" : Return Color.FromArgb(235, 150, 20)
            Case "FAILED" : Return Color.FromArgb(225, 65, 65)
            Case Else : Return Color.Gray
        End Select
    End Function

    ''' <summary>
    ''' Dates within one day of today read as Today, Yesterday or Tomorrow plus the time; e.g. an
    ''' hour after midnight, a run from 23:10 the evening before shows as "Yesterday 23:10".
    ''' </summary>
    Private Shared Function FriendlyTime(ByVal T As Date) As String
        If T.Date = Date.Today Then Return "Today " & T.ToString("HH:mm")
        If T.Date = Date.Today.AddDays(-1) Then Return "Yesterday " & T.ToString("HH:mm")
        If T.Date = Date.Today.AddDays(1) Then Return "Tomorrow " & T.ToString("HH:mm")
        Return T.ToString("yyyy-MM-dd HH:mm")
    End Function

    ''' <summary>
    ''' Mirrors IsBackupDue, but returns a time instead of a yes/no: a due backup yields NowTime,
    ''' otherwise the next slot.
    ''' </summary>
    Private Function GetNextDueTime(ByVal NowTime As Date) As Date
        Dim RunTime As TimeSpan = GetScheduleTime()
        Dim LastBackup As Date = MDL.Setting.LastBackupTime
        Dim NextDue As Date
        If LastBackup > NowTime Then
            NextDue = NowTime
        ElseIf MDL.Setting.Repeat Then
            Dim Interval As TimeSpan = If(RunTime < MinRepeatInterval, MinRepeatInterval, RunTime)
            NextDue = If(LastBackup = Nothing, NowTime, LastBackup.Add(Interval))
        Else
            Dim TodayRun As Date = NowTime.Date.Add(New TimeSpan(RunTime.Hours, RunTime.Minutes, 0))
            If NowTime < TodayRun Then TodayRun = TodayRun.AddDays(-1)
            ' Example: schedule 02:30, now 14:00, last backup today at 02:31. Today's slot is
            ' 02:30 and the last run is not before it, so the next run is tomorrow at 02:30.
            NextDue = If(LastBackup < TodayRun, NowTime, TodayRun.AddDays(1))
        End If
        ' A pending retry wait can only push the next time later, matching the retry window in
        ' Timer1_Tick.
        If LastFailedAttempt <> Nothing AndAlso NowTime >= LastFailedAttempt Then
            Dim RetryAt As Date = LastFailedAttempt.Add(RetryDelay)
            If RetryAt > NextDue Then NextDue = RetryAt
        End If
        Return NextDue
    End Function
    Private Sub RefreshStatus()
        Try
            RefreshHomeStatus()
            ' The home status is always refreshed, but the tray text is left alone while a backup
            ' runs.
            If BackupRunning Then Exit Sub
            ' The checks run in order of importance: no backup folder, then nothing selected, then
            ' the latest history result.
            If MDL.Setting Is Nothing OrElse String.IsNullOrWhiteSpace(MDL.Setting.FolderBackup) Then
                SetTrayText("Setup needed")
                Exit Sub
            End If
            If (MDL.Setting.ListOfFolder Is Nothing OrElse MDL.Setting.ListOfFolder.Count = 0) AndAlso Not MDL.Setting.SQL Then
                SetTrayText("Nothing to back up yet")
                Exit Sub
            End If
            If HistoryRows.Count = 0 Then
                SetTrayText("No backup yet")
            Else
                SetTrayText("Last: " & HistoryRows(0).Result & " " & FriendlyTime(HistoryRows(0).Start))
            End If
        Catch
        End Try
    End Sub

    Private Sub ShowRunningStatus(ByVal Percent As Integer, ByVal Status As String)
        ShowHomeRunning(Percent, Status)
    End Sub
    Private Sub SetTrayText(ByVal Text As String)
        Dim TrayText As String = "GarroTix Backup - " & Text
        ' Truncated to 63 characters, the length the tray tooltip text accepts.
        NotifyIcon1.Text = TrayText.Substring(0, Math.Min(63, TrayText.Length))
    End Sub

    Private Shared Function NewLabel(ByVal Text As String, Optional ByVal Role As String = Nothing, Optional ByVal Size As Single = 9.75F, Optional ByVal Weight As String = "") As Label
        ' AutoSize is off so the label keeps its layout width and long text ends in an ellipsis.
        ' UseMnemonic False shows "&" literally. The role goes into Tag.
        Return New Label() With {.Text = Text, .Tag = Role, .Font = Gfx.UiFont(Size, Weight), .AutoSize = False, .AutoEllipsis = True, .UseMnemonic = False, .TextAlign = ContentAlignment.MiddleLeft}
    End Function
#End Region

#Region "Shell"
    Private Sub BuildShell()
        ' Layout is suspended while panels and pages are added and resumed once at the end.
        SuspendLayout()
        Text = "GarroTix Backup"
        MinimumSize = New Size(960, 640)
        ClientSize = New Size(1000, 620)

        NavPanel = New Panel() With {.Dock = DockStyle.Left, .Width = 212, .Tag = "nav"}
        ContentHost = New Panel() With {.Dock = DockStyle.Fill, .Tag = "page", .Padding = New Padding(22, 18, 22, 18)}
        Controls.Add(NavPanel)
        Controls.Add(ContentHost)
        ' In docking, the control at the front of the z-order is laid out last, so the Fill host
        ' takes only the space left beside the navigation panel.
        ContentHost.BringToFront()

        BuildNav()
        Pages("Home") = BuildHomePage()
        Pages("Folders") = BuildFoldersPage()
        Pages("History") = BuildHistoryPage()
        Pages("SQL") = BuildSqlPage()
        Pages("Settings") = BuildSettingsPage()
        ' All pages are added to the host hidden and fill it; ShowPage then makes the one
        ' requested page visible.
        For Each Page As Control In Pages.Values
            Page.Dock = DockStyle.Fill
            Page.Visible = False
            ContentHost.Controls.Add(Page)
        Next

        ResumeLayout(True)
        ShowPage("Home")
    End Sub
#End Region

End Class
