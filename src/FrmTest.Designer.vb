Partial Class FrmTest
    Inherits DevExpress.XtraEditors.XtraForm

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmTest))
        Dim EditorButtonImageOptions1 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject1 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject2 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject3 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject4 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions2 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject5 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject6 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject7 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject8 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions3 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject9 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject10 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject11 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject12 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions4 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject13 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject14 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject15 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject16 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions5 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject17 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject18 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject19 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject20 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim EditorButtonImageOptions6 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject21 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject22 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject23 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject24 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Me.ClsFolderBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Label11 = New System.Windows.Forms.Label()
        Me.ButtonEditSERVERPATH = New DevExpress.XtraEditors.ButtonEdit()
        Me.ToggleSwitchSQL = New DevExpress.XtraEditors.ToggleSwitch()
        Me.SimpleButton3 = New DevExpress.XtraEditors.SimpleButton()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.TextEditPassword = New DevExpress.XtraEditors.TextEdit()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TextEditUser = New DevExpress.XtraEditors.TextEdit()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TextEditServer = New DevExpress.XtraEditors.TextEdit()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.CloudFolderPath = New DevExpress.XtraEditors.ButtonEdit()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.BtnBackupFolder2 = New DevExpress.XtraEditors.ButtonEdit()
        Me.TimeEditEveryTime = New DevExpress.XtraEditors.TimeSpanEdit()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ToggleSwitch2 = New DevExpress.XtraEditors.ToggleSwitch()
        Me.LabelKeepDays = New System.Windows.Forms.Label()
        Me.SpinEditKeepDays = New DevExpress.XtraEditors.SpinEdit()
        Me.LabelKeepDaysHint = New System.Windows.Forms.Label()
        Me.CheckStartWithWindows = New DevExpress.XtraEditors.CheckEdit()
        Me.GridControlHistory = New DevExpress.XtraGrid.GridControl()
        Me.GridViewHistory = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.MemoHistoryDetails = New DevExpress.XtraEditors.MemoEdit()
        Me.LblBackupFolder = New System.Windows.Forms.Label()
        Me.BtnBackupFolder = New DevExpress.XtraEditors.ButtonEdit()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.ClsFolderBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ButtonEditSERVERPATH.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ToggleSwitchSQL.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TextEditPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TextEditUser.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TextEditServer.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridControlHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GridViewHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MemoHistoryDetails.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CloudFolderPath.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BtnBackupFolder2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TimeEditEveryTime.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ToggleSwitch2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SpinEditKeepDays.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CheckStartWithWindows.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BtnBackupFolder.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ClsFolderBindingSource
        '
        Me.ClsFolderBindingSource.DataSource = GetType(MiveNix.ClsFolder)
        '
        'GridControlHistory
        '
        Me.Controls.Add(Me.MemoHistoryDetails)
        Me.Controls.Add(Me.GridControlHistory)
        Me.GridControlHistory.Dock = System.Windows.Forms.DockStyle.Top
        Me.GridControlHistory.Location = New System.Drawing.Point(3, 3)
        Me.GridControlHistory.MainView = Me.GridViewHistory
        Me.GridControlHistory.Name = "GridControlHistory"
        Me.GridControlHistory.Size = New System.Drawing.Size(675, 180)
        Me.GridControlHistory.TabIndex = 0
        Me.GridControlHistory.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.GridViewHistory})
        '
        'GridViewHistory
        '
        Me.GridViewHistory.GridControl = Me.GridControlHistory
        Me.GridViewHistory.Name = "GridViewHistory"
        Me.GridViewHistory.OptionsBehavior.Editable = False
        Me.GridViewHistory.OptionsView.ShowGroupPanel = False
        Me.GridViewHistory.OptionsView.ShowIndicator = False
        '
        'MemoHistoryDetails
        '
        Me.MemoHistoryDetails.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MemoHistoryDetails.Location = New System.Drawing.Point(3, 183)
        Me.MemoHistoryDetails.Name = "MemoHistoryDetails"
        Me.MemoHistoryDetails.Properties.Appearance.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MemoHistoryDetails.Properties.Appearance.Options.UseFont = True
        Me.MemoHistoryDetails.Properties.ReadOnly = True
        Me.MemoHistoryDetails.Properties.WordWrap = False
        Me.MemoHistoryDetails.Size = New System.Drawing.Size(675, 139)
        Me.MemoHistoryDetails.TabIndex = 1
        '
        'Label11
        '
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.ButtonEditSERVERPATH)
        Me.Controls.Add(Me.ToggleSwitchSQL)
        Me.Controls.Add(Me.SimpleButton3)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.TextEditPassword)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TextEditUser)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextEditServer)
        Me.Label11.AutoSize = True
        Me.Label11.BackColor = System.Drawing.SystemColors.MenuText
        Me.Label11.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(4, 153)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(125, 19)
        Me.Label11.TabIndex = 18
        Me.Label11.Text = "BACKUP PATH"
        '
        'ButtonEditSERVERPATH
        '
        Me.ButtonEditSERVERPATH.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonEditSERVERPATH.Location = New System.Drawing.Point(224, 150)
        Me.ButtonEditSERVERPATH.Name = "ButtonEditSERVERPATH"
        Me.ButtonEditSERVERPATH.Properties.Appearance.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ButtonEditSERVERPATH.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonEditSERVERPATH.Properties.Appearance.ForeColor = System.Drawing.Color.Blue
        Me.ButtonEditSERVERPATH.Properties.Appearance.Options.UseBackColor = True
        Me.ButtonEditSERVERPATH.Properties.Appearance.Options.UseFont = True
        Me.ButtonEditSERVERPATH.Properties.Appearance.Options.UseForeColor = True
        Me.ButtonEditSERVERPATH.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.ButtonEditSERVERPATH.Properties.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat
        Me.ButtonEditSERVERPATH.Size = New System.Drawing.Size(439, 26)
        Me.ButtonEditSERVERPATH.TabIndex = 17
        '
        'ToggleSwitchSQL
        '
        Me.ToggleSwitchSQL.Location = New System.Drawing.Point(6, 22)
        Me.ToggleSwitchSQL.Name = "ToggleSwitchSQL"
        Me.ToggleSwitchSQL.Properties.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.ToggleSwitchSQL.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToggleSwitchSQL.Properties.Appearance.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.ToggleSwitchSQL.Properties.Appearance.Options.UseBackColor = True
        Me.ToggleSwitchSQL.Properties.Appearance.Options.UseFont = True
        Me.ToggleSwitchSQL.Properties.Appearance.Options.UseForeColor = True
        Me.ToggleSwitchSQL.Properties.GlyphAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.ToggleSwitchSQL.Properties.OffText = "SQL Backup"
        Me.ToggleSwitchSQL.Properties.OnText = "SQL Backup"
        Me.ToggleSwitchSQL.Size = New System.Drawing.Size(293, 26)
        Me.ToggleSwitchSQL.TabIndex = 16
        '
        'SimpleButton3
        '
        Me.SimpleButton3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SimpleButton3.Appearance.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SimpleButton3.Appearance.ForeColor = System.Drawing.Color.Blue
        Me.SimpleButton3.Appearance.GradientMode = System.Drawing.Drawing2D.LinearGradientMode.Vertical
        Me.SimpleButton3.Appearance.Options.UseFont = True
        Me.SimpleButton3.Appearance.Options.UseForeColor = True
        Me.SimpleButton3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.SimpleButton3.ImageOptions.Image = CType(resources.GetObject("SimpleButton3.ImageOptions.Image"), System.Drawing.Image)
        Me.SimpleButton3.Location = New System.Drawing.Point(463, 182)
        Me.SimpleButton3.LookAndFeel.SkinName = "Office 2013"
        Me.SimpleButton3.LookAndFeel.UseDefaultLookAndFeel = False
        Me.SimpleButton3.Name = "SimpleButton3"
        Me.SimpleButton3.Size = New System.Drawing.Size(200, 47)
        Me.SimpleButton3.TabIndex = 15
        Me.SimpleButton3.Text = "Save Connection"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.BackColor = System.Drawing.SystemColors.MenuText
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(4, 121)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(104, 19)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "PASSWORD"
        '
        'TextEditPassword
        '
        Me.TextEditPassword.Location = New System.Drawing.Point(224, 118)
        Me.TextEditPassword.Name = "TextEditPassword"
        Me.TextEditPassword.Properties.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.TextEditPassword.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextEditPassword.Properties.Appearance.Options.UseBackColor = True
        Me.TextEditPassword.Properties.Appearance.Options.UseFont = True
        Me.TextEditPassword.Properties.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TextEditPassword.Size = New System.Drawing.Size(151, 26)
        Me.TextEditPassword.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.BackColor = System.Drawing.SystemColors.MenuText
        Me.Label4.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(4, 89)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 19)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "USER"
        '
        'TextEditUser
        '
        Me.TextEditUser.Location = New System.Drawing.Point(224, 86)
        Me.TextEditUser.Name = "TextEditUser"
        Me.TextEditUser.Properties.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.TextEditUser.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextEditUser.Properties.Appearance.Options.UseBackColor = True
        Me.TextEditUser.Properties.Appearance.Options.UseFont = True
        Me.TextEditUser.Size = New System.Drawing.Size(151, 26)
        Me.TextEditUser.TabIndex = 2
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.SystemColors.MenuText
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(4, 57)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(164, 19)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "SERVER NAME / IP"
        '
        'TextEditServer
        '
        Me.TextEditServer.Location = New System.Drawing.Point(224, 54)
        Me.TextEditServer.Name = "TextEditServer"
        Me.TextEditServer.Properties.Appearance.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.TextEditServer.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextEditServer.Properties.Appearance.Options.UseBackColor = True
        Me.TextEditServer.Properties.Appearance.Options.UseFont = True
        Me.TextEditServer.Size = New System.Drawing.Size(151, 26)
        Me.TextEditServer.TabIndex = 0
        '
        'Label12
        '
        Me.Controls.Add(Me.CheckStartWithWindows)
        Me.Controls.Add(Me.LabelKeepDaysHint)
        Me.Controls.Add(Me.SpinEditKeepDays)
        Me.Controls.Add(Me.LabelKeepDays)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.CloudFolderPath)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.BtnBackupFolder2)
        Me.Controls.Add(Me.TimeEditEveryTime)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ToggleSwitch2)
        Me.Controls.Add(Me.LblBackupFolder)
        Me.Controls.Add(Me.BtnBackupFolder)
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Black
        Me.Label12.Location = New System.Drawing.Point(11, 132)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(99, 19)
        Me.Label12.TabIndex = 18
        Me.Label12.Text = "Cloud Folder"
        '
        'CloudFolderPath
        '
        Me.CloudFolderPath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloudFolderPath.Location = New System.Drawing.Point(139, 123)
        Me.CloudFolderPath.Name = "CloudFolderPath"
        Me.CloudFolderPath.Properties.Appearance.BackColor = System.Drawing.Color.WhiteSmoke
        Me.CloudFolderPath.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CloudFolderPath.Properties.Appearance.ForeColor = System.Drawing.Color.Blue
        Me.CloudFolderPath.Properties.Appearance.Options.UseBackColor = True
        Me.CloudFolderPath.Properties.Appearance.Options.UseFont = True
        Me.CloudFolderPath.Properties.Appearance.Options.UseForeColor = True
        EditorButtonImageOptions1.SvgImage = CType(resources.GetObject("EditorButtonImageOptions1.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        EditorButtonImageOptions2.SvgImage = CType(resources.GetObject("EditorButtonImageOptions2.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.CloudFolderPath.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions1, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject1, SerializableAppearanceObject2, SerializableAppearanceObject3, SerializableAppearanceObject4, "", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.Default), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions2, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject5, SerializableAppearanceObject6, SerializableAppearanceObject7, SerializableAppearanceObject8, "", "Cloud", Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        Me.CloudFolderPath.Properties.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat
        Me.CloudFolderPath.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.CloudFolderPath.Size = New System.Drawing.Size(530, 38)
        Me.CloudFolderPath.TabIndex = 17
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.Black
        Me.Label10.Location = New System.Drawing.Point(11, 88)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(122, 19)
        Me.Label10.TabIndex = 16
        Me.Label10.Text = "Backup Folder 2"
        '
        'BtnBackupFolder2
        '
        Me.BtnBackupFolder2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBackupFolder2.Location = New System.Drawing.Point(139, 79)
        Me.BtnBackupFolder2.Name = "BtnBackupFolder2"
        Me.BtnBackupFolder2.Properties.Appearance.BackColor = System.Drawing.Color.WhiteSmoke
        Me.BtnBackupFolder2.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnBackupFolder2.Properties.Appearance.ForeColor = System.Drawing.Color.Blue
        Me.BtnBackupFolder2.Properties.Appearance.Options.UseBackColor = True
        Me.BtnBackupFolder2.Properties.Appearance.Options.UseFont = True
        Me.BtnBackupFolder2.Properties.Appearance.Options.UseForeColor = True
        EditorButtonImageOptions3.SvgImage = CType(resources.GetObject("EditorButtonImageOptions3.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        EditorButtonImageOptions4.SvgImage = CType(resources.GetObject("EditorButtonImageOptions4.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnBackupFolder2.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions3, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject9, SerializableAppearanceObject10, SerializableAppearanceObject11, SerializableAppearanceObject12, "", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.Default), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions4, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject13, SerializableAppearanceObject14, SerializableAppearanceObject15, SerializableAppearanceObject16, "", "Backup2", Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        Me.BtnBackupFolder2.Properties.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat
        Me.BtnBackupFolder2.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.BtnBackupFolder2.Size = New System.Drawing.Size(530, 38)
        Me.BtnBackupFolder2.TabIndex = 15
        '
        'TimeEditEveryTime
        '
        Me.TimeEditEveryTime.EditValue = System.TimeSpan.Parse("00:00:00")
        Me.TimeEditEveryTime.Location = New System.Drawing.Point(139, 215)
        Me.TimeEditEveryTime.Name = "TimeEditEveryTime"
        Me.TimeEditEveryTime.Properties.AllowEditDays = False
        Me.TimeEditEveryTime.Properties.AllowEditSeconds = False
        Me.TimeEditEveryTime.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TimeEditEveryTime.Properties.Appearance.Options.UseFont = True
        Me.TimeEditEveryTime.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.TimeEditEveryTime.Properties.DisplayFormat.FormatString = "HH:mm"
        Me.TimeEditEveryTime.Properties.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.TimeEditEveryTime.Properties.EditFormat.FormatString = "HH:mm"
        Me.TimeEditEveryTime.Properties.EditFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.TimeEditEveryTime.Properties.Mask.EditMask = "HH:mm"
        Me.TimeEditEveryTime.Size = New System.Drawing.Size(100, 26)
        Me.TimeEditEveryTime.TabIndex = 14
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(9, 218)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(119, 23)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Every :"
        '
        'ToggleSwitch2
        '
        Me.ToggleSwitch2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ToggleSwitch2.Location = New System.Drawing.Point(13, 173)
        Me.ToggleSwitch2.Name = "ToggleSwitch2"
        Me.ToggleSwitch2.Properties.Appearance.BackColor = System.Drawing.Color.Transparent
        Me.ToggleSwitch2.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToggleSwitch2.Properties.Appearance.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.ToggleSwitch2.Properties.Appearance.Options.UseBackColor = True
        Me.ToggleSwitch2.Properties.Appearance.Options.UseFont = True
        Me.ToggleSwitch2.Properties.Appearance.Options.UseForeColor = True
        Me.ToggleSwitch2.Properties.GlyphAlignment = DevExpress.Utils.HorzAlignment.Far
        Me.ToggleSwitch2.Properties.OffText = "Once a day, at a fixed time"
        Me.ToggleSwitch2.Properties.OnText = "Repeat during the day"
        Me.ToggleSwitch2.Size = New System.Drawing.Size(656, 26)
        Me.ToggleSwitch2.TabIndex = 11
        '
        'LabelKeepDays
        '
        Me.LabelKeepDays.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelKeepDays.ForeColor = System.Drawing.Color.Black
        Me.LabelKeepDays.Location = New System.Drawing.Point(9, 264)
        Me.LabelKeepDays.Name = "LabelKeepDays"
        Me.LabelKeepDays.Size = New System.Drawing.Size(124, 23)
        Me.LabelKeepDays.TabIndex = 19
        Me.LabelKeepDays.Text = "Keep (days) :"
        '
        'SpinEditKeepDays
        '
        Me.SpinEditKeepDays.EditValue = New Decimal(New Integer() {30, 0, 0, 0})
        Me.SpinEditKeepDays.Location = New System.Drawing.Point(139, 261)
        Me.SpinEditKeepDays.Name = "SpinEditKeepDays"
        Me.SpinEditKeepDays.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SpinEditKeepDays.Properties.Appearance.Options.UseFont = True
        Me.SpinEditKeepDays.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.SpinEditKeepDays.Properties.IsFloatValue = False
        Me.SpinEditKeepDays.Properties.MaxValue = New Decimal(New Integer() {3650, 0, 0, 0})
        Me.SpinEditKeepDays.Size = New System.Drawing.Size(100, 26)
        Me.SpinEditKeepDays.TabIndex = 20
        '
        'LabelKeepDaysHint
        '
        Me.LabelKeepDaysHint.AutoSize = True
        Me.LabelKeepDaysHint.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelKeepDaysHint.ForeColor = System.Drawing.Color.DimGray
        Me.LabelKeepDaysHint.Location = New System.Drawing.Point(245, 267)
        Me.LabelKeepDaysHint.Name = "LabelKeepDaysHint"
        Me.LabelKeepDaysHint.Size = New System.Drawing.Size(250, 14)
        Me.LabelKeepDaysHint.TabIndex = 21
        Me.LabelKeepDaysHint.Text = "Older backups are deleted.  0 = keep all"
        '
        'CheckStartWithWindows
        '
        Me.CheckStartWithWindows.Location = New System.Drawing.Point(11, 296)
        Me.CheckStartWithWindows.Name = "CheckStartWithWindows"
        Me.CheckStartWithWindows.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckStartWithWindows.Properties.Appearance.ForeColor = System.Drawing.Color.Black
        Me.CheckStartWithWindows.Properties.Appearance.Options.UseFont = True
        Me.CheckStartWithWindows.Properties.Appearance.Options.UseForeColor = True
        Me.CheckStartWithWindows.Properties.Caption = "Start with Windows (so scheduled backups run automatically)"
        Me.CheckStartWithWindows.Size = New System.Drawing.Size(MaxHistoryRows, 22)
        Me.CheckStartWithWindows.TabIndex = 22
        '
        'LblBackupFolder
        '
        Me.LblBackupFolder.AutoSize = True
        Me.LblBackupFolder.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblBackupFolder.ForeColor = System.Drawing.Color.Black
        Me.LblBackupFolder.Location = New System.Drawing.Point(11, 44)
        Me.LblBackupFolder.Name = "LblBackupFolder"
        Me.LblBackupFolder.Size = New System.Drawing.Size(108, 19)
        Me.LblBackupFolder.TabIndex = 8
        Me.LblBackupFolder.Text = "Backup Folder"
        '
        'BtnBackupFolder
        '
        Me.BtnBackupFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BtnBackupFolder.Location = New System.Drawing.Point(139, 35)
        Me.BtnBackupFolder.Name = "BtnBackupFolder"
        Me.BtnBackupFolder.Properties.Appearance.BackColor = System.Drawing.Color.WhiteSmoke
        Me.BtnBackupFolder.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnBackupFolder.Properties.Appearance.ForeColor = System.Drawing.Color.Blue
        Me.BtnBackupFolder.Properties.Appearance.Options.UseBackColor = True
        Me.BtnBackupFolder.Properties.Appearance.Options.UseFont = True
        Me.BtnBackupFolder.Properties.Appearance.Options.UseForeColor = True
        EditorButtonImageOptions5.SvgImage = CType(resources.GetObject("EditorButtonImageOptions5.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        EditorButtonImageOptions6.SvgImage = CType(resources.GetObject("EditorButtonImageOptions6.SvgImage"), DevExpress.Utils.Svg.SvgImage)
        Me.BtnBackupFolder.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions5, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject17, SerializableAppearanceObject18, SerializableAppearanceObject19, SerializableAppearanceObject20, "", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.Default), New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Glyph, "", -1, True, True, False, EditorButtonImageOptions6, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject21, SerializableAppearanceObject22, SerializableAppearanceObject23, SerializableAppearanceObject24, "", "Backup1", Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        Me.BtnBackupFolder.Properties.ButtonsStyle = DevExpress.XtraEditors.Controls.BorderStyles.UltraFlat
        Me.BtnBackupFolder.Properties.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        Me.BtnBackupFolder.Size = New System.Drawing.Size(530, 38)
        Me.BtnBackupFolder.TabIndex = 7
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.Icon = CType(resources.GetObject("NotifyIcon1.Icon"), System.Drawing.Icon)
        Me.NotifyIcon1.Text = "GarroTix Backup"
        Me.NotifyIcon1.Visible = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 60000
        Me.Timer1.Tag = "3600000"
        '
        'FrmTest
        '
        Me.ClientSize = New System.Drawing.Size(966, 541)
        Me.FormBorderEffect = DevExpress.XtraEditors.FormBorderEffect.Shadow
        Me.IconOptions.Icon = CType(resources.GetObject("FrmTest.IconOptions.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(950, 534)
        Me.Name = "FrmTest"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "GarroTix Backup"
        CType(Me.ClsFolderBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ButtonEditSERVERPATH.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ToggleSwitchSQL.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextEditPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextEditUser.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TextEditServer.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridControlHistory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GridViewHistory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MemoHistoryDetails.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CloudFolderPath.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BtnBackupFolder2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TimeEditEveryTime.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ToggleSwitch2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SpinEditKeepDays.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CheckStartWithWindows.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BtnBackupFolder.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
