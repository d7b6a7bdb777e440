Imports System.Collections.Generic
Imports DevExpress.XtraEditors
Imports Microsoft.Win32

Partial Public Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

#Region "Setup wizard - new users"

    'A short 3 step setup. A new user lands here instead of the main screen and
    'is guided through choosing a backup location, the folders to back up and a schedule.

    'Builds the wizard panel. It is hidden until the program is set up.
    Private Sub BuildSetupWizard()
        'icon of the program at the top
        WizardPanel = New Panel() With {.Dock = DockStyle.Fill, .Tag = "page", .Visible = False}
        Dim logo As New PictureBox() With {
            .Image = New System.Drawing.Icon(My.Resources.MiveNix, 64, 64).ToBitmap(),
            .SizeMode = PictureBoxSizeMode.Zoom
        }
        Dim heading As Label = NewLabel("Welcome to GarroTix Backup", Nothing, 17.0F, "semibold")
        Dim intro As Label = NewLabel("Three quick steps, then your files are backed up automatically.",
                                      "muted", 10.0F, "")
        ' WizSteps must already have three slots before the pages are stored in it.
        WizStepBar = New StepBar()
        'pages host
        Dim pagesHost As New Panel() With {.Tag = "page"}
        'ensure three pages are created as panels
        WizSteps(0) = BuildWizStep1()
        WizSteps(1) = BuildWizStep2()
        WizSteps(2) = BuildWizStep3()
        For Each page As Panel In WizSteps
            page.Dock = DockStyle.Fill
            page.Tag = "page"
            pagesHost.Controls.Add(page)
        Next

        'skip link
        Dim skipLink As Label = NewLabel("Skip, I'll set it up later", "muted", 9.75F, "")
        skipLink.Cursor = Cursors.Hand
        AddHandler skipLink.Click, AddressOf SkipSetup
        WizError = NewLabel("", "warn", 9.75F, "semibold")
        WizError.TextAlign = ContentAlignment.MiddleRight
        'previous button for moving to back step
        BtnWizBack = New FlatButton() With {.Text = "Back", .Size = New Size(110, 40)}
        AddHandler BtnWizBack.Click, AddressOf WizBack_Click
        'next button 
        BtnWizNext = New GradientButton() With {.Text = "Next", .Glyph = "arrow", .Size = New Size(230, 44)}
        AddHandler BtnWizNext.Click, AddressOf WizNext_Click

        WizardPanel.Controls.AddRange(New System.Windows.Forms.Control() _
                                      {logo, heading, intro, WizStepBar, pagesHost, skipLink,
                                       WizError, BtnWizBack, BtnWizNext})
        AddHandler WizardPanel.Resize, AddressOf LayoutSetupWizard
        ' The wizard is dynamically generated with custom controls, we need to restyle it to conform to the new UI style.
        RestyleLegacy(WizPath)
        Me.Controls.Add(WizardPanel)
    End Sub

    'Places the wizard in a centred column at most 720 px wide: logo, heading and intro at the top,
    'the step bar, the step pages, the error text on its own line above the bottom bar, and the
    'skip link, Back and Next along the bottom.
    Private Sub LayoutSetupWizard()
        ' The parts without a field of their own, in the order BuildSetupWizard adds them
        Dim Logo As Control = WizardPanel.Controls(0)
        Dim Heading As Control = WizardPanel.Controls(1)
        Dim Intro As Control = WizardPanel.Controls(2)
        Dim PagesHost As Control = WizardPanel.Controls(4)
        Dim SkipLink As Control = WizardPanel.Controls(5)
        Dim ColW As Integer = Math.Max(300, Math.Min(720, WizardPanel.ClientSize.Width - 80))
        Dim X As Integer = (WizardPanel.ClientSize.Width - ColW) \ 2
        Logo.SetBounds(X, 24, 48, 48)
        Heading.SetBounds(X + 62, 20, ColW - 62, 34)
        Intro.SetBounds(X + 62, 54, ColW - 62, 22)
        WizStepBar.SetBounds(X, 92, ColW, 32)
        ' The bottom bar is as high as Next, 24 px above the bottom edge.
        Dim BarY As Integer = WizardPanel.ClientSize.Height - 24 - BtnWizNext.Height
        WizError.SetBounds(X, BarY - 28, ColW, 24)
        PagesHost.SetBounds(X, 140, ColW, Math.Max(0, WizError.Top - 6 - 140))
        BtnWizNext.Location = New Point(X + ColW - BtnWizNext.Width, BarY)
        BtnWizBack.Location = New Point(BtnWizNext.Left - 12 - BtnWizBack.Width, BarY + (BtnWizNext.Height - BtnWizBack.Height) \ 2)
        ' The link is only as wide as its text, so only the text is clickable.
        SkipLink.SetBounds(X, BarY, TextRenderer.MeasureText(SkipLink.Text, SkipLink.Font).Width + 4, BtnWizNext.Height)
    End Sub

    'Shows only the current step, updates next button text and hides back on the first step
    Private Sub ShowWizStep()
        ' There are exactly three steps, indexed 0 to 2, and only the current one is visible.
        For i As Integer = 0 To 2
            WizSteps(i).Visible = (i = WizStep)
        Next
        WizStepBar.Current = WizStep
        BtnWizBack.Visible = (WizStep > 0)
        BtnWizNext.Text = If(WizStep = 2, "Finish & back up now", "Next")
        BtnWizNext.Glyph = If(WizStep = 2, "check", "arrow")
        'clears the error message
        WizError.Text = ""
    End Sub

    Private Sub WizNext_Click(sender As Object, e As EventArgs)
        WizError.Text = ""
        Select Case WizStep
            Case 0
                'Ensuring the folder selected is valid
                Dim P As String = WizPath.Text.Trim
                If P = "" Then
                    WizError.Text = "Please choose where to save your backups."
                    Exit Sub
                End If
                ' IsPathRooted also accepts "\Backups", which has no drive and depends on the
                ' current drive. A single leading backslash is rejected, while a UNC path starting
                ' with "\\" is allowed.
                If Not System.IO.Path.IsPathRooted(P) OrElse
                       (P.StartsWith("\", StringComparison.Ordinal) AndAlso
                        Not P.StartsWith("\\", StringComparison.Ordinal)) Then
                    WizError.Text = "Please enter a full path, for example D:\Backups."
                    Exit Sub
                End If
                Try
                    'Checks the root is valid before creating any folder
                    Dim Root As String = System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(P))
                    If Not System.IO.Directory.Exists(Root) Then
                        WizError.Text = "That drive is not available."
                        Exit Sub
                    End If
                Catch
                    WizError.Text = "That folder path is not valid."
                    Exit Sub
                End Try
            Case 1
                If WizSelectedFolders().Count = 0 Then
                    WizError.Text = "Choose at least one folder to back up."
                    Exit Sub
                End If
            Case 2
                FinishSetup()
                Exit Sub
        End Select
        ' Case 2 exits before this line, so WizStep never goes past 2.
        WizStep += 1
        ShowWizStep()
    End Sub

    Private Sub WizBack_Click(sender As Object, e As EventArgs)
        If WizStep > 0 Then WizStep -= 1
        ShowWizStep()
    End Sub

    '"Skip, I'll set it up later": back to the main window, where the Home card offers "Start setup"
    Private Sub SkipSetup(sender As Object, e As EventArgs)
        HideSetupWizard()
        ShowPage("Home")
    End Sub

    'saving the settings, creating backup folder and runs the first backup
    Private Sub FinishSetup()
        Dim BackupFolder As String = WizPath.Text.Trim
        Try
            ' CreateDirectory creates any missing parent folders and does nothing if the folder
            ' already exists.
            System.IO.Directory.CreateDirectory(BackupFolder)
            'if there is an error, go back to folder selections
        Catch ex As Exception
            ' The failing path belongs to step 1, so the user is sent back there to change it.
            WizStep = 0
            ShowWizStep()
            WizError.Text = "Could not create the backup folder: " & ex.Message
            Exit Sub
        End Try
        Setting.FolderBackup = BackupFolder
        ' Loaded settings may have no folder list yet.
        If Setting.ListOfFolder Is Nothing Then Setting.ListOfFolder = New List(Of ClsFolder)
        'getting the folder name from the selected folder by the users
        For Each P As String In WizSelectedFolders()
            ' The lambda below captures this local, one per iteration.
            Dim Path As String = P
            ' A path already in the list is not added again. This also removes a duplicate between
            ' a suggested folder and an extra folder, and keeps entries from earlier settings.
            If Not Setting.ListOfFolder.Any(Function(X As ClsFolder) X.Path = Path) Then
                Setting.ListOfFolder.Add(New ClsFolder() With {
                                          .Folder = GetBackupName(Path), .Path = Path})
            End If
        Next

        'Write the schedule settings, the time is stored as a TimeSpan text (EveryOrAt)
        If RadioDaily.Checked Then
            Setting.Repeat = False
            ' When the editor holds no TimeSpan, for example after the user clears it, the default
            ' 13:00 is used. This matches the initial editor value.
            Dim startTime As TimeSpan = If(TypeOf WizTime.EditValue Is TimeSpan,
                                                 CType(WizTime.EditValue, TimeSpan),
                                                 New TimeSpan(13, 0, 0))
            ' Days and seconds are dropped. For example, 13:05:42 is stored as "13:05:00".
            Setting.EveryOrAt = New TimeSpan(startTime.Hours, startTime.Minutes, 0).ToString()
        Else
            Setting.Repeat = True
            ' WizHours is limited to whole numbers from 1 to 12. For example, 2 is stored as
            ' "02:00:00".
            Setting.EveryOrAt = TimeSpan.FromHours(Convert.ToInt32(WizHours.Value)).ToString()
        End If
        Setting.StartWithWindows = WizStartWin.Checked
        Try
            ' On failure the wizard stays on step 3, so Finish can be pressed again.
            Write()
        Catch ex As Exception
            WizError.Text = "Could not save the settings: " & ex.Message
            Exit Sub
        End Try
        'Hide the wizard and make the main screen
        HideSetupWizard()
        LoadSettings()
        ApplyStartWithWindows()
        ShowPage("Home")
        LogBackupActivity("Setup completed : " & Setting.FolderBackup & " ; " &
                          Setting.ListOfFolder.Count & " folder(s) ; " &
                          ScheduleText(), False)
        'run a backup at once
        BackupNowClick()
    End Sub

    'step 1: choose where the backups are saved
    Private Function BuildWizStep1() As Panel
        Dim P As New Panel()
        Dim heading As Label = NewLabel("Where should your backups be saved?", Nothing, 14.0F, "semibold")
        Dim intro As Label = NewLabel("Pick a drive — we create a ""GarroTix Backup"" folder on it.", "muted",
                                       10.0F, "")
        'Add a card for every usable drive.
        For Each Choice In GetDriveChoices().Take(4)
            Dim card As New DriveCard() With {.Glyph = Choice.Item1, .Title = Choice.Item2,
                                              .Detail = Choice.Item3, .UsedRatio = Choice.Item4,
                                              .TargetPath = Choice.Item5, .Height = 74}
            AddHandler card.Click, Sub(s As Object, ev As EventArgs) SelectWizPath(card.TargetPath)
            DriveCards.Add(card)
            P.Controls.Add(card)
        Next

        'Box to type the path of the folder manually
        WizPath = New DevExpress.XtraEditors.TextEdit()
        ' With AutoHeight off, the editor's height comes from the step layout.
        WizPath.Properties.AutoHeight = False
        AddHandler WizPath.EditValueChanged, AddressOf UpdateWizPathCheck
        Dim browseBtn As New FlatButton() With {.Text = "Choose another folder…",
                                                .Glyph = "folder", .Size = New Size(210, 36)}
        AddHandler browseBtn.Click, AddressOf BrowseForWizardPath
        WizPathCheck = NewLabel("", "ok", 9.75F, "semibold")

        'tip box about saving the backups on another disk
        Dim tip As New RoundPanel() With {.FillRole = "warn", .ShowBorder = False, .Radius = 8}
        Dim tipText As Label = NewLabel("Tip: save backups on a different disk or a USB drive. If the disk with your files fails, your backup is still safe.", Nothing, 9.5F, "")
        tipText.AutoEllipsis = False
        tip.Controls.Add(tipText)

        P.Controls.AddRange(New Control() {heading, intro, WizPath, browseBtn, WizPathCheck, tip})
        AddHandler P.Resize, AddressOf LayoutWizStep1
        ' This must run after WizPath and WizPathCheck exist. Setting WizPath.Text raises
        ' EditValueChanged, and UpdateWizPathCheck writes to WizPathCheck.
        If DriveCards.Count > 0 Then SelectWizPath(DriveCards(0).TargetPath)
        Return P
    End Function

    'Step 1 fills the page width: the drive cards two to a row, the typed path with the browse
    'button at its right, the path check below it, then the tip.
    Private Sub LayoutWizStep1(sender As Object, e As EventArgs)
        Dim P As Control = CType(sender, Control)
        Dim W As Integer = P.ClientSize.Width
        ' The controls around WizPath, in the order BuildWizStep1 adds them
        Dim I As Integer = P.Controls.GetChildIndex(WizPath)
        Dim Heading As Control = P.Controls(I - 2)
        Dim Intro As Control = P.Controls(I - 1)
        Dim BrowseBtn As Control = P.Controls(I + 1)
        Dim Tip As Control = P.Controls(I + 3)
        Heading.SetBounds(0, 0, W, 30)
        Intro.SetBounds(0, 32, W, 22)
        Dim Y As Integer = 68
        Dim CardW As Integer = If(DriveCards.Count > 1, (W - 12) \ 2, W)
        For N As Integer = 0 To DriveCards.Count - 1
            DriveCards(N).SetBounds((N Mod 2) * (CardW + 12), Y + (N \ 2) * (DriveCards(N).Height + 12), CardW, DriveCards(N).Height)
        Next
        If DriveCards.Count > 0 Then Y = DriveCards.Last().Bottom + 16
        WizPath.SetBounds(0, Y, Math.Max(0, W - BrowseBtn.Width - 10), BrowseBtn.Height)
        BrowseBtn.Location = New Point(W - BrowseBtn.Width, Y)
        WizPathCheck.SetBounds(0, Y + BrowseBtn.Height + 6, W, 22)
        ' The tip's text fills it with 14 px sides and 8 px above and below.
        Tip.SetBounds(0, WizPathCheck.Bottom + 12, W, 52)
        Tip.Controls(0).SetBounds(14, 8, Math.Max(0, W - 28), 36)
    End Sub

    'Step 1 "Choose another folder…": the chosen folder becomes the backup folder
    Private Sub BrowseForWizardPath(sender As Object, e As EventArgs)
        Using Dlg As New FolderBrowserDialog() With {.Description = "Choose where to save your backups"}
            If Dlg.ShowDialog(Me) = DialogResult.OK Then SelectWizPath(Dlg.SelectedPath)
        End Using
    End Sub

    'Finds the drives a backup could live on : item1 glyph, item2 title, item3 description, item4 usage, item5 target backup path
    Private Shared Function GetDriveChoices() As List(Of Tuple(Of String, String, String, Double, String))

        ' This is the Windows drive root, such as "C:\", or "/" under Mono, where SystemDirectory is
        ' empty. It has the same form as DriveInfo.Name, so the two can be compared directly.
        Dim SystemDrive As String = System.IO.Path.GetPathRoot(If(Environment.SystemDirectory = "", "/", Environment.SystemDirectory))

        Dim CloudDrives As New List(Of Tuple(Of String, String, String, Double, String))
        Dim ExternalDrives As New List(Of Tuple(Of String, String, String, Double, String))
        Dim OtherDisks As New List(Of Tuple(Of String, String, String, Double, String))
        Dim CurrentSystemDrive As New List(Of Tuple(Of String, String, String, Double, String))
        Dim FullDrives As New List(Of Tuple(Of String, String, String, Double, String))

        ' Reading a drive's properties can throw, for example when media is removed mid-scan. Such
        ' a drive is left out by the catch below.
        For Each DI As System.IO.DriveInfo In System.IO.DriveInfo.GetDrives
            Try
                'Skpping drives which are not accessible
                If Not DI.IsReady Then Continue For
                ' Only fixed and removable drives are offered. Network, optical and RAM drives are
                ' skipped.
                If DI.DriveType <> System.IO.DriveType.Fixed AndAlso
                       DI.DriveType <> System.IO.DriveType.Removable Then Continue For
                Dim IsUsb As Boolean = (DI.DriveType = System.IO.DriveType.Removable)
                ' A blank volume label falls back to a generic name, giving a title like "Local
                ' Disk (D:)".
                Dim Label As String = If(String.IsNullOrWhiteSpace(DI.VolumeLabel),
                                                 If(IsUsb, "USB Drive", "Local Disk"),
                                                 DI.VolumeLabel)
                Dim Card As Tuple(Of String, String, String, Double, String) = Tuple.Create(Of String, String, String, Double, String)(
                                       If(IsUsb, "usb", "disk"),
                                       Label & " (" & DI.Name.TrimEnd("\"c) & ")",
                                       FormatBytes(DI.AvailableFreeSpace) & " free of " & FormatBytes(DI.TotalSize),
                                       If(DI.TotalSize > 0, 1.0 - DI.AvailableFreeSpace / DI.TotalSize, -1.0),
                                       System.IO.Path.Combine(DI.RootDirectory.FullName, "GarroTix Backup"))

                'Sort each drive into a group, disks that are nearly full go last
                If DI.AvailableFreeSpace < MinFreeForBackup Then
                    FullDrives.Add(Card)
                ElseIf String.Equals(DI.Name, SystemDrive, StringComparison.OrdinalIgnoreCase) Then
                    CurrentSystemDrive.Add(Card)
                ElseIf IsUsb Then
                    ExternalDrives.Add(Card)
                Else
                    OtherDisks.Add(Card)
                End If

            Catch
                'If the drive is not enough information to be read, skip it from list
            End Try
        Next
        'adding OneDrive to the list if available. Automatically adds the backup to the cloud
        Dim OneDrive As String = Environment.GetEnvironmentVariable("OneDrive")
        ' The OneDrive card is only offered when the environment variable points to a folder that
        ' exists.
        If Not String.IsNullOrWhiteSpace(OneDrive) AndAlso
           System.IO.Directory.Exists(OneDrive) Then
            Dim Card As Tuple(Of String, String, String, Double, String) = Tuple.Create(Of String, String, String, Double, String)(
                                   "cloud", "OneDrive", "Copy to the cloud", -1.0,
                                   System.IO.Path.Combine(OneDrive, "GarroTix Backup"))
            CloudDrives.Add(Card)
        End If
        ' The order is other fixed disks, then USB drives, then OneDrive, then the Windows disk,
        ' then disks with too little space. Only the first four are shown as cards, so this order
        ' decides which drives are dropped first.
        Return OtherDisks.Concat(ExternalDrives).
            Concat(CloudDrives).Concat(CurrentSystemDrive).Concat(FullDrives).ToList

    End Function

    'Marks which drive card is chosen in the backup location.
    Private Sub SelectWizPath(P As String)
        WizPath.Text = P
        For Each Card In DriveCards
            Card.Selected = String.Equals(Card.TargetPath, P, StringComparison.OrdinalIgnoreCase)
        Next
    End Sub

    'Checks the typed backup path and gives a warning if it is unsafe or is in the same disk as the os
    Private Sub UpdateWizPathCheck()
        Dim P As String = WizPath.Text.Trim
        ' An empty path clears the message instead of warning.
        If P = "" Then WizPathCheck.Text = "" : Exit Sub
        Dim WarnLevel As String
        Dim Text As String
        Try
            Dim Root As String = System.IO.Path.GetPathRoot(System.IO.Path.GetFullPath(P))
            Dim OneDrive As String = Environment.GetEnvironmentVariable("OneDrive")
            'Check the disk has some space left for the backup
            Dim Free As Long = -1
            Try
                ' DriveInfo only takes a drive letter, so a UNC root is skipped. Free then stays
                ' -1 and no low-space warning is shown.
                If Not Root.StartsWith("\\") Then Free = New System.IO.DriveInfo(Root).AvailableFreeSpace
            Catch
                'Free space could not be found, the path still saves then
            End Try

            'warning messages to tell the user not to backup in the same disk as os. Backups in the separate disk gives no warnings
            If Free >= 0 AndAlso Free < MinFreeForBackup Then
                WarnLevel = "warn"
                Text = "Only " & FormatBytes(Free) & " free on this disk — choose one with more space."
            ElseIf Not String.IsNullOrWhiteSpace(OneDrive) AndAlso
           P.StartsWith(OneDrive, StringComparison.OrdinalIgnoreCase) Then
                WarnLevel = "ok"
                Text = "Your backups will also be copied to the cloud by OneDrive."
            ElseIf String.Equals(Root, System.IO.Path.GetPathRoot(If(Environment.SystemDirectory = "", "/", Environment.SystemDirectory)),
                           StringComparison.OrdinalIgnoreCase) Then
                WarnLevel = "warn"
                Text = "This is the same disk as Windows. A second disk or a USB drive is safer."
            Else
                WarnLevel = "ok"
                Text = "Good choice — this is a different disk from Windows."
            End If
        Catch
            WarnLevel = "warn" : Text = "This folder path is not valid."
        End Try
        WizPathCheck.Text = "●  " & Text
        ' Tag keeps the level so later restyling can pick the same color role.
        WizPathCheck.Tag = WarnLevel
        WizPathCheck.ForeColor = UiTheme.Current.Role(WarnLevel)
    End Sub

    'step 2 : what to backup, folders to backup are listed here
    Private Function BuildWizStep2() As Panel
        Dim P As New Panel()
        Dim heading As Label = NewLabel("What do you want to back up?", Nothing, 14.0F, "semibold")
        Dim intro As Label = NewLabel("Pick common folders or add your own. You can change this any time.", "muted",
                                      10.0F, "")
        P.Controls.AddRange(New Control() {heading, intro})

        ' Documents and Desktop start checked and Pictures starts unchecked.
        Dim Suggestions() As Tuple(Of String, String, Boolean) =
                              {Tuple.Create("Documents", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), True),
                               Tuple.Create("Desktop", Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), True),
                               Tuple.Create("Pictures", Environment.GetFolderPath(Environment.SpecialFolder.MyPictures), False)}
        Dim pathLabels As New List(Of Label)
        For Each S As Tuple(Of String, String, Boolean) In Suggestions
            ' A special folder that resolves to an empty path or does not exist gets no checkbox,
            ' so step 2 may show fewer than three suggestions.
            If String.IsNullOrWhiteSpace(S.Item2) OrElse Not System.IO.Directory.Exists(S.Item2) Then Continue For
            ' Tag holds the full path, which WizSelectedFolders reads back with CStr.
            Dim C As New DevExpress.XtraEditors.CheckEdit() With {.Tag = S.Item2}
            C.Properties.Caption = S.Item1
            C.Checked = S.Item3
            Dim PathLabel As Label = NewLabel(S.Item2, "muted", 9.0F, "")
            SuggestChecks.Add(C)
            pathLabels.Add(PathLabel)
            P.Controls.AddRange(New Control() {C, PathLabel})
        Next
        'folders which user adds extra folders other than the suggested through folder selector
        Dim othersLabel As Label = NewLabel("Other folders", Nothing, 10.5F, "semibold")
        WizExtraList = New DevExpress.XtraEditors.XtraScrollableControl() With {.AutoScroll = True}
        Dim addBtn As New DashedButton() With {.Text = "Add another folder…", .Glyph = "plus", .Height = 38}
        AddHandler addBtn.Click, AddressOf AddWizExtraFolder
        P.Controls.AddRange(New Control() {othersLabel, WizExtraList, addBtn})
        AddHandler P.Resize, AddressOf LayoutWizStep2
        RefreshWizExtraList()
        Return P
    End Function

    'Step 2 fills the page width: one line per suggested folder (its box, then its path), the
    'other folders' list taking the height left and the add button at the bottom.
    Private Sub LayoutWizStep2(sender As Object, e As EventArgs)
        Dim P As Control = CType(sender, Control)
        Dim W As Integer = P.ClientSize.Width
        P.Controls(0).SetBounds(0, 0, W, 30)
        P.Controls(1).SetBounds(0, 32, W, 22)
        Dim Y As Integer = 66
        For Each C As Control In SuggestChecks
            C.SetBounds(0, Y, 200, 28)
            ' Each box's path label is added right after it.
            P.Controls(P.Controls.GetChildIndex(C) + 1).SetBounds(210, Y, Math.Max(0, W - 210), 28)
            Y += 32
        Next
        ' The "Other folders" heading comes just before the list and the add button just after it.
        Dim I As Integer = P.Controls.GetChildIndex(WizExtraList)
        P.Controls(I - 1).SetBounds(0, Y + 12, W, 24)
        Dim AddBtn As Control = P.Controls(I + 1)
        AddBtn.SetBounds(0, P.ClientSize.Height - AddBtn.Height, W, AddBtn.Height)
        WizExtraList.SetBounds(0, Y + 40, W, Math.Max(0, AddBtn.Top - 8 - (Y + 40)))
    End Sub

    'Step 2 "Add another folder…": each folder is listed once
    Private Sub AddWizExtraFolder(sender As Object, e As EventArgs)
        Using Dlg As New FolderBrowserDialog() With {.Description = "Choose a folder to back up", .ShowNewFolderButton = False}
            If Dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            If WizExtraFolders.Any(Function(F) SamePath(F, Dlg.SelectedPath)) Then Exit Sub
            WizExtraFolders.Add(Dlg.SelectedPath)
        End Using
        RefreshWizExtraList()
    End Sub

    'Every folder which are choosed for backup
    Private Function WizSelectedFolders() As List(Of String)
        Dim Folders As New List(Of String)
        For Each C As DevExpress.XtraEditors.CheckEdit In SuggestChecks
            If C.Checked Then Folders.Add(CStr(C.Tag))
        Next
        ' Extra folders are appended without checking for duplicates. FinishSetup removes repeats
        ' when it saves.
        Folders.AddRange(WizExtraFolders)
        Return Folders
    End Function

    Private Sub RefreshWizExtraList()
        WizExtraList.SuspendLayout()
        ' The controls are copied to a list first, because disposing a control removes it from
        ' WizExtraList.Controls and would change the collection during the loop.
        For Each T As Control In WizExtraList.Controls.Cast(Of Control).ToList()
            T.Dispose()
        Next

        If WizExtraFolders.Count = 0 Then
            Dim empty As Label = NewLabel("No other folders yet — add your work or project folders here.", "muted",
                                          9.5F, "")
            empty.Dock = DockStyle.Top : empty.Height = 30
            WizExtraList.Controls.Add(empty)
        Else
            Dim first As Boolean = True
            For Each Path As String In WizExtraFolders.ToList()
                ' Every row except the first draws a top line, giving a divider between rows.
                Dim row As New ListRow() With {.Dock = DockStyle.Top, .Height = 42, .TopLine = Not first}
                first = False
                Dim icon As New IconBox() With {.Glyph = "folder", .Role = "accent",
                                                .Size = New Size(30, 30), .Location = New Point(0, 6)}
                Dim nameLabel As Label = NewLabel(Path, Nothing, 9.75F, "")
                Dim removeBtn As New IconBox() With {.Glyph = "cross", .Role = "muted",
                                                     .Size = New Size(28, 28), .GlyphScale = 0.5F,
                                                     .Cursor = Cursors.Hand}
                ' Path is this iteration's own value, so each remove button removes only its own
                ' folder.
                AddHandler removeBtn.Click, Sub(s As Object, ev As EventArgs)
                                                WizExtraFolders.Remove(Path)
                                                RefreshWizExtraList()
                                            End Sub
                row.Controls.AddRange(New Control() {icon, nameLabel, removeBtn})
                AddHandler row.Resize, Sub(s As Object, ev As EventArgs)
                                           nameLabel.SetBounds(41, 6, row.Width - 82, 20)
                                           removeBtn.Location = New Point(row.Width - 32, 6)
                                       End Sub
                WizExtraList.Controls.Add(row)
                ' Rows dock to the top, and a newly added control is docked above the earlier
                ' ones. Bringing each row to the front puts it below the rows added before it, so
                ' the list shows folders in the order they were added.
                row.BringToFront()
            Next
        End If
        WizExtraList.ResumeLayout(True)
        WizExtraList.Invalidate(True)
        If Me.WizardPanel IsNot Nothing Then ApplyColors(WizExtraList.Parent)
    End Sub

    'step-3 : file backup schedule initial set to every day at 1PM
    Private Function BuildWizStep3() As Panel
        Dim P As New Panel()
        Dim heading As Label = NewLabel("When should backups run?", Nothing, 14.0F, "semibold")
        Dim intro As Label = NewLabel("GarroTix Backup works quietly in the background — you don't need to keep it open.",
                                      "muted", 10.0F, "")

        ' Once a day - at a chosen time. Each row is a live scheduler control
        OptDaily = New RoundPanel() With {.Cursor = Cursors.Hand}
        RadioDaily = NewRadio("Once a day (recommended)")
        Dim dailyNote As Label = NewLabel("Runs at this time. If the computer is off, it runs as soon as it's back on.",
                                          "muted", 9.0F, "")
        WizTime = New DevExpress.XtraEditors.TimeSpanEdit()
        WizTime.Properties.AllowEditDays = False
        WizTime.Properties.AllowEditSeconds = False
        WizTime.Properties.DisplayFormat.FormatString = "HH:mm"
        WizTime.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        WizTime.Properties.EditFormat.FormatString = "HH:mm"
        WizTime.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        WizTime.Properties.Mask.EditMask = "HH:mm"
        ' The default time of 13:00 matches the fallback used in FinishSetup.
        WizTime.EditValue = New TimeSpan(13, 0, 0)
        Dim atLabel As Label = NewLabel("at", "muted", 10.0F, "")
        atLabel.TextAlign = ContentAlignment.MiddleRight
        OptDaily.Controls.AddRange(New Control() {RadioDaily, dailyNote, atLabel, WizTime})

        ' Every few hours
        OptHours = New RoundPanel() With {.Cursor = Cursors.Hand}
        RadioHours = NewRadio("Every few hours")
        Dim hoursNote As Label = NewLabel("For files that change a lot during the day.", "muted", 9.0F, "")
        WizHours = New DevExpress.XtraEditors.SpinEdit()
        WizHours.Properties.IsFloatValue = False
        ' This range of 1 to 12 hours is what FinishSetup turns into the repeat interval.
        WizHours.Properties.MinValue = 1
        WizHours.Properties.MaxValue = 12
        WizHours.Value = 2 ' every two hours
        Dim everyLabel As Label = NewLabel("every", "muted", 10.0F, "")
        everyLabel.TextAlign = ContentAlignment.MiddleRight
        Dim hoursLabel As Label = NewLabel("hours", "muted", 10.0F, "")
        OptHours.Controls.AddRange(New Control() {RadioHours, hoursNote, everyLabel, WizHours, hoursLabel})

        ' This is set before the handlers are attached, so UpdateScheduleCards is called
        ' explicitly below to draw the initial state.
        RadioDaily.Checked = True
        AddHandler RadioDaily.CheckedChanged, AddressOf UpdateScheduleCards
        AddHandler RadioHours.CheckedChanged, AddressOf UpdateScheduleCards
        ' The two options are a pair: ticking one unticks the other.
        AddHandler RadioDaily.CheckedChanged, Sub(s As Object, ev As EventArgs) RadioHours.Checked = Not RadioDaily.Checked
        AddHandler RadioHours.CheckedChanged, Sub(s As Object, ev As EventArgs) RadioDaily.Checked = Not RadioHours.Checked
        'clicking anywhere on the option card selects that option
        AddHandler OptDaily.Click, Sub(s As Object, ev As EventArgs) RadioDaily.Checked = True
        AddHandler OptHours.Click, Sub(s As Object, ev As EventArgs) RadioHours.Checked = True
        AddHandler dailyNote.Click, Sub(s As Object, ev As EventArgs) RadioDaily.Checked = True
        AddHandler hoursNote.Click, Sub(s As Object, ev As EventArgs) RadioHours.Checked = True

        ' Focusing an editor also selects its option, so typing a time or hours changes the
        ' schedule type.
        AddHandler WizTime.Enter, Sub(s As Object, ev As EventArgs) RadioDaily.Checked = True
        AddHandler WizHours.Enter, Sub(s As Object, ev As EventArgs) RadioHours.Checked = True

        WizStartWin = New DevExpress.XtraEditors.CheckEdit() With {.Checked = True}
        WizStartWin.Properties.Caption = "Start with Windows (needed for automatic backups)"
        Dim retentionNote As Label =
                NewLabel("Backups older than 30 days are deleted automatically. You can change all of this later in Settings.",
                         "muted", 9.0F, "")
        P.Controls.AddRange(New Control() {heading, intro, OptDaily, OptHours, WizStartWin, retentionNote})
        For Each C As Control In New Control() {RadioDaily, RadioHours, WizTime, WizHours, WizStartWin}
            RestyleLegacy(C)
        Next

        AddHandler P.Resize, AddressOf LayoutWizStep3
        UpdateScheduleCards()
        Return P
    End Function

    'Step 3 fills the page width: the two option cards, the start-with-Windows box and the note.
    Private Sub LayoutWizStep3(sender As Object, e As EventArgs)
        Dim P As Control = CType(sender, Control)
        Dim W As Integer = P.ClientSize.Width
        P.Controls(0).SetBounds(0, 0, W, 30)
        P.Controls(1).SetBounds(0, 32, W, 22)
        OptDaily.SetBounds(0, 68, W, 80)
        OptHours.SetBounds(0, OptDaily.Bottom + 12, W, 80)
        WizStartWin.SetBounds(0, OptHours.Bottom + 16, W, 28)
        ' The retention note is added right after the box.
        P.Controls(P.Controls.GetChildIndex(WizStartWin) + 1).SetBounds(0, WizStartWin.Bottom + 6, W, 22)
        For Each Opt As RoundPanel In {OptDaily, OptHours}
            ' After the radio and its note come the value controls ("at" time, or "every" hours
            ' "hours"), placed right to left at the card's right, centred in its height.
            Dim X As Integer = Opt.ClientSize.Width - 16
            For N As Integer = Opt.Controls.Count - 1 To 2 Step -1
                Dim C As Control = Opt.Controls(N)
                Dim CW As Integer = If(TypeOf C Is Label, 46, If(C Is WizTime, 100, 70))
                X -= CW
                C.SetBounds(X, (Opt.ClientSize.Height - 30) \ 2, CW, 30)
                X -= 6
            Next
            Opt.Controls(0).SetBounds(16, 12, Math.Max(0, X - 22), 28)
            Opt.Controls(1).SetBounds(42, 42, Math.Max(0, X - 48), 22)
        Next
    End Sub

    Private Shared Function NewRadio(Caption As String) As DevExpress.XtraEditors.CheckEdit
        Dim C As New DevExpress.XtraEditors.CheckEdit()
        C.Properties.Caption = Caption
        C.Properties.CheckBoxOptions.Style = DevExpress.XtraEditors.Controls.CheckBoxStyle.SvgCheckBox1
        Return C
    End Function

    'Reflects radio to tick both selection state and unselction state on card outline and colors
    Private Sub UpdateScheduleCards()
        ' This returns early if the handler fires before the step 3 cards have been created.
        If OptDaily Is Nothing Then Exit Sub
        OptDaily.Selected = RadioDaily.Checked
        OptHours.Selected = RadioHours.Checked
        OptDaily.BackColor = OptDaily.Fill
        OptHours.BackColor = OptHours.Fill
        ApplyColors(OptDaily)
        ApplyColors(OptHours)
        RadioDaily.Properties.Appearance.Font = Gfx.UiFont(10.0F, If(RadioDaily.Checked, "semibold", ""))
        RadioHours.Properties.Appearance.Font = Gfx.UiFont(10.0F, If(RadioHours.Checked, "semibold", ""))
        OptDaily.Invalidate()
        OptHours.Invalidate()
    End Sub
