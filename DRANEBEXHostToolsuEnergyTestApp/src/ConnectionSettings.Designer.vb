<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ComboSpiPorts As System.Windows.Forms.ComboBox
    Friend WithEvents BtnCancel As System.Windows.Forms.Button
    Friend WithEvents BtnOk As System.Windows.Forms.Button
    Friend WithEvents LblPtestFw As System.Windows.Forms.Label
    Friend WithEvents TextBoxPtestFw As System.Windows.Forms.TextBox
    Friend WithEvents BtnPtFwBrowse As System.Windows.Forms.Button
    Friend WithEvents DlgFileOpenPtestFw As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBoxCsSettings As System.Windows.Forms.GroupBox
    Friend WithEvents RadBtnCsSourcePtest As System.Windows.Forms.RadioButton
    Friend WithEvents RadBtnCsSourceChip As System.Windows.Forms.RadioButton
    Friend WithEvents RadBtnCsSourceFile As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBoxCsSource As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxNvmType As System.Windows.Forms.GroupBox
    Friend WithEvents RadBtnNvmTypeSpiFlash As System.Windows.Forms.RadioButton
    Friend WithEvents RadBtnNvmTypeEEPROM As System.Windows.Forms.RadioButton
    Friend WithEvents BtnCsSourceFileBrowse As System.Windows.Forms.Button
    Friend WithEvents TextBoxCsSourceFile As System.Windows.Forms.TextBox
    Friend WithEvents DlgFileOpenCsSource As System.Windows.Forms.OpenFileDialog
    Friend WithEvents GroupBoxCsSourceFile As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxTesterIfMode As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxTesterIf As System.Windows.Forms.GroupBox
    Friend WithEvents ChkBoxTesterIfEnable As System.Windows.Forms.CheckBox
    Friend WithEvents ComboTesterPort As System.Windows.Forms.ComboBox
    Friend WithEvents LblTesterPort As System.Windows.Forms.Label
    Friend WithEvents ComboBoxTesterProtocol As System.Windows.Forms.ComboBox
    Friend WithEvents LblTesterProtocol As System.Windows.Forms.Label
    Friend WithEvents ComboBoxTesterBaud As System.Windows.Forms.ComboBox
    Friend WithEvents LblBaudRate As System.Windows.Forms.Label
    Friend WithEvents GroupBoxOtauCs As System.Windows.Forms.GroupBox
    Friend WithEvents RadBtnOtauAppOffset As System.Windows.Forms.RadioButton
    Friend WithEvents RadBtnOtauDranebexVer As System.Windows.Forms.RadioButton
    Friend WithEvents RadBtnOtauCsDisabled As System.Windows.Forms.RadioButton
    Friend WithEvents TextBoxOtauAppOffset As System.Windows.Forms.TextBox
    Friend WithEvents NumUpDownDranebexOtauVer As System.Windows.Forms.NumericUpDown
    Friend WithEvents LblSpiPort As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.BtnCancel = New System.Windows.Forms.Button()
        Me.LblSpiPort = New System.Windows.Forms.Label()
        Me.ComboSpiPorts = New System.Windows.Forms.ComboBox()
        Me.LblPtestFw = New System.Windows.Forms.Label()
        Me.TextBoxPtestFw = New System.Windows.Forms.TextBox()
        Me.BtnPtFwBrowse = New System.Windows.Forms.Button()
        Me.DlgFileOpenPtestFw = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBoxCsSettings = New System.Windows.Forms.GroupBox()
        Me.GroupBoxOtauCs = New System.Windows.Forms.GroupBox()
        Me.NumUpDownDranebexOtauVer = New System.Windows.Forms.NumericUpDown()
        Me.TextBoxOtauAppOffset = New System.Windows.Forms.TextBox()
        Me.RadBtnOtauAppOffset = New System.Windows.Forms.RadioButton()
        Me.RadBtnOtauDranebexVer = New System.Windows.Forms.RadioButton()
        Me.RadBtnOtauCsDisabled = New System.Windows.Forms.RadioButton()
        Me.GroupBoxCsSourceFile = New System.Windows.Forms.GroupBox()
        Me.TextBoxCsSourceFile = New System.Windows.Forms.TextBox()
        Me.BtnCsSourceFileBrowse = New System.Windows.Forms.Button()
        Me.GroupBoxNvmType = New System.Windows.Forms.GroupBox()
        Me.RadBtnNvmTypeSpiFlash = New System.Windows.Forms.RadioButton()
        Me.RadBtnNvmTypeEEPROM = New System.Windows.Forms.RadioButton()
        Me.GroupBoxCsSource = New System.Windows.Forms.GroupBox()
        Me.RadBtnCsSourcePtest = New System.Windows.Forms.RadioButton()
        Me.RadBtnCsSourceFile = New System.Windows.Forms.RadioButton()
        Me.RadBtnCsSourceChip = New System.Windows.Forms.RadioButton()
        Me.DlgFileOpenCsSource = New System.Windows.Forms.OpenFileDialog()
        Me.GroupBoxTesterIfMode = New System.Windows.Forms.GroupBox()
        Me.GroupBoxTesterIf = New System.Windows.Forms.GroupBox()
        Me.ComboBoxTesterProtocol = New System.Windows.Forms.ComboBox()
        Me.LblTesterProtocol = New System.Windows.Forms.Label()
        Me.ComboBoxTesterBaud = New System.Windows.Forms.ComboBox()
        Me.LblBaudRate = New System.Windows.Forms.Label()
        Me.ComboTesterPort = New System.Windows.Forms.ComboBox()
        Me.LblTesterPort = New System.Windows.Forms.Label()
        Me.ChkBoxTesterIfEnable = New System.Windows.Forms.CheckBox()
        Me.GroupBoxCsSettings.SuspendLayout()
        Me.GroupBoxOtauCs.SuspendLayout()
        CType(Me.NumUpDownDranebexOtauVer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBoxCsSourceFile.SuspendLayout()
        Me.GroupBoxNvmType.SuspendLayout()
        Me.GroupBoxCsSource.SuspendLayout()
        Me.GroupBoxTesterIfMode.SuspendLayout()
        Me.GroupBoxTesterIf.SuspendLayout()
        Me.SuspendLayout()
        '
        'BtnOk
        '
        Me.BtnOk.Location = New System.Drawing.Point(176, 404)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(95, 24)
        Me.BtnOk.TabIndex = 7
        Me.BtnOk.Text = "OK"
        '
        'BtnCancel
        '
        Me.BtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnCancel.Location = New System.Drawing.Point(288, 404)
        Me.BtnCancel.Name = "BtnCancel"
        Me.BtnCancel.Size = New System.Drawing.Size(94, 24)
        Me.BtnCancel.TabIndex = 8
        Me.BtnCancel.Text = "Cancel"
        '
        'LblSpiPort
        '
        Me.LblSpiPort.Location = New System.Drawing.Point(3, 15)
        Me.LblSpiPort.Name = "LblSpiPort"
        Me.LblSpiPort.Size = New System.Drawing.Size(80, 16)
        Me.LblSpiPort.TabIndex = 0
        Me.LblSpiPort.Text = "SPI Transport:"
        '
        'ComboSpiPorts
        '
        Me.ComboSpiPorts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboSpiPorts.Location = New System.Drawing.Point(6, 34)
        Me.ComboSpiPorts.Name = "ComboSpiPorts"
        Me.ComboSpiPorts.Size = New System.Drawing.Size(147, 21)
        Me.ComboSpiPorts.TabIndex = 1
        '
        'LblPtestFw
        '
        Me.LblPtestFw.Location = New System.Drawing.Point(3, 67)
        Me.LblPtestFw.Name = "LblPtestFw"
        Me.LblPtestFw.Size = New System.Drawing.Size(88, 16)
        Me.LblPtestFw.TabIndex = 2
        Me.LblPtestFw.Text = "Ptest Firmware:"
        '
        'TextBoxPtestFw
        '
        Me.TextBoxPtestFw.Location = New System.Drawing.Point(6, 86)
        Me.TextBoxPtestFw.Name = "TextBoxPtestFw"
        Me.TextBoxPtestFw.Size = New System.Drawing.Size(340, 20)
        Me.TextBoxPtestFw.TabIndex = 3
        '
        'BtnPtFwBrowse
        '
        Me.BtnPtFwBrowse.Location = New System.Drawing.Point(352, 84)
        Me.BtnPtFwBrowse.Name = "BtnPtFwBrowse"
        Me.BtnPtFwBrowse.Size = New System.Drawing.Size(58, 23)
        Me.BtnPtFwBrowse.TabIndex = 4
        Me.BtnPtFwBrowse.Text = "Browse"
        Me.BtnPtFwBrowse.UseVisualStyleBackColor = True
        '
        'GroupBoxCsSettings
        '
        Me.GroupBoxCsSettings.Controls.Add(Me.GroupBoxOtauCs)
        Me.GroupBoxCsSettings.Controls.Add(Me.GroupBoxCsSourceFile)
        Me.GroupBoxCsSettings.Controls.Add(Me.GroupBoxNvmType)
        Me.GroupBoxCsSettings.Controls.Add(Me.GroupBoxCsSource)
        Me.GroupBoxCsSettings.Location = New System.Drawing.Point(6, 121)
        Me.GroupBoxCsSettings.Name = "GroupBoxCsSettings"
        Me.GroupBoxCsSettings.Size = New System.Drawing.Size(404, 277)
        Me.GroupBoxCsSettings.TabIndex = 5
        Me.GroupBoxCsSettings.TabStop = False
        Me.GroupBoxCsSettings.Text = "Configuration Settings"
        '
        'GroupBoxOtauCs
        '
        Me.GroupBoxOtauCs.Controls.Add(Me.NumUpDownDranebexOtauVer)
        Me.GroupBoxOtauCs.Controls.Add(Me.TextBoxOtauAppOffset)
        Me.GroupBoxOtauCs.Controls.Add(Me.RadBtnOtauAppOffset)
        Me.GroupBoxOtauCs.Controls.Add(Me.RadBtnOtauDranebexVer)
        Me.GroupBoxOtauCs.Controls.Add(Me.RadBtnOtauCsDisabled)
        Me.GroupBoxOtauCs.Enabled = False
        Me.GroupBoxOtauCs.Location = New System.Drawing.Point(6, 173)
        Me.GroupBoxOtauCs.Name = "GroupBoxOtauCs"
        Me.GroupBoxOtauCs.Size = New System.Drawing.Size(251, 98)
        Me.GroupBoxOtauCs.TabIndex = 3
        Me.GroupBoxOtauCs.TabStop = False
        Me.GroupBoxOtauCs.Text = "Use OTA Update Application CS"
        '
        'NumUpDownDranebexOtauVer
        '
        Me.NumUpDownDranebexOtauVer.Location = New System.Drawing.Point(199, 45)
        Me.NumUpDownDranebexOtauVer.Name = "NumUpDownDranebexOtauVer"
        Me.NumUpDownDranebexOtauVer.Size = New System.Drawing.Size(46, 20)
        Me.NumUpDownDranebexOtauVer.TabIndex = 2
        Me.NumUpDownDranebexOtauVer.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'TextBoxOtauAppOffset
        '
        Me.TextBoxOtauAppOffset.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.TextBoxOtauAppOffset.Location = New System.Drawing.Point(199, 68)
        Me.TextBoxOtauAppOffset.MaxLength = 4
        Me.TextBoxOtauAppOffset.Name = "TextBoxOtauAppOffset"
        Me.TextBoxOtauAppOffset.Size = New System.Drawing.Size(46, 20)
        Me.TextBoxOtauAppOffset.TabIndex = 4
        Me.TextBoxOtauAppOffset.Text = "0"
        Me.TextBoxOtauAppOffset.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'RadBtnOtauAppOffset
        '
        Me.RadBtnOtauAppOffset.AutoSize = True
        Me.RadBtnOtauAppOffset.Location = New System.Drawing.Point(6, 71)
        Me.RadBtnOtauAppOffset.Name = "RadBtnOtauAppOffset"
        Me.RadBtnOtauAppOffset.Size = New System.Drawing.Size(192, 17)
        Me.RadBtnOtauAppOffset.TabIndex = 3
        Me.RadBtnOtauAppOffset.Text = "OTA Update App. Offset (bytes): 0x"
        Me.RadBtnOtauAppOffset.UseVisualStyleBackColor = True
        '
        'RadBtnOtauDranebexVer
        '
        Me.RadBtnOtauDranebexVer.AutoSize = True
        Me.RadBtnOtauDranebexVer.Location = New System.Drawing.Point(6, 45)
        Me.RadBtnOtauDranebexVer.Name = "RadBtnOtauDranebexVer"
        Me.RadBtnOtauDranebexVer.Size = New System.Drawing.Size(151, 17)
        Me.RadBtnOtauDranebexVer.TabIndex = 1
        Me.RadBtnOtauDranebexVer.Text = "DRANEBEX OTA Update Version:"
        Me.RadBtnOtauDranebexVer.UseVisualStyleBackColor = True
        '
        'RadBtnOtauCsDisabled
        '
        Me.RadBtnOtauCsDisabled.AutoSize = True
        Me.RadBtnOtauCsDisabled.Checked = True
        Me.RadBtnOtauCsDisabled.Location = New System.Drawing.Point(6, 19)
        Me.RadBtnOtauCsDisabled.Name = "RadBtnOtauCsDisabled"
        Me.RadBtnOtauCsDisabled.Size = New System.Drawing.Size(66, 17)
        Me.RadBtnOtauCsDisabled.TabIndex = 0
        Me.RadBtnOtauCsDisabled.TabStop = True
        Me.RadBtnOtauCsDisabled.Text = "Disabled"
        Me.RadBtnOtauCsDisabled.UseVisualStyleBackColor = True
        '
        'GroupBoxCsSourceFile
        '
        Me.GroupBoxCsSourceFile.Controls.Add(Me.TextBoxCsSourceFile)
        Me.GroupBoxCsSourceFile.Controls.Add(Me.BtnCsSourceFileBrowse)
        Me.GroupBoxCsSourceFile.Enabled = False
        Me.GroupBoxCsSourceFile.Location = New System.Drawing.Point(6, 114)
        Me.GroupBoxCsSourceFile.Name = "GroupBoxCsSourceFile"
        Me.GroupBoxCsSourceFile.Size = New System.Drawing.Size(392, 53)
        Me.GroupBoxCsSourceFile.TabIndex = 2
        Me.GroupBoxCsSourceFile.TabStop = False
        Me.GroupBoxCsSourceFile.Text = "CS Source File"
        '
        'TextBoxCsSourceFile
        '
        Me.TextBoxCsSourceFile.Location = New System.Drawing.Point(5, 27)
        Me.TextBoxCsSourceFile.Name = "TextBoxCsSourceFile"
        Me.TextBoxCsSourceFile.Size = New System.Drawing.Size(319, 20)
        Me.TextBoxCsSourceFile.TabIndex = 0
        '
        'BtnCsSourceFileBrowse
        '
        Me.BtnCsSourceFileBrowse.Location = New System.Drawing.Point(334, 25)
        Me.BtnCsSourceFileBrowse.Name = "BtnCsSourceFileBrowse"
        Me.BtnCsSourceFileBrowse.Size = New System.Drawing.Size(52, 23)
        Me.BtnCsSourceFileBrowse.TabIndex = 1
        Me.BtnCsSourceFileBrowse.Text = "Browse"
        Me.BtnCsSourceFileBrowse.UseVisualStyleBackColor = True
        '
        'GroupBoxNvmType
        '
        Me.GroupBoxNvmType.Controls.Add(Me.RadBtnNvmTypeSpiFlash)
        Me.GroupBoxNvmType.Controls.Add(Me.RadBtnNvmTypeEEPROM)
        Me.GroupBoxNvmType.Enabled = False
        Me.GroupBoxNvmType.Location = New System.Drawing.Point(175, 19)
        Me.GroupBoxNvmType.Name = "GroupBoxNvmType"
        Me.GroupBoxNvmType.Size = New System.Drawing.Size(223, 91)
        Me.GroupBoxNvmType.TabIndex = 1
        Me.GroupBoxNvmType.TabStop = False
        Me.GroupBoxNvmType.Text = "Chip NVM Type"
        '
        'RadBtnNvmTypeSpiFlash
        '
        Me.RadBtnNvmTypeSpiFlash.AutoSize = True
        Me.RadBtnNvmTypeSpiFlash.Location = New System.Drawing.Point(6, 42)
        Me.RadBtnNvmTypeSpiFlash.Name = "RadBtnNvmTypeSpiFlash"
        Me.RadBtnNvmTypeSpiFlash.Size = New System.Drawing.Size(70, 17)
        Me.RadBtnNvmTypeSpiFlash.TabIndex = 1
        Me.RadBtnNvmTypeSpiFlash.Text = "SPI Flash"
        Me.RadBtnNvmTypeSpiFlash.UseVisualStyleBackColor = True
        '
        'RadBtnNvmTypeEEPROM
        '
        Me.RadBtnNvmTypeEEPROM.AutoSize = True
        Me.RadBtnNvmTypeEEPROM.Checked = True
        Me.RadBtnNvmTypeEEPROM.Location = New System.Drawing.Point(6, 19)
        Me.RadBtnNvmTypeEEPROM.Name = "RadBtnNvmTypeEEPROM"
        Me.RadBtnNvmTypeEEPROM.Size = New System.Drawing.Size(71, 17)
        Me.RadBtnNvmTypeEEPROM.TabIndex = 0
        Me.RadBtnNvmTypeEEPROM.TabStop = True
        Me.RadBtnNvmTypeEEPROM.Text = "EEPROM"
        Me.RadBtnNvmTypeEEPROM.UseVisualStyleBackColor = True
        '
        'GroupBoxCsSource
        '
        Me.GroupBoxCsSource.Controls.Add(Me.RadBtnCsSourcePtest)
        Me.GroupBoxCsSource.Controls.Add(Me.RadBtnCsSourceFile)
        Me.GroupBoxCsSource.Controls.Add(Me.RadBtnCsSourceChip)
        Me.GroupBoxCsSource.Location = New System.Drawing.Point(6, 19)
        Me.GroupBoxCsSource.Name = "GroupBoxCsSource"
        Me.GroupBoxCsSource.Size = New System.Drawing.Size(163, 91)
        Me.GroupBoxCsSource.TabIndex = 0
        Me.GroupBoxCsSource.TabStop = False
        Me.GroupBoxCsSource.Text = "Source"
        '
        'RadBtnCsSourcePtest
        '
        Me.RadBtnCsSourcePtest.AutoSize = True
        Me.RadBtnCsSourcePtest.Checked = True
        Me.RadBtnCsSourcePtest.Location = New System.Drawing.Point(6, 19)
        Me.RadBtnCsSourcePtest.Name = "RadBtnCsSourcePtest"
        Me.RadBtnCsSourcePtest.Size = New System.Drawing.Size(136, 17)
        Me.RadBtnCsSourcePtest.TabIndex = 0
        Me.RadBtnCsSourcePtest.TabStop = True
        Me.RadBtnCsSourcePtest.Text = "Ptest Firmware Defaults"
        Me.RadBtnCsSourcePtest.UseVisualStyleBackColor = True
        '
        'RadBtnCsSourceFile
        '
        Me.RadBtnCsSourceFile.AutoSize = True
        Me.RadBtnCsSourceFile.Location = New System.Drawing.Point(6, 65)
        Me.RadBtnCsSourceFile.Name = "RadBtnCsSourceFile"
        Me.RadBtnCsSourceFile.Size = New System.Drawing.Size(41, 17)
        Me.RadBtnCsSourceFile.TabIndex = 2
        Me.RadBtnCsSourceFile.Text = "File"
        Me.RadBtnCsSourceFile.UseVisualStyleBackColor = True
        '
        'RadBtnCsSourceChip
        '
        Me.RadBtnCsSourceChip.AutoSize = True
        Me.RadBtnCsSourceChip.Location = New System.Drawing.Point(6, 42)
        Me.RadBtnCsSourceChip.Name = "RadBtnCsSourceChip"
        Me.RadBtnCsSourceChip.Size = New System.Drawing.Size(146, 17)
        Me.RadBtnCsSourceChip.TabIndex = 1
        Me.RadBtnCsSourceChip.Text = "Chip Non-Volatile Memory"
        Me.RadBtnCsSourceChip.UseVisualStyleBackColor = True
        '
        'GroupBoxTesterIfMode
        '
        Me.GroupBoxTesterIfMode.Controls.Add(Me.GroupBoxTesterIf)
        Me.GroupBoxTesterIfMode.Controls.Add(Me.ChkBoxTesterIfEnable)
        Me.GroupBoxTesterIfMode.Location = New System.Drawing.Point(416, 121)
        Me.GroupBoxTesterIfMode.Name = "GroupBoxTesterIfMode"
        Me.GroupBoxTesterIfMode.Size = New System.Drawing.Size(131, 277)
        Me.GroupBoxTesterIfMode.TabIndex = 6
        Me.GroupBoxTesterIfMode.TabStop = False
        Me.GroupBoxTesterIfMode.Text = "Tester Interface Mode"
        '
        'GroupBoxTesterIf
        '
        Me.GroupBoxTesterIf.Controls.Add(Me.ComboBoxTesterProtocol)
        Me.GroupBoxTesterIf.Controls.Add(Me.LblTesterProtocol)
        Me.GroupBoxTesterIf.Controls.Add(Me.ComboBoxTesterBaud)
        Me.GroupBoxTesterIf.Controls.Add(Me.LblBaudRate)
        Me.GroupBoxTesterIf.Controls.Add(Me.ComboTesterPort)
        Me.GroupBoxTesterIf.Controls.Add(Me.LblTesterPort)
        Me.GroupBoxTesterIf.Enabled = False
        Me.GroupBoxTesterIf.Location = New System.Drawing.Point(6, 65)
        Me.GroupBoxTesterIf.Name = "GroupBoxTesterIf"
        Me.GroupBoxTesterIf.Size = New System.Drawing.Size(119, 206)
        Me.GroupBoxTesterIf.TabIndex = 1
        Me.GroupBoxTesterIf.TabStop = False
        Me.GroupBoxTesterIf.Text = "Tester Interface"
        '
        'ComboBoxTesterProtocol
        '
        Me.ComboBoxTesterProtocol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxTesterProtocol.Location = New System.Drawing.Point(10, 158)
        Me.ComboBoxTesterProtocol.Name = "ComboBoxTesterProtocol"
        Me.ComboBoxTesterProtocol.Size = New System.Drawing.Size(98, 21)
        Me.ComboBoxTesterProtocol.TabIndex = 5
        '
        'LblTesterProtocol
        '
        Me.LblTesterProtocol.Location = New System.Drawing.Point(10, 139)
        Me.LblTesterProtocol.Name = "LblTesterProtocol"
        Me.LblTesterProtocol.Size = New System.Drawing.Size(98, 16)
        Me.LblTesterProtocol.TabIndex = 4
        Me.LblTesterProtocol.Text = "Protocol:"
        '
        'ComboBoxTesterBaud
        '
        Me.ComboBoxTesterBaud.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBoxTesterBaud.Location = New System.Drawing.Point(10, 103)
        Me.ComboBoxTesterBaud.Name = "ComboBoxTesterBaud"
        Me.ComboBoxTesterBaud.Size = New System.Drawing.Size(98, 21)
        Me.ComboBoxTesterBaud.TabIndex = 3
        '
        'LblBaudRate
        '
        Me.LblBaudRate.Location = New System.Drawing.Point(10, 84)
        Me.LblBaudRate.Name = "LblBaudRate"
        Me.LblBaudRate.Size = New System.Drawing.Size(98, 16)
        Me.LblBaudRate.TabIndex = 2
        Me.LblBaudRate.Text = "Baud Rate (kbps):"
        '
        'ComboTesterPort
        '
        Me.ComboTesterPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboTesterPort.Location = New System.Drawing.Point(10, 48)
        Me.ComboTesterPort.Name = "ComboTesterPort"
        Me.ComboTesterPort.Size = New System.Drawing.Size(98, 21)
        Me.ComboTesterPort.TabIndex = 1
        '
        'LblTesterPort
        '
        Me.LblTesterPort.Location = New System.Drawing.Point(10, 29)
        Me.LblTesterPort.Name = "LblTesterPort"
        Me.LblTesterPort.Size = New System.Drawing.Size(98, 16)
        Me.LblTesterPort.TabIndex = 0
        Me.LblTesterPort.Text = "Port:"
        '
        'ChkBoxTesterIfEnable
        '
        Me.ChkBoxTesterIfEnable.AutoSize = True
        Me.ChkBoxTesterIfEnable.Location = New System.Drawing.Point(6, 34)
        Me.ChkBoxTesterIfEnable.Name = "ChkBoxTesterIfEnable"
        Me.ChkBoxTesterIfEnable.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.ChkBoxTesterIfEnable.Size = New System.Drawing.Size(59, 17)
        Me.ChkBoxTesterIfEnable.TabIndex = 0
        Me.ChkBoxTesterIfEnable.Text = "Enable"
        Me.ChkBoxTesterIfEnable.UseVisualStyleBackColor = True
        '
        'ConnectionSettings
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(559, 435)
        Me.ControlBox = False
        Me.Controls.Add(Me.GroupBoxTesterIfMode)
        Me.Controls.Add(Me.GroupBoxCsSettings)
        Me.Controls.Add(Me.BtnPtFwBrowse)
        Me.Controls.Add(Me.TextBoxPtestFw)
        Me.Controls.Add(Me.LblPtestFw)
        Me.Controls.Add(Me.ComboSpiPorts)
        Me.Controls.Add(Me.LblSpiPort)
        Me.Controls.Add(Me.BtnCancel)
        Me.Controls.Add(Me.BtnOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ConnectionSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "uEnergyTest Connection Settings"
        Me.GroupBoxCsSettings.ResumeLayout(False)
        Me.GroupBoxOtauCs.ResumeLayout(False)
        Me.GroupBoxOtauCs.PerformLayout()
        CType(Me.NumUpDownDranebexOtauVer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBoxCsSourceFile.ResumeLayout(False)
        Me.GroupBoxCsSourceFile.PerformLayout()
        Me.GroupBoxNvmType.ResumeLayout(False)
        Me.GroupBoxNvmType.PerformLayout()
        Me.GroupBoxCsSource.ResumeLayout(False)
        Me.GroupBoxCsSource.PerformLayout()
        Me.GroupBoxTesterIfMode.ResumeLayout(False)
        Me.GroupBoxTesterIfMode.PerformLayout()
        Me.GroupBoxTesterIf.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
