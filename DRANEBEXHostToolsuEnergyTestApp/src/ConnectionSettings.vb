' Lets the user pick an SPI transport, production-test firmware, a configuration source with its
' NVM type and OTAU options, and an optional serial tester interface, and exposes the choices
' through ITransport and read-only properties. On load the form enumerates SPI and COM ports,
' fills the controls with defaults, and then overlays values saved under the current user's
' registry key. Radio buttons and private fields are kept in step: the Update*Control methods push
' a field onto its radio button, and the CheckedChanged handlers write the field back and enable
' the dependent groups. OK validates the form and then writes everything back to the registry.
Imports Microsoft.Win32
Imports System.Globalization
Imports DRANEBEX.HostTools.Common.Transport
Imports DRANEBEX.HostTools.Common.Util
Imports DRANEBEX.HostTools.Common.Dialogs
Imports DRANEBEX.HostTools.UeOtauImgClr
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text

''' <summary>
''' Serves both as the settings dialog and as the SPI transport description handed to callers, so
''' the ITransport members read the live control state.
''' </summary>
Public Class ConnectionSettings : Inherits Form : Implements ITransport

#Region "Private Constants"
    Private Const APP_TOP_REG_KEY_PATH = "Software\Cambridge Silicon Radio\uEnergy Tools\uEnergyTestApp"
    ''' <summary>
    ''' The SPI selection and tester interface keys are shared across installs, while ptest settings
    ''' live under a per-version subkey (see mPtestSettingsRegKeyPath).
    ''' </summary>
    Private Const CONN_SETTINGS_REG_KEY_PATH = APP_TOP_REG_KEY_PATH & "\Connection Settings"
    Private Const CONN_SPI_TRANS_REG_VALUE_NAME = "SPI Transport"
    Private Const TESTER_IF_SETTINGS_REG_KEY_PATH = APP_TOP_REG_KEY_PATH & "\Tester Interface"
    Private Const TESTER_IF_ENABLED_REG_VALUE_NAME = "Enabled"
    Private Const TESTER_IF_PORT_REG_VALUE_NAME = "COM Port"
    Private Const TESTER_IF_BAUD_REG_VALUE_NAME = "Baud Rate"
    Private Const TESTER_IF_PROTOCOL_REG_VALUE_NAME = "Protocol"
    Private Const INSTALL_VERSION_FILE_NAME = "install.ver"
    Private Const PTEST_SETTINGS_REG_KEY_PATH = APP_TOP_REG_KEY_PATH & "\Ptest Settings"
    Private Const PTEST_FW_REG_VALUE_NAME = "Firmware"
    Private Const PTEST_CS_SOURCE_VALUE_NAME = "CS Source"
    Private Const PTEST_NVM_TYPE_VALUE_NAME = "NVM Type"
    Private Const PTEST_CS_SOURCE_FILE_VALUE_NAME = "CS Source File"
    Private Const PTEST_CS_OTAU_APP_OPTION_NAME = "OTAU App CS Option"
    Private Const PTEST_CS_OTAU_APP_DRANEBEX_VER_NAME = "OTAU App DRANEBEX Version"
    Private Const PTEST_CS_OTAU_APP_OFFSET_NAME = "OTAU App Offset"
    Private Const DEFAULT_PTEST_FIRMWARE_FILE = "ptest_DRANEBEX101x.xbv"

#End Region


#Region "Private Fields"
    Private mCsSource As CsSource_t = CsSource_t.PTEST
    Private mNvmType As NvmType_t = NvmType_t.EEPROM
    Private mOtauAppCsOption As OtauAppCsOption_t = OtauAppCsOption_t.DISABLED
    ''' <summary>
    ''' Holds the full firmware path; TextBoxPtestFw only shows a version shortened to fit, so
    ''' saving and PtestFirmwareFile read this field and not the text box.
    ''' </summary>
    Private mPtestFirmwarePath As String
    ''' <summary>
    ''' Stays Nothing until the first Load, which resolves it from the install version file; later
    ''' loads of the same instance keep the resolved path.
    ''' </summary>
    Private mPtestSettingsRegKeyPath As String
    ''' <summary>
    ''' Maps each SPI port name shown in ComboSpiPorts to the transport string returned alongside
    ''' it, paired by position.
    ''' </summary>
    Private ReadOnly mSPIPorts As New Dictionary(Of String, String)
