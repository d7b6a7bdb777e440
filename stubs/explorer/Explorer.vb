' Stands in for Windows Explorer (explorer.exe): opens a folder, or with /select,"file" the file's
' folder with that file marked, and prints what Explorer would show to standard output. When the
' environment variable EXPLORER_LOG names a file, the same text is appended there as well.
Module Explorer

    Function Main(ByVal Args As String()) As Integer
        ' The runtime has already taken off the quotes the program put round the path.
        Dim Arg As String = String.Join(" ", Args).Trim()
        Dim Selected As String = Nothing
        Dim Folder As String = Arg
        If Arg.StartsWith("/select,", StringComparison.OrdinalIgnoreCase) Then
            Selected = IO.Path.GetFullPath(Arg.Substring(8).Trim(""""c))
            Folder = IO.Path.GetDirectoryName(Selected)
        End If
        Folder = Folder.Trim(""""c)

        Dim Text As New Text.StringBuilder()
        Dim Found As Boolean = IO.Directory.Exists(Folder)
        If Not Found Then
            Text.AppendLine("Windows can't find '" & Folder & "'.")
        Else
            Folder = IO.Path.GetFullPath(Folder)
            Text.AppendLine("Explorer: " & Folder)
            ' Folders first, then files, each by name, as in Explorer's details view.
            Dim Entries = New IO.DirectoryInfo(Folder).GetFileSystemInfos().OrderBy(Function(E) If(TypeOf E Is IO.DirectoryInfo, 0, 1)).ThenBy(Function(E) E.Name, StringComparer.OrdinalIgnoreCase)
            For Each Entry As IO.FileSystemInfo In Entries
                Dim Mark As String = If(Selected IsNot Nothing AndAlso String.Equals(Entry.FullName, Selected, StringComparison.Ordinal), "> ", "  ")
                Dim Size As String = If(TypeOf Entry Is IO.FileInfo, (CType(Entry, IO.FileInfo).Length + 1023) \ 1024 & " KB", "File folder")
                Text.AppendLine(Mark & Entry.Name.PadRight(40) & " " & Entry.LastWriteTime.ToString("yyyy-MM-dd HH:mm") & "  " & Size)
            Next
        End If

        Console.Write(Text.ToString())
        Dim LogFile As String = Environment.GetEnvironmentVariable("EXPLORER_LOG")
        If Not String.IsNullOrEmpty(LogFile) Then IO.File.AppendAllText(LogFile, Text.ToString())
        Return If(Found, 0, 1)
    End Function

End Module
