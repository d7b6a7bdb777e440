Imports System.Reflection
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports MiveNix

''' <summary>
''' The tests drive the form as a user does, reaching its private controls by name through
''' GetPrivate and CallPrivate, so renaming a private member breaks them.
''' </summary>
Public Class ScreenTests

    ''' <summary>
    ''' Raises a control's event as a user's action does, through its protected On… method, so the
    ''' handlers the form wired up run.
    ''' </summary>
    Private Shared Sub Raise(Target As Control, OnMethod As String, Args As EventArgs)
        ' GetMethod looks the method up on Control, so only On… methods declared there can be
        ' named, while Invoke still runs the target's own override; an unknown name gives Nothing
        ' and the call throws.
        GetType(Control).GetMethod(OnMethod, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Target, New Object() {Args})
    End Sub

    Private Shared Sub Click(Target As Control)
        ' Going through OnClick runs the Click handlers, but no mouse events are raised.
        Raise(Target, "OnClick", EventArgs.Empty)
    End Sub

    Private Shared Function Find(Parent As Control, Text As String) As Control
        ' Depth first: a child is checked, then its whole subtree, before the next child, and the
        ' first match wins; Nothing comes back when no control matches.
        For Each Child As Control In Parent.Controls
            If Child.Text = Text Then Return Child
            Dim Found As Control = Find(Child, Text)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function

    Private Shared Function Page(Form As FrmTest, Key As String) As Control
        ' Pages maps page keys to the form's page panels; an unknown key throws
        ' KeyNotFoundException.
        Return CType(GetPrivate(Form, "Pages"), Dictionary(Of String, Control))(Key)
    End Function

    <Fact>
    Public Sub WizardChecksEachStepAndFinishesWithAFirstBackup()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        Dim Source As String = MakeSource(Root, "Work", "a.txt")
        Dim MainFolder As String = Path.Combine(Root, "Backups")

        Using Form As FrmTest = OpenForm()
            Dim WizPath = CType(GetPrivate(Form, "WizPath"), Control)
            Dim WizError = CType(GetPrivate(Form, "WizError"), Control)
            Dim NextButton = CType(GetPrivate(Form, "BtnWizNext"), Control)
            ' step 1: where to save
            WizPath.Text = ""
            Click(NextButton)
            Assert.Equal("Please choose where to save your backups.", WizError.Text)
            WizPath.Text = "Backups"
            Click(NextButton)
            Assert.Equal("Please enter a full path, for example D:\Backups.", WizError.Text)
            WizPath.Text = MainFolder
            ' The live check beside the path box must not call a full path invalid.
            Assert.DoesNotContain("not valid", CType(GetPrivate(Form, "WizPathCheck"), Control).Text)
            Click(NextButton)
            ' WizStep counts from zero, so 1 means the wizard has moved on to the folder step.
            Assert.Equal(1, GetPrivate(Form, "WizStep"))
            ' step 2: at least one folder
            For Each Suggested As CheckEdit In CType(GetPrivate(Form, "SuggestChecks"), List(Of CheckEdit))
                Suggested.Checked = False
            Next
            Click(NextButton)
            Assert.Equal("Choose at least one folder to back up.", WizError.Text)
            ' The source is added straight to the private extra list instead of through a folder
            ' dialog, and RefreshWizExtraList shows it.
            CType(GetPrivate(Form, "WizExtraFolders"), List(Of String)).Add(Source)
            CallPrivate(Form, "RefreshWizExtraList")
            ' Next and then Back must land on the folder step again, and the final saved list
            ' proves the added folder was kept.
            Click(NextButton)
            Click(CType(GetPrivate(Form, "BtnWizBack"), Control))
            Assert.Equal(1, GetPrivate(Form, "WizStep"))
            Click(NextButton)
            ' step 3: every 3 hours instead of daily, then Finish & back up now
            Click(CType(GetPrivate(Form, "OptHours"), Control))
            Assert.False(CType(GetPrivate(Form, "RadioDaily"), CheckEdit).Checked)
            CType(GetPrivate(Form, "WizHours"), SpinEdit).Value = 3
            ' Next on the last step finishes the wizard and starts a backup that does not block
            ' the click, so the test polls BackupRunning until it ends.
            Click(NextButton)
            WaitUntil(Function() Not CBool(GetPrivate(Form, "BackupRunning")))

            Assert.False(CType(GetPrivate(Form, "WizardPanel"), Control).Visible)
            Assert.Single(Directory.GetFiles(MainFolder, "Backup.*.zip"))
            ' Settings are reread from disk to check what the wizard saved; three hours is stored
            ' as Repeat with EveryOrAt 03:00:00.
            MDL.Setting = Nothing
            MDL.Read()
            Assert.Equal(MainFolder, MDL.Setting.FolderBackup)
            Assert.Equal({Source}, MDL.Setting.ListOfFolder.Select(Function(F) F.Path))
            Assert.True(MDL.Setting.Repeat)
            Assert.Equal("03:00:00", MDL.Setting.EveryOrAt)
        End Using
    End Sub

    <Fact>
    Public Sub SkippingSetupReturnsToHomeWhichOffersSetupAgain()
        UseTempDataFolder()

        Using Form As FrmTest = OpenForm()
            Dim Wizard = CType(GetPrivate(Form, "WizardPanel"), Control)
            ' The Skip link is found by its visible text inside the wizard panel.
            Click(Find(Wizard, "Skip, I'll set it up later"))
            Assert.False(Wizard.Visible)
            Assert.True(Page(Form, "Home").Visible)
            Dim StatusLink = CType(GetPrivate(Form, "StatusLink"), Control)
            ' With setup skipped, the status link offers Start setup, and clicking it shows the
            ' wizard again.
            Assert.Equal("Start setup", StatusLink.Text)
            Click(StatusLink)
            Assert.True(Wizard.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub ListedFolderShowsOnBothCardsWithItsSizeAndNotFoundOnceGone()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        ' a.txt holds 5 bytes; bin is a developer build folder, skipped by the backup and the size
        Dim Source As String = MakeSource(Root, "Docs", "a.txt", Path.Combine("bin", "b.txt"))
        ' MDL.Write saves the changed flag before OpenForm, so the opened form starts with it on
        ' and counts a.txt alone.
        SaveSettings(Path.Combine(Root, "Backups"), Source).SkipDevFolders = True
        MDL.Write()

        Using Form As FrmTest = OpenForm()
            ' Both the Home card and the Folders page list must show the folder's name and its
            ' size; WaitUntil gives the size time to appear.
            For Each ListName As String In {"HomeFolderList", "PageFolderList"}
                Dim List = CType(GetPrivate(Form, ListName), Control)
                WaitUntil(Function() AllTexts(List).Contains("5 B"))
                Assert.Contains("Docs", AllTexts(List))
            Next
        End Using
        ' The folder is deleted between two openings of the form, so the second form finds it gone
        ' and marks it Not found.
        Directory.Delete(Source, True)
        Using Form As FrmTest = OpenForm()
            Dim List = CType(GetPrivate(Form, "HomeFolderList"), Control)
            WaitUntil(Function() AllTexts(List).Contains("Not found"))
        End Using
    End Sub

    <Fact>
    Public Sub HistoryListsRunsNewestFirstAndHomeTheLastThree()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        Dim Missing As String = Path.Combine(Root, "Gone")
        SaveSettings(Path.Combine(Root, "Backups"), MakeSource(Root, "Docs", "a.txt"))

        Using Form As FrmTest = OpenForm()
            ' Three clean runs, then one with a missing folder added, give a newest-first history
            ' of PARTIAL followed by three SUCCESS rows.
            For Run As Integer = 1 To 3
                RunBackup(Form)
            Next
            MDL.Setting.ListOfFolder.Add(New ClsFolder With {.Folder = "Gone", .Path = Missing})
            RunBackup(Form)

            Dim Grid = CType(GetPrivate(Form, "GridControlHistory"), GridControl)
            Dim Rows = CType(Grid.DataSource, List(Of FrmTest.ClsHistoryRow))
            Assert.Equal({"PARTIAL", "SUCCESS", "SUCCESS", "SUCCESS"}, Rows.Select(Function(R) R.Result))
            ' Focusing row 1, the newest SUCCESS run, fills the details box with that run's log,
            ' which starts with its result.
            CType(GetPrivate(Form, "GridViewHistory"), GridView).FocusedRowHandle = 1
            Dim Details As String = CType(GetPrivate(Form, "MemoHistoryDetails"), Control).Text
            Assert.StartsWith("Backup SUCCESS", Details)
            Assert.Contains("[INFO ]  ========== Backup Finished : SUCCESS", Details)

            Dim Recent = CType(GetPrivate(Form, "RecentList"), Control)
            ' The Home list holds three runs and its last control is the PARTIAL run; the status
            ' card then reports one problem and names the missing folder.
            Assert.Equal(3, Recent.Controls.Count)
            Assert.Contains("PARTIAL", AllTexts(Recent.Controls(Recent.Controls.Count - 1)))
            Assert.Equal("Last backup finished with 1 problem", CType(GetPrivate(Form, "StatusTitle"), Control).Text)
            Assert.Equal("Folder not found: " & Missing, CType(GetPrivate(Form, "StatusLine1"), Control).Text)

            ' a recent run and the "See full history" link open the History page
            Click(Recent.Controls(0))
            Assert.True(Page(Form, "History").Visible)
            CallPrivate(Form, "ShowPage", "Home")
            Click(Find(Page(Form, "Home"), "See full history  →"))
            Assert.True(Page(Form, "History").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub DestinationsShowFreeSpaceNotConnectedAndNotSet()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        SaveSettings(Root).FolderBackup2 = Path.Combine(Root, "Usb")
        MDL.Write()

        Using Form As FrmTest = OpenForm()
            ' The three labels are the main, second and cloud destinations in that order: Root
            ' exists and gets a free-space text, Usb was never created, and no cloud folder is
            ' set.
            Dim States = CType(GetPrivate(Form, "DestStateLabels"), Label())
            ' The free-space text may appear only after the form has opened, so it is waited for.
            WaitUntil(Function() States(0).Text.EndsWith(" free"))
            Assert.Equal(ChrW(&H25CF) & "  Not connected", States(1).Text)
            Assert.Equal("Not set", States(2).Text)
            ' a destination row opens Settings
            Click(States(1))
            Assert.True(Page(Form, "Settings").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsPageSavesEveryChange()
        UseTempDataFolder()
        Dim Root As String = NewTempDir()
        SaveSettings(Path.Combine(Root, "Backups"))
        Dim Dropped As String = Directory.CreateDirectory(Path.Combine(Root, "Dropped")).FullName

        ' Each change must save on its own, so the file is read back after each one.
        Dim Saved As Func(Of ClsSettings) = Function()
                                                MDL.Setting = Nothing
                                                MDL.Read()
                                                Return MDL.Setting
                                            End Function
        Using Form As FrmTest = OpenForm()
            ' Each control is changed in code, which must run the same change handler as a user's
            ' edit; the file is read back after every change.
            CType(GetPrivate(Form, "ToggleSwitch2"), ToggleSwitch).IsOn = True
            Assert.True(Saved().Repeat)
            CType(GetPrivate(Form, "TimeEditEveryTime"), TimeSpanEdit).EditValue = New TimeSpan(2, 30, 0)
            Assert.Equal("02:30:00", Saved().EveryOrAt)
            CType(GetPrivate(Form, "SpinEditKeepDays"), SpinEdit).Value = 12
            Assert.Equal(12, Saved().KeepDays)
            CType(GetPrivate(Form, "ChkSkipDevFolders"), CheckEdit).Checked = True
            Assert.True(Saved().SkipDevFolders)
            ' A drop of one folder onto the backup-folder button is simulated with a FileDrop data
            ' object, and the dropped folder must become the main backup folder.
            Raise(CType(GetPrivate(Form, "BtnBackupFolder"), Control), "OnDragDrop",
                  New DragEventArgs(New DataObject(DataFormats.FileDrop, New String() {Dropped}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
            Assert.Equal(Dropped, Saved().FolderBackup)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowHidesItToTheTray()
        UseTempDataFolder()
        SaveSettings(NewTempDir())

        Using Form As FrmTest = OpenForm()
            ' Closing must only hide the window: after Pump the form is hidden but not disposed,
            ' and ShowFromTray brings it back.
            Form.Close()
            Pump()
            Assert.False(Form.Visible)
            Assert.False(Form.IsDisposed)
            Form.ShowFromTray()
            Pump()
            Assert.True(Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub DarkModeIsSavedAndRecoloursThePages()
        UseTempDataFolder()
        SaveSettings(NewTempDir())

        Using Form As FrmTest = OpenForm()
            Dim Switch = CType(GetPrivate(Form, "ThemeSwitch"), ToggleSwitch)
            ' Turning the switch on must recolour pages and cards with the dark theme at once and
            ' save DarkMode; turning it off restores the light background, checked on a different
            ' page.
            Switch.IsOn = True
            Assert.Equal(UiTheme.Dark.Bg, Page(Form, "Home").BackColor)
            Assert.Equal(UiTheme.Dark.Surface, CType(GetPrivate(Form, "StatusCard"), Control).BackColor)
            MDL.Setting = Nothing
            MDL.Read()
            Assert.True(MDL.Setting.DarkMode)
            Switch.IsOn = False
            Assert.Equal(UiTheme.Light.Bg, Page(Form, "History").BackColor)
        End Using
    End Sub
End Class
