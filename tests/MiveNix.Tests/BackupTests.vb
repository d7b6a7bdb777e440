Imports System.Windows.Forms
Imports MiveNix

Public Class BackupTests

    <Fact>
    Public Sub BackUpNowZipsEveryFolderIntoEveryDestination()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        Dim MainFolder As String = Path.Combine(Root, "Backups")
        Dim Extra As String = Directory.CreateDirectory(Path.Combine(Root, "Usb")).FullName
        Dim Cloud As String = Directory.CreateDirectory(Path.Combine(Root, "Cloud")).FullName
        ' Docs gets a file in a nested sub folder, so each archive must keep paths relative to the
        ' source folder's name, which the entry names Docs/sub/b.txt checked below show.
        Dim Settings As ClsSettings = SaveSettings(MainFolder, MakeSource(Root, "Docs", "a.txt", Path.Combine("sub", "b.txt")), MakeSource(Root, "Pics", "c.txt"))
        Settings.FolderBackup2 = Extra
        Settings.CloudFolderPath = Cloud
        MDL.Write()
        ' Both runs must fall in the same minute for the second to get _2.
        If DateTime.Now.Second > 45 Then Threading.Thread.Sleep((61 - DateTime.Now.Second) * 1000)

        ' If the clock reads second 50, the wait above lasts 61 - 50 = 11 seconds, so both runs
        ' start just after the minute turns and share the same HHmm in their names.
        Using Form As FrmTest = OpenForm()
            RunBackup(Form)
            ' Only the main folder is searched; the same file name is then opened in every
            ' destination, so each copy must carry the identical name.
            Dim Zips As String() = Directory.GetFiles(MainFolder, "Backup.*.zip")
            Assert.Single(Zips)
            Dim ZipName As String = Path.GetFileName(Zips(0))
            ' The name is Backup., a date, an underscore and four digits of hour and minute; the
            ' _2 check at the end relies on that minute part.
            Assert.Matches("^Backup\.\d{4}-\d{2}-\d{2}_\d{4}\.zip$", ZipName)
            For Each Destination As String In {MainFolder, Extra, Cloud}
                Dim Names As List(Of String) = EntryNames(Path.Combine(Destination, ZipName))
                Assert.Contains("Docs/a.txt", Names)
                Assert.Contains("Docs/sub/b.txt", Names)
                Assert.Contains("Pics/c.txt", Names)
            Next
            Assert.EndsWith(",2,0,0,0.0,SUCCESS", HistoryLines().Last())
            ' Clearing the in-memory settings before Read makes the check below see the
            ' LastBackupTime that was written out, not the object the run changed.
            MDL.Setting = Nothing
            MDL.Read()
            Assert.True(MDL.Setting.LastBackupTime > DateTime.Now.AddMinutes(-2))

            ' This run falls in the same minute as the first, so its name clashes and must take
            ' the _2 suffix instead of overwriting.
            RunBackup(Form)
            Assert.True(File.Exists(Path.Combine(MainFolder, ZipName.Replace(".zip", "_2.zip"))))
        End Using
    End Sub

    <Fact>
    Public Sub ProblemsMakeARunPartialOrFailed()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        Dim MainFolder As String = Path.Combine(Root, "Backups")
        Dim Missing As String = Path.Combine(Root, "Gone")
        ' Missing is never created, so the second source is a folder that does not exist while
        ' Docs does.
        SaveSettings(MainFolder, MakeSource(Root, "Docs", "a.txt"), Missing)

        Using Form As FrmTest = OpenForm()
            ' a missing source folder: the rest is saved, the run is PARTIAL and keeps old backups
            RunBackup(Form)
            Assert.EndsWith(",PARTIAL", HistoryLines().Last())
            Assert.Contains("Folder not found : " & Missing, LogText())
            Assert.Contains("Retention skipped", LogText())
            ' Only this run's archive exists, and the retention log line shows that cleanup did
            ' not run after a partial result.
            Assert.Single(Directory.GetFiles(MainFolder, "Backup.*.zip"))

            ' a main folder that is not a full path
            MDL.Setting.FolderBackup = "Backups"
            ' A relative main folder must fail the run before anything is written, so no Backups
            ' folder may appear under the current directory.
            RunBackup(Form)
            Assert.EndsWith(",FAILED", HistoryLines().Last())
            Assert.Contains("must be a full path", LogText())
            Assert.False(Directory.Exists(Path.Combine(Environment.CurrentDirectory, "Backups")))

            ' nothing to back up
            Dim Empty As String = Path.Combine(Root, "Empty")
            MDL.Setting.FolderBackup = Empty
            ' With the source list emptied the run has nothing to save, and the Empty main folder
            ' must not be created either.
            MDL.Setting.ListOfFolder.Clear()
            RunBackup(Form)
            Assert.EndsWith(",FAILED", HistoryLines().Last())
            Assert.Contains("Nothing to back up", LogText())
            Assert.False(Directory.Exists(Empty))
        End Using
    End Sub

    <Fact>
    Public Sub CleanupKeepsTheNewestThreeDaysAndThinsOlderDays()
        UseTempDataFolder()
        Dim MainFolder As String = NewTempDir()
        ' Builds names in the Backup.yyyy-MM-dd_HHmm.zip form for a number of days before today
        ' and a four-digit time.
        Dim Name As Func(Of Integer, String, String) = Function(DaysAgo, Time) "Backup." & Date.Today.AddDays(-DaysAgo).ToString("yyyy-MM-dd") & "_" & Time & ".zip"
        ' Six empty archives: two from yesterday at 0900 and 1200, and one each from 40, 45, 50
        ' and 60 days ago.
        For Each Item In {Name(1, "0900"), Name(1, "1200"), Name(40, "1200"), Name(45, "1200"), Name(50, "1200"), Name(60, "1200")}
            File.WriteAllText(Path.Combine(MainFolder, Item), "")
        Next
        ' With KeepDays 30 the expected result is that yesterday keeps only its 1200 file, the 40-
        ' and 45-day files stay, and the 50- and 60-day files go.
        Dim Job As BackupJob = BackupJob.FromSettings(New ClsSettings With {.FolderBackup = MainFolder, .KeepDays = 30})

        Using Form As New FrmTest()
            ' ApplyRetention is private, so it is reached through CallPrivate on a form that is
            ' created but not opened.
            CallPrivate(Form, "ApplyRetention", Job)
            ' Both sides are sorted by name so the comparison does not depend on the order in
            ' which the file system lists them.
            Dim Left As String() = Directory.GetFiles(MainFolder).Select(Function(F) Path.GetFileName(F)).OrderBy(Function(F) F).ToArray()
            Assert.Equal({Name(1, "1200"), Name(40, "1200"), Name(45, "1200")}.OrderBy(Function(F) F), Left)

            ' keep-days 0 keeps all
            File.WriteAllText(Path.Combine(MainFolder, Name(60, "1200")), "")
            ' KeepDays 0 turns cleanup off, so the 60-day file put back above must survive.
            Job.KeepDays = 0
            CallPrivate(Form, "ApplyRetention", Job)
            Assert.True(File.Exists(Path.Combine(MainFolder, Name(60, "1200"))))
        End Using
    End Sub

    <Fact>
    Public Sub ScheduleRulesDecideWhenABackupIsDue()
        UseTempDataFolder()
        ' Daily mode at 02:30; Day is midnight of a fixed date, so Day.AddHours(3) is 03:00 on
        ' that day.
        MDL.Setting = New ClsSettings With {.Repeat = False, .EveryOrAt = "02:30:00"}
        Dim Day As New Date(2026, 3, 10)

        Using Form As New FrmTest()
            ' Stores the last backup time, then asks the private IsBackupDue about the given
            ' moment.
            Dim Due = Function(NowTime As Date, LastBackup As Date) As Boolean
                          MDL.Setting.LastBackupTime = LastBackup
                          Return CBool(CallPrivate(Form, "IsBackupDue", NowTime))
                      End Function
            ' daily at 02:30: before today's slot, yesterday's run still counts
            Assert.False(Due(Day.AddHours(1), Day.AddDays(-1).AddHours(3)))
            ' At 03:00 today's 02:30 slot has passed and the last run was yesterday at 03:00, so a
            ' backup is due; at 04:00, after a run at 03:00 today, it is not.
            Assert.True(Due(Day.AddHours(3), Day.AddDays(-1).AddHours(3)))
            Assert.False(Due(Day.AddHours(4), Day.AddHours(3)))
            ' repeat: an interval under five minutes counts as five
            MDL.Setting.Repeat = True
            MDL.Setting.EveryOrAt = "00:01:00"
            ' One minute is raised to five, so a run three minutes ago is not yet due and one
            ' exactly five minutes ago is.
            Assert.False(Due(Day.AddHours(12), Day.AddHours(12).AddMinutes(-3)))
            Assert.True(Due(Day.AddHours(12), Day.AddHours(12).AddMinutes(-5)))
            ' a last backup in the future (clock set back) is due
            Assert.True(Due(Day, Day.AddDays(1)))
        End Using
    End Sub

    <Fact>
    Public Sub SavedSettingsKeepFoldersAndOnlyTheEncryptedPassword()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        SaveSettings(Path.Combine(Root, "Backups"), MakeSource(Root, "Docs"))

        Using Form As FrmTest = OpenForm()
            ' The password is typed into the form's text box, then SaveSettings writes
            ' Settings.xml in the data folder.
            CType(GetPrivate(Form, "TextEditPassword"), Control).Text = "Secret-123"
            CallPrivate(Form, "SaveSettings")
            Dim Xml As String = File.ReadAllText(Path.Combine(MDL.DataFolder, "Settings.xml"))
            Assert.DoesNotContain("Secret-123", Xml)
            ' The file must hold only the dpapi:-prefixed form, and LoadSettings must turn it back
            ' into the typed text.
            Assert.Contains("<SQLPass>dpapi:", Xml)

            MDL.Setting = Nothing
            CallPrivate(Form, "LoadSettings")
            Assert.Equal("Secret-123", MDL.Setting.SQLPass)
            Assert.Equal(Path.Combine(Root, "Docs"), MDL.Setting.ListOfFolder.Single().Path)
        End Using
    End Sub
End Class