#End Region

#Region "Public Enums"
    Enum CsSource_t
        PTEST
        CHIP_NVM
        FILE
    End Enum

    Enum NvmType_t
        EEPROM = 1
        SPI_FLASH
    End Enum

    Enum OtauAppCsOption_t
        DISABLED
        DRANEBEX_VER
        APP_OFFSET
    End Enum
#End Region

#Region "Interface Properties"
#Region "ITransport Properties"
    ''' <summary>
    ''' Fixed values, because this transport is always SPI; only Port, Trans and Type reflect the
    ''' user's selection.
    ''' </summary>
    Public ReadOnly Property BaudRate() As UInteger Implements ITransport.BaudRate
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property IPAddress() As System.Net.IPAddress Implements ITransport.IPAddress
        Get
            Return New System.Net.IPAddress(0L)
        End Get
    End Property

    Public ReadOnly Property Port() As String Implements ITransport.Port
        Get
            Return ComboSpiPorts.Text
        End Get
    End Property

    ''' <summary>
    ''' Looks up the transport string for the selected port, so the combo text must be a key loaded
    ''' by GetAvailableSpiPorts.
    ''' </summary>
    Public ReadOnly Property Trans() As String Implements ITransport.Trans
        Get
            Dim portName As String = ComboSpiPorts.Text
            Return mSPIPorts(portName)
        End Get
    End Property

    Public ReadOnly Property Type() As DRANEBEX.HostTools.Common.Transport.TransportTypes Implements ITransport.Type
        Get
            Return (HostTools.Common.Transport.TransportTypes.Spi)
        End Get
    End Property

#End Region
#End Region

#Region "Public Interface Properties"
    Public ReadOnly Property PtestFirmwareFile() As String
        Get
            Return mPtestFirmwarePath
        End Get
    End Property

    Public ReadOnly Property DeviceConfigSource() As CsSource_t
        Get
            Return mCsSource
        End Get
    End Property

    Public ReadOnly Property DeviceNvmType() As NvmType_t
        Get
            Return mNvmType
        End Get
    End Property

    Public ReadOnly Property CsSourceFile() As String
        Get
            Return TextBoxCsSourceFile.Text
        End Get
    End Property

    Public ReadOnly Property OtauAppCsOption() As OtauAppCsOption_t
        Get
            Return mOtauAppCsOption
        End Get
    End Property

    Public ReadOnly Property OtauDranebexVersion() As UInt16
        Get
            Return CUShort(NumUpDownDranebexOtauVer.Value())
        End Get
    End Property

    ''' <summary>
    ''' Parses the text box as hexadecimal, e.g. "1A" gives 26; the key filter and ValidateControls
    ''' keep it to hex digits within UInt16 when the offset option is chosen.
    ''' </summary>
    Public ReadOnly Property OtauAppOffsetBytes() As UInt16
        Get
            Return Convert.ToUInt16(TextBoxOtauAppOffset.Text, 16)
        End Get
    End Property

    Public ReadOnly Property TesterIfEnabled() As Boolean
        Get
            Return ChkBoxTesterIfEnable.Checked
        End Get
    End Property

    Public ReadOnly Property TesterIfPort() As String
        Get
            Return ComboTesterPort.Text
        End Get
    End Property

    Public ReadOnly Property TesterIfBaud() As UInteger
        Get
            ' The items come from UetTesterInterface.BaudRates, bound in Load, so the selected
            ' item is converted directly to UInteger.
            Return CUInt(ComboBoxTesterBaud.SelectedItem)
        End Get
    End Property

    Public ReadOnly Property TesterIfProtocol() As UetTesterInterface.UartProtocol
        Get
            Return CType(ComboBoxTesterProtocol.SelectedItem, UetTesterInterface.UartProtocol)
        End Get
    End Property
