Option Strict Off
Option Explicit On
Partial Class MainWindow
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWindow))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.NumTests = New System.Windows.Forms.TextBox
        Me.EditLog = New System.Windows.Forms.TextBox
        Me.ConnMaster = New System.Windows.Forms.ComboBox
        Me.TestPlanSelector = New System.Windows.Forms.ComboBox
        Me.ConnSlave = New System.Windows.Forms.ComboBox
        Me.MasterConnLbl = New System.Windows.Forms.Label
        Me.TestPlanLbl = New System.Windows.Forms.Label
        Me.NumTestsLbl = New System.Windows.Forms.Label
        Me.StatusBar1 = New System.Windows.Forms.StatusBar
        Me.TestStatus = New System.Windows.Forms.StatusBarPanel
        Me.Progress = New System.Windows.Forms.StatusBarPanel
        Me.ToolBar1 = New System.Windows.Forms.ToolBar
        Me.RunTests = New System.Windows.Forms.ToolBarButton
        Me.StopTest = New System.Windows.Forms.ToolBarButton
        Me.Description = New System.Windows.Forms.TextBox
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.DllSel = New System.Windows.Forms.ComboBox
        Me.DllLbl = New System.Windows.Forms.Label
        Me.NvmSizeCombo = New System.Windows.Forms.ComboBox
        Me.NvmSizeLbl = New System.Windows.Forms.Label
        Me.MasterPortLbl = New System.Windows.Forms.Label
        Me.MasterPortCombo = New System.Windows.Forms.ComboBox
        Me.SlavePortLbl = New System.Windows.Forms.Label
        Me.SlavePortCombo = New System.Windows.Forms.ComboBox
        Me.TestOpt1Combo = New System.Windows.Forms.ComboBox
        Me.TestOpt1Label = New System.Windows.Forms.Label
        Me.StopOnFailChkBox = New System.Windows.Forms.CheckBox
        Me.TextBoxSPIUnlockKey = New System.Windows.Forms.TextBox
        Me.CheckBoxSPIUnlock = New System.Windows.Forms.CheckBox
        Me.SpiUnlockKeyLbl = New System.Windows.Forms.Label
        Me.TestFilesFolderEdit = New System.Windows.Forms.TextBox
        Me.TestFilesLbl = New System.Windows.Forms.Label
        Me.TestFilesBrowseBtn = New System.Windows.Forms.Button
        Me.FolderBrowserDlg = New System.Windows.Forms.FolderBrowserDialog
        Dim SlaveConnLbl As System.Windows.Forms.Label
        SlaveConnLbl = New System.Windows.Forms.Label
        CType(Me.TestStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Progress, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SlaveConnLbl
        '
        SlaveConnLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        SlaveConnLbl.Location = New System.Drawing.Point(9, 246)
        SlaveConnLbl.Name = "SlaveConnLbl"
        SlaveConnLbl.Size = New System.Drawing.Size(45, 24)
        SlaveConnLbl.TabIndex = 15
        SlaveConnLbl.Text = "Slave:"
        SlaveConnLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'NumTests
        '
        Me.NumTests.BackColor = System.Drawing.SystemColors.Window
        Me.NumTests.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.NumTests.ForeColor = System.Drawing.SystemColors.WindowText
        Me.NumTests.Location = New System.Drawing.Point(102, 312)
        Me.NumTests.MaxLength = 0
        Me.NumTests.Name = "NumTests"
        Me.NumTests.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.NumTests.Size = New System.Drawing.Size(52, 20)
        Me.NumTests.TabIndex = 23
        Me.NumTests.Text = "1"
        Me.NumTests.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'EditLog
        '
        Me.EditLog.AcceptsReturn = True
        Me.EditLog.BackColor = System.Drawing.SystemColors.Window
        Me.EditLog.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.EditLog.ForeColor = System.Drawing.SystemColors.WindowText
        Me.EditLog.Location = New System.Drawing.Point(339, 48)
        Me.EditLog.MaxLength = 0
        Me.EditLog.Multiline = True
        Me.EditLog.Name = "EditLog"
        Me.EditLog.ReadOnly = True
        Me.EditLog.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.EditLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.EditLog.Size = New System.Drawing.Size(440, 288)
        Me.EditLog.TabIndex = 26
        Me.EditLog.TabStop = False
        '
        'ConnMaster
        '
        Me.ConnMaster.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ConnMaster.Enabled = False
        Me.ConnMaster.Items.AddRange(New Object() {"BCSP", "H4", "H5", "USB", "SPI"})
        Me.ConnMaster.Location = New System.Drawing.Point(56, 214)
        Me.ConnMaster.Name = "ConnMaster"
        Me.ConnMaster.Size = New System.Drawing.Size(98, 22)
        Me.ConnMaster.TabIndex = 12
        '
        'TestPlanSelector
        '
        Me.TestPlanSelector.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TestPlanSelector.Enabled = False
        Me.TestPlanSelector.Location = New System.Drawing.Point(8, 128)
        Me.TestPlanSelector.Name = "TestPlanSelector"
        Me.TestPlanSelector.Size = New System.Drawing.Size(325, 22)
        Me.TestPlanSelector.TabIndex = 6
        '
        'ConnSlave
        '
        Me.ConnSlave.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ConnSlave.Enabled = False
        Me.ConnSlave.Items.AddRange(New Object() {"BCSP", "H4", "H5", "USB", "SPI"})
        Me.ConnSlave.Location = New System.Drawing.Point(56, 246)
        Me.ConnSlave.Name = "ConnSlave"
        Me.ConnSlave.Size = New System.Drawing.Size(98, 22)
        Me.ConnSlave.TabIndex = 16
        '
        'MasterConnLbl
        '
        Me.MasterConnLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MasterConnLbl.Location = New System.Drawing.Point(9, 214)
        Me.MasterConnLbl.Name = "MasterConnLbl"
        Me.MasterConnLbl.Size = New System.Drawing.Size(45, 24)
        Me.MasterConnLbl.TabIndex = 11
        Me.MasterConnLbl.Text = "Master:"
        Me.MasterConnLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'TestPlanLbl
        '
        Me.TestPlanLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TestPlanLbl.Location = New System.Drawing.Point(5, 109)
        Me.TestPlanLbl.Name = "TestPlanLbl"
        Me.TestPlanLbl.Size = New System.Drawing.Size(64, 16)
        Me.TestPlanLbl.TabIndex = 5
        Me.TestPlanLbl.Text = "TestPlan:"
        '
        'NumTestsLbl
        '
        Me.NumTestsLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NumTestsLbl.Location = New System.Drawing.Point(8, 312)
        Me.NumTestsLbl.Name = "NumTestsLbl"
        Me.NumTestsLbl.Size = New System.Drawing.Size(88, 24)
        Me.NumTestsLbl.TabIndex = 22
        Me.NumTestsLbl.Text = "Number of tests:"
        Me.NumTestsLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'StatusBar1
        '
        Me.StatusBar1.Location = New System.Drawing.Point(0, 509)
        Me.StatusBar1.Name = "StatusBar1"
        Me.StatusBar1.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.TestStatus, Me.Progress})
        Me.StatusBar1.Size = New System.Drawing.Size(790, 22)
        Me.StatusBar1.TabIndex = 28
        '
        'TestStatus
        '
        Me.TestStatus.Name = "TestStatus"
        Me.TestStatus.Text = "StatusBarPanel1"
        '
        'Progress
        '
        Me.Progress.Name = "Progress"
        '
        'ToolBar1
        '
        Me.ToolBar1.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.RunTests, Me.StopTest})
        Me.ToolBar1.DropDownArrows = True
        Me.ToolBar1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ToolBar1.Location = New System.Drawing.Point(0, 0)
        Me.ToolBar1.Name = "ToolBar1"
        Me.ToolBar1.ShowToolTips = True
        Me.ToolBar1.Size = New System.Drawing.Size(790, 42)
        Me.ToolBar1.TabIndex = 25
        '
        'RunTests
        '
        Me.RunTests.Enabled = False
        Me.RunTests.Name = "RunTests"
        Me.RunTests.Text = "Run"
        '
        'StopTest
        '
        Me.StopTest.Enabled = False
        Me.StopTest.Name = "StopTest"
        Me.StopTest.Text = "Stop"
        '
        'Description
        '
        Me.Description.BackColor = System.Drawing.SystemColors.Window
        Me.Description.Location = New System.Drawing.Point(9, 342)
        Me.Description.Multiline = True
        Me.Description.Name = "Description"
        Me.Description.ReadOnly = True
        Me.Description.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.Description.Size = New System.Drawing.Size(770, 160)
        Me.Description.TabIndex = 27
        Me.Description.TabStop = False
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem2})
        Me.MenuItem1.Text = "File"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 0
        Me.MenuItem2.Text = "Exit"
        '
        'DllSel
        '
        Me.DllSel.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.DllSel.Location = New System.Drawing.Point(8, 79)
        Me.DllSel.Name = "DllSel"
        Me.DllSel.Size = New System.Drawing.Size(325, 22)
        Me.DllSel.TabIndex = 4
        '
        'DllLbl
        '
        Me.DllLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DllLbl.Location = New System.Drawing.Point(5, 60)
        Me.DllLbl.Name = "DllLbl"
        Me.DllLbl.Size = New System.Drawing.Size(64, 16)
        Me.DllLbl.TabIndex = 3
        Me.DllLbl.Text = "DLL:"
        '
        'NvmSizeCombo
        '
        Me.NvmSizeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.NvmSizeCombo.Enabled = False
        Me.NvmSizeCombo.Location = New System.Drawing.Point(8, 177)
        Me.NvmSizeCombo.Name = "NvmSizeCombo"
        Me.NvmSizeCombo.Size = New System.Drawing.Size(88, 22)
        Me.NvmSizeCombo.TabIndex = 8
        '
        'NvmSizeLbl
        '
        Me.NvmSizeLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NvmSizeLbl.Location = New System.Drawing.Point(5, 158)
        Me.NvmSizeLbl.Name = "NvmSizeLbl"
        Me.NvmSizeLbl.Size = New System.Drawing.Size(91, 16)
        Me.NvmSizeLbl.TabIndex = 7
        Me.NvmSizeLbl.Text = "NVM size (kbits):"
        '
        'MasterPortLbl
        '
        Me.MasterPortLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MasterPortLbl.Location = New System.Drawing.Point(166, 214)
        Me.MasterPortLbl.Name = "MasterPortLbl"
        Me.MasterPortLbl.Size = New System.Drawing.Size(33, 24)
        Me.MasterPortLbl.TabIndex = 13
        Me.MasterPortLbl.Text = "Port:"
        Me.MasterPortLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'MasterPortCombo
        '
        Me.MasterPortCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.MasterPortCombo.Enabled = False
        Me.MasterPortCombo.Location = New System.Drawing.Point(205, 214)
        Me.MasterPortCombo.Name = "MasterPortCombo"
        Me.MasterPortCombo.Size = New System.Drawing.Size(128, 22)
        Me.MasterPortCombo.TabIndex = 14
        '
        'SlavePortLbl
        '
        Me.SlavePortLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SlavePortLbl.Location = New System.Drawing.Point(166, 246)
        Me.SlavePortLbl.Name = "SlavePortLbl"
        Me.SlavePortLbl.Size = New System.Drawing.Size(33, 24)
        Me.SlavePortLbl.TabIndex = 17
        Me.SlavePortLbl.Text = "Port:"
        Me.SlavePortLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SlavePortCombo
        '
        Me.SlavePortCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.SlavePortCombo.Enabled = False
        Me.SlavePortCombo.Location = New System.Drawing.Point(205, 246)
        Me.SlavePortCombo.Name = "SlavePortCombo"
        Me.SlavePortCombo.Size = New System.Drawing.Size(128, 22)
        Me.SlavePortCombo.TabIndex = 18
        '
        'TestOpt1Combo
        '
        Me.TestOpt1Combo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.TestOpt1Combo.Enabled = False
        Me.TestOpt1Combo.Location = New System.Drawing.Point(102, 177)
        Me.TestOpt1Combo.Name = "TestOpt1Combo"
        Me.TestOpt1Combo.Size = New System.Drawing.Size(231, 22)
        Me.TestOpt1Combo.TabIndex = 10
        '
        'TestOpt1Label
        '
        Me.TestOpt1Label.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TestOpt1Label.Location = New System.Drawing.Point(99, 158)
        Me.TestOpt1Label.Name = "TestOpt1Label"
        Me.TestOpt1Label.Size = New System.Drawing.Size(111, 16)
        Me.TestOpt1Label.TabIndex = 9
        Me.TestOpt1Label.Text = "Unused:"
        '
        'StopOnFailChkBox
        '
        Me.StopOnFailChkBox.AutoSize = True
        Me.StopOnFailChkBox.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.StopOnFailChkBox.Enabled = False
        Me.StopOnFailChkBox.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StopOnFailChkBox.Location = New System.Drawing.Point(169, 314)
        Me.StopOnFailChkBox.Name = "StopOnFailChkBox"
        Me.StopOnFailChkBox.Size = New System.Drawing.Size(98, 17)
        Me.StopOnFailChkBox.TabIndex = 24
        Me.StopOnFailChkBox.Text = "Stop on Failure"
        Me.StopOnFailChkBox.UseVisualStyleBackColor = True
        '
        'TextBoxSPIUnlockKey
        '
        Me.TextBoxSPIUnlockKey.BackColor = System.Drawing.SystemColors.Window
        Me.TextBoxSPIUnlockKey.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TextBoxSPIUnlockKey.Enabled = False
        Me.TextBoxSPIUnlockKey.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TextBoxSPIUnlockKey.Location = New System.Drawing.Point(134, 278)
        Me.TextBoxSPIUnlockKey.MaxLength = 20
        Me.TextBoxSPIUnlockKey.Name = "TextBoxSPIUnlockKey"
        Me.TextBoxSPIUnlockKey.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TextBoxSPIUnlockKey.Size = New System.Drawing.Size(199, 20)
        Me.TextBoxSPIUnlockKey.TabIndex = 21
        '
        'CheckBoxSPIUnlock
        '
        Me.CheckBoxSPIUnlock.AutoSize = True
        Me.CheckBoxSPIUnlock.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CheckBoxSPIUnlock.Enabled = False
        Me.CheckBoxSPIUnlock.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBoxSPIUnlock.Location = New System.Drawing.Point(8, 280)
        Me.CheckBoxSPIUnlock.Name = "CheckBoxSPIUnlock"
        Me.CheckBoxSPIUnlock.Size = New System.Drawing.Size(76, 17)
        Me.CheckBoxSPIUnlock.TabIndex = 19
        Me.CheckBoxSPIUnlock.Text = "SPI Unlock"
        Me.CheckBoxSPIUnlock.UseVisualStyleBackColor = True
        '
        'SpiUnlockKeyLbl
        '
        Me.SpiUnlockKeyLbl.AutoSize = True
        Me.SpiUnlockKeyLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SpiUnlockKeyLbl.Location = New System.Drawing.Point(99, 281)
        Me.SpiUnlockKeyLbl.Name = "SpiUnlockKeyLbl"
        Me.SpiUnlockKeyLbl.Size = New System.Drawing.Size(29, 13)
        Me.SpiUnlockKeyLbl.TabIndex = 20
        Me.SpiUnlockKeyLbl.Text = "Key:"
        '
        'TestFilesFolderEdit
        '
        Me.TestFilesFolderEdit.BackColor = System.Drawing.SystemColors.Window
        Me.TestFilesFolderEdit.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.TestFilesFolderEdit.ForeColor = System.Drawing.SystemColors.WindowText
        Me.TestFilesFolderEdit.Location = New System.Drawing.Point(113, 22)
        Me.TestFilesFolderEdit.Name = "TestFilesFolderEdit"
        Me.TestFilesFolderEdit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.TestFilesFolderEdit.Size = New System.Drawing.Size(600, 20)
        Me.TestFilesFolderEdit.TabIndex = 1
        '
        'TestFilesLbl
        '
        Me.TestFilesLbl.AutoSize = True
        Me.TestFilesLbl.BackColor = System.Drawing.SystemColors.Control
        Me.TestFilesLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TestFilesLbl.Location = New System.Drawing.Point(110, 3)
        Me.TestFilesLbl.Name = "TestFilesLbl"
        Me.TestFilesLbl.Size = New System.Drawing.Size(89, 13)
        Me.TestFilesLbl.TabIndex = 0
        Me.TestFilesLbl.Text = "Test Files Folder:"
        '
        'TestFilesBrowseBtn
        '
        Me.TestFilesBrowseBtn.Location = New System.Drawing.Point(719, 21)
        Me.TestFilesBrowseBtn.Name = "TestFilesBrowseBtn"
        Me.TestFilesBrowseBtn.Size = New System.Drawing.Size(60, 23)
        Me.TestFilesBrowseBtn.TabIndex = 2
        Me.TestFilesBrowseBtn.Text = "Browse"
        Me.TestFilesBrowseBtn.UseVisualStyleBackColor = True
        '
        'MainWindow
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 13)
        Me.ClientSize = New System.Drawing.Size(790, 531)
        Me.Controls.Add(Me.TestFilesBrowseBtn)
        Me.Controls.Add(Me.TestFilesLbl)
        Me.Controls.Add(Me.TestFilesFolderEdit)
        Me.Controls.Add(Me.SpiUnlockKeyLbl)
        Me.Controls.Add(Me.CheckBoxSPIUnlock)
        Me.Controls.Add(Me.TextBoxSPIUnlockKey)
        Me.Controls.Add(Me.StopOnFailChkBox)
        Me.Controls.Add(Me.TestOpt1Combo)
        Me.Controls.Add(Me.TestOpt1Label)
        Me.Controls.Add(Me.SlavePortLbl)
        Me.Controls.Add(Me.SlavePortCombo)
        Me.Controls.Add(Me.MasterPortLbl)
        Me.Controls.Add(Me.MasterPortCombo)
        Me.Controls.Add(Me.NvmSizeCombo)
        Me.Controls.Add(Me.NvmSizeLbl)
        Me.Controls.Add(Me.DllSel)
        Me.Controls.Add(Me.DllLbl)
        Me.Controls.Add(Me.Description)
        Me.Controls.Add(Me.ToolBar1)
        Me.Controls.Add(Me.StatusBar1)
        Me.Controls.Add(Me.MasterConnLbl)
        Me.Controls.Add(Me.TestPlanSelector)
        Me.Controls.Add(Me.ConnMaster)
        Me.Controls.Add(Me.NumTests)
        Me.Controls.Add(Me.EditLog)
        Me.Controls.Add(Me.ConnSlave)
        Me.Controls.Add(SlaveConnLbl)
        Me.Controls.Add(Me.TestPlanLbl)
        Me.Controls.Add(Me.NumTestsLbl)
        Me.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(287, 352)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "MainWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TrueTest Tester"
        CType(Me.TestStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Progress, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents NumTests As System.Windows.Forms.TextBox
    Public WithEvents EditLog As System.Windows.Forms.TextBox
    Friend WithEvents TestPlanSelector As System.Windows.Forms.ComboBox
    Friend WithEvents MasterConnLbl As System.Windows.Forms.Label
    Friend WithEvents TestPlanLbl As System.Windows.Forms.Label
    Friend WithEvents NumTestsLbl As System.Windows.Forms.Label
    Friend WithEvents StatusBar1 As System.Windows.Forms.StatusBar
    Friend WithEvents ToolBar1 As System.Windows.Forms.ToolBar
    Friend WithEvents TestStatus As System.Windows.Forms.StatusBarPanel
    Friend WithEvents Progress As System.Windows.Forms.StatusBarPanel
    Friend WithEvents RunTests As System.Windows.Forms.ToolBarButton
    Friend WithEvents StopTest As System.Windows.Forms.ToolBarButton
    Friend WithEvents Description As System.Windows.Forms.TextBox
    Friend WithEvents ConnMaster As System.Windows.Forms.ComboBox
    Friend WithEvents ConnSlave As System.Windows.Forms.ComboBox
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents DllSel As System.Windows.Forms.ComboBox
    Friend WithEvents DllLbl As System.Windows.Forms.Label
    Friend WithEvents NvmSizeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents NvmSizeLbl As System.Windows.Forms.Label
    Friend WithEvents MasterPortLbl As System.Windows.Forms.Label
    Friend WithEvents MasterPortCombo As System.Windows.Forms.ComboBox
    Friend WithEvents SlavePortLbl As System.Windows.Forms.Label
    Friend WithEvents SlavePortCombo As System.Windows.Forms.ComboBox
    Friend WithEvents TestOpt1Combo As System.Windows.Forms.ComboBox
    Friend WithEvents TestOpt1Label As System.Windows.Forms.Label
    Friend WithEvents StopOnFailChkBox As System.Windows.Forms.CheckBox
    Public WithEvents TextBoxSPIUnlockKey As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxSPIUnlock As System.Windows.Forms.CheckBox
    Friend WithEvents SpiUnlockKeyLbl As System.Windows.Forms.Label
    Private WithEvents TestFilesFolderEdit As System.Windows.Forms.TextBox
    Friend WithEvents TestFilesLbl As System.Windows.Forms.Label
    Friend WithEvents TestFilesBrowseBtn As System.Windows.Forms.Button
    Friend WithEvents FolderBrowserDlg As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
End Class
