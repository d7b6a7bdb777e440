Imports System.IO
Imports System.IO.Compression
Imports DevExpress.LookAndFeel
Imports DevExpress.Skins
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

    Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    ' Dev-folder exclusions, applied only while ChkSkipDevFolders is on.
    Private Shared ReadOnly DevFolders As String() = {".vs", "bin", "obj", "packages"}
    Private Shared ReadOnly LogLock As New Object()

    ''' <summary>
    ''' This runs once before the first FrmTest is built, so the skins and default font apply before
    ''' any control is created.
    ''' </summary>
    Shared Sub New()
        SkinManager.EnableFormSkins()
        WindowsFormsSettings.DefaultFont = New System.Drawing.Font("Segoe UI", 9.75F)
    End Sub

    Private TrayHintShown As Boolean = False
    Private LoadingSettings As Boolean = True
    Private RetryDelay As TimeSpan = TimeSpan.FromMinutes(15)
    Private MinRepeatInterval As TimeSpan = TimeSpan.FromMinutes(5)
    Private LastFailedAttempt As DateTime = DateTime.MinValue
    'When the backup started, used to show how long it took
    Private RunStartedAt As DateTime = DateTime.MinValue
    Private HistoryRows As New List(Of ClsHistoryRow)
    Private HistoryColumns As Tuple(Of String, String, Integer)() = {
        Tuple.Create("StartText", "Date", 130),
        Tuple.Create("Result", "Result", 80),
        Tuple.Create("DurationText", "Duration", 90),
        Tuple.Create("Folders", "Folders", 60),
        Tuple.Create("Databases", "Databases", 75),
        Tuple.Create("Errors", "Errors", 55),
        Tuple.Create("SizeText", "ZIP size", 80)}
    Private Pages As New Dictionary(Of String, Control)
    Private NavItems As New Dictionary(Of String, NavItem)
    Private CurrentPage As String = "Home"
    'read-only folder lists on the Dashboard and Folders pages
    Private HomeFolderList As New XtraScrollableControl With {.AutoScroll = True}
    Private PageFolderList As New XtraScrollableControl With {.AutoScroll = True}
    Private HomeFolderCount As Label = NewLabel("", "link", 9.0F, "")
    Private PageFolderCount As Label = NewLabel("", "link", 9.0F, "")
    'live backup destinations card on the dashboard
    ''' <summary>
    ''' VB arrays take an upper bound, so these hold three entries, indices 0 to 2, one for each
    ''' destination (local, second, cloud).
    ''' </summary>
    Private DestPathLabels(2) As Label
    Private DestStateLabels(2) As Label
    Private DestShownPath(2) As String
    Private ProblemCache As New Dictionary(Of DateTime, String)
    ' Folder-size cache: path -> byte count
    'a background size lookup per folder path; keeps the UI responsive.
    'FolderSizePending keeps two lookups of the same path from running at once.
    'the row-size labels to update per folder path when the size arrives
    ''' <summary>
    ''' Windows paths are case-insensitive, so these keys compare ignoring case: C:\Data and c:\data
    ''' share one entry.
    ''' </summary>
    Private FolderSizes As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)
    Private FolderSizePending As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private SizeLabels As New Dictionary(Of String, List(Of Label))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Upper bound 2 gives three wizard step panels.
    ''' </summary>
    Private WizSteps(2) As Panel
    Private DriveCards As New List(Of DriveCard)
    Private SuggestChecks As New List(Of CheckEdit)
    Private WizExtraFolders As New List(Of String)
    'Manages a running backup by preventing another backup from running
    Private BackupRunning As Boolean = False
    Private ExcludedDirs As New List(Of String)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub EnableFolderDragDrop(ctrl As ButtonEdit)
        ctrl.AllowDrop = True
        AddHandler ctrl.DragEnter, AddressOf Folder_DragEnter
        AddHandler ctrl.DragDrop, AddressOf Folder_DragDrop
    End Sub

    Private Sub Folder_DragEnter(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim paths = CType(e.Data.GetData(DataFormats.FileDrop), String())
            ' Only the first dropped item is checked. If it is a file, the effect stays None and
            ' the drop is refused.
            If IO.Directory.Exists(paths(0)) Then
                e.Effect = DragDropEffects.Copy
            End If
        End If
    End Sub

    Private Sub Folder_DragDrop(sender As Object, e As DragEventArgs)
        Try
            Dim paths = CType(e.Data.GetData(DataFormats.FileDrop), String())
            If paths.Length = 0 Then Exit Sub
            ' Check again on drop, since the folder can be removed between DragEnter and DragDrop.
            If Not IO.Directory.Exists(paths(0)) Then Exit Sub
            Dim ed = CType(sender, ButtonEdit)
            ed.Text = paths(0)
            SaveSettings()
            RefreshDestinations()
            RefreshHomeStatus()
        Catch ex As Exception
            ' Errors are logged here, not thrown, so a failed drop leaves the form running.
            LogBackupActivity("Drag and drop error : " & ex.Message, True)
        End Try
    End Sub

    Private Sub FolderEdit_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles BtnBackupFolder.ButtonClick, BtnBackupFolder2.ButtonClick, CloudFolderPath.ButtonClick
        Dim ed = CType(sender, DevExpress.XtraEditors.ButtonEdit)
        ' Only the first button (index 0) opens the folder browser. Any later button clears the
        ' path, after a confirmation.
        If ed.Properties.Buttons.IndexOf(e.Button) > 0 Then
            ' An empty field has nothing to clear, so there is no prompt and no save.
            If String.IsNullOrWhiteSpace(ed.Text) Then Exit Sub
            Dim msg As String
            If ed Is BtnBackupFolder Then
                msg = "Clear the main backup folder?" & Environment.NewLine &
                          "Automatic backups stop until you choose a new one."
            Else
                msg = "Clear this folder?" & Environment.NewLine &
                          "Backups already saved there are not deleted."
            End If
            If MessageBox.Show(msg, "GarroTix Backup",
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
            ed.Text = ""
        Else
            Using dlg As New FolderBrowserDialog With {.Description = "Choose a folder for your backups"}
                ' Pre-select the current folder only if it still exists. Otherwise the dialog
                ' opens at its default location.
                If ed.Text <> "" AndAlso Directory.Exists(ed.Text) Then dlg.SelectedPath = ed.Text
                ' A cancelled dialog exits here, so settings are saved and refreshed only when a
                ' path actually changed or was cleared.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                ed.Text = dlg.SelectedPath
            End Using
        End If
        SaveSettings()
        RefreshDestinations()
        RefreshHomeStatus()
    End Sub

    Private Sub FrmTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BackgroundWorker1.WorkerReportsProgress = True
        Icon = My.Resources.MiveNix
        ' Build the tray icon at the system small-icon size so the tray does not scale down the
        ' large frame.
        NotifyIcon1.Icon = New Drawing.Icon(My.Resources.MiveNix, SystemInformation.SmallIconSize)

        SetupHistoryGrid()
        BuildShell()
        LoadSettings()
        ApplyTheme(MDL.Setting.DarkMode)
        ' Start-with-Windows is applied only once a main backup folder is set, since there is
        ' nothing to schedule before then.
        If Not String.IsNullOrWhiteSpace(MDL.Setting.FolderBackup) Then ApplyStartWithWindows()
        RefreshHistory()
        UpdateScheduleLabel()

        ' Wait 30 seconds after the app is open before checking for a missed backup. This gives the schedule and the save folder time to
        ' load and it keeps a crash loop from firing backups over and over.
        Timer1.Interval = 30000
        Timer1.Start()

        ' drag folders onto the folder pickers
        EnableFolderDragDrop(BtnBackupFolder)
        EnableFolderDragDrop(BtnBackupFolder2)
        EnableFolderDragDrop(CloudFolderPath)

        BuildTrayMenu()
        ShowPage("Home")

        ' First launch: nothing to back up yet, so walk through the wizard
        If String.IsNullOrWhiteSpace(MDL.Setting.FolderBackup) AndAlso Not StartedMinimized() Then
            ShowSetupWizard()
        End If

        ' Opened minimised from Windows startup go straight to the tray
        If StartedMinimized() Then
            ' Set the flag before minimising. The Resize handler then calls HideToTray, and with
            ' the flag already set no balloon tip appears at Windows startup.
            TrayHintShown = True
            WindowState = FormWindowState.Minimized
        End If
    End Sub

    Private Shared Function StartedMinimized() As Boolean
        ' The startup argument can appear anywhere in the command line and is matched ignoring
        ' case.
        Return My.Application.CommandLineArgs.Any(Function(A) String.Equals(A, StartupArgument, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Sub FrmTest_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' the X only hides the app to the tray so backups keep running. A real quit goes through "Exit" in the tray menu / Quit nav.
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing Then
            e.Cancel = True
            HideToTray()
            Exit Sub
        End If

        ' save settings before the app window goes away so your last changes aren't lost
        Try
            MDL.Write()
        Catch ex As Exception
            LogBackupActivity("Save settings on exit error : " & ex.Message, True)
        End Try

        ' Hide the icon explicitly, or it can stay in the tray after the process ends until the
        ' mouse passes over it.
        NotifyIcon1.Visible = False
    End Sub

    Private Function ConfirmExitDuringBackup() As Boolean
        ' Check both the flag and the worker, because either one alone can mean a backup is in
        ' progress. When idle, exit goes ahead without a prompt.
        If Not BackupRunning AndAlso Not BackgroundWorker1.IsBusy Then Return True
        ' Button2 (No) is the default, so pressing Enter does not abandon a running backup.
        Return MessageBox.Show("A backup is running. If you exit now it will not be completed." & Environment.NewLine &
             "Exit anyway?", "GarroTix Backup", MessageBoxButtons.YesNo,
             MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    Private Sub FrmTest_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        Try
            If WindowState = FormWindowState.Minimized Then HideToTray()
        Catch ex As Exception
            ' the window is gone mid-resize (ignore)
        End Try
    End Sub

    Private Sub HideToTray()
        Hide()
        NotifyIcon1.Visible = True
        ' The shown code never resets this flag, so the hint appears at most once per run.
        If Not TrayHintShown Then
            TrayHintShown = True
            NotifyIcon1.ShowBalloonTip(3000, "GarroTix Backup is still running",
                "Scheduled backups continue in the background." & Environment.NewLine &
                "Double-click this icon to open it, right-click > Exit to close it.",
                ToolTipIcon.Info)
        End If
    End Sub

    Public Sub ShowFromTray()
        Show()
        ' Show alone would bring the window back minimised, so restore it to Normal first.
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
        BringToFront()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        ShowFromTray()
    End Sub
End Class
