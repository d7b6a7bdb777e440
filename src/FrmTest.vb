' Declares the fields of a DevExpress form used to set up and run backups: designer controls for
' SQL server login, backup and cloud folder paths, scheduling, retention days and a run-history
' grid, plus hand-built fields for navigation, a status banner, a home page and a multi-step setup
' wizard. Dispose frees the designer's component container and then lets the base form release
' itself. Constants fix the startup argument, the registry Run key path, a cap on history rows, a
' free-space threshold and the retention limits.
Imports DevExpress.XtraEditors

Partial Public Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only on an explicit Dispose(True), not from
        ' finalization, and the Nothing check covers a form whose designer never created the
        ' container.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Runs on both paths, so the base form always frees its own window handle and child
        ' controls, whether or not the container existed.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents so that methods with Handles clauses can bind directly to these
    ''' controls' events.
    ''' </summary>
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents LblBackupFolder As System.Windows.Forms.Label
    Friend WithEvents BtnBackupFolder As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents TextEditPassword As DevExpress.XtraEditors.TextEdit
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TextEditUser As DevExpress.XtraEditors.TextEdit
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TextEditServer As DevExpress.XtraEditors.TextEdit
    Friend WithEvents SimpleButton3 As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents ClsFolderBindingSource As BindingSource
    Friend WithEvents ToggleSwitchSQL As DevExpress.XtraEditors.ToggleSwitch
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ToggleSwitch2 As DevExpress.XtraEditors.ToggleSwitch
    Friend WithEvents Label2 As Label
    Friend WithEvents TimeEditEveryTime As DevExpress.XtraEditors.TimeSpanEdit
    Friend WithEvents Label10 As Label
    Friend WithEvents BtnBackupFolder2 As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents Label11 As Label
    Friend WithEvents ButtonEditSERVERPATH As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents Label12 As Label
    Friend WithEvents CloudFolderPath As DevExpress.XtraEditors.ButtonEdit
    Friend WithEvents LabelKeepDays As Label
    Friend WithEvents SpinEditKeepDays As DevExpress.XtraEditors.SpinEdit
    Friend WithEvents LabelKeepDaysHint As Label
    Friend WithEvents CheckStartWithWindows As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents GridControlHistory As DevExpress.XtraGrid.GridControl
    Friend WithEvents GridViewHistory As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents MemoHistoryDetails As DevExpress.XtraEditors.MemoEdit

    ' ── Tray / Startup ─────────────────────────────────────────────────────
    Private Const StartupArgument As String = "/minimized"
    ''' <summary>
    ''' Relative path of the Windows Run key; a value stored under it in a user or machine hive is
    ''' launched at logon.
    ''' </summary>
    Private Const RunKeyPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"


    ' ── History ─────────────────────────────────────────────────────────────
    Private Const MaxHistoryRows As Integer = 500


    ' ── Navigation ─────────────────────────────────────────────────────────
    Private NavPanel As Panel
    ''' <summary>
    ''' Unlike the designer controls above, these are plain fields, not WithEvents, so their events
    ''' cannot use Handles clauses and must be attached with AddHandler.
    ''' </summary>
    Private ContentHost As Panel
    Private ThemeSwitch As ToggleSwitch
    Private ChkSkipDevFolders As CheckEdit   ' toggle for the "common dev folders" exclusions

    ' status banner
    Private StatusCard As RoundPanel
    Private StatusIcon As IconBox
    Private StatusTitle As Label
    Private StatusLine1 As Label
    Private StatusLine2 As Label
    Private StatusLink As Label
    ''' <summary>
    ''' Holds a parameterless delegate and stays Nothing until assigned, so any caller must check it
    ''' before invoking.
    ''' </summary>
    Private StatusLinkAction As Action

    ' Home page widgets
    Private BtnBackupNow As GradientButton
    Private BtnRestore As FlatButton

    ' destination availability
    Private DestFooter As Label
    Private DestChecking As Boolean
    Private DestPending As Boolean

    ' Home page — recent backup runs + last failure
    Private RecentList As Panel

    ' ── Setup wizard ───────────────────────────────────────────────────────
    'setup wizard (full-screen panel used for first-run onboarding)
    Private WizardPanel As Panel
    Private WizStepBar As StepBar
    Private WizStep As Integer
    Private BtnWizNext As GradientButton
    Private BtnWizBack As FlatButton
    Private WizError As Label

    ' step 1 drive cards
    Private WizPath As DevExpress.XtraEditors.TextEdit
    Private WizPathCheck As Label

    ' step 2 suggestions
    Private WizExtraList As DevExpress.XtraEditors.XtraScrollableControl

    ' step 3 schedule
    Private OptDaily As RoundPanel
    Private OptHours As RoundPanel
    Private RadioDaily As CheckEdit
    Private RadioHours As CheckEdit
    Private WizTime As DevExpress.XtraEditors.TimeSpanEdit
    Private WizHours As DevExpress.XtraEditors.SpinEdit
    Private WizStartWin As DevExpress.XtraEditors.CheckEdit

    ''' <summary>
    ''' 5 × 1024 × 1024 × 1024 = 5,368,709,120 bytes, so the threshold uses binary gigabytes, and a
    ''' drive reporting 5.0 decimal GB free falls below it.
    ''' </summary>
    Private Const MinFreeForBackup As Long = 5368709120L  ' 5 GB

    Private CurrentSummary As ClsBackupSummary

    ' ── Retention ────────────────────────────────────────────────────────────
    Private Const MinBackupsToKeep As Integer = 3
    ''' <summary>
    ''' Const values are compiled into each place that reads them, so changing either retention
    ''' limit takes a rebuild.
    ''' </summary>
    Private Const LogKeepDays As Integer = 90
End Class