#End Region

#Region "Port Configuration"
    ''' <summary>
    ''' Rebuilds both the combo and the port map from a fresh enumeration; OK can only be pressed
    ''' when at least one transport exists, and the first port is selected by default.
    ''' </summary>
    Private Sub LoadSpiPorts()
        'Clear down the ports before re-adding
        ComboSpiPorts.Items.Clear()
        mSPIPorts.Clear()

        GetAvailableSpiPorts()
        ComboSpiPorts.Enabled = mSPIPorts.Count > 0

        If (mSPIPorts.Count = 0) Then
            MsgBox("No transports found", MsgBoxStyle.Critical)
            BtnOk.Enabled = False
        Else
            BtnOk.Enabled = True
            For Each Port As String In mSPIPorts.Keys
                ComboSpiPorts.Items.Add(Port)
            Next
            ComboSpiPorts.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Selects the first COM port if any exist. With none, it unchecks the tester checkbox, which
    ''' raises ChkBoxTesterIfEnable_CheckedChanged and disables the tester group; the message only
    ''' appears if the mode had been enabled.
    ''' </summary>
    Private Sub LoadComPorts()
        ComboTesterPort.Items.Clear()
        SerialPortUtil.AddAvailablePorts(ComboTesterPort)
        If ComboTesterPort.Items.Count > 0 Then
            ComboTesterPort.SelectedIndex = 0
        Else
            If ChkBoxTesterIfEnable.Checked Then
                ChkBoxTesterIfEnable.Checked = False
                MsgBox("No available serial ports found. Tester Interface Mode disabled.", MsgBoxStyle.Information)
            End If
        End If
    End Sub


    ''' <summary>
    ''' The order matters: ports and bound data sources must be in place before
    ''' GetSettingsFromRegistry, which can only select items that already exist, and the defaults
    ''' set here are the fallbacks it uses for missing registry values.
    ''' </summary>
    Private Sub ConnectionSettings_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        LoadSpiPorts()

        If mPtestSettingsRegKeyPath Is Nothing Then
            'In case the file doesn't exist or is not as expected, default to the built-in version.
            mPtestSettingsRegKeyPath = PTEST_SETTINGS_REG_KEY_PATH & "\2.4.4\"
            ' Any failure opening or reading the version file is swallowed, leaving the built-in
            ' subkey path set just above.
            Try
                Using reader As StreamReader = File.OpenText(Application.StartupPath & "\" & INSTALL_VERSION_FILE_NAME)
                    Dim verFileLine As String = reader.ReadLine()
                    Dim regex As Regex = New Regex("^(\d+\.\d+\.\d+)\.\d+$")
                    If verFileLine IsNot Nothing AndAlso regex.IsMatch(verFileLine) Then
                        mPtestSettingsRegKeyPath = PTEST_SETTINGS_REG_KEY_PATH & "\" & regex.Replace(verFileLine, "$1") & "\"
                    End If
                End Using
            Catch
            End Try
        End If

        mPtestFirmwarePath = Application.StartupPath & Path.DirectorySeparatorChar & DEFAULT_PTEST_FIRMWARE_FILE
        TextBoxPtestFw.Text = Utils.FitPathToControl(TextBoxPtestFw, mPtestFirmwarePath)
        DlgFileOpenPtestFw.InitialDirectory = Application.StartupPath
        DlgFileOpenPtestFw.Filter = "XBV files (*.xbv)|*.xbv"
        DlgFileOpenCsSource.InitialDirectory = Application.StartupPath
        DlgFileOpenCsSource.Filter = "XUV files (*.xuv)|*.xuv|IMG files (*.img)|*.img|KEYR files (*.keyr)|*.keyr"
        ' Setting the radio buttons raises their CheckedChanged handlers, which also enable or
        ' disable the dependent group boxes for the default choices.
        UpdateCsSourceControl()
        UpdateNvmTypeControl()
        UpdateOtauAppCsControl()
        ' The version spinner is bounded by what UeOtauImg supports and starts at the newest
        ' version.
        NumUpDownDranebexOtauVer.Minimum = UeOtauImg.GetMinDranebexOtauVersion()
        NumUpDownDranebexOtauVer.Maximum = UeOtauImg.GetMaxDranebexOtauVersion()
        NumUpDownDranebexOtauVer.Value = NumUpDownDranebexOtauVer.Maximum

        Dim appOffsetBytes As UInt16
        Dim appOffsetDranebex As UInt16
        ' The offset for the newest version is doubled and shown as hex without a prefix, e.g.
        ' 0x80 becomes "100"; the same text is later parsed back with base 16.
        UeOtauImg.GetDranebexOtauOffsets(CUShort(NumUpDownDranebexOtauVer.Value), appOffsetBytes, appOffsetDranebex)
        TextBoxOtauAppOffset.Text = (appOffsetDranebex * 2US).ToString("X")

        LoadComPorts()
        ComboBoxTesterBaud.DataSource = UetTesterInterface.BaudRates
        ComboBoxTesterProtocol.DataSource = [Enum].GetValues(GetType(UetTesterInterface.UartProtocol))

        GetSettingsFromRegistry()

    End Sub
#End Region

#Region "Transport Config Private Methods"
    ''' <summary>
    ''' Asks uetGetTransports for comma-separated port and transport lists in two 256-character
    ''' buffers.
    ''' </summary>
    Private Sub GetAvailableSpiPorts()
        Dim bufflen As UInt16 = 256
        Dim transports As UInt16
        Dim portBuff As New StringBuilder(bufflen)
        Dim transBuff As New StringBuilder(bufflen)
        Dim iRet As Integer

        transports = 0

        iRet = uEnergyTest.uetGetTransports(bufflen, portBuff, transBuff, transports)

        ' If the first call fails and leaves a positive bufflen, both buffers are grown to that
        ' capacity and the call is repeated once.
        If iRet <> 0 AndAlso bufflen > 0 Then
            portBuff.Capacity = bufflen
            transBuff.Capacity = bufflen
            iRet = uEnergyTest.uetGetTransports(bufflen, portBuff, transBuff, transports)
        End If

        If iRet = 0 AndAlso transports > 0 Then
            ' Splits both lists into at most transports pieces and pairs them by index, e.g. ports
            ' "A,B" with transports "x,y" and a count of 2 give A->x and B->y. The map is left
            ' untouched when the call fails or reports no transports.
            Dim ports_strs() As String = portBuff.ToString().Split(New Char() {","c}, transports, _
                        StringSplitOptions.RemoveEmptyEntries)
            Dim trans_strs() As String = transBuff.ToString().Split(New Char() {","c}, transports, _
                        StringSplitOptions.RemoveEmptyEntries)

            With mSPIPorts
                .Clear()
                For idx As Integer = 0 To transports - 1
                    .Add(ports_strs(idx), trans_strs(idx))
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' Only writes the registry and closes the dialog when validation passes; otherwise the dialog
    ''' stays open and nothing is saved.
    ''' </summary>
    Private Sub BtnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOk.Click
        If Not ValidateControls() Then
            ' The dialog stays open.
            Me.DialogResult = Windows.Forms.DialogResult.None
        Else
            UpdateRegistry()
            ' Set here rather than as BtnOk.DialogResult: Mono closes the dialog as soon as the
            ' button sets it, before this handler can cancel.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' CreateSubKey opens each key or creates it if missing. Enum fields are stored by name and the
    ''' tester baud and protocol by their displayed text, matching how GetSettingsFromRegistry
    ''' parses and looks them up.
    ''' </summary>
    Private Sub UpdateRegistry()
        Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(CONN_SETTINGS_REG_KEY_PATH)
        If key IsNot Nothing Then
            key.SetValue(CONN_SPI_TRANS_REG_VALUE_NAME, ComboSpiPorts.Text)
            key.Close()
        End If

        ' Uses the version-specific path resolved in Load, so each installed version keeps its own
        ' ptest settings.
        key = Registry.CurrentUser.CreateSubKey(mPtestSettingsRegKeyPath)
        If key IsNot Nothing Then
            key.SetValue(PTEST_FW_REG_VALUE_NAME, mPtestFirmwarePath)
            key.SetValue(PTEST_CS_SOURCE_VALUE_NAME, mCsSource.ToString())
            key.SetValue(PTEST_NVM_TYPE_VALUE_NAME, mNvmType.ToString())
            key.SetValue(PTEST_CS_SOURCE_FILE_VALUE_NAME, TextBoxCsSourceFile.Text)
            key.SetValue(PTEST_CS_OTAU_APP_OPTION_NAME, mOtauAppCsOption.ToString())
            ' The spinner's Value is a Decimal, so the registry stores it as a string;
            ' Convert.ToDecimal turns it back on load.
            key.SetValue(PTEST_CS_OTAU_APP_DRANEBEX_VER_NAME, NumUpDownDranebexOtauVer.Value())
            key.SetValue(PTEST_CS_OTAU_APP_OFFSET_NAME, TextBoxOtauAppOffset.Text)
            key.Close()
        End If

        key = Registry.CurrentUser.CreateSubKey(TESTER_IF_SETTINGS_REG_KEY_PATH)
        If key IsNot Nothing Then
            ' A Boolean is stored as the string "True" or "False", which CBool reads back on load.
            key.SetValue(TESTER_IF_ENABLED_REG_VALUE_NAME, ChkBoxTesterIfEnable.Checked)
            key.SetValue(TESTER_IF_PORT_REG_VALUE_NAME, ComboTesterPort.Text)
            key.SetValue(TESTER_IF_BAUD_REG_VALUE_NAME, ComboBoxTesterBaud.Text)
            key.SetValue(TESTER_IF_PROTOCOL_REG_VALUE_NAME, ComboBoxTesterProtocol.Text)
            key.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each GetValue call passes the current control or field value as its default, so a missing
    ''' value leaves what Load set up unchanged.
    ''' </summary>
    Private Sub GetSettingsFromRegistry()
        Dim key As RegistryKey

        key = Registry.CurrentUser.OpenSubKey(CONN_SETTINGS_REG_KEY_PATH)
        If key IsNot Nothing Then
            Dim spiPort As String = key.GetValue(CONN_SPI_TRANS_REG_VALUE_NAME, "").ToString
            ' A saved SPI port is only applied if it was found in this enumeration; otherwise the
            ' first port chosen by LoadSpiPorts stays selected.
            If ComboSpiPorts.Items.Contains(spiPort) Then
                ComboSpiPorts.SelectedIndex = ComboSpiPorts.Items.IndexOf(spiPort)
            End If
            key.Close()
        End If

        key = Registry.CurrentUser.OpenSubKey(mPtestSettingsRegKeyPath)
        If key IsNot Nothing Then
            mPtestFirmwarePath = key.GetValue(PTEST_FW_REG_VALUE_NAME, mPtestFirmwarePath).ToString
            TextBoxPtestFw.Text = Utils.FitPathToControl(TextBoxPtestFw, mPtestFirmwarePath)
            ' The stored enum name is parsed back, and the Update call then moves the matching
            ' radio button, which re-runs the group enable logic.
            mCsSource = [Enum].Parse(GetType(CsSource_t), key.GetValue(PTEST_CS_SOURCE_VALUE_NAME, mCsSource).ToString)
            UpdateCsSourceControl()
            mNvmType = [Enum].Parse(GetType(NvmType_t), key.GetValue(PTEST_NVM_TYPE_VALUE_NAME, mNvmType).ToString)
            UpdateNvmTypeControl()
            TextBoxCsSourceFile.Text = key.GetValue(PTEST_CS_SOURCE_FILE_VALUE_NAME, TextBoxCsSourceFile.Text).ToString
            mOtauAppCsOption = [Enum].Parse(GetType(OtauAppCsOption_t), key.GetValue(PTEST_CS_OTAU_APP_OPTION_NAME, mOtauAppCsOption).ToString())
            UpdateOtauAppCsControl()
            NumUpDownDranebexOtauVer.Value = Convert.ToDecimal(key.GetValue(PTEST_CS_OTAU_APP_DRANEBEX_VER_NAME, NumUpDownDranebexOtauVer.Value()))
            TextBoxOtauAppOffset.Text = key.GetValue(PTEST_CS_OTAU_APP_OFFSET_NAME, TextBoxOtauAppOffset.Text).ToString()
            key.Close()
        End If

        key = Registry.CurrentUser.OpenSubKey(TESTER_IF_SETTINGS_REG_KEY_PATH)
        If key IsNot Nothing Then
            ChkBoxTesterIfEnable.Checked = CBool(key.GetValue(TESTER_IF_ENABLED_REG_VALUE_NAME, ChkBoxTesterIfEnable.Checked))

            ' A saved tester port that is no longer present gives -1 from FindStringExact, so the
            ' selection falls back to the first available port.
            If ComboTesterPort.Items.Count > 0 Then
                ComboTesterPort.SelectedIndex = ComboTesterPort.FindStringExact(key.GetValue(TESTER_IF_PORT_REG_VALUE_NAME, ComboTesterPort.Text).ToString())
                If ComboTesterPort.SelectedIndex = -1 Then
                    ComboTesterPort.SelectedIndex = 0
                End If
            End If

            ' Baud and protocol are matched by their saved display text, and an unmatched value
            ' falls back to the first entry.
            ComboBoxTesterBaud.SelectedIndex = ComboBoxTesterBaud.FindStringExact(key.GetValue(TESTER_IF_BAUD_REG_VALUE_NAME, ComboBoxTesterBaud.Text).ToString())
            If ComboBoxTesterBaud.SelectedIndex = -1 Then
                ComboBoxTesterBaud.SelectedIndex = 0
            End If

            ComboBoxTesterProtocol.SelectedIndex = ComboBoxTesterProtocol.FindStringExact(key.GetValue(TESTER_IF_PROTOCOL_REG_VALUE_NAME, ComboBoxTesterProtocol.Text).ToString())
            If ComboBoxTesterProtocol.SelectedIndex = -1 Then
                ComboBoxTesterProtocol.SelectedIndex = 0
            End If

            key.Close()
        End If
    End Sub

    ''' <summary>
    ''' Pushes the field onto the radio buttons; checking a button raises
    ''' RadBtnCsSource_CheckedChanged, which writes the same value back and updates the group
    ''' enables.
    ''' </summary>
    Private Sub UpdateCsSourceControl()
        Select Case mCsSource
            Case CsSource_t.CHIP_NVM
                RadBtnCsSourceChip.Checked = True
            Case CsSource_t.FILE
                RadBtnCsSourceFile.Checked = True
            Case CsSource_t.PTEST
                RadBtnCsSourcePtest.Checked = True
        End Select
    End Sub

    Private Sub UpdateNvmTypeControl()
        Select Case mNvmType
            Case NvmType_t.EEPROM
                RadBtnNvmTypeEEPROM.Checked = True
            Case NvmType_t.SPI_FLASH
                RadBtnNvmTypeSpiFlash.Checked = True
        End Select
    End Sub

    Private Sub UpdateOtauAppCsControl()
        Select Case mOtauAppCsOption
            Case OtauAppCsOption_t.DISABLED
                RadBtnOtauCsDisabled.Checked = True
            Case OtauAppCsOption_t.DRANEBEX_VER
                RadBtnOtauDranebexVer.Checked = True
            Case OtauAppCsOption_t.APP_OFFSET
                RadBtnOtauAppOffset.Checked = True
        End Select
    End Sub

    ''' <summary>
    ''' Stores the chosen directory as the next starting folder, and keeps the full path in
    ''' mPtestFirmwarePath while the box shows the fitted form.
    ''' </summary>
    Private Sub BtnPtFwBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnPtFwBrowse.Click
        Dim retVal As DialogResult = DlgFileOpenPtestFw.ShowDialog()
        If retVal = Windows.Forms.DialogResult.OK Then
            DlgFileOpenPtestFw.InitialDirectory = System.IO.Path.GetDirectoryName(DlgFileOpenPtestFw.FileName)
            mPtestFirmwarePath = DlgFileOpenPtestFw.FileName
            TextBoxPtestFw.Text = Utils.FitPathToControl(TextBoxPtestFw, mPtestFirmwarePath)
        End If
    End Sub

    Private Sub BtnCsSourceFileBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCsSourceFileBrowse.Click
        Dim retVal As DialogResult = DlgFileOpenCsSource.ShowDialog()
        If retVal = Windows.Forms.DialogResult.OK Then
            DlgFileOpenCsSource.InitialDirectory = System.IO.Path.GetDirectoryName(DlgFileOpenCsSource.FileName)
            TextBoxCsSourceFile.Text = DlgFileOpenCsSource.FileName
        End If
    End Sub

    ''' <summary>
    ''' Runs for the button being unchecked as well as the one being checked, so it reads the state
    ''' of every button rather than the sender, giving the same result on both events.
    ''' </summary>
    Private Sub RadBtnCsSource_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadBtnCsSourcePtest.CheckedChanged, RadBtnCsSourceChip.CheckedChanged, RadBtnCsSourceFile.CheckedChanged
        If RadBtnCsSourcePtest.Checked Then
            mCsSource = CsSource_t.PTEST
        ElseIf RadBtnCsSourceChip.Checked Then
            mCsSource = CsSource_t.CHIP_NVM
        Else
            mCsSource = CsSource_t.FILE
        End If

        ' NVM type only applies to reading from the chip, the source file only to FILE, and the
        ' OTAU options to either of those two; PTEST disables all three groups.
        GroupBoxNvmType.Enabled = mCsSource = CsSource_t.CHIP_NVM
        GroupBoxCsSourceFile.Enabled = mCsSource = CsSource_t.FILE
        GroupBoxOtauCs.Enabled = mCsSource = CsSource_t.CHIP_NVM Or mCsSource = CsSource_t.FILE

    End Sub

    Private Sub RadBtnNvmType_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadBtnNvmTypeEEPROM.CheckedChanged, RadBtnNvmTypeSpiFlash.CheckedChanged
        If RadBtnNvmTypeEEPROM.Checked Then
            mNvmType = NvmType_t.EEPROM
        Else
            mNvmType = NvmType_t.SPI_FLASH
        End If
    End Sub
#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Checking rescans the COM ports; if none are found LoadComPorts unchecks the box, this
    ''' handler runs again with Checked False, and the group ends up disabled.
    ''' </summary>
    Private Sub ChkBoxTesterIfEnable_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ChkBoxTesterIfEnable.CheckedChanged
        If ChkBoxTesterIfEnable.Checked Then
            LoadComPorts()
        End If
        GroupBoxTesterIf.Enabled = ChkBoxTesterIfEnable.Checked
    End Sub

    ''' <summary>
    ''' Rescans the ports each time the list opens and restores the previous choice if it is still
    ''' present; otherwise the first new port stays selected, as set by LoadSpiPorts.
    ''' </summary>
    Private Sub ComboSpiPorts_DropDown(ByVal sender As Object, ByVal e As EventArgs) Handles ComboSpiPorts.DropDown
        Dim preLoadSelectedItemText As String = ComboSpiPorts.Text
        LoadSpiPorts()
        Dim preLoadSelectedItemNewPosition As Integer = ComboSpiPorts.FindStringExact(preLoadSelectedItemText)
        If (preLoadSelectedItemNewPosition > -1) Then
            ComboSpiPorts.SelectedIndex = preLoadSelectedItemNewPosition
        End If
    End Sub

    Private Sub ComboTesterPort_DropDown(ByVal sender As Object, ByVal e As EventArgs) Handles ComboTesterPort.DropDown
        Dim preLoadSelectedItemText As String = ComboTesterPort.Text
        LoadComPorts()
        Dim preLoadSelectedItemNewPosition As Integer = ComboTesterPort.FindStringExact(preLoadSelectedItemText)
        If (preLoadSelectedItemNewPosition > -1) Then
            ComboTesterPort.SelectedIndex = preLoadSelectedItemNewPosition
        End If
    End Sub

    ''' <summary>
    ''' RadBtnOtauDranebexVer is not subscribed. Checking it unchecks a sibling in the same group,
    ''' and that sibling's event runs this handler.
    ''' </summary>
    Private Sub RadBtnOtau_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles RadBtnOtauCsDisabled.CheckedChanged, RadBtnOtauAppOffset.CheckedChanged
        ' Reads all three buttons, so the outcome is correct whichever sibling raised the event.
        If RadBtnOtauCsDisabled.Checked Then
            mOtauAppCsOption = OtauAppCsOption_t.DISABLED
        ElseIf RadBtnOtauDranebexVer.Checked Then
            mOtauAppCsOption = OtauAppCsOption_t.DRANEBEX_VER
        Else
            mOtauAppCsOption = OtauAppCsOption_t.APP_OFFSET
        End If

        ' The version spinner is only enabled when there is more than one version to choose from,
        ' e.g. equal minimum and maximum leave it disabled even with DRANEBEX_VER selected.
        NumUpDownDranebexOtauVer.Enabled = mOtauAppCsOption = OtauAppCsOption_t.DRANEBEX_VER _
            AndAlso NumUpDownDranebexOtauVer.Minimum < NumUpDownDranebexOtauVer.Maximum

        TextBoxOtauAppOffset.Enabled = mOtauAppCsOption = OtauAppCsOption_t.APP_OFFSET
    End Sub

    Private Sub TextBoxOtauAppOffset_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles TextBoxOtauAppOffset.KeyPress
        ' Accepts only hex digits and backspace; ValidateControls still checks the full text
        ' before anything is saved.
        e.Handled = Not Uri.IsHexDigit(e.KeyChar) And e.KeyChar <> vbBack
    End Sub


#End Region

    ''' <summary>
    ''' Only the OTAU offset is checked, and only when APP_OFFSET is selected. The text must parse
    ''' as hex within UInt16, e.g. "FFFF" passes while "10000", an empty box or a "0x" prefix fail.
    ''' On failure the box is focused and its text selected for correction.
    ''' </summary>
    Private Function ValidateControls() As Boolean
        Dim ok As Boolean = True
        Dim tmpOffsetBytes As UInt16

        If mOtauAppCsOption = OtauAppCsOption_t.APP_OFFSET _
            AndAlso Not UInt16.TryParse(TextBoxOtauAppOffset.Text, NumberStyles.HexNumber, CultureInfo.CurrentCulture, tmpOffsetBytes) Then
            ok = False
            MsgBox(String.Format("Invalid value for OTAU application offset. Must be hexadecimal, max value 0x{0:X}.", UInt16.MaxValue), MsgBoxStyle.Critical)
            TextBoxOtauAppOffset.Focus()
            TextBoxOtauAppOffset.SelectAll()
        End If

        Return ok
    End Function

End Class
