' Logs backup activity, appends a history row per backup run, and deletes old dated backup folders
' or zip files. ClsHistoryRow holds the eight columns written by WriteBackupSummary and formats
' them for display. DeleteOldItems dates each entry from its name, protects the newest days, and
' records every deletion or failure through LogBackupActivity. The activity log and the history
' file both write under LogLock.
Imports System
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports DevExpress.XtraEditors

Partial Public Class FrmTest
    Inherits XtraForm

    ' BACKUP HISTORY  -  one row of the Backup.History.csv log.
    Public Class ClsHistoryRow
        Public Property Start As DateTime
        Public Property EndTime As DateTime
        Public Property DurationSeconds As Double
        Public Property Folders As Integer
        Public Property Databases As Integer
        Public Property Errors As Integer
        Public Property ZipSizeMB As Double
        Public Property Result As String

        Public ReadOnly Property StartText As String
            Get
                Return FrmTest.FriendlyTime(Start)
            End Get
        End Property

        Public ReadOnly Property DurationText As String
            Get
                ' Negative durations clamp to zero. For example, 125 s shows as "2 min 05 s" and
                ' 3725 s as "1 h 02 min".
                Dim ts As TimeSpan = TimeSpan.FromSeconds(Math.Max(0, DurationSeconds))
                If ts.TotalMinutes < 1 Then Return CInt(ts.TotalSeconds) & " s"
                If ts.TotalHours < 1 Then Return ts.Minutes & " min " & ts.Seconds.ToString("00") & " s"
                Return CInt(Math.Floor(ts.TotalHours)) & " h " & ts.Minutes.ToString("00") & " min"
            End Get
        End Property

        Public ReadOnly Property SizeText As String
            Get
                ' Zero or negative sizes show "-". From 1024 MB up the value is shown in GB, so
                ' 1536 MB becomes "1.50 GB".
                If ZipSizeMB <= 0 Then Return "-"
                If ZipSizeMB >= 1024 Then Return (ZipSizeMB / 1024).ToString("0.00") & " GB"
                Return ZipSizeMB.ToString("0.0") & " MB"
            End Get
        End Property
    End Class

    ' RETENTION  --  delete the oldest dated backup folders / zips beyond KeepCount
    Private Sub DeleteOldItems(Folder As String, Pattern As String, IsDirectory As Boolean,
                               Cutoff As DateTime, MinToKeep As Integer, Optional ThinToDaily As Boolean = False)
        ' A blank or missing folder is skipped without logging.
        If String.IsNullOrWhiteSpace(Folder) OrElse Not Directory.Exists(Folder) Then Exit Sub
        Dim byDate As New Regex(Pattern, RegexOptions.IgnoreCase)
        Dim dated As New List(Of Tuple(Of String, Date))
        Try
            Dim entries As String() = If(IsDirectory, Directory.GetDirectories(Folder), Directory.GetFiles(Folder))
            For Each p As String In entries
                Dim m As Match = byDate.Match(Path.GetFileName(p))
                Dim d As Date
                ' The pattern's first capture group must hold a yyyy-MM-dd date. Entries that
                ' don't match or don't parse are never collected, so they are never deleted.
                If m.Success AndAlso Date.TryParseExact(m.Groups(1).Value, "yyyy-MM-dd", Inv, Globalization.DateTimeStyles.None, d) Then
                    dated.Add(Tuple.Create(p, d))
                End If
            Next
        Catch ex As Exception
            ' If listing fails, the whole pass stops before any deletion.
            LogBackupActivity("Retention : cannot read " & Folder & " : " & ex.Message, True)
            Exit Sub
        End Try
        ' keep the newest MinToKeep backup days, no matter how old
        Dim keepDay As New HashSet(Of Date)(dated.Select(Function(X) X.Item2).Distinct().OrderByDescending(Function(X) X).Take(MinToKeep))
        For Each grp In dated.GroupBy(Function(X) X.Item2)
            ' A day's entries are deleted together, only when the day is older than Cutoff and not
            ' protected.
            Dim deleteOlder As Boolean = grp.Key < Cutoff AndAlso Not keepDay.Contains(grp.Key)
            ' Thinning only touches days before today that have more than one entry, so today's
            ' runs are kept.
            Dim overCapForDay As Boolean = ThinToDaily AndAlso grp.Key < Date.Today AndAlso grp.Count() > 1
            If deleteOlder Then
                For Each p As String In grp.Select(Function(X) X.Item1)
                    Try
                        ' Folders are removed recursively. A failure is logged and the loop moves
                        ' on to the next entry.
                        If IsDirectory Then Directory.Delete(p, True) Else File.Delete(p)
                        LogBackupActivity("Retention : deleted " & p, False)
                    Catch ex As Exception
                        LogBackupActivity("Retention : could not delete " & p & " : " & ex.Message, True)
                    End Try
                Next
            ElseIf overCapForDay Then
                ' Keeps the one entry whose name sorts last, ignoring case, and deletes the rest
                ' of that day.
                Dim extras = grp.Select(Function(X) X.Item1).OrderByDescending(Function(X) Path.GetFileName(X), StringComparer.OrdinalIgnoreCase).Skip(1).ToList()
                For Each p As String In extras
                    Try
                        If IsDirectory Then Directory.Delete(p, True) Else File.Delete(p)
                        LogBackupActivity("Retention : deleted " & p, False)
                    Catch ex As Exception
                        LogBackupActivity("Retention : could not delete " & p & " : " & ex.Message, True)
                    End Try
                Next
            End If
        Next
    End Sub

    Private Sub LogBackupActivity(Message As String, Optional IsError As Boolean = False)
        Try
            Dim logTime As DateTime = DateTime.Now
            ' Each line is the timestamp, a fixed-width level tag and the message.
            Dim line As String = logTime.ToString("yyyy-MM-dd HH:mm:ss", Inv) & "  [" & If(IsError, "ERROR", "INFO ") & "]  " & Message
            ' Each calendar day gets its own log file. The file name and the line take their date
            ' from the same timestamp.
            Dim logFile As String = Path.Combine(MDL.LogFolder, "Backup." & logTime.ToString("yyyy-MM-dd", Inv) & ".log")
            ' Shares the lock with WriteBackupSummary so appends from different threads don't
            ' interleave.
            SyncLock LogLock
                File.AppendAllText(logFile, line & Environment.NewLine, Encoding.UTF8)
            End SyncLock
        Catch
        End Try
    End Sub

    Private Sub WriteBackupSummary(Summary As ClsBackupSummary)
        Dim historyFile As String = Path.Combine(MDL.LogFolder, "Backup.History.csv")
        ' Duration is rounded to whole seconds. The size keeps one decimal.
        Dim row As String = String.Join(",",
            Summary.StartTime.ToString("yyyy-MM-dd HH:mm:ss", Inv),
            Summary.EndTime.ToString("yyyy-MM-dd HH:mm:ss", Inv),
            Summary.DurationSeconds.ToString("0", Inv),
            Summary.FoldersCopied.ToString(Inv),
            Summary.DatabasesBackedUp.ToString(Inv),
            Summary.ErrorsCount.ToString(Inv),
            Summary.ZipSizeMB.ToString("0.0", Inv),
            Summary.ResultText)
        ' Makes up to five attempts, 400 ms apart. If the fifth fails, the error is logged and the
        ' row is dropped.
        For i As Integer = 1 To 5
            Try
                SyncLock LogLock
                    ' The header is written only when the file is absent. Doing this inside the
                    ' lock means two writers can't both add it.
                    If Not File.Exists(historyFile) Then File.AppendAllText(historyFile, "Start,End,DurationSec,Folders,Databases,Errors,ZipSizeMB,Result" & Environment.NewLine, Encoding.UTF8)
                    File.AppendAllText(historyFile, row & Environment.NewLine, Encoding.UTF8)
                End SyncLock
                Exit Sub
            Catch ex As Exception
                If i = 5 Then LogBackupActivity("Could not write the backup history (is Backup.History.csv open in another program?) : " & ex.Message, True) Else Threading.Thread.Sleep(400)
            End Try
        Next
    End Sub

End Class
