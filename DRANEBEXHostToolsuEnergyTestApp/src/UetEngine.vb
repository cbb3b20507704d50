' Drives the test device through the native test library. It opens and closes a connection handle,
' identifies the chip from its hardware ID, and loads ptest firmware after preparing the CS cache.
' The handle in mConnHandle is shared by every library call and is zero whenever no connection is
' open, so Connect must succeed first, and CloseConnectionHandle is where the handle is released.
' GetChipVersion has to run before LoadPtFirmware, because the firmware check compares the target
' named in the firmware build info with the chip name GetChipVersion records. Progress and errors
' go to the reporter passed to the constructor.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports DRANEBEX.HostTools.Common.Transport
Imports DRANEBEX.HostTools.Common.TestControl

''' <summary>
''' Implements IDeviceControl, so the test-control base can connect and disconnect it through
''' Connected, Connect, Disconnect and Transport.
''' </summary>
Public Class UetEngine
    Implements IDeviceControl

    Public Sub New(reporter As IReporter)
        mReporter = reporter
        ' Keys are the three-character prefixes that LoadPtFirmware reads from the start of the
        ' firmware build info. Values must match the names GetChipVersion assigns to mChipName, or
        ' LoadPtFirmware raises its mismatch warning.
        mChipShortNameToPart.Add("rob", "DRANEBEX100x")
        mChipShortNameToPart.Add("bdk", "DRANEBEX101x")
    End Sub

    Public ReadOnly Property Connected As Boolean Implements IDeviceControl.Connected
        Get
            Return mConnected
        End Get
    End Property

    Public ReadOnly Property ChipName As String
        Get
            Return mChipName
        End Get
    End Property

    ''' <summary>
    ''' Returns the library status, zero on success. mChipName is replaced only on success; on
    ''' failure the earlier name stays (Nothing before any success), and only the Test window is
    ''' told.
    ''' </summary>
    Public Function GetChipVersion() As Integer
        Dim hwId As UInt16
        Dim ret As Integer = uetGetChipId(mConnHandle, hwId)
        If ret <> 0 Then
            mReporter.Report(IReporter.ReportWindows.Test, "Failed to get chip ID")
        Else
            ' The low byte is the major ID and the high byte the minor ID. For example, hwId
            ' 0x412B gives major 0x2B and minor 0x41, so DRANEBEX101x; 0x402B gives
            ' DRANEBEX100x. Any other major ID is reported as Unknown.
            Dim majorId As Byte = CByte(hwId And &HFF)
            Dim minorId As Byte
            Select Case majorId
                Case &H2B
                    minorId = CByte((hwId And &HFF00) >> 8)
                    If (minorId >= &H41) Then
                        mChipName = "DRANEBEX101x"
                    Else
                        mChipName = "DRANEBEX100x"
                    End If
                Case Else
                    mChipName = "Unknown"
            End Select
            mReporter.Report(IReporter.ReportWindows.General,
                             String.Format("{0} (Hardware ID 0x{1:X4})", mChipName, hwId))
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Opens the handle only when not already connected, so a second call just returns True. The
    ''' transport must be set beforehand, since its Port and Trans are read here; no config file is
    ''' passed to the library.
    ''' </summary>
    Public Function Connect() As Boolean Implements IDeviceControl.Connect
        If Not mConnected Then
            Dim ret As Integer = -1
            Dim configFile As String = Nothing
            mReporter.Report(IReporter.ReportWindows.General, String.Format("Opening {0}.", mTransport.Port))
            ret = uEnergyTest.uetOpen(mTransport.Trans, configFile, mConnHandle)
            If ret = 0 Then
                mConnected = True
            Else
                ' The last-error text is fetched from the handle before closing it, because
                ' CloseConnectionHandle zeroes mConnHandle. With no handle there is nothing to
                ' ask.
                If mConnHandle = IntPtr.Zero Then
                    mReporter.Report(IReporter.ReportWindows.General, "ERROR: Connection failed")
                Else
                    mReporter.Report(IReporter.ReportWindows.General,
                                     String.Format("ERROR: Connection failed ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
                    CloseConnectionHandle()
                End If

                If mConnHandle <> IntPtr.Zero Then
                    CloseConnectionHandle()
                End If
            End If
        End If

        Return mConnected
    End Function

    ''' <summary>
    ''' Unlike Close, sends no Disconnected report, and the flag is cleared even when nothing was
    ''' open.
    ''' </summary>
    Public Sub Disconnect() Implements IDeviceControl.Disconnect
        If mConnected Then CloseConnectionHandle()
        mConnected = False
    End Sub

    Public Property Transport As ITransport Implements IDeviceControl.Transport
        Get
            Return mTransport
        End Get
        Set(ByVal value As ITransport)
            mTransport = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing when not connected. Otherwise it releases the handle, clears the flag and
    ''' reports the disconnect.
    ''' </summary>
    Public Sub Close()
        If mConnected Then
            CloseConnectionHandle()
            mConnected = False
            mReporter.Report(IReporter.ReportWindows.General, "Disconnected")
        End If
    End Sub

    ''' <summary>
    ''' Zero while no connection is open; callers pass it to library calls such as uetGetLastError.
    ''' </summary>
    Public ReadOnly Property ConnHandle As IntPtr
        Get
            Return mConnHandle
        End Get
    End Property

    ''' <summary>
    ''' Stays zero until ShowPtestFwVersionInfo(Nothing) reads it after a successful firmware load.
    ''' </summary>
    Public ReadOnly Property FirmwareApiVersion As UInteger
        Get
            Return mFirmwareApiVersion
        End Get
    End Property

    Public ReadOnly Property ConnectionSettings As ConnectionSettings
        Get
            ' CType throws InvalidCastException if the transport is not a ConnectionSettings, so
            ' the CS and firmware methods below need that type.
            Return CType(mTransport, ConnectionSettings)
        End Get
    End Property

    Private ReadOnly mReporter As IReporter
    ''' <summary>
    ''' Length of the build-info prefix used as the key into mChipShortNameToPart.
    ''' </summary>
    Private Const CHIP_SHORT_NAME_LEN As UInteger = 3
    Private ReadOnly mChipShortNameToPart As New Dictionary(Of String, String)
    Private mConnected As Boolean
    Private mChipName As String
    Private mTransport As ITransport
    Private mConnHandle As IntPtr = IntPtr.Zero
    Private mFirmwareApiVersion As UInteger = 0

    Private Function GetPtBuildInfo(ByRef buildInfo As StringBuilder, ptestFileName As String) As Integer
        ' Starts with a 256-character buffer. If the first call fails and bufLen is still
        ' positive, the capacity is set to whatever bufLen holds after that call, and the call is
        ' retried once. The second status is returned as it is.
        Dim bufLen As UInt16 = 256
        buildInfo.Capacity = bufLen
        Dim ret As Integer = uetGetPtFwBuildInfo(mConnHandle, ptestFileName, bufLen,
                                                 buildInfo)
        If Not ret = 0 And bufLen > 0 Then
            buildInfo.Capacity = bufLen
            ret = uetGetPtFwBuildInfo(mConnHandle, ptestFileName, bufLen,
                                      buildInfo)
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Prepares the CS cache before the firmware load in three steps, each later step running only
    ''' if the result so far is zero. It caches the OTAU app CS (by offset or by version, while
    ''' DISABLED makes no call), then reads the rest from chip NVM or from a file, then reports the
    ''' cached version. With source PTEST every step is skipped and zero is returned. For example,
    ''' source FILE with option DISABLED makes one file read and one version read.
    ''' </summary>
    Private Function InitialiseCsCache() As Integer
        Dim result As Integer = 0
        If Not ConnectionSettings.DeviceConfigSource = ConnectionSettings.CsSource_t.PTEST Then
            If ConnectionSettings.OtauAppCsOption = ConnectionSettings.OtauAppCsOption_t.APP_OFFSET Then
                result =
                    uetCsCacheOtauApp(mConnHandle, 0, ConnectionSettings.OtauAppOffsetBytes)
            ElseIf ConnectionSettings.OtauAppCsOption = ConnectionSettings.OtauAppCsOption_t.DRANEBEX_VER Then
                result = uetCsCacheOtauApp(mConnHandle, ConnectionSettings.OtauDranebexVersion, 0)
            End If
            If result <> 0 Then
                mReporter.Report(IReporter.ReportWindows.General, String.Format("ERROR: Failed to set OTAU App CS ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
            ElseIf Not ConnectionSettings.OtauAppCsOption = ConnectionSettings.OtauAppCsOption_t.DISABLED Then
                mReporter.Report(IReporter.ReportWindows.General, String.Format("  Using OTAU App CS"))
            End If


        End If
        If result = 0 Then
            If ConnectionSettings.DeviceConfigSource = ConnectionSettings.CsSource_t.CHIP_NVM Then
                result =
                    uetCsCacheReadFromChip(mConnHandle, ConnectionSettings.DeviceNvmType, 1)
                If result <> 0 Then
                    mReporter.Report(IReporter.ReportWindows.General,
                                     String.Format("ERROR: CS Read from chip failed ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
                End If
            ElseIf ConnectionSettings.DeviceConfigSource = ConnectionSettings.CsSource_t.FILE Then
                result =
                    uetCsCacheReadFromFile(mConnHandle, ConnectionSettings.CsSourceFile)
                If result <> 0 Then
                    mReporter.Report(IReporter.ReportWindows.General,
                                     String.Format("ERROR: CS Read from file failed ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
                End If
            End If
        End If

        Dim csSrcVersionId As UInt16

        ' The version is read only when a non-PTEST source has been cached without error.
        If (result = 0) And Not ConnectionSettings.DeviceConfigSource = ConnectionSettings.CsSource_t.PTEST Then
            'now display cs read source version
            result = uetCsCacheGetVersion(mConnHandle, csSrcVersionId)
            If result = 0 Then
                mReporter.Report(IReporter.ReportWindows.General, String.Format("  CS Source Version ID = {0} (0x{0:X4})", csSrcVersionId))
            Else
                mReporter.Report(IReporter.ReportWindows.General, String.Format("ERROR: Failed to read CS Source version ID ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads the build ID, build info and CS version for the named file; when the name is Nothing,
    ''' as after a successful load, it also reads the API version. Each read is attempted even after
    ''' an earlier failure, so every readable value is reported. Any failure makes the result -1;
    ''' otherwise the last status, zero, is returned.
    ''' </summary>
    Private Function ShowPtestFwVersionInfo(ptestFileName As String) As Integer
        ' Determine the ptest firmware version
        Dim buildId As UInt16
        Dim result As Integer = uetGetPtFwBuildId(mConnHandle, ptestFileName, buildId)
        Dim erroneous As Boolean = False
        If result = 0 Then
            mReporter.Report(IReporter.ReportWindows.General, String.Format("  Build ID = {0} (0x{0:X4})", buildId))
        Else
            erroneous = True
            mReporter.Report(IReporter.ReportWindows.General,
                             String.Format("ERROR: Failed to read firmware build ID ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
        End If
        Dim buildInfo As StringBuilder = New StringBuilder
        result = GetPtBuildInfo(buildInfo, ptestFileName)
        If result = 0 Then
            ' Adds the label once in front of the text the library returned.
            buildInfo.Insert(0, "  Build Info = ", 1)
            mReporter.Report(IReporter.ReportWindows.General, buildInfo.ToString())
        Else
            erroneous = True
            mReporter.Report(IReporter.ReportWindows.General,
                             String.Format("ERROR: Failed to read firmware build info ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
        End If
        Dim csVersionId As UInt16
        result = uetGetPtFwCsVersion(mConnHandle, ptestFileName, csVersionId)
        If result = 0 Then
            mReporter.Report(IReporter.ReportWindows.General,
                             String.Format("  CS Version ID = {0} (0x{0:X4})", csVersionId))
        Else
            erroneous = True
            mReporter.Report(IReporter.ReportWindows.General,
                             String.Format("ERROR: Failed to read CS version ID ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
        End If
        ' In VB, = Nothing on a String is also true for an empty string, so an empty file name
        ' takes this branch too.
        If ptestFileName = Nothing Then
            ' Stores the value directly into mFirmwareApiVersion, which the FirmwareApiVersion
            ' property exposes.
            result = uetGetPtFwApiVersion(mConnHandle, mFirmwareApiVersion)
            If result = 0 Then
                mReporter.Report(IReporter.ReportWindows.General,
                                 String.Format("  API Version = 0x{0:X8}", mFirmwareApiVersion))
            Else
                erroneous = True
                mReporter.Report(IReporter.ReportWindows.General,
                                 String.Format("ERROR: Failed to read firmware API version ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
            End If
        End If
        If erroneous Then
            result = -1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Checks the configured ptest firmware file against the detected chip, prepares the CS cache
    ''' and loads the firmware, returning zero only if every step passes. useResetMode (cold reset)
    ''' skips both the CS cache and the version reports. If the firmware target differs from
    ''' ChipName, a modal Yes/No box asks the user, and any answer other than Yes fails with -1.
    ''' </summary>
    Public Function LoadPtFirmware(Optional useResetMode As Boolean = False) As Integer
        Dim result As Integer = 0
        ' First, identify the chip type
        Dim buildInfo As New StringBuilder
        result = GetPtBuildInfo(buildInfo, ConnectionSettings.PtestFirmwareFile)
        If result = 0 Then
            ' ToString(0, 3) throws ArgumentOutOfRangeException if the build info is shorter than
            ' three characters. A prefix that is not in the constructor's map fails with -1.
            Dim chipShortName As String = buildInfo.ToString(0, CHIP_SHORT_NAME_LEN)
            If Not mChipShortNameToPart.ContainsKey(chipShortName) Then
                mReporter.Report(IReporter.ReportWindows.General,
                                 String.Format("ERROR: ptest firmware build information indicates unsupported target type ({0})", chipShortName))
                result = -1
            Else
                Dim firmwareChipName As String = mChipShortNameToPart(chipShortName)
                If Not firmwareChipName = ChipName Then
                    Dim msg As String = String.Format("Warning: ptest firmware is for {0}, detected chip is {1}.",
                                                      firmwareChipName, ChipName)
                    Dim resp As DialogResult = MessageBox.Show(msg + " Continue?", "Warning",
                                                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
                    mReporter.Report(IReporter.ReportWindows.General, msg)
                    If resp <> DialogResult.Yes Then
                        result = -1
                    End If
                End If
            End If
        Else
            mReporter.Report(IReporter.ReportWindows.General,
                             String.Format("ERROR: Failed to read firmware information ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
        End If
        Dim rtsWakeup As Byte
        If result = 0 Then

            ' rtsWakeup is 1 for any CS source other than PTEST and 0 for PTEST. It is used only
            ' when the load below runs.
            If (Not ConnectionSettings.DeviceConfigSource = ConnectionSettings.CsSource_t.PTEST) Then
                rtsWakeup = 1
            Else
                rtsWakeup = 0
            End If

            If useResetMode Then
                result = 0
            Else
                result = InitialiseCsCache()
            End If
        End If

        If result = 0 Then
            result = uetLoadPtFirmware(mConnHandle, ConnectionSettings.PtestFirmwareFile, rtsWakeup)
            If result <> 0 Then
                mReporter.Report(IReporter.ReportWindows.General,
                                 String.Format("ERROR: Firmware load failed ({0})", Marshal.PtrToStringAnsi(uetGetLastError(mConnHandle))))
                ' After a failed load, the file's version details are shown when the file exists.
                ' Their status is ignored, so the load error is what gets returned.
                If File.Exists(ConnectionSettings.PtestFirmwareFile) Then
                    If Not useResetMode Then
                        'display patch build info and file version info
                        ShowPtestFwVersionInfo(ConnectionSettings.PtestFirmwareFile)
                    End If
                End If
            Else
                mReporter.Report(IReporter.ReportWindows.General, "ptest firmware loaded")
                If Not useResetMode Then
                    'display patch build info, patch version info and api version from basebuild/patch
                    result = ShowPtestFwVersionInfo(Nothing)
                End If
            End If
        End If
        Return result
    End Function

    Private Sub CloseConnectionHandle()
        ' Zeroing the handle keeps ConnHandle and the failure checks in Connect consistent after
        ' closing.
        uetClose(mConnHandle)
        mConnHandle = IntPtr.Zero
    End Sub
End Class
