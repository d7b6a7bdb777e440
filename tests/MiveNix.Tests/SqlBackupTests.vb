Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports MiveNix

''' <summary>
''' Job 7: a backup run with SQL on, against the SQL Server stand-in (stubs/SqlServer) with the
''' databases Accounts and Sales.
''' </summary>
Public Class SqlBackupTests

    <Fact>
    Public Sub SqlBackupPutsEachDatabaseInTheZip()
        Dim Stamp As String = Nothing
        Dim Entries As String() = RunWithStandIn("Secret1", Stamp)

        Assert.Equal({"_SQLDATA/SPB_Accounts_" & Stamp & ".bak", "_SQLDATA/SPB_Sales_" & Stamp & ".bak"}, Entries)
        Dim Row As String() = HistoryLines().Last().Split(","c)
        Assert.Equal("2", Row(4))
        Assert.Equal("SUCCESS", Row(7))
    End Sub

    <Fact>
    Public Sub SqlBackupWithWrongPasswordLogsAndCountsTheError()
        Dim Stamp As String = Nothing
        Dim Entries As String() = RunWithStandIn("Wrong1", Stamp)

        Assert.Contains("Login failed for user 'sa'.", LogText())
        Dim Row As String() = HistoryLines().Last().Split(","c)
        Assert.Equal("0", Row(4))
        Assert.Equal("1", Row(5))
        Assert.Empty(Entries)
    End Sub

    ''' <summary>
    ''' Starts the stand-in (user sa, password Secret1) on a free loopback port, saves SQL settings
    ''' with the given password plus one source folder, runs a backup through the form (which reads
    ''' the saved settings back) and returns the .bak entries of the ZIP and the run's stamp.
    ''' </summary>
    Private Function RunWithStandIn(Password As String, ByRef Stamp As String) As String()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        Dim Data As String = MakeSource(Root, "Data", "Sales/Sales.mdf", "Accounts/Accounts.mdf")
        Dim Source As String = MakeSource(Root, "Documents", "report.txt")
        Dim MainFolder As String = Path.Combine(Root, "Backups")
        Dim BakFolder As String = Directory.CreateDirectory(Path.Combine(Root, "SqlBak")).FullName

        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()

        Dim Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe")
        Dim StandIn As Process = Process.Start(New ProcessStartInfo(Exe, Port & " """ & Data & """ sa Secret1") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Assert.NotNull(StandIn.StandardOutput.ReadLine())
            Dim Settings As ClsSettings = SaveSettings(MainFolder, Source)
            Settings.SQL = True
            Settings.SQLServer = "127.0.0.1," & Port
            Settings.SQLUser = "sa"
            Settings.SQLPass = Password
            Settings.SQLBackPath = BakFolder
            MDL.Write()

            Dim Form As FrmTest = OpenForm()
            Try
                RunBackup(Form)
            Finally
                Form.Dispose()
            End Try
        Finally
            StandIn.Kill()
            StandIn.WaitForExit()
        End Try

        Dim ZipPath As String = Directory.GetFiles(MainFolder, "Backup.*.zip").Single()
        Stamp = Path.GetFileNameWithoutExtension(ZipPath).Substring("Backup.".Length)
        Return EntryNames(ZipPath).Where(Function(N) N.StartsWith("_SQLDATA/") AndAlso N.EndsWith(".bak")).OrderBy(Function(N) N).ToArray()
    End Function
End Class
