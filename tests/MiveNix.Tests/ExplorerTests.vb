Imports MiveNix

Public Class ExplorerTests

    <Fact>
    Public Sub OpenBackupsShowsNewestZipSelectedOrTheFolder()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        Dim MainFolder As String = Directory.CreateDirectory(Path.Combine(Root, "My Backups")).FullName
        SaveSettings(MainFolder)
        ' The later name is the older file: the newest is chosen by write time.
        Dim Newest As String = Path.Combine(MainFolder, "Backup.2024-05-01_0900.zip")
        Dim Older As String = Path.Combine(MainFolder, "Backup.2024-05-02_0900.zip")
        File.WriteAllText(Newest, "")
        File.WriteAllText(Older, "")
        File.SetLastWriteTime(Older, DateTime.Now.AddDays(-1))
        ' The stand-in is found in the working folder, as the README starts the program.
        Dim Shown As String = Path.Combine(Root, "explorer.log")
        Dim OldDir As String = Environment.CurrentDirectory
        Environment.SetEnvironmentVariable("EXPLORER_LOG", Shown)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Try
            ' Without it the program only shows an error box, so the test says so first.
            Assert.True(File.Exists("explorer.exe"))
            Using Form As FrmTest = OpenForm()
                CallPrivate(Form, "OpenBackups")
                WaitUntil(Function() File.Exists(Shown) AndAlso New FileInfo(Shown).Length > 0)
                Dim Text As String = File.ReadAllText(Shown)
                Assert.StartsWith("Explorer: " & MainFolder & Environment.NewLine, Text)
                Assert.Contains("> Backup.2024-05-01_0900.zip", Text)
                Assert.DoesNotContain("> Backup.2024-05-02_0900.zip", Text)

                File.Delete(Newest)
                File.Delete(Older)
                File.Delete(Shown)
                CallPrivate(Form, "OpenBackups")
                WaitUntil(Function() File.Exists(Shown) AndAlso New FileInfo(Shown).Length > 0)
                Assert.Equal("Explorer: " & MainFolder & Environment.NewLine, File.ReadAllText(Shown))
            End Using
        Finally
            Environment.CurrentDirectory = OldDir
            Environment.SetEnvironmentVariable("EXPLORER_LOG", Nothing)
        End Try
    End Sub
End Class
