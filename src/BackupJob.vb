''' <summary>
''' A snapshot of the settings one backup run needs, taken on the UI thread so the worker never
''' reads the live settings.
''' </summary>
Public Class BackupJob
    Public Property FolderBackup As String
    Public Property FolderBackup2 As String
    Public Property CloudFolderPath As String
    Public Property Folders As New List(Of String)
    Public Property SQL As Boolean
    Public Property SQLServer As String
    Public Property SQLUser As String
    Public Property SQLPass As String
    Public Property SQLBackPath As String
    Public Property KeepDays As Integer
    Public Property SkipDevFolders As Boolean

    ''' <summary>
    ''' At least one folder, or SQL on: the same rule as IsConfigured.
    ''' </summary>
    Public ReadOnly Property HasWork As Boolean
        Get
            Return Folders.Count > 0 OrElse SQL
        End Get
    End Property

    Public Shared Function FromSettings(S As ClsSettings) As BackupJob
        Dim Job As New BackupJob With {
            .FolderBackup = S.FolderBackup, .FolderBackup2 = S.FolderBackup2, .CloudFolderPath = S.CloudFolderPath,
            .SQL = S.SQL, .SQLServer = S.SQLServer, .SQLUser = S.SQLUser, .SQLPass = S.SQLPass, .SQLBackPath = S.SQLBackPath,
            .KeepDays = S.KeepDays, .SkipDevFolders = S.SkipDevFolders}
        If S.ListOfFolder IsNot Nothing Then Job.Folders.AddRange(S.ListOfFolder.Select(Function(F) F.Path))
        Return Job
    End Function
End Class
