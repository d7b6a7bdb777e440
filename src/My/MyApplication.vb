' Removes the minimum splash display time, and when the app is launched again, shows the running
' main window through its tray method.
Namespace My
Partial Class MyApplication

    <Global.System.Diagnostics.DebuggerStepThrough()>
    Protected Overrides Function OnInitialize(ByVal commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
        Me.MinimumSplashScreenDisplayTime = 0
        Return MyBase.OnInitialize(commandLineArgs)
    End Function

    Private Sub MyApplication_StartupNextInstance(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
        ' Default activation is turned off, so ShowFromTray alone reveals the window; if the main
        ' form is not FrmTest, TryCast gives Nothing and nothing is shown.
        e.BringToForeground = False
        Dim FormMain As FrmTest = TryCast(Me.MainForm, FrmTest)
        If FormMain IsNot Nothing Then FormMain.ShowFromTray()
    End Sub

End Class
End Namespace
