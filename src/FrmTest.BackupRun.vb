' Runs one backup job end to end. It checks the destination and copies the source folders into a
' temporary work folder inside it. When SQL is on, it has SQL Server write .bak files and copies
' them in too. It then zips the work folder through a staged ".partial" file, copies the zip to
' the secondary and cloud folders, and prunes old items. CurrentSummary and ExcludedDirs are
' shared across the helpers, and the completion handler reads the returned ClsBackupSummary from
' e.Result to record timing and notify. Progress runs from copying (0 to 45 or 80) through
' databases (45 to 80), compressing (80), copies (90) and retention (97) to 100.
Imports System.IO
Imports System.IO.Compression
Imports System.Data.SqlClient
Partial Public Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Try
            ' Summary is Nothing when the worker threw or its result is not a ClsBackupSummary,
            ' and both cases take the failure branch below.
            Dim Summary As ClsBackupSummary = If(e.Error Is Nothing, TryCast(e.Result, ClsBackupSummary), Nothing)

            If Summary IsNot Nothing AndAlso Summary.Success Then
                LastFailedAttempt = DateTime.MinValue
                MDL.Setting.LastBackupTime = DateTime.Now
                Try
                    ' A failure to save the settings is only logged, so the success notification
                    ' is still shown.
                    MDL.Write()
                Catch ex As Exception
                    LogBackupActivity("Could not save last backup time : " & ex.Message, True)
                End Try
                ' A run can succeed with errors, for example a missing source folder, and then a
                ' warning is shown instead of the info message.
                If Summary.ErrorsCount = 0 Then
                    ShowNotify("GarroTix Backup", "Backup completed successfully.", ToolTipIcon.Info)
                Else
                    ShowNotify("GarroTix Backup", "Backup completed with " & Summary.ErrorsCount & " problem(s). Open the app to see what was not backed up.", ToolTipIcon.Warning)
                End If
            Else
                LastFailedAttempt = DateTime.Now
                Dim Reason As String
                ' The reason is chosen in order: a worker exception message first, then the
                ' summary's FailureReason passed through FriendlyMessage, then a generic text.
                If e.Error IsNot Nothing Then
                    Reason = e.Error.Message
                ElseIf Summary IsNot Nothing AndAlso Summary.FailureReason <> "" Then
                    Reason = FriendlyMessage(Summary.FailureReason)
                Else
                    Reason = "The backup could not be completed."
                End If
                ' The next try is the failure time plus RetryDelay, e.g. a failure at 14:10 with the
                ' 15-minute delay shows 14:25.
                Dim NextTry As String = LastFailedAttempt.Add(RetryDelay).ToString("HH:mm")
                LogBackupActivity("Next automatic retry at " & NextTry, False)
                ShowNotify("Backup failed", Reason & Environment.NewLine &
                           "Next try at " & NextTry & ".", ToolTipIcon.Warning)
            End If

        Catch ex As Exception
            LogBackupActivity("Backup completion error : " & ex.Message, True)
        Finally
            ' These resets run on every path, including when building the notification throws, so
            ' the button and flag never stay in the running state.
            BackupRunning = False
            SetBackupButton(False, 0)
            FolderSizes.Clear()
            RefreshHistory()
        End Try
    End Sub

    Private Function PerformBackup(ByVal Job As BackupJob) As ClsBackupSummary
        ' CurrentSummary exposes this summary to helpers that take no summary argument, such as
        ' CountError and the skipped-file tally in CopyDirectoryWithProgress.
        Dim Summary As New ClsBackupSummary With {.StartTime = DateTime.Now}
        CurrentSummary = Summary
        ' WorkFolder stays Nothing until the checks pass, so the Finally block only deletes a
        ' folder that this run named.
        Dim WorkFolder As String = Nothing

        Try
            LogBackupActivity("========== Backup Started ==========", False)

            ' Each validation failure throws into the Catch below, which stores the message as
            ' FailureReason for the completion handler.
            If String.IsNullOrWhiteSpace(Job.FolderBackup) Then
                Throw New InvalidOperationException("Backup folder not configured")
            End If
            ' A relative path would resolve against the process's current directory, so only
            ' rooted paths are accepted.
            If Not Path.IsPathRooted(Job.FolderBackup) Then
                Throw New InvalidOperationException("The backup folder must be a full path (for example D:\Backups).")
            End If

            If Not Job.HasWork Then
                Throw New InvalidOperationException("Nothing to back up — add a folder first.")
            End If

            Directory.CreateDirectory(Job.FolderBackup)
            ' Removes "Backup.*.tmp" folders and "Backup.*.zip.partial" files left behind by
            ' earlier interrupted runs before this run creates its own.
            CleanupLeftovers(Job.FolderBackup)

            ' The stamp has minute resolution, so two runs in the same minute would share a name.
            ' UniqueFilePath then turns "Backup.<stamp>.zip" into "Backup.<stamp>_2.zip".
            Dim BackupStamp As String = Summary.StartTime.ToString("yyyy-MM-dd_HHmm", Inv)
            Dim ZipPath As String = UniqueFilePath(Path.Combine(Job.FolderBackup, "Backup." & BackupStamp & ".zip"))
            ' The work folder is named after the chosen zip, so it is unique per run and matches
            ' the "Backup.*.tmp" pattern that CleanupLeftovers removes.
            WorkFolder = Path.Combine(Job.FolderBackup, Path.GetFileNameWithoutExtension(ZipPath) & ".tmp")
            Directory.CreateDirectory(WorkFolder)

            CopySources(Job, WorkFolder, Summary)

            If Job.SQL Then
                BackupDatabases(Job, WorkFolder, BackupStamp, Summary)
            End If

            ' Partial failures are tolerated, but a run that copied no folder and no database is
            ' treated as a failure instead of producing an empty zip.
            If Summary.FoldersCopied + Summary.DatabasesBackedUp = 0 Then
                Throw New InvalidOperationException("Nothing was backed up — none of the folders or databases could be read.")
            End If

            SetProgress(80, "Compressing...")
            LogBackupActivity("Creating ZIP file", False)
            CreateZipSafely(WorkFolder, ZipPath)
            ' Bytes divided by 1048576 (1024 × 1024) give megabytes. For example, 52428800 bytes
            ' gives 50.0.
            Summary.ZipSizeMB = New FileInfo(ZipPath).Length / 1048576.0
            LogBackupActivity("ZIP created : " & ZipPath, False)

            SetProgress(90, "Copying to other locations...")
            ' Problems copying to these locations only add to ErrorsCount. The run still succeeds,
            ' because the main zip already exists.
            CopyZipTo(Job.FolderBackup2, "Secondary backup folder", ZipPath, Job)
            CopyZipTo(Job.CloudFolderPath, "Cloud folder", ZipPath, Job)

            Summary.Success = True

            ' Retention runs only after a clean run, so a backup with problems never causes older,
            ' complete backups to be deleted.
            If Summary.ErrorsCount = 0 Then
                SetProgress(97, "Cleaning old backups...")
                ApplyRetention(Job)
            Else
                LogBackupActivity("Retention skipped : this backup had problems, older backups are kept.", False)
            End If

            SetProgress(100, "Done")

        Catch ex As Exception
            Summary.Success = False
            Summary.FailureReason = ex.Message
            LogBackupActivity("Backup Fatal Error : " & ex.Message, True)
        Finally
            ' The work folder is removed on both success and failure. If deletion fails,
            ' CleanupLeftovers removes it on the next run.
            If WorkFolder IsNot Nothing Then
                TryDeleteDirectory(WorkFolder)
            End If
            Summary.EndTime = DateTime.Now
            If Summary.SkippedFiles > 0 Then
                LogBackupActivity(Summary.SkippedFiles & " system/temporary file(s) were not included (normal).", False)
            End If
            ' The finish line is logged as an error whenever ResultText is anything other than
            ' "SUCCESS".
            LogBackupActivity("========== Backup Finished : " & Summary.ResultText & " (errors: " & Summary.ErrorsCount & ") ==========", Summary.ResultText <> "SUCCESS")
            WriteBackupSummary(Summary)
            ' Clearing this makes later CountError calls no-ops instead of changing a finished
            ' summary.
            CurrentSummary = Nothing
        End Try

        Return Summary
    End Function

    ''' <summary>
    ''' Counts an error against the backup in progress. It does nothing when no PerformBackup call
    ''' is active.
    ''' </summary>
    Private Sub CountError()
        If CurrentSummary IsNot Nothing Then
            CurrentSummary.ErrorsCount += 1
        End If
    End Sub

    Private Sub CopySources(ByVal Job As BackupJob, ByVal WorkFolder As String, ByVal Summary As ClsBackupSummary)
        If Job.Folders.Count = 0 Then Return

        LogBackupActivity("Folders count : " & Job.Folders.Count, False)
        SetProgress(0, "Calculating size...")
        ' The destination folders and the work folder are excluded, so a source that contains them
        ' does not copy backups, or the copy in progress, into itself.
        SetExcludedDirs(Job.FolderBackup, Job.FolderBackup2, Job.CloudFolderPath, WorkFolder)

        Dim TotalBytes As Long = 0
        ' The sizing pass only feeds the progress bar, so any error here is ignored and the folder
        ' is handled again in the copy loop.
        For Each folder In Job.Folders
            Try
                If Directory.Exists(folder) AndAlso Not IsExcludedDir(folder) Then
                    TotalBytes += GetDirectorySize(folder, Job.SkipDevFolders)
                End If
            Catch
            End Try
        Next
        ' A floor of 1 keeps the division in ReportProgress from hitting zero when every source is
        ' empty or unreadable.
        If TotalBytes <= 0 Then TotalBytes = 1

        Dim CopiedBytes As Long = 0
        ' Starting at -1 makes the first callback report even when the first percentage is 0.
        Dim LastReportedPercent As Integer = -1
        ' Copying fills progress up to where the next step starts: 45 when databases follow
        ' (they fill 45 to 80), else 80, where compressing starts.
        Dim CopyEnd As Integer = If(Job.SQL, 45, 80)
        ' The lambda captures CopyEnd and LastReportedPercent and only calls SetProgress when the
        ' whole percentage changes, not on every 1 MB chunk.
        Dim ReportProgress As Action(Of Long, Long) =
            Sub(Copied As Long, Total As Long)
                ' Math.Min caps the value at CopyEnd, because files can grow after sizing. For
                ' example, 512 MB of 2048 MB without databases gives 20.
                Dim Percent As Integer = CInt(Math.Min(CopyEnd, (Copied * CopyEnd) \ Total))
                If Percent <> LastReportedPercent Then
                    LastReportedPercent = Percent
                    SetProgress(Percent, "Copying files...")
                End If
            End Sub

        ' Target names are compared case-insensitively. Two sources that map to the same backup
        ' name "Docs" become "Docs" and "Docs (2)", and a third becomes "Docs (3)".
        Dim UsedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each folder In Job.Folders
            Try
                If Not Directory.Exists(folder) Then
                    LogBackupActivity("Folder not found : " & folder, True)
                    Summary.ErrorsCount += 1
                    Continue For
                End If

                If IsExcludedDir(folder) Then
                    LogBackupActivity("Source is a backup destination, skipped : " & folder, True)
                    Summary.ErrorsCount += 1
                    Continue For
                End If

                Dim BaseName As String = MDL.GetBackupName(Path.GetFullPath(folder))
                Dim FolderName As String = BaseName
                Dim Suffix As Integer = 2
                While Not UsedNames.Add(FolderName)
                    FolderName = BaseName & " (" & Suffix & ")"
                    Suffix += 1
                End While

                LogBackupActivity("Copying : " & folder, False)

                ' CopiedBytes is passed ByRef and carries on across folders, so progress climbs
                ' steadily over all sources against the single TotalBytes.
                CopyDirectoryWithProgress(folder, Path.Combine(WorkFolder, FolderName), ReportProgress, TotalBytes, CopiedBytes, Job.SkipDevFolders)

                LogBackupActivity("Completed : " & folder & " -> " & FolderName, False)
                ' A folder counts as copied even if some files inside it failed. Those failures
                ' are added separately through CountError.
                Summary.FoldersCopied += 1
            Catch ex As Exception
                LogBackupActivity("Folder backup error : " & folder & " : " & ex.Message, True)
                Summary.ErrorsCount += 1
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Recursive copy. If the folder cannot be created or listed, one error is counted and the
    ''' whole subtree is skipped, while the remaining siblings continue.
    ''' </summary>
    Private Sub CopyDirectoryWithProgress(ByVal SourceDir As String, ByVal DestDir As String, ByVal OnProgress As Action(Of Long, Long), ByVal TotalBytes As Long, ByRef CopiedBytes As Long, ByVal SkipDevFolders As Boolean)
        Dim Files() As String
        Dim SubDirs() As String
        Try
            Directory.CreateDirectory(DestDir)
            Files = Directory.GetFiles(SourceDir)
            SubDirs = Directory.GetDirectories(SourceDir)
        Catch ex As Exception
            LogBackupActivity("Folder skipped : " & SourceDir & " : " & ex.Message, True)
            CountError()
            Return
        End Try

        For Each FilePath As String In Files
            If ShouldSkipFile(FilePath) Then
                ' Files skipped by the filter are tallied as skipped, not as errors, and are
                ' reported in the final log line.
                If CurrentSummary IsNot Nothing Then CurrentSummary.SkippedFiles += 1
            Else
                Try
                    CopyFileWithProgress(FilePath, Path.Combine(DestDir, Path.GetFileName(FilePath)), OnProgress, TotalBytes, CopiedBytes)
                Catch ex As Exception
                    LogBackupActivity("File skipped : " & FilePath & " : " & ex.Message, True)
                    CountError()
                End Try
            End If
        Next

        For Each SubDir As String In SubDirs
            ' ShouldSkipDirectory also checks ExcludedDirs, which stops the recursion from
            ' entering the work folder or a destination that lies inside a source.
            If ShouldSkipDirectory(SubDir, SkipDevFolders) Then
                Continue For
            End If
            CopyDirectoryWithProgress(SubDir, Path.Combine(DestDir, Path.GetFileName(SubDir)), OnProgress, TotalBytes, CopiedBytes, SkipDevFolders)
        Next
    End Sub

    Private Shared Sub CopyFileWithProgress(ByVal SourceFile As String, ByVal DestFile As String, ByVal OnProgress As Action(Of Long, Long), ByVal TotalBytes As Long, ByRef CopiedBytes As Long)
        Dim bufferSize As Integer = 1024 * 1024
        Dim buffer(bufferSize - 1) As Byte
        Try
            ' Sharing ReadWrite and Delete lets the copy read files that other programs currently
            ' hold open for writing.
            Using source As New FileStream(SourceFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete, bufferSize)
                Using destination As New FileStream(DestFile, FileMode.Create, FileAccess.Write, FileShare.None, bufferSize)
                    While True
                        Dim read As Integer = source.Read(buffer, 0, bufferSize)
                        If read <= 0 Then Exit While
                        destination.Write(buffer, 0, read)
                        CopiedBytes += read
                        ' Progress is reported after each chunk of up to 1 MB, with the running
                        ' total shared across all files.
                        OnProgress(CopiedBytes, TotalBytes)
                    End While
                End Using
            End Using
            ' The source's last-write time is applied to the copy so the backup keeps the original
            ' modification times.
            File.SetLastWriteTimeUtc(DestFile, File.GetLastWriteTimeUtc(SourceFile))
        Catch
            ' A half-written destination is deleted before rethrowing, so the zip never contains a
            ' truncated file. The caller logs and counts the error.
            Try
                If File.Exists(DestFile) Then File.Delete(DestFile)
            Catch
            End Try
            Throw
        End Try
    End Sub

    Private Shared Sub CreateZipSafely(ByVal SourceFolder As String, ByVal ZipPath As String)
        ' The zip is built under a ".partial" name and renamed only after it has been checked, so
        ' ZipPath exists only as a finished archive.
        Dim StagedZip As String = ZipPath & ".partial"
        ' A stale staged file is removed first because CreateFromDirectory fails when its target
        ' file already exists.
        If File.Exists(StagedZip) Then File.Delete(StagedZip)

        ZipFile.CreateFromDirectory(SourceFolder, StagedZip, CompressionLevel.Optimal, False)

        Using Z As ZipArchive = ZipFile.OpenRead(StagedZip)
            ' An archive with no entries fails the run through PerformBackup's Catch, and the
            ' ".partial" file is left for CleanupLeftovers.
            If Z.Entries.Count = 0 Then
                Throw New InvalidOperationException("The ZIP file is empty.")
            End If
        End Using

        ' File.Move does not overwrite. ZipPath was chosen by UniqueFilePath as a free name at the
        ' start of the run.
        File.Move(StagedZip, ZipPath)
    End Sub

    Private Sub CopyZipTo(ByVal Target As String, ByVal Label As String, ByVal ZipPath As String, ByVal Job As BackupJob)
        If String.IsNullOrWhiteSpace(Target) Then Return

        ' Copying onto the main folder would replace the zip with itself, so a matching target is
        ' skipped without counting an error.
        If SamePath(Target, Job.FolderBackup) Then
            LogBackupActivity(Label & " is the same as the main backup folder. Skipping.", False)
            Return
        End If

        If Not Directory.Exists(Target) Then
            LogBackupActivity(Label & " not found : " & Target, True)
            CountError()
            Return
        End If

        Dim TargetZip As String = Path.Combine(Target, Path.GetFileName(ZipPath))
        Dim StagedCopy As String = TargetZip & ".partial"
        Try
            ' Copying to ".partial" first and renaming afterwards means the target never holds a
            ' half-copied zip under the final name. The existing file is deleted first because
            ' File.Move will not overwrite.
            File.Copy(ZipPath, StagedCopy, True)
            If File.Exists(TargetZip) Then File.Delete(TargetZip)
            File.Move(StagedCopy, TargetZip)
            LogBackupActivity("Copied to " & Label.ToLowerInvariant() & " : " & TargetZip, False)
        Catch ex As Exception
            LogBackupActivity(Label & " copy error : " & ex.Message, True)
            CountError()
            Try
                If File.Exists(StagedCopy) Then File.Delete(StagedCopy)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Every failure here is swallowed, because leftovers must not stop a new backup from starting.
    ''' </summary>
    Private Sub CleanupLeftovers(ByVal Folder As String)
        Try
            For Each LeftoverFolder As String In Directory.GetDirectories(Folder, "Backup.*.tmp")
                TryDeleteDirectory(LeftoverFolder)
            Next
            For Each LeftoverZip As String In Directory.GetFiles(Folder, "Backup.*.zip.partial")
                Try
                    File.Delete(LeftoverZip)
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A failed delete is logged as information, not as an error, because CleanupLeftovers will
    ''' match the folder again on the next run.
    ''' </summary>
    Private Sub TryDeleteDirectory(ByVal Folder As String)
        Try
            If Directory.Exists(Folder) Then
                Directory.Delete(Folder, True)
            End If
        Catch ex As Exception
            LogBackupActivity("Could not remove temporary folder (will retry next time) : " & Folder & " : " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the first free "_n" suffix starting at 2. If "Backup.X.zip" and "Backup.X_2.zip" both
    ''' exist, the result is "Backup.X_3.zip".
    ''' </summary>
    Private Shared Function UniqueFilePath(ByVal P As String) As String
        If Not File.Exists(P) Then Return P

        Dim dir As String = Path.GetDirectoryName(P)
        Dim name As String = Path.GetFileNameWithoutExtension(P)
        Dim ext As String = Path.GetExtension(P)
        Dim i As Integer = 2
        While File.Exists(Path.Combine(dir, name & "_" & i & ext))
            i += 1
        End While
        Return Path.Combine(dir, name & "_" & i & ext)
    End Function

    Private Sub BackupDatabases(ByVal Job As BackupJob, ByVal WorkFolder As String, ByVal Stamp As String, ByVal Summary As ClsBackupSummary)
        ' Without a server-side path the databases are skipped with one error, while the copied
        ' folders still make a valid backup.
        If String.IsNullOrWhiteSpace(Job.SQLBackPath) Then
            LogBackupActivity("SQL backup path not configured. Skipping SQL.", True)
            Summary.ErrorsCount += 1
            Return
        End If

        LogBackupActivity("Starting SQL Backup", False)

        Try
            Dim SqlTempFolder As String = Path.Combine(WorkFolder, "_SQLDATA")
            Directory.CreateDirectory(SqlTempFolder)

            Dim conStr As String = MDL.BuildCon(Job.SQLServer, Job.SQLUser, Job.SQLPass)
            Dim Databases As List(Of String) = MDL.GetDatabaseNames(conStr)
            LogBackupActivity("Databases count : " & Databases.Count, False)

            Dim Done As Integer = 0
            For Each Db As String In Databases
                Try
                    Dim fileName As String = Db
                    ' Each character that is invalid in a file name is replaced with "_", so any
                    ' database name gives a usable .bak name.
                    For Each c As Char In Path.GetInvalidFileNameChars()
                        fileName = fileName.Replace(c, "_"c)
                    Next
                    ' The shared stamp gives names like "SPB_<db>_<stamp>.bak", which is the form
                    ' the retention pattern for SQLBackPath matches.
                    Dim bakFile As String = "SPB_" & fileName & "_" & Stamp & ".bak"
                    Dim sqlPath As String = Path.Combine(Job.SQLBackPath, bakFile)

                    LogBackupActivity("SQL : " & Db, False)

                    ' Closing brackets in the identifier are doubled and single quotes in the
                    ' literals are doubled, so names containing them stay valid T-SQL. COPY_ONLY
                    ' leaves the server's regular backup sequence unchanged, and INIT overwrites a
                    ' .bak file that has the same name.
                    Dim sql As String =
                        String.Format(Inv,
                        "BACKUP DATABASE [{0}] TO DISK = N'{1}' WITH COPY_ONLY, NOFORMAT, INIT, NAME = N'{2}-Full Database Backup', SKIP, NOREWIND, NOUNLOAD",
                        Db.Replace("]", "]]"), sqlPath.Replace("'", "''"), Db.Replace("'", "''"))

                    ' A fresh connection per database keeps a failure on one database from
                    ' affecting the next.
                    Using Con As New SqlConnection(conStr)
                        Con.Open()
                        Using Cmd As New SqlCommand(sql, Con)
                            ' A timeout of 0 removes the command time limit, so large databases
                            ' are not cut off.
                            Cmd.CommandTimeout = 0
                            Cmd.ExecuteNonQuery()
                        End Using
                    End Using

                    ' BACKUP writes to the path as the SQL Server computer sees it. This check
                    ' confirms that this PC can see the same file before copying it.
                    If Not File.Exists(sqlPath) Then
                        Throw New IOException("The backup was created on the SQL Server computer, but this PC can't reach " & sqlPath & ". Use a network path (\\server\share) as the backup path.")
                    End If

                    File.Copy(sqlPath, Path.Combine(SqlTempFolder, bakFile), True)
                    LogBackupActivity("SQL completed : " & Db, False)
                    Summary.DatabasesBackedUp += 1
                Catch ex As Exception
                    LogBackupActivity("SQL Error : " & Db & " : " & ex.Message, True)
                    Summary.ErrorsCount += 1
                End Try

                Done += 1
                ' Databases fill 45 to 80. For example, after 2 of 3 databases the value is 45 +
                ' CInt(70 / 3) = 45 + 23 = 68. Math.Max guards the division.
                SetProgress(45 + CInt((35 * Done) / Math.Max(1, Databases.Count)), "Databases " & Done & "/" & Databases.Count)
            Next

        Catch ex As Exception
            ' Failures before the loop, such as connecting or listing databases, count as one
            ' error for the whole SQL step.
            LogBackupActivity("SQL Process Error : " & ex.Message, True)
            Summary.ErrorsCount += 1
        End Try
    End Sub

    Private Shared Function ShouldSkipFile(ByVal FilePath As String) As Boolean
        Dim fileName As String = Path.GetFileName(FilePath)
        ' Names starting with "~$", ".tmp" files and files that are both Hidden and System are
        ' skipped. If the attributes cannot be read, the file is not skipped.
        If fileName.StartsWith("~$", StringComparison.Ordinal) Then Return True
        If Path.GetExtension(fileName).Equals(".tmp", StringComparison.OrdinalIgnoreCase) Then Return True
        Try
            Dim attr As FileAttributes = File.GetAttributes(FilePath)
            If (attr And FileAttributes.Hidden) = FileAttributes.Hidden AndAlso (attr And FileAttributes.System) = FileAttributes.System Then Return True
        Catch
        End Try
        Return False
    End Function

    Private Function ShouldSkipDirectory(ByVal DirPath As String, ByVal SkipDevFolders As Boolean) As Boolean
        Try
            Dim di As New DirectoryInfo(DirPath)
            ' The folder name is lowercased before the lookup, so DevFolders must hold lowercase
            ' names to match. Any exception means the folder is not skipped.
            If SkipDevFolders AndAlso DevFolders.Contains(di.Name.ToLowerInvariant()) Then Return True
            If IsExcludedDir(di.FullName) Then Return True
            Dim attr As FileAttributes = di.Attributes
            If (attr And FileAttributes.Hidden) = FileAttributes.Hidden AndAlso (attr And FileAttributes.System) = FileAttributes.System Then Return True
        Catch
        End Try
        Return False
    End Function

    Private Shared Function NormalizeDir(ByVal DirPath As String) As String
        ' Removing the trailing backslash makes "D:\Backups\" and "D:\Backups" compare equal in
        ' IsExcludedDir.
        Return Path.GetFullPath(DirPath).TrimEnd("\"c)
    End Function

    ''' <summary>
    ''' The list is replaced on each call. Blank entries, and paths that GetFullPath rejects, are
    ''' dropped.
    ''' </summary>
    Private Sub SetExcludedDirs(ByVal ParamArray Dirs As String())
        Dim List As New List(Of String)
        For Each d In Dirs
            If Not String.IsNullOrWhiteSpace(d) Then
                Try
                    List.Add(NormalizeDir(d))
                Catch
                End Try
            End If
        Next
        ExcludedDirs = List
    End Sub

    Private Function IsExcludedDir(ByVal DirPath As String) As Boolean
        Dim Target As String = NormalizeDir(DirPath)
        ' Only an exact match counts. Subfolders of an excluded folder are not matched themselves,
        ' but the recursion stops when it reaches the excluded folder.
        Return ExcludedDirs.Any(Function(D) D.Equals(Target, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The same skip rules as the copy are used, so the total matches the bytes
    ''' CopyDirectoryWithProgress will count.
    ''' </summary>
    Private Function GetDirectorySize(ByVal DirPath As String, ByVal SkipDevFolders As Boolean) As Long
        Dim Total As Long = 0
        Try
            For Each File As String In Directory.GetFiles(DirPath)
                Try
                    If ShouldSkipFile(File) Then Continue For
                    Total += New FileInfo(File).Length
                Catch
                End Try
            Next
        Catch
        End Try
        Try
            For Each Dir As String In Directory.GetDirectories(DirPath)
                If ShouldSkipDirectory(Dir, SkipDevFolders) Then Continue For
                Total += GetDirectorySize(Dir, SkipDevFolders)
            Next
        Catch
        End Try
        Return Total
    End Function

    Private Sub ApplyRetention(ByVal Job As BackupJob)
        Try
            ' Logs use a cutoff of today minus the larger of LogKeepDays and KeepDays. For
            ' example, 30 and 14 give 30 days. Logs are pruned even when backup retention is
            ' turned off below.
            DeleteOldItems(MDL.LogFolder, "^Backup\.(\d{4}-\d{2}-\d{2})\.log$", False, Date.Today.AddDays(-Math.Max(LogKeepDays, Job.KeepDays)), 7, False)

            If Job.KeepDays <= 0 Then
                LogBackupActivity("Retention disabled (keep all backups).", False)
                Return
            End If
            Dim CutOff As Date = Date.Today.AddDays(-Job.KeepDays)
            LogBackupActivity("Retention : removing backups older than " & CutOff.ToString("yyyy-MM-dd", Inv) & " (" & Job.KeepDays & " days)", False)
            ' Relative paths are dropped, and locations are compared after normalization, so a
            ' folder set under two settings is pruned only once.
            Dim Locations = {Job.FolderBackup, Job.FolderBackup2, Job.CloudFolderPath}.
                            Where(Function(F) Not String.IsNullOrWhiteSpace(F) AndAlso Path.IsPathRooted(F)).
                            Select(Function(F) NormalizeDir(F)).
                            Distinct(StringComparer.OrdinalIgnoreCase)
            For Each Location As String In Locations
                ' The optional "_HHmm" and "_n" groups match both stamped names and the suffixes
                ' added by UniqueFilePath. The date comes from the first group.
                DeleteOldItems(Location, "^Backup\.(\d{4}-\d{2}-\d{2})(?:_\d{4})?(?:_\d+)?\.zip$", False, CutOff, MinBackupsToKeep, True)
            Next
            ' Directories in the main folder named "Backup.<date>" or "Backup.SQLDATA.<date>" are
            ' also pruned against the same cutoff.
            DeleteOldItems(Job.FolderBackup, "^Backup\.(\d{4}-\d{2}-\d{2})$", True, CutOff, 0, False)
            DeleteOldItems(Job.FolderBackup, "^Backup\.SQLDATA\.(\d{4}-\d{2}-\d{2})$", True, CutOff, 0, False)
            If Job.SQL AndAlso Not String.IsNullOrWhiteSpace(Job.SQLBackPath) Then
                ' Server-side .bak files are pruned only when SQL is on and the path is set, using
                ' the name form written by BackupDatabases.
                DeleteOldItems(Job.SQLBackPath, "^SPB_.+_(\d{4}-\d{2}-\d{2})_\d{4}\.bak$", False, CutOff, MinBackupsToKeep, False)
            End If
        Catch ex As Exception
            LogBackupActivity("Retention error : " & ex.Message, True)
        End Try
    End Sub

End Class
