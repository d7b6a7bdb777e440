Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Program-wide state: the settings in use, where they and the logs are kept, and the SQL Server
''' helpers of the backup run.
''' </summary>
Public Module MDL

    ''' <summary>
    ''' The settings in use. Nothing until Read finds a saved file or the form makes new ones.
    ''' </summary>
    Public Setting As ClsSettings

    ''' <summary>
    ''' True in a test run: the user's Run key is then left alone.
    ''' </summary>
    Public IsTestRun As Boolean = False

    ''' <summary>
    ''' Folder for the settings file and the logs; tests point it at a temporary folder.
    ''' </summary>
    Public DataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GarroTix Backup")

    Private ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(DataFolder, "Settings.xml")
        End Get
    End Property

    ''' <summary>
    ''' Created on every use, because the loggers append to files in it without creating it.
    ''' </summary>
    Public ReadOnly Property LogFolder As String
        Get
            Dim Folder As String = Path.Combine(DataFolder, "Logs")
            Directory.CreateDirectory(Folder)
            Return Folder
        End Get
    End Property

    ''' <summary>
    ''' Loads the saved settings. With no file yet, Setting is left as it is (Nothing at first start).
    ''' </summary>
    Public Sub Read()
        If Not File.Exists(SettingsFile) Then Return
        Using Reader As New StreamReader(SettingsFile)
            Setting = CType(New XmlSerializer(GetType(ClsSettings)).Deserialize(Reader), ClsSettings)
        End Using
    End Sub

    ''' <summary>
    ''' Saves Setting; a failure throws to the caller.
    ''' </summary>
    Public Sub Write()
        Directory.CreateDirectory(DataFolder)
        Using Writer As New StreamWriter(SettingsFile, False)
            Dim Serializer As New XmlSerializer(GetType(ClsSettings))
            Serializer.Serialize(Writer, Setting)
        End Using
    End Sub

    ''' <summary>
    ''' The name a source folder gets inside the ZIP: its own name. A drive root such as D:\ becomes
    ''' "Drive D" and a file-system root "Root".
    ''' </summary>
    Public Function GetBackupName(FolderPath As String) As String
        Dim Trimmed As String = FolderPath.TrimEnd("\"c, "/"c)
        If Trimmed = "" Then Return "Root"
        If Trimmed.EndsWith(":") Then Return "Drive " & Trimmed.TrimEnd(":"c).ToUpperInvariant()
        Return Path.GetFileName(Trimmed)
    End Function

    ''' <summary>
    ''' Connection string for the server; an empty user means the Windows login.
    ''' </summary>
    Public Function BuildCon(Server As String, User As String, Pass As String) As String
        Dim Builder As New SqlConnectionStringBuilder With {.DataSource = Server, .InitialCatalog = "master", .ConnectTimeout = 15}
        If String.IsNullOrWhiteSpace(User) Then
            Builder.IntegratedSecurity = True
        Else
            Builder.UserID = User
            Builder.Password = Pass
        End If
        Return Builder.ConnectionString
    End Function

    ''' <summary>
    ''' The databases a backup run saves: online ones, never tempdb (BACKUP DATABASE refuses it).
    ''' </summary>
    Public Function GetDatabaseNames(ConStr As String) As List(Of String)
        Dim Names As New List(Of String)
        Using Con As New SqlConnection(ConStr)
            Con.Open()
            Using Cmd As New SqlCommand("SELECT name FROM sys.databases WHERE state = 0 AND name <> N'tempdb' ORDER BY name", Con)
                Using Reader As SqlDataReader = Cmd.ExecuteReader()
                    While Reader.Read()
                        Names.Add(Reader.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return Names
    End Function
End Module