#End Region

    'Is the settings set up to run a backup
    Private Function IsConfigured() As Boolean
        ' A setup counts as configured when it has a backup folder and either at least one folder
        ' or SQL enabled.
        Return Setting IsNot Nothing AndAlso
            Not String.IsNullOrWhiteSpace(Setting.FolderBackup) AndAlso
            ((Setting.ListOfFolder IsNot Nothing AndAlso Setting.ListOfFolder.Count > 0) OrElse Setting.SQL)
    End Function

#Region "Running a backup (the window, the tray and this PC)"

    'Starts a backup, or opens the setup when the program is not set up yet
    Private Sub BackupNowClick()
        'A backup is already running so not starting a backup again
        If BackupRunning OrElse BackgroundWorker1.IsBusy Then
            ShowNotify("GarroTix Backup", "A backup is already running.", ToolTipIcon.Info)
            Exit Sub
        End If
        'The program is not set up yet
        If Setting Is Nothing OrElse String.IsNullOrWhiteSpace(Setting.FolderBackup) Then
            ShowFromTray()
            ShowSetupWizard()
            Exit Sub
        End If
        StartBackup()
    End Sub

    'Ready the setting of a backup job and set a worker task to run the job inside a background thread
    Private Sub StartBackup()
        ' This repeats the guard because StartBackup can be reached without going through
        ' BackupNowClick.
        If BackupRunning OrElse BackgroundWorker1.IsBusy Then Exit Sub
        BackupRunning = True
        RunStartedAt = Date.Now
        SetBackupButton(True, 0)
        ShowRunningStatus(0, "Starting...")
        'Distributing the backup job, one run at a time, away from the GUI thread.
        BackgroundWorker1.RunWorkerAsync(BackupJob.FromSettings(Setting))
    End Sub

    'Disable the the backup button
    Private Sub SetBackupButton(Running As Boolean, Percent As Integer)
        If BtnBackupNow Is Nothing Then Exit Sub
        BtnBackupNow.Enabled = Not Running
        BtnBackupNow.Text = If(Running, "Backing up…  " & Percent & "%", "Back up now")
    End Sub

    'Thread examined worker updating the UI about the on going backup process
    Private Sub SetProgress(Percent As Integer, Status As String)
        Try
            ' The percent is clamped to 0–100. ReportProgress throws when progress reporting is
            ' off or the worker has finished, and that error is ignored so reporting cannot stop
            ' the backup.
            BackgroundWorker1.ReportProgress(Math.Max(0, Math.Min(100, Percent)), Status)
        Catch
        End Try
    End Sub

    'update the UI by worker
    Private Sub BackgroundWorker1_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) _
        Handles BackgroundWorker1.ProgressChanged

        Try
            ' BackgroundWorker raises ProgressChanged on the UI thread, so controls can be updated
            ' here.
            SetBackupButton(True, e.ProgressPercentage)
            ShowRunningStatus(e.ProgressPercentage, TryCast(e.UserState, String))
            SetTrayText("Backup running " & e.ProgressPercentage & "%")
        Catch
        End Try
    End Sub

    'Start the backup by worker
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) _
        Handles BackgroundWorker1.DoWork

        ' DoWork runs on a thread-pool thread and must not touch controls. An exception from
        ' PerformBackup is passed to RunWorkerCompleted as e.Error.
        e.Result = PerformBackup(CType(e.Argument, BackupJob))
    End Sub

#End Region

End Class
