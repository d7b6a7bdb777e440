Imports System.Windows.Forms
Imports MiveNix

Public Class ScreenTests
    <Fact>
    Public Sub Debug()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        SaveSettings(Path.Combine(Root, "Backups"), MakeSource(Root, "Docs", "a.txt"))
        Using Form As FrmTest = OpenForm()
            Pump(500)
            Dim L = CType(GetPrivate(Form, "HomeFolderList"), Control)
            For Each R As Control In L.Controls
                Console.WriteLine("ROW " & R.GetType().Name & " " & R.Bounds.ToString())
                For Each C As Control In R.Controls
                    Console.WriteLine("  " & C.GetType().Name & " '" & C.Text & "' " & C.Bounds.ToString() & " vis=" & C.Visible)
                Next
            Next
        End Using
    End Sub
End Class
