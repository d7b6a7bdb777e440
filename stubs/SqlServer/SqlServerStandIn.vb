' Stands in for Microsoft SQL Server (TDS over loopback) for the program's SQL backup job: it answers
' the program's database list and its BACKUP DATABASE statements, with one subfolder of a data folder
' per database.

''' <summary>
''' Start: SqlServerStandIn.exe PORT DATAFOLDER USER PASSWORD. It listens on 127.0.0.1:PORT, serves
''' each connection on its own thread and prints one line once it is ready.
''' </summary>
Friend Module SqlServerStandIn

    Friend DataFolder As String
    Friend User As String
    Friend Password As String

    ' The program's database query; a batch matches it with case and runs of white space ignored.
    Private Const DatabasesQuery As String = "SELECT name FROM sys.databases WHERE state = 0 AND name <> N'tempdb' ORDER BY name"

    ' BACKUP DATABASE [name] TO DISK = N'path' WITH …; ]] and '' are the escaped ] and '.
    Private ReadOnly BackupStatement As New Regex("^\s*BACKUP\s+DATABASE\s+\[((?:[^\]]|\]\])+)\]\s+TO\s+DISK\s*=\s*N'((?:[^']|'')*)'", RegexOptions.IgnoreCase)

    Sub Main(ByVal Args As String())
        If Args.Length <> 4 Then
            Console.Error.WriteLine("Usage: SqlServerStandIn PORT DATAFOLDER USER PASSWORD")
            Environment.ExitCode = 2
            Return
        End If
        DataFolder = Path.GetFullPath(Args(1))
        User = Args(2)
        Password = Args(3)

        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Console.WriteLine("SQL Server stand-in ready on 127.0.0.1," & Args(0) & ", databases in " & DataFolder)
        Do
            Dim Session As New TdsSession(Listener.AcceptTcpClient())
            Dim Worker As New Thread(AddressOf Session.Run) With {.IsBackground = True}
            Worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Runs one SQL batch and returns the token stream that answers it.
    ''' </summary>
    Friend Function Execute(ByVal Sql As String) As Byte()
        Dim Tokens As New TdsTokens
        Dim Backup As Match = BackupStatement.Match(Sql)

        If String.Equals(Squeeze(Sql), Squeeze(DatabasesQuery), StringComparison.OrdinalIgnoreCase) Then
            Dim Names As List(Of String) = Databases().Where(Function(n) Not n.Equals("tempdb", StringComparison.OrdinalIgnoreCase)).ToList()
            Tokens.NVarCharColumn("name")
            For Each Name As String In Names
                Tokens.NVarCharRow(Name)
            Next
            Tokens.Done(TdsTokens.DoneCount, TdsTokens.CmdSelect, Names.Count)

        ElseIf Backup.Success Then
            Dim Name As String = Backup.Groups(1).Value.Replace("]]", "]")
            Dim Target As String = Backup.Groups(2).Value.Replace("''", "'")
            Dim Folder As String = Databases().FirstOrDefault(Function(n) n.Equals(Name, StringComparison.OrdinalIgnoreCase))
            If Folder Is Nothing Then
                Tokens.ErrorToken(911, 11, 16, "Database '" & Name & "' does not exist. Make sure that the name is entered correctly.")
                Tokens.ErrorToken(3013, 1, 16, "BACKUP DATABASE is terminating abnormally.")
                Tokens.Done(TdsTokens.DoneError, 0, 0)
            Else
                Try
                    ' WITH INIT: a file of the same name is overwritten. The backup is a ZIP of the
                    ' database's folder.
                    File.Delete(Target)
                    ZipFile.CreateFromDirectory(Path.Combine(DataFolder, Folder), Target)
                    Tokens.Done(0, 0, 0)
                Catch ex As Exception
                    Tokens.ErrorToken(3201, 1, 16, "Cannot open backup device '" & Target & "'. Operating system error (" & ex.Message & ").")
                    Tokens.ErrorToken(3013, 1, 16, "BACKUP DATABASE is terminating abnormally.")
                    Tokens.Done(TdsTokens.DoneError, 0, 0)
                End Try
            End If

        Else
            ' The stand-in knows no other statement.
            Dim FirstWord As String = Sql.Trim().Split()(0)
            Tokens.ErrorToken(102, 1, 15, "Incorrect syntax near '" & FirstWord & "'.")
            Tokens.Done(TdsTokens.DoneError, 0, 0)
        End If

        Return Tokens.ToArray()
    End Function

    ' Each subfolder of the data folder is an online database, in the order of ORDER BY name.
    Private Function Databases() As List(Of String)
        Return Directory.GetDirectories(DataFolder).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Function Squeeze(ByVal Sql As String) As String
        Return Regex.Replace(Sql.Trim(), "\s+", " ")
    End Function
End Module
