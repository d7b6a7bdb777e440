Imports System.IO
Imports DevExpress.XtraEditors

Partial Public Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

    Private Sub AddFolderClick()
        'one folder at a time: the operator picks a SINGLE folder (or a whole
        'disk/root) here, not a multi-select tree.
        Using F As New FolderBrowserDialog With {
                .Description = "Choose a folder (or a whole disk) to back up",
                .ShowNewFolderButton = False
            }

            If F.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim folderPath = F.SelectedPath

            'dedupe against the existing entries; these are in-memory checks and
            'never throw, so they stay synchronous.
            If Setting.ListOfFolder Is Nothing Then Setting.ListOfFolder = New List(Of ClsFolder)
            ' Matches through SamePath, so the same folder typed with different case or a trailing
            ' backslash is rejected as a duplicate.
            If Setting.ListOfFolder.Any(Function(x) SamePath(x.Path, folderPath)) Then
                MessageBox.Show("This folder is already in the backup list.", "Add folder", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            'never offer the operator's own backup destination for backup:
            'it would defeat the safety copy and waste a lot of work.
            If Not String.IsNullOrWhiteSpace(Setting.FolderBackup) AndAlso SamePath(Setting.FolderBackup, folderPath) Then
                MessageBox.Show("This is where your backups are saved." & Environment.NewLine &
                                        "Choose a different folder to back up.", "Add folder", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            ' Folder holds the display name; NewFolderRow falls back to GetBackupName(Path) when
            ' it is blank.
            Dim Added As New ClsFolder With {.Folder = GetBackupName(folderPath), .Path = folderPath}
            Setting.ListOfFolder.Add(Added)

            'persist first and only refresh the lists once the write succeeded,
            'so a write error is not masked behind a partially refreshed view.
            'A folder that could not be saved is taken out of the list again.
            Try
                Write()
            Catch ex As Exception
                Setting.ListOfFolder.Remove(Added)
                MessageBox.Show(ex.Message, "Add folder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try

            'Remake the lists via a full rebind so every row is rebuilt from the
            'current Setting after the add
            LoadSettings()
        End Using
    End Sub

    'True when the two paths point at the same folder (case/trailing-slash insensitive).
    Private Shared Function SamePath(ByVal A As String, ByVal B As String) As Boolean
        If String.IsNullOrWhiteSpace(A) OrElse String.IsNullOrWhiteSpace(B) Then Return False
        Try
            ' GetFullPath resolves relative and ".." segments first. Trimming the trailing
            ' backslash makes "C:\Data\" equal "c:\data", and makes a drive root "C:\" compare as
            ' "C:" on both sides.
            Return String.Equals(Path.GetFullPath(A).TrimEnd("\"c), Path.GetFullPath(B).TrimEnd("\"c), StringComparison.OrdinalIgnoreCase)
        Catch
            ' Paths that GetFullPath rejects (bad characters, bad format) count as different, so
            ' they are never treated as duplicates.
            Return False
        End Try
    End Function

    'keep the dashboard "Monitored folders" card and the Folders-page card
    'in sync. Both row lists are rebuilt from Setting.ListOfFolder, and a size
    'lookup is kicked off (off the UI thread) for every folder whose size isn't known yet.
    Private Sub RefreshFolderLists()
        'stale labels are rebuilt from scratch; clear the size-label registry first
        SizeLabels.Clear()

        'dashboard "Monitored folders" card
        PopulateFolderList(HomeFolderList)
        'Folders-page "Folders to back up" card
        PopulateFolderList(PageFolderList)

        'counter line: mirrors the row count so the chip and the list stay in step
        Dim FolderCount As Integer = If(Setting Is Nothing OrElse Setting.ListOfFolder Is Nothing, 0, Setting.ListOfFolder.Count)
        'Use an empty caption when there are no folders so a zero-valued chip
        'is never shown next to an empty list.
        Dim CountText As String = If(FolderCount = 0, "", FolderCount & If(FolderCount = 1, " folder", " folders"))
        HomeFolderCount.Text = CountText
        PageFolderCount.Text = CountText

        'kick off a lookup for each folder's size so the rows fill in without
        'blocking the list.
        If FolderCount > 0 Then
            For Each F In Setting.ListOfFolder
                StartFolderSize(F.Path)
            Next
        End If
    End Sub

    'rebuild a folder list (monitored folders on the dashboard or "Folders to
    'back up" on the Folders page) with one row per folder. This is the single
    'source of truth for the look of both lists.
    Private Sub PopulateFolderList(ByVal List As Control)
        List.SuspendLayout()
        ' Snapshot the children first: disposing a control also removes it from its parent, which
        ' would change Controls while it is being enumerated.
        For Each C As Control In List.Controls.Cast(Of Control).ToList()
            ' Dispose rather than just clear, so the old rows and their handlers and labels are
            ' released. Their size labels become IsDisposed, which StartFolderSize skips.
            C.Dispose()
        Next

        Dim Folders = If(Setting Is Nothing, Nothing, Setting.ListOfFolder)
        If Folders Is Nothing OrElse Folders.Count = 0 Then
            'friendly empty state, centred across the whole card
            Dim lblEmpty As Label = NewLabel(
                "No folders yet." & Environment.NewLine & "Add the folders you want to protect.", "muted", 9.75, "")
            lblEmpty.TextAlign = ContentAlignment.MiddleCenter
            lblEmpty.AutoEllipsis = False
            lblEmpty.Dock = DockStyle.Fill
            List.Controls.Add(lblEmpty)
        Else
            Dim IsFirst As Boolean = True
            'Dock-Top children are laid out back to front, so push each new row
            'to the front to keep the list order.
            For Each Item In Folders
                Dim Row As Control = NewFolderRow(Item, IsFirst)
                IsFirst = False
                List.Controls.Add(Row)
                ' Docking lays out top-docked children from the back of the z-order, so bringing
                ' each new row to the front keeps the first folder at the top.
                Row.BringToFront()
            Next
        End If

        List.ResumeLayout(True)
        List.Invalidate(True)
    End Sub

    'build one folder row: a folder glyph, the folder name, path, size and a
    'remove button. Every child is bound to this row's own folder through
    'build-time lambdas.
    Private Function NewFolderRow(ByVal F As ClsFolder, ByVal IsFirst As Boolean) As Control
        Dim Row As New ListRow With {
                .Dock = DockStyle.Top,
                .Height = 52,
                .TopLine = Not IsFirst
            }

        Dim Glyph As New IconBox With {.Glyph = "folder", .Role = "accent", .Size = New Size(34, 34), .Location = New Point(0, 9)}

        Dim DisplayName = If(String.IsNullOrWhiteSpace(F.Folder), GetBackupName(F.Path), F.Folder)
        Dim lblName As Label = NewLabel(DisplayName, Nothing, 9.75, "semibold")
        Dim lblPath As Label = NewLabel(F.Path, "muted", 8.25, "")
        Dim lblSize As Label = NewLabel(FolderSizeText(F.Path), FolderSizeRole(F.Path), 9, "")
        lblSize.TextAlign = ContentAlignment.MiddleRight

        'Icon-only remove button.
        Dim RemoveBtn As New IconBox With {.Glyph = "cross", .Role = "muted", .Size = New Size(28, 28), .GlyphScale = 0.5F, .Cursor = Cursors.Hand}
        AddHandler RemoveBtn.Click, Sub()
                                         ' The lambda captures this row's own ClsFolder instance,
                                         ' which RemoveFolder removes by reference.
                                         RemoveFolder(F)
                                     End Sub

        Dim OpenFolder As System.EventHandler = Sub()
                                                    OpenInExplorer(F.Path)
                                                End Sub

        'shortcut: double-click the row, its name or its path to open the folder.
        AddHandler Row.DoubleClick, OpenFolder
        AddHandler lblName.DoubleClick, OpenFolder
        AddHandler lblPath.DoubleClick, OpenFolder

        Row.Controls.AddRange({Glyph, lblName, lblPath, lblSize, RemoveBtn})
        AddHandler Row.Resize, Sub()
                                   LayoutColumns(Row, {lblSize, RemoveBtn}, 6, 2, {RemoveBtn})
                               End Sub

        'register this row's size label so StartFolderSize can update it in place
        'when the size arrives.
        If Not SizeLabels.ContainsKey(F.Path) Then SizeLabels(F.Path) = New List(Of Label)
        SizeLabels(F.Path).Add(lblSize)

        Return Row
    End Function

    'drop a folder from the backup list (source only; never touches the files).
    Private Sub RemoveFolder(ByVal F As ClsFolder)
        Dim DisplayName As String = If(String.IsNullOrWhiteSpace(F.Folder), F.Path, F.Folder)
        If MessageBox.Show(
                      "Remove """ & DisplayName & """ from the backup list?" & Environment.NewLine &
                                        "Your files are not deleted — they just won't be backed up anymore.",
                      "Remove folder",
                      MessageBoxButtons.YesNo,
                      MessageBoxIcon.Question) = DialogResult.No Then Return

        ' List.Remove matches by reference, so F must be the instance stored in ListOfFolder, as
        ' captured in NewFolderRow.
        Setting.ListOfFolder.Remove(F)
        'Persist before remaking the lists so the lists reflect the saved state.
        Try
            Write()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Remove folder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        'Remake the lists via a full rebind so every row is rebuilt from the
        'current Setting, using BeginInvoke to avoid re-entering while still inside the row's click handler.
        BeginInvoke(New Action(AddressOf LoadSettings))
    End Sub

    'open a folder in Explorer (shortcut on a folder row).
    Private Shared Sub OpenInExplorer(ByVal FolderPath As String)
        Try
            ' The path is quoted so a folder with spaces reaches Explorer as one argument. A
            ' missing folder or a failed start is ignored.
            If IO.Directory.Exists(FolderPath) Then Process.Start("explorer.exe", """" & FolderPath & """")
        Catch
        End Try
    End Sub

    'human readable folder size for a folder row. Shared by both the
    'dashboard list and the Folders card.
    Private Function FolderSizeText(ByVal FolderPath As String) As String
        Dim Bytes As Long
        ' "…" means the size is still unknown or being looked up.
        If Not FolderSizes.TryGetValue(FolderPath, Bytes) Then Return "…"
        If Bytes < 0 Then Return "Not found"
        Return FormatBytes(Bytes)
    End Function

    'theme role for the size figure: a warning when the folder could not
    'be read; the muted role for a readable size or a pending one.
    Private Function FolderSizeRole(ByVal FolderPath As String) As String
        Dim Bytes As Long
        If Not FolderSizes.TryGetValue(FolderPath, Bytes) OrElse Bytes >= 0 Then Return "muted"
        Return "warn"
    End Function

    'compact byte formatter (binary units) shared by the folder and
    'destination size readouts.
    Private Shared Function FormatBytes(ByVal Bytes As Long) As String
        ' Division here is floating point in VB. For example, 1,610,612,736 bytes gives "1.5 GB",
        ' and 2,500 bytes (2.44 KB) gives "2 KB".
        If Bytes >= 1073741824L Then Return (Bytes / 1024 / 1024 / 1024).ToString("0.0") & " GB"
        If Bytes >= 1048576L Then Return (Bytes / 1024 / 1024).ToString("0") & " MB"
        If Bytes >= 1024L Then Return (Bytes / 1024).ToString("0") & " KB"
        Return Bytes & " B"
    End Function

    'size lookup for one folder path, run off the UI thread.
    'FolderSizePending keeps a second lookup from starting while the first is
    'in flight. GetFolderSizeBytes runs on the worker and must not touch
    'Controls; the result is handed back to the UI thread through UiInvoke.
    Private Sub StartFolderSize(ByVal FolderPath As String)
        ' Blank paths never get a lookup, so such a row keeps showing "…". A path that already has
        ' a stored size is not looked up again; the key is the exact path string, not SamePath.
        If String.IsNullOrWhiteSpace(FolderPath) OrElse FolderSizes.ContainsKey(FolderPath) OrElse FolderSizePending.Contains(FolderPath) Then Return

        ' FolderSizePending, FolderSizes and SizeLabels are only read or written on the UI thread
        ' (here and inside UiInvoke), so they need no locking.
        FolderSizePending.Add(FolderPath)
        Task.Run(Function() GetFolderSizeBytes(FolderPath)).ContinueWith(
                    Sub(t)
                        'the continuation runs on a worker thread; update the
                        'size store and the labels on the UI thread.
                        UiInvoke(Sub()
                                     FolderSizePending.Remove(FolderPath)
                                     ' A negative value is shown as "Not found" with the warn role
                                     ' by FolderSizeText and FolderSizeRole.
                                     FolderSizes(FolderPath) = t.Result

                                     Dim RowLabels As List(Of Label) = Nothing
                                     ' The rows may have been rebuilt or dropped while the lookup
                                     ' ran; the stored size is still used by the next rebuild.
                                     If Not SizeLabels.TryGetValue(FolderPath, RowLabels) Then Return
                                     For Each L As Label In RowLabels
                                         'Skip disposed labels so a stale (rebuilt) row is never touched
                                         If L Is Nothing OrElse L.IsDisposed Then Continue For
                                         L.Text = FolderSizeText(FolderPath)
                                         Dim Role As String = FolderSizeRole(FolderPath)
                                         L.Tag = Role
                                         L.ForeColor = UiTheme.Current.Role(Role)
                                     Next
                                 End Sub)
                    End Sub)
    End Sub

    'run work-off-thread result delivery on the UI thread, shielded against a
    'disposed/gone form; background callbacks use this instead of duplicating
    'the IsHandleCreated/IsDisposed/BeginInvoke/Try guard.
    Private Sub UiInvoke(ByVal Work As System.Action)
        Try
            ' BeginInvoke can still throw if the handle is destroyed between the check and the
            ' call; the work is then dropped silently.
            If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(Work)
        Catch
        End Try
    End Sub

    'build the dashboard's live "Where backups are saved" card: one row per
    'destination (main, extra, cloud) showing the path and its current state.
    'The rows are filled in by RefreshDestinations.
    Private Function BuildDestCard() As Control
        Dim Card As New RoundPanel()
        Dim lblTitle As Label = NewLabel("Where backups are saved", Nothing, 10.5, "semibold")

        Dim Host As New Panel()
        DestFooter = NewLabel("", "muted", 8.5, "")

        ' The order (main, USB, cloud) must match the Paths array in RefreshDestinations and
        ' CheckDestination: index i of DestPathLabels and DestStateLabels is the same destination
        ' there.
        Dim Dests = {Tuple.Create("disk", "Main backup"),
                         Tuple.Create("usb", "Extra copy (USB)"),
                         Tuple.Create("cloud", "Cloud folder")}
        For i As Integer = 0 To Dests.Length - 1
            Dim Row As New ListRow With {
                    .Dock = DockStyle.Top,
                    .Height = 50,
                    .TopLine = i > 0,
                    .Cursor = Cursors.Hand
                }
            Dim Glyph As New IconBox With {.Glyph = Dests(i).Item1, .Role = "accent", .Size = New Size(34, 34), .Location = New Point(0, 8)}
            Dim lblName As Label = NewLabel(Dests(i).Item2, Nothing, 9.75, "semibold")
            Dim lblPath As Label = NewLabel("", "muted", 8.25, "")
            Dim lblState As Label = NewLabel("", "muted", 9, "semibold")
            lblState.TextAlign = ContentAlignment.MiddleRight

            ' These arrays are filled here; RefreshDestinations treats a missing first label as
            ' "card not built yet".
            DestPathLabels(i) = lblPath
            DestStateLabels(i) = lblState

            'click anywhere on a destination row -> jump to Settings to change it
            For Each child As Control In New Control() {Row, lblName, lblPath, lblState}
                AddHandler child.Click, AddressOf ShowSettings
                child.Cursor = Cursors.Hand
            Next

            Row.Controls.AddRange({Glyph, lblName, lblPath, lblState})
            AddHandler Row.Resize, Sub()
                                       LayoutColumns(Row, {lblState}, 6, 2, {lblState})
                                   End Sub
            Host.Controls.Add(Row)
            Row.BringToFront()
        Next

        Card.Controls.AddRange({lblTitle, Host, DestFooter})
        AddHandler Card.Resize, Sub()
                                    LayoutCard(Card)
                                End Sub
        Return Card
    End Function

    'check each destination's reachability off the UI thread: UNC shares can hang
    'for a long time when a network path is unavailable. The work runs in Task.Run
    'and the result is handed back to the UI thread through UiInvoke.
    'DestChecking keeps checks from piling up when they are slower than the refreshes.
    'If a destination path changes while a check is in flight, the in-flight result
    'is discarded and a fresh check is queued.
    Private Sub RefreshDestinations()
        'skip while Setting isn't ready yet or the card hasn't been built
        If Setting Is Nothing OrElse DestPathLabels(0) Is Nothing Then Return

        ' The paths are captured now; the worker and the outdated-result test both compare against
        ' this snapshot, not against live Setting values.
        Dim Paths = {Setting.FolderBackup, Setting.FolderBackup2, Setting.CloudFolderPath}
        For i As Integer = 0 To 2
            If String.IsNullOrWhiteSpace(Paths(i)) Then
                DestPathLabels(i).Text = If(i = 0, "Not chosen yet — click to open Settings", "Optional — not set")
                SetDestState(i, If(i = 0, "warn", "muted"), If(i = 0, "Required", "Not set"))
            Else
                DestPathLabels(i).Text = Paths(i)
                'Only show "Checking…" when this row's path changed, so repeated refreshes
                'don't flicker it while the path stays the same.
                If Not String.Equals(DestShownPath(i), Paths(i), StringComparison.OrdinalIgnoreCase) Then
                    SetDestState(i, "muted", "Checking…")
                End If
            End If
            ' Empty rows are recorded too, so clearing a path while a check runs also marks that
            ' result outdated.
            DestShownPath(i) = Paths(i)
        Next
        ' KeepDays of 0 or less means cleanup is off.
        DestFooter.Text = If(Setting.KeepDays > 0,
                                 "Backups older than " & Setting.KeepDays & " days are removed automatically.",
                                 "Old backups are kept (automatic cleanup is off).")

        'free-space/reachability check, one at a time and off the UI thread,
        'so slow network shares cannot queue up overlapping checks.
        If DestChecking Then
            DestPending = True
            Return
        End If
        DestChecking = True

        Task.Run(Function()
                     Return {CheckDestination(Paths(0)), CheckDestination(Paths(1)), CheckDestination(Paths(2))}
                 End Function).ContinueWith(
                    Sub(t)
                        ' Cleared before UiInvoke, so a form that closed mid-check does not leave
                        ' the flag stuck.
                        DestChecking = False
                        Dim Rows As Tuple(Of String, String)() = t.Result

                        'push the result back to the UI thread; a form that closed while
                        'a remote check was hung is shielded by UiInvoke.
                        UiInvoke(Sub()
                                         Dim Outdated As Boolean = False
                                         For i As Integer = 0 To 2
                                             'the path changed while the check ran: this result is outdated
                                             If Not String.Equals(DestShownPath(i), Paths(i), StringComparison.OrdinalIgnoreCase) Then
                                                 ' Only the changed rows are skipped; the unchanged
                                                 ' rows still take their result.
                                                 Outdated = True
                                                 Continue For
                                             End If
                                             SetDestState(i, Rows(i).Item1, Rows(i).Item2)
                                         Next
                                         'check again when a refresh was requested meanwhile or a result was outdated
                                         If DestPending OrElse Outdated Then
                                             DestPending = False
                                             ' This re-runs with fresh paths and shows "Checking…"
                                             ' only on the rows whose path changed.
                                             RefreshDestinations()
                                         End If
                                     End Sub)
                    End Sub)
    End Sub

    'apply a destination state to its row. "ok"/"warn"/"err" get the marker
    'glyph; "muted" stays plain text.
    Private Sub SetDestState(ByVal Index As Integer, ByVal Role As String, ByVal Text As String)
        Dim L As Label = DestStateLabels(Index)
        ' Roles other than these four are shown as plain text with no marker.
        L.Text = If(Role = "ok" OrElse Role = "warn" OrElse Role = "err", ChrW(&H25CF) & "  " & Text, Text)
        L.Tag = Role           'remember the role of the state text
        L.ForeColor = UiTheme.Current.Role(Role)
    End Sub

    'check one destination path state: free space for a local or mapped drive, a quick reach
    'test for a network share (the share is used as the operator provided it).
    'Returns the marker role + short summary text.
    Private Shared Function CheckDestination(ByVal FolderPath As String) As Tuple(Of String, String)
        If String.IsNullOrWhiteSpace(FolderPath) Then Return Tuple.Create("muted", "Not set")

        Try
            ' A missing folder and an unplugged drive both show as "Not connected"; exceptions
            ' from any step show as "Not reachable".
            If Not IO.Directory.Exists(FolderPath) Then Return Tuple.Create("warn", "Not connected")
            Dim Root = IO.Path.GetPathRoot(IO.Path.GetFullPath(FolderPath))
            ' UNC shares get only the Exists test above; DriveInfo is not used for them, so no
            ' free space is shown.
            If Root.StartsWith("\\") Then Return Tuple.Create("ok", "Ready")
            Dim Free As Long = New IO.DriveInfo(Root).AvailableFreeSpace
            ' The warning threshold is 2 GB (2,147,483,648 bytes). For example, 1.5 GB free shows
            ' "Low space: 1.5 GB".
            If Free < 2L * 1024 * 1024 * 1024 Then Return Tuple.Create("warn", "Low space: " & FormatBytes(Free))
            Return Tuple.Create("ok", FormatBytes(Free) & " free")
        Catch
            Return Tuple.Create("warn", "Not reachable")
        End Try
    End Function

    'the dashboard's "Recent backups" card: a short list of the latest runs
    'filled in by RefreshRecent from HistoryRows.
    Private Function BuildRecentCard() As Control
        Dim Card As New RoundPanel()
        Dim lblTitle As Label = NewLabel("Recent backups", Nothing, 10.5, "semibold")
        Dim lnkHistory As Label = NewLabel("See full history  →", "link", 9, "")
        lnkHistory.TextAlign = ContentAlignment.MiddleRight
        lnkHistory.Cursor = Cursors.Hand
        AddHandler lnkHistory.Click, AddressOf ShowHistory

        RecentList = New Panel()

        Card.Controls.AddRange({lblTitle, lnkHistory, RecentList})
        AddHandler Card.Resize, Sub()
                                    LayoutCard(Card)
                                End Sub

        Return Card
    End Function

    'rebuild the recent-backups rows from HistoryRows.
    Private Sub RefreshRecent()
        If RecentList Is Nothing Then Return

        RecentList.SuspendLayout()
        For Each C As Control In RecentList.Controls.Cast(Of Control).ToList()
            C.Dispose()
        Next

        If HistoryRows.Count = 0 Then
            Dim lblEmpty As Label = NewLabel("No backups yet — press Back up now to make the first one.", "muted", 9.75, "")
            lblEmpty.Dock = DockStyle.Fill
            lblEmpty.TextAlign = ContentAlignment.MiddleCenter
            RecentList.Controls.Add(lblEmpty)
        Else
            Dim IsFirst As Boolean = True
            'Top-docked children are processed back to front for layout, so
            'push each new row to the front to keep the list order.
            For Each H In HistoryRows.Take(3)
                Dim Row As New ListRow With {
                        .Dock = DockStyle.Top,
                        .Height = 38,
                        .TopLine = Not IsFirst,
                        .Cursor = Cursors.Hand
                    }
                IsFirst = False

                ' Any result other than SUCCESS or PARTIAL, including an unknown one, gets the
                ' error role.
                Dim ResultRole As String = If(H.Result = "SUCCESS", "ok", If(H.Result = "PARTIAL", "warn", "err"))
                Dim ResultBadge As New Pill With {.Text = H.Result, .Role = ResultRole, .Size = New Size(80, 22), .Location = New Point(0, 8)}
                Dim lblTime As Label = NewLabel(FriendlyTime(H.Start), Nothing, 9.75, "semibold")
                Dim Detail As String = RunSummary(H)
                If H.Result <> "SUCCESS" Then
                    Dim Problem = FirstProblem(H)
                    ' Prefer the first recorded problem. Without one, FAILED reads "Backup failed"
                    ' and other results show the error count.
                    Detail = If(Problem <> "", Problem, If(H.Result = "FAILED", "Backup failed", H.Errors & " problem(s)"))
                End If
                Dim lblDetail As Label = NewLabel(Detail, "muted", 9, "")
                Dim lblDur As Label = NewLabel(H.DurationText, "muted", 9, "")
                lblDur.TextAlign = ContentAlignment.MiddleRight

                'click a recent row -> open the history
                For Each child As Control In New Control() {Row, ResultBadge, lblTime, lblDetail, lblDur}
                    AddHandler child.Click, AddressOf OpenHistory
                Next

                Row.Controls.AddRange({ResultBadge, lblTime, lblDetail, lblDur})
                AddHandler Row.Resize, Sub()
                                           LayoutColumns(Row, {ResultBadge, lblDur}, 6, 2, {lblDur})
                                       End Sub
                RecentList.Controls.Add(Row)
                Row.BringToFront()
            Next
        End If

        RecentList.ResumeLayout(True)
        RecentList.Invalidate(True)
    End Sub

    'Folders page content: the "Folders to back up" card filling the page.
    Private Function BuildFoldersPage() As Control
        Dim Body As Panel = Nothing
        Dim Page As Panel = NewPage("What to back up", "These folders are copied into every backup. Removing a folder here never deletes your files.", Body)

        Dim Card As Control = BuildFoldersCard(PageFolderList, PageFolderCount, "Folders")
        Card.Dock = DockStyle.Fill
        Body.Controls.Add(Card)

        Return Page
    End Function

    'history page content: the run grid up top, the selected run's details below.
    'Built from the shared controls (GridControlHistory / MemoHistoryDetails).
    Private Function BuildHistoryPage() As Control
        Dim Body As Panel = Nothing
        Dim Page As Panel = NewPage("History", "Every backup — automatic or manual — with its result. Select one to see exactly what happened.", Body)

        Dim Card As New RoundPanel() With {.Dock = DockStyle.Fill, .Padding = New Padding(12)}
        ' Setting Parent moves the shared designer controls into this card, so they live only here
        ' afterwards.
        MemoHistoryDetails.Parent = Card
        MemoHistoryDetails.Dock = DockStyle.Fill
        Dim Gap As Panel = New Panel() With {.Dock = DockStyle.Top, .Height = 10}
        Card.Controls.Add(Gap)
        GridControlHistory.Parent = Card
        GridControlHistory.Dock = DockStyle.Top
        GridControlHistory.Height = 250
        ' Docking is laid out from the back of the z-order: the grid (added last) docks at the
        ' top, the 10px gap sits below it, and the memo, brought to the front, fills what is left.
        MemoHistoryDetails.BringToFront()

        Body.Controls.Add(Card)
        Return Page
    End Function

    'SQL page content: a scrollable page with the "Microsoft SQL Server" card
    Private Function BuildSqlPage() As Control
        Dim Body As Panel = Nothing
        Dim Page As Panel = NewPage("SQL Server", "Optional: also back up SQL Server databases. Leave it off if you don't use SQL Server.", Body)

        Dim Scroll As New XtraScrollableControl() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Body.Controls.Add(Scroll)

        Dim Host As New RoundPanel() With {.Location = New Point(0, 0)}

        Label3.Text = "Server name / IP"
        Label4.Text = "User (leave empty to use your Windows login)"
        Label5.Text = "Password"
        Label11.Text = "Backup path (a folder on the SQL Server computer)"
        SimpleButton3.Text = "Save"
        SimpleButton3.ImageOptions.Image = Nothing
        SimpleButton3.ImageOptions.SvgImage = Nothing

        For Each C As Control In New Control() {ToggleSwitchSQL, Label3, TextEditServer, Label4, TextEditUser, Label5, TextEditPassword, Label11, ButtonEditSERVERPATH, SimpleButton3}
            C.Parent = Host
            C.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            RestyleLegacy(C)
        Next

        'guards against a re-entrant layout
        Dim Laying As Boolean = False
        Dim Relayout As System.Action = Sub()
                                            'skip while a layout is in flight
                                            If Laying Then Return
                                            Laying = True
                                            Try
                                                ' The scrollbar width is reserved even before a
                                                ' scrollbar appears, with a 360 minimum. For
                                                ' example, an 800px wide Scroll with a 17px bar
                                                ' gives W = 723 and a card 763 wide.
                                                Dim W = Scroll.Width - SystemInformation.VerticalScrollBarWidth - 60
                                                If W < 360 Then W = 360

                                                'stack the dependent fields under the switch
                                                Dim y As Integer = If(ToggleSwitchSQL.Visible, 58, 20)
                                                y = PlaceField(Label3, TextEditServer, 20, y, W)
                                                y = PlaceField(Label4, TextEditUser, 20, y, W)
                                                y = PlaceField(Label5, TextEditPassword, 20, y, W)
                                                y = PlaceField(Label11, ButtonEditSERVERPATH, 20, y, W)
                                                SimpleButton3.SetBounds(20, y, 110, 30)

                                                ' Height is the button's 30 plus a 30 bottom margin
                                                ' below it.
                                                Host.SetBounds(0, 0, W + 40, y + 30 + 30)
                                            Finally
                                                Laying = False
                                            End Try
                                        End Sub
        AddHandler Scroll.Resize, Sub()
                                      Relayout()
                                  End Sub

        Scroll.Controls.Add(Host)
        Relayout()

        Return Page
    End Function

    'place a caption + editor field and return the y of the next one. A caption
    'is a label printed ABOVE its editor (the app's convention; the legacy
    'labels on these pages are reused as such captions).
    Private Shared Function PlaceField(ByVal Caption As Control, ByVal Editor As Control, ByVal X As Integer, ByVal Y As Integer, ByVal W As Integer) As Integer
        Caption.SetBounds(X, Y, W, 22)
        Editor.SetBounds(X, Y + 24, W, Editor.Height)
        ' Caption is 22 high with a 2px gap, then the editor, then 12 before the next field. For
        ' example, Y = 58 with a 20px editor places the editor at 82 and returns 114.
        Return Y + 24 + Editor.Height + 12
    End Function

    'Settings page content: the card holds the real backup/schedule/cleanup controls,
    'relocated here from the designer containers (same one-shared-control approach as the history page).
    Private Function BuildSettingsPage() As Control
        Dim Body As Panel = Nothing
        Dim Page As Panel = NewPage("Settings", "Where backups are saved, how often they run, and how long they are kept.", Body)

        Dim Scroll As New XtraScrollableControl() With {.Dock = DockStyle.Fill, .AutoScroll = True}
        Body.Controls.Add(Scroll)

        Dim Host As New RoundPanel() With {.Location = New Point(0, 0)}

        'Caption the designer's labels as captions printed ABOVE their editors.
        LblBackupFolder.Text = "Main backup folder"
        Label10.Text = "Extra copy — USB drive or another disk (optional)"
        Label12.Text = "Cloud folder — OneDrive, Google Drive, Dropbox (optional)"
        LabelKeepDays.Text = "Keep backups for (days):"
        LabelKeepDaysHint.Text = "Older backups are deleted automatically. 0 = keep everything."
        LabelKeepDaysHint.Tag = "muted"
        Dim H1 As Label = NewLabel("Where backups are saved", Nothing, 10.5, "semibold")
        Dim H2 As Label = NewLabel("When to back up", Nothing, 10.5, "semibold")
        Dim H3 As Label = NewLabel("Cleanup", Nothing, 10.5, "semibold")
        Dim H4 As Label = NewLabel("Startup and options", Nothing, 10.5, "semibold")

        'Extra developer option, added in code (not a designer control): a plain
        'CheckEdit handled by ToggleSkipDevFolder.
        ChkSkipDevFolders = New CheckEdit()
        ChkSkipDevFolders.Properties.Caption = "Skip Visual Studio build folders (bin, obj, .vs, packages) — for developers"
        AddHandler ChkSkipDevFolders.CheckedChanged, Sub()
                                                         ToggleSkipDevFolder()
                                                     End Sub

        For Each C As Control In New Control() {LblBackupFolder, BtnBackupFolder, Label10, BtnBackupFolder2, Label12, CloudFolderPath,
                                  ToggleSwitch2, Label2, TimeEditEveryTime, LabelKeepDays, SpinEditKeepDays, LabelKeepDaysHint,
                                  CheckStartWithWindows, ChkSkipDevFolders}
            C.Parent = Host
            C.Anchor = AnchorStyles.Top Or AnchorStyles.Left
            RestyleLegacy(C)
        Next

        ' Set after the RestyleLegacy loop so this font is the one left in place.
        LabelKeepDaysHint.Font = Gfx.UiFont(9, "")

        Host.Controls.AddRange({H1, H2, H3, H4})

        'guards against a re-entrant layout
        Dim Laying As Boolean = False
        Dim Relayout As System.Action = Sub()
                                            'skip while a layout is in flight
                                            If Laying Then Return
                                            Laying = True
                                            Try
                                                Dim W = Scroll.Width - SystemInformation.VerticalScrollBarWidth - 60
                                                If W < 360 Then W = 360

                                                'stack the destination fields under the heading
                                                Dim Y As Integer = 50
                                                ' Each heading sits 30px above the first field of
                                                ' its section.
                                                H1.SetBounds(20, Y - 30, W, 24)
                                                Y = PlaceField(LblBackupFolder, BtnBackupFolder, 20, Y, W)
                                                Y = PlaceField(Label10, BtnBackupFolder2, 20, Y, W)
                                                Y = PlaceField(Label12, CloudFolderPath, 20, Y, W)
                                                ToggleSwitch2.SetBounds(20, Y, 260, 34)

                                                H2.SetBounds(20, Y + 46, W, 24)
                                                ' 80 = 46 to the heading + 24 heading height + 10
                                                ' gap. The later sections step the same way, with
                                                ' 104 and 98 making room for their own fields.
                                                Y += 80
                                                Label2.SetBounds(20, Y, 160, 22)
                                                TimeEditEveryTime.SetBounds(20, Y + 24, 160, 30)

                                                H3.SetBounds(20, Y + 70, W, 24)
                                                Y += 104
                                                LabelKeepDays.SetBounds(20, Y, 220, 22)
                                                SpinEditKeepDays.SetBounds(20, Y + 24, 160, 30)
                                                LabelKeepDaysHint.SetBounds(190, Y + 28, W - 190, 22)

                                                H4.SetBounds(20, Y + 64, W, 24)
                                                Y += 98
                                                CheckStartWithWindows.SetBounds(20, Y, W, 24)
                                                ChkSkipDevFolders.SetBounds(20, Y + 34, W, 24)

                                                'size the card to its content
                                                Host.SetBounds(0, 0, W + 40, Y + 62)
                                            Finally
                                                Laying = False
                                            End Try
                                        End Sub
        AddHandler Scroll.Resize, Sub()
                                      Relayout()
                                  End Sub

        Scroll.Controls.Add(Host)
        Relayout()

        Return Page
    End Function

    'start the setup wizard: hide the workspace and show the full-screen
    'wizard panel at its first step
    Public Sub ShowSetupWizard()
        ' Built only once; later calls reuse the same panel.
        If WizardPanel Is Nothing Then BuildSetupWizard()
        ' Reset before ShowWizStep so every call starts at the first step, even if the wizard was
        ' left part way.
        WizStep = 0
        ShowWizStep()
        NavPanel.Visible = False
        ContentHost.Visible = False
        WizardPanel.Visible = True
        WizardPanel.BringToFront()
        ' Colours are applied on every show, so a theme change since the last show is picked up.
        WizardPanel.BackColor = UiTheme.Current.Bg
        ApplyColors(WizardPanel)
        ' Opening the wizard while the window is hidden in the tray brings the window up first.
        If Not Visible Then ShowFromTray()
    End Sub

    'close the wizard and show the workspace again
    Private Sub HideSetupWizard()
        ' NavPanel and ContentHost must already exist here; only WizardPanel may be missing.
        If WizardPanel IsNot Nothing Then WizardPanel.Visible = False
        NavPanel.Visible = True
        ContentHost.Visible = True
    End Sub

End Class
