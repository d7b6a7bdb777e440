Imports System.Reflection
Imports System.Windows.Forms
Imports MiveNix

' The program keeps its state in the shared module MDL, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers that drive the program's own form the way the program does, on temporary folders only.
''' </summary>
Public Module TestSupport

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    Public Function NewTempDir() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "mivenix-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function

    ''' <summary>
    ''' Points the program's settings and logs at a new temporary folder and forgets loaded settings.
    ''' </summary>
    Public Function UseTempDataFolder() As String
        MDL.IsTestRun = True
        MDL.DataFolder = NewTempDir()
        MDL.Setting = Nothing
        DialogsClosed.Clear()
        Return MDL.DataFolder
    End Function

    ''' <summary>
    ''' Saves settings with the given main backup folder and source folders, as the program stores them.
    ''' </summary>
    Public Function SaveSettings(MainFolder As String, ParamArray Sources As String()) As ClsSettings
        MDL.Setting = New ClsSettings With {.FolderBackup = MainFolder}
        For Each Source As String In Sources
            MDL.Setting.ListOfFolder.Add(New ClsFolder With {.Folder = MDL.GetBackupName(Source), .Path = Source})
        Next
        MDL.Write()
        Return MDL.Setting
    End Function

    ''' <summary>
    ''' Makes and shows the main form as My.MyApplication does, and lets its Load handler run.
    ''' </summary>
    Public Function OpenForm() As FrmTest
        Dim Form As New FrmTest()
        Form.Show()
        CloseDialogsOf(Form)
        Pump()
        Return Form
    End Function

    ''' <summary>
    ''' Texts of the dialogs that CloseDialogsOf had to close.
    ''' </summary>
    Public DialogsClosed As New List(Of String)

    ''' <summary>
    ''' A test must never wait on a modal dialog: any other window that opens while the form lives is
    ''' closed and noted, so the test goes on (and fails on its own checks) instead of hanging.
    ''' </summary>
    Private Sub CloseDialogsOf(Form As FrmTest)
        Dim Guard As New Timer With {.Interval = 300}
        AddHandler Guard.Tick, Sub()
                                   For Each Other As Form In Application.OpenForms.Cast(Of Form)().Where(Function(F) F IsNot Form AndAlso F.Modal).ToList()
                                       DialogsClosed.Add(String.Join(" ", AllTexts(Other)))
                                       Other.Close()
                                   Next
                               End Sub
        AddHandler Form.Disposed, Sub() Guard.Dispose()
        Guard.Start()
    End Sub

    Public Function CallPrivate(Target As Object, Name As String, ParamArray Args As Object()) As Object
        Dim Method As MethodInfo = GetType(FrmTest).GetMethods(Flags).First(Function(M) M.Name = Name AndAlso M.GetParameters().Length = Args.Length)
        Try
            Return Method.Invoke(Target, Args)
        Catch Ex As TargetInvocationException
            Throw Ex.InnerException
        End Try
    End Function

    Public Function GetPrivate(Target As Object, Name As String) As Object
        Dim Field As FieldInfo = GetType(FrmTest).GetField(Name, Flags)
        If Field IsNot Nothing Then Return Field.GetValue(Target)
        Return GetType(FrmTest).GetProperty(Name, Flags).GetValue(Target)
    End Function

    Public Sub Pump(Optional Milliseconds As Integer = 100)
        Dim Until As DateTime = DateTime.Now.AddMilliseconds(Milliseconds)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop While DateTime.Now < Until
    End Sub

    Public Sub WaitUntil(Condition As Func(Of Boolean), Optional TimeoutSeconds As Integer = 60)
        Dim Until As DateTime = DateTime.Now.AddSeconds(TimeoutSeconds)
        Do Until Condition()
            If DateTime.Now > Until Then Throw New TimeoutException("Condition not met in time.")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Presses "Back up now" and waits until the run and its completion handler are over.
    ''' </summary>
    Public Sub RunBackup(Form As FrmTest)
        CallPrivate(Form, "BackupNowClick")
        WaitUntil(Function() Not CBool(GetPrivate(Form, "BackupRunning")))
        Pump()
    End Sub

    ''' <summary>
    ''' The rows of Backup.History.csv, newest last, without the header.
    ''' </summary>
    Public Function HistoryLines() As String()
        Dim HistoryFile As String = Path.Combine(MDL.LogFolder, "Backup.History.csv")
        If Not File.Exists(HistoryFile) Then Return New String() {}
        Return File.ReadAllLines(HistoryFile).Skip(1).ToArray()
    End Function

    ''' <summary>
    ''' Every text shown in a control and the controls inside it.
    ''' </summary>
    Public Function AllTexts(Parent As Control) As List(Of String)
        Dim Texts As New List(Of String) From {Parent.Text}
        For Each Child As Control In Parent.Controls
            Texts.AddRange(AllTexts(Child))
        Next
        Return Texts
    End Function

    ''' <summary>
    ''' The entry names of a ZIP, with / between folders.
    ''' </summary>
    Public Function EntryNames(ZipPath As String) As List(Of String)
        Using Zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.OpenRead(ZipPath)
            Return Zip.Entries.Select(Function(E) E.FullName.Replace("\", "/")).ToList()
        End Using
    End Function

    Public Function LogText() As String
        Return String.Join(Environment.NewLine, Directory.GetFiles(MDL.LogFolder, "Backup.*.log").Select(Function(F) File.ReadAllText(F)))
    End Function

    ''' <summary>
    ''' A folder with the given relative file paths, each holding its own name.
    ''' </summary>
    Public Function MakeSource(Root As String, Name As String, ParamArray Files As String()) As String
        Dim Dir As String = Path.Combine(Root, Name)
        For Each RelativePath As String In Files
            Dim FilePath As String = Path.Combine(Dir, RelativePath)
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
            File.WriteAllText(FilePath, RelativePath)
        Next
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function
End Module
