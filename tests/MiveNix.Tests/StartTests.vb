Imports System.Windows.Forms
Imports MiveNix

Public Class StartTests

    <Fact>
    Public Sub StartLoadsSavedSettingsAndShowsHome()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        Dim MainFolder As String = Path.Combine(Root, "Backups")
        SaveSettings(MainFolder, MakeSource(Root, "Documents", "a.txt"))
        ' Clearing the loaded settings after saving makes the form read them back from the
        ' temporary data folder when it loads.
        MDL.Setting = Nothing

        Using Form As FrmTest = OpenForm()
            Assert.Equal(MainFolder, CType(GetPrivate(Form, "BtnBackupFolder"), Control).Text)
            Dim Pages = CType(GetPrivate(Form, "Pages"), Dictionary(Of String, Control))
            Assert.True(Pages("Home").Visible)
            Assert.Contains("Documents", AllTexts(CType(GetPrivate(Form, "HomeFolderList"), Control)))
            Dim Wizard = CType(GetPrivate(Form, "WizardPanel"), Control)
            ' The check passes whether the wizard panel was never created or exists but is hidden.
            Assert.True(Wizard Is Nothing OrElse Not Wizard.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutMainFolderOpensSetupWizard()
        ' A fresh data folder holds no saved settings and so no main backup folder, which should
        ' make the form show the wizard and hide the content host.
        UseTempDataFolder()

        Using Form As FrmTest = OpenForm()
            Assert.True(CType(GetPrivate(Form, "WizardPanel"), Control).Visible)
            Assert.False(CType(GetPrivate(Form, "ContentHost"), Control).Visible)
        End Using
    End Sub
End Class
