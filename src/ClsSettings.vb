Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml.Serialization

''' <summary>
''' Settings are saved as XML. SQLPass is plain text only in memory, because XmlSerializer reaches
''' it through SQLPassStored, which encrypts it.
''' </summary>
Public Class ClsSettings

    ''' <summary>
    ''' Marks encrypted values. Stored text without this prefix is read back as plain text, so
    ''' changing it turns existing passwords into literal strings.
    ''' </summary>
    Private Const EncryptedPrefix As String = "dpapi:"
    ''' <summary>
    ''' Must stay unchanged, because data protected with other entropy fails to decrypt and
    ''' UnprotectSecret then quietly returns an empty password.
    ''' </summary>
    Private Shared ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("GarroTix Backup settings")

    Private _FolderBackup, _FolderBackup2, _CloudFolderPath, _SQLServer, _SQLUser, _SQLPass, _SQLBackPath As String
    Private _SQL, _Repeat As Boolean
    Private _EveryOrAt As String
    ''' <summary>
    ''' Starts empty so a new instance never has a Nothing list, though the setter can still assign
    ''' Nothing.
    ''' </summary>
    Private _ListOfFolder As New List(Of ClsFolder) 'Defines new list of ClsFolder

    ''' <summary>
    ''' Get Set Folder Backup
    ''' </summary>
    Public Property FolderBackup As String
        Get
            Return _FolderBackup
        End Get
        Set(value As String)
            _FolderBackup = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set Folder Backup 2
    ''' </summary>
    Public Property FolderBackup2 As String
        Get
            Return _FolderBackup2
        End Get
        Set(value As String)
            _FolderBackup2 = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set Cloud Folder Path
    ''' </summary>
    Public Property CloudFolderPath As String
        Get
            Return _CloudFolderPath
        End Get
        Set(value As String)
            _CloudFolderPath = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set SQL Active TRUE/FALSE
    ''' </summary>
    Public Property SQL As Boolean
        Get
            Return _SQL
        End Get
        Set(value As Boolean)
            _SQL = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set SQL Server Name
    ''' </summary>
    Public Property SQLServer As String
        Get
            Return _SQLServer
        End Get
        Set(value As String)
            _SQLServer = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set SQL Server User
    ''' </summary>
    Public Property SQLUser As String
        Get
            Return _SQLUser
        End Get
        Set(value As String)
            _SQLUser = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set SQL Server Password
    ''' </summary>
    <XmlIgnore>
    Public Property SQLPass As String
        Get
            Return _SQLPass
        End Get
        Set(value As String)
            _SQLPass = value
        End Set
    End Property

    ''' <summary>
    ''' The element keeps the name SQLPass. A legacy plain-text value loaded here is written back
    ''' encrypted on the next save.
    ''' </summary>
    <XmlElement("SQLPass")>
    Public Property SQLPassStored As String
        Get
            Return ProtectSecret(SQLPass)
        End Get
        Set(value As String)
            SQLPass = UnprotectSecret(value)
        End Set
    End Property

    ''' <summary>
    ''' Get Set SQL BAK File Path
    ''' </summary>
    Public Property SQLBackPath As String
        Get
            Return _SQLBackPath
        End Get
        Set(value As String)
            _SQLBackPath = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set Repeat TRUE/FALSE
    ''' </summary>
    Public Property Repeat As Boolean
        Get
            Return _Repeat
        End Get
        Set(value As Boolean)
            _Repeat = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set EveryOrAt
    ''' </summary>
    Public Property EveryOrAt As String
        Get
            Return _EveryOrAt
        End Get
        Set(value As String)
            _EveryOrAt = value
        End Set
    End Property

    ''' <summary>
    ''' Last backup run time
    ''' </summary>
    Public Property LastBackupTime As Date = DateTime.MinValue

    ''' <summary>
    ''' Days to keep old backups before purging
    ''' </summary>
    Public Property KeepDays As Integer = 30

    ''' <summary>
    ''' Launch at Windows startup
    ''' </summary>
    Public Property StartWithWindows As Boolean = True

    ''' <summary>
    ''' Dark Mode
    ''' </summary>
    Public Property DarkMode As Boolean = False

    ''' <summary>
    ''' Skip dev folders (.git, bin, obj etc.) during backup
    ''' </summary>
    Public Property SkipDevFolders As Boolean = False

    ''' <summary>
    ''' List of Folder
    ''' </summary>
    Public Property ListOfFolder As List(Of ClsFolder)
        Get
            Return _ListOfFolder
        End Get
        Set(value As List(Of ClsFolder))
            _ListOfFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Encrypts a plain-text secret for at-rest storage inside the settings XML.
    ''' Uses DPAPI (CurrentUser scope) so only this Windows account can decrypt.
    ''' </summary>
    ''' <param name="PlainText">Plain text to protect.</param>
    ''' <returns>Stored value prefixed with "dpapi:" or empty string.</returns>
    Private Shared Function ProtectSecret(PlainText As String) As String
        ' Empty and Nothing are both stored as an empty string, never as ciphertext.
        If String.IsNullOrEmpty(PlainText) Then
            Return ""
        End If

        Dim EncryptedBytes As Byte()
        ' With CurrentUser scope, another Windows account cannot decrypt this, and the loaded
        ' password then becomes empty.
        EncryptedBytes = ProtectedData.Protect(Encoding.UTF8.GetBytes(PlainText), Entropy, DataProtectionScope.CurrentUser)

        Return EncryptedPrefix & Convert.ToBase64String(EncryptedBytes)
    End Function

    ''' <summary>
    ''' Decrypts a stored secret. Legacy plain text (no prefix) is returned as-is for backward compatibility.
    ''' </summary>
    ''' <param name="Stored">Stored value.</param>
    ''' <returns>Plain text value.</returns>
    Private Shared Function UnprotectSecret(Stored As String) As String
        If String.IsNullOrEmpty(Stored) Then
            Return ""
        End If

        If Not Stored.StartsWith(EncryptedPrefix, StringComparison.Ordinal) Then
            Return Stored
        End If

        ' Bad Base64, another user's data or changed entropy all end here and return an empty
        ' string, so loading settings never fails on the password.
        Try
            Dim EncryptedBytes As Byte() = Convert.FromBase64String(Stored.Substring(EncryptedPrefix.Length))
            Dim PlainBytes As Byte() = ProtectedData.Unprotect(EncryptedBytes, Entropy, DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(PlainBytes)
        Catch
            Return ""
        End Try
    End Function
End Class
