''' <summary>
''' The totals of one backup run, written to Backup.History.csv.
''' </summary>
Public Class ClsBackupSummary
    Public Property StartTime As DateTime
    Public Property EndTime As DateTime
    Public Property FoldersCopied As Integer
    Public Property DatabasesBackedUp As Integer
    Public Property ErrorsCount As Integer
    Public Property SkippedFiles As Integer
    Public Property ZipSizeMB As Double
    Public Property Success As Boolean
    Public Property FailureReason As String = ""

    Public ReadOnly Property DurationSeconds As Double
        Get
            Return (EndTime - StartTime).TotalSeconds
        End Get
    End Property

    ''' <summary>
    ''' SUCCESS for a successful run without problems, PARTIAL for a successful run with problems,
    ''' FAILED otherwise.
    ''' </summary>
    Public ReadOnly Property ResultText As String
        Get
            If Not Success Then Return "FAILED"
            Return If(ErrorsCount = 0, "SUCCESS", "PARTIAL")
        End Get
    End Property
End Class
