''' <summary>
''' Plain data holder for one backup folder. Its public read/write properties and implicit
''' parameterless constructor let XmlSerializer round-trip it inside ClsSettings.ListOfFolder.
''' </summary>
Public Class ClsFolder

    Private _Id As Integer
    Private FolderName As String
    Private _path As String

    ''' <summary>
    ''' Get Set Folder ID
    ''' </summary>
    Public Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set Folder Name
    ''' </summary>
    Public Property Folder As String
        Get
            Return FolderName
        End Get
        Set(value As String)
            FolderName = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set Folder Path
    ''' </summary>
    Public Property Path As String
        Get
            Return _path
        End Get
        Set(value As String)
            _path = value
        End Set
    End Property
End Class
