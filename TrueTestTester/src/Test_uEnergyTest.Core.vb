Imports System.Runtime.InteropServices

Partial Class Test_uEnergyTest
    Inherits Test

    ''' <summary>
    ''' The name returned is the library whose uet calls this class drives.
    ''' </summary>
    Public Overrides ReadOnly Property SubjectDllName As String
        Get
            Return "uEnergyTest"
        End Get
    End Property

    Public Overrides Sub Close()
        'Nothing to do.
    End Sub

    ''' <summary>
    ''' The version call only touches the library; its outputs are discarded.
    ''' </summary>
    Public Overrides Sub DllsExistTestFunc()
        ' The four locals only receive the version parts. The call's return code is ignored, so
        ' this method fails only if the call itself throws.
        Dim vl, vh, build, flags As Byte
        uetGetVersion(vl, vh, build, flags)
    End Sub

    Public Sub New()
        ' NVM sizes offered; the end-of-device NVM test works from the one selected.
        nvmSupportedSizesKbits.Add(128UI)
        nvmSupportedSizesKbits.Add(256UI)
        nvmSupportedSizesKbits.Add(512UI)

        ' Each plan pairs a name with the method that runs it. Every plan registered here uses
        ' SPIBLE as the first connection type and NONE as the second.
        AddTestPlan("CsKeysEeprom", AddressOf TestPlan_CsKeysEeprom, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the CS cache round trip through the EEPROM, then the error checking.")
        AddTestPlan("CsKeysSpiFlash", AddressOf TestPlan_CsKeysSpiFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the CS cache round trip through the SPI flash, then the error checking.")
        AddTestPlan("CsKeysImgFile", AddressOf TestPlan_CsKeysImgFile, ConnType.SPIBLE, ConnType.NONE, _
                    "This reads, changes and writes the CS keys of an IMG file.")
        AddTestPlan("CsKeysXuvFile", AddressOf TestPlan_CsKeysXuvFile, ConnType.SPIBLE, ConnType.NONE, _
                    "This reads, changes and writes the CS keys of an XUV file.")
        AddTestPlan("CsKeysKeyrFile", AddressOf TestPlan_CsKeysKeyrFile, ConnType.SPIBLE, ConnType.NONE, _
                    "This reads, changes and writes the CS keys of a keyr file without a header.")
        AddTestPlan("CsKeysReadKey", AddressOf TestPlan_CsKeysReadKey, ConnType.SPIBLE, ConnType.NONE, _
                    "This reads keys of one, two and three values through a special XML key database.")
        AddTestPlan("CsKeysWriteKey", AddressOf TestPlan_CsKeysWriteKey, ConnType.SPIBLE, ConnType.NONE, _
                    "This writes a three-value key and checks that too few or too many values are refused.")
        AddTestPlan("CsKeysMerge", AddressOf TestPlan_CsKeysMerge, ConnType.SPIBLE, ConnType.NONE, _
                    "This merges keyr, XUV and IMG files into one cache.")
        AddTestPlan("CsKeysCrossTarget", AddressOf TestPlan_CsKeysCrossTarget, ConnType.SPIBLE, ConnType.NONE, _
                    "This writes the cache to the chip and reads it back on a new handle; both images must match.")
        AddTestPlan("CsKeysOtauApp", AddressOf TestPlan_CsKeysOtauApp, ConnType.SPIBLE, ConnType.NONE, _
                    "This checks that OTAU switches between the bootloader and app CS sections, each keeping its own crystal trim.")
        AddTestPlan("NvmCustomEeprom", AddressOf TestPlan_NvmCustomEeprom, ConnType.SPIBLE, ConnType.NONE, _
                    "NVM custom read/write line depth test on EEPROM.")
        AddTestPlan("NvmCustomSpiFlash", AddressOf TestPlan_NvmCustomSpiFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "NVM custom read/write tests on SPI flash, with flash file updates on Bdk.")
        AddTestPlan("NvmEeprom", AddressOf TestPlan_NvmEeprom, ConnType.SPIBLE, ConnType.NONE, _
                    "EEPROM R/W function test.")
        AddTestPlan("NvmSpiFlash", AddressOf TestPlan_NvmSpiFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "SPI-Flash read/write function test.")
        AddTestPlan("NvmSpiFlashAltPios", AddressOf TestPlan_NvmSpiFlashAltPios, ConnType.SPIBLE, ConnType.NONE, _
                    "SPI-Flash read/write function test with alt PIOs.")
        ' The parallel burn plans differ only in device count: 2, 4, 8 and 16 devices on SPI ports
        ' numbered from 0.
        AddTestPlan("2DeviceParallelEepromBurn", AddressOf TestPlan_2DeviceParallelEepromBurn, ConnType.SPIBLE, ConnType.NONE, _
                    "This burns an image into the EEPROM of 2 devices (SPI ports 0-1) in parallel.")
        AddTestPlan("4DeviceParallelEepromBurn", AddressOf TestPlan_4DeviceParallelEepromBurn, ConnType.SPIBLE, ConnType.NONE, _
                    "This burns an image into the EEPROM of 4 devices (SPI ports 0-3) in parallel.")
        AddTestPlan("8DeviceParallelEepromBurn", AddressOf TestPlan_8DeviceParallelEepromBurn, ConnType.SPIBLE, ConnType.NONE, _
                    "This burns an image into the EEPROM of 8 devices (SPI ports 0-7) in parallel.")
        AddTestPlan("16DeviceParallelEepromBurn", AddressOf TestPlan_16DeviceParallelEepromBurn, ConnType.SPIBLE, ConnType.NONE, _
                    "This burns an image into the EEPROM of 16 devices (SPI ports 0-15) in parallel.")
    End Sub

    ''' <summary>
    ''' Get list of available SPI ports
    ''' </summary>
    Public Overrides Function GetCurrentSpiPorts(ByRef ports As System.Text.StringBuilder, _
                                            ByRef trans As System.Text.StringBuilder, _
                                            ByRef count As UInt16) As Boolean
        ' One size serves both builders because the call is given a single capacity for both.
        Dim sz As UInt16 = 256

        ports = New System.Text.StringBuilder(sz)
        trans = New System.Text.StringBuilder(sz)

        Dim ret As Integer = uetGetTransports(sz, ports, trans, count)

        ' A failure that leaves sz nonzero reports the size needed: grow both buffers and retry once.
        If (ret <> 0) And (sz <> 0) Then
            ports.Capacity = sz
            trans.Capacity = sz
            ' Only one retry is made. If this second call also fails, the check below returns
            ' False.
            ret = uetGetTransports(sz, ports, trans, count)
        End If

        ' A zero count counts as failure even when the call succeeded, so SetSpiStringArrays is
        ' reached only with at least one port.
        If ret <> 0 Or count = 0 Then
            Return False
        End If

        SetSpiStringArrays(ports.ToString, trans.ToString, count)
        Return True
    End Function

    ''' <summary>
    ''' Logs the library's last-error text through the handle for any nonzero result, labelled
    ''' "Error" when unexpected and "Expected error" when expected.
    ''' </summary>
    Private Overloads Function RunTest(ByVal startTick As Integer, ByVal handle As IntPtr, ByVal result As Integer, ByVal expected As Integer, ByRef Name As String) As Integer
        ' The base overload makes the pass/fail decision and its value is returned unchanged. This
        ' overload only adds the extra logging.
        Dim ret As Integer = MyBase.RunTest(startTick, result, expected, Name)
        ' A zero result is never logged here, even when another code was expected. A Zero handle
        ' has no error text to fetch, so nothing is added.
        If (result <> 0) AndAlso (handle <> IntPtr.Zero) Then
            ' For example, an expected -40 that comes back as -40 logs as an expected error, while
            ' an expected 0 that comes back as -41 logs as an error.
            If expected <> result Then
                Log(vbTab & "Error = " & Marshal.PtrToStringAnsi(uetGetLastError(handle)))
            Else
                Log(vbTab & "Expected error, detail = " & Marshal.PtrToStringAnsi(uetGetLastError(handle)))
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns PASS when uetOpen gives expectedRc. Any handle returned is left open for the caller.
    ''' </summary>
    Private Function internal_uetOpen(ByVal target As ConnTarget, ByRef handle As IntPtr, ByVal xmlFile As String, ByVal expectedRc As Integer) As Integer
        Dim startTick As Integer = GetTick()
        ' The handle is cleared first, so a uetOpen that leaves it untouched still hands back Zero
        ' and RunTest skips the error-text lookup.
        handle = IntPtr.Zero
        ' The options come from the connection chosen by target. xmlFile may be Nothing, as
        ' GetChipType passes.
        Dim rc As Integer = uetOpen(GetConn(target).spiTransOpts, xmlFile, handle)
        Return RunTest(startTick, handle, rc, expectedRc, "uetOpen")
    End Function

    ''' <summary>
    ''' A failed open closes whatever handle it returned, so the handle is Zero on FAIL.
    ''' </summary>
    Private Function OpenWithCloseOnFailure(ByVal target As ConnTarget, ByRef handle As IntPtr, ByVal xmlFile As String) As Integer
        Dim rc As Integer = internal_uetOpen(target, handle, xmlFile, UET_SUCCESS)
        ' The close result is only logged. The open's rc stays the return value either way.
        If rc <> PASS AndAlso handle <> IntPtr.Zero Then
            RunTest(GetTick, handle, uetClose(handle), UET_SUCCESS, "uetClose")
            handle = IntPtr.Zero
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Removes every write-output file the CS key plans create, so a file left by an earlier run
    ''' cannot be mistaken for fresh output.
    ''' </summary>
    Private Sub CleanCsCacheFiles()
        Try
            For Each fileName As String In New String() {FNAME_WRITE_KEYR_1, FNAME_WRITE_KEYR_2, FNAME_WRITE_KEYR_3, _
                    FNAME_WRITE_KEYR_4, FNAME_WRITE_KEYR_5, FNAME_WRITE_XUV_1, FNAME_WRITE_XUV_2, _
                    FNAME_WRITE_IMG_1, FNAME_WRITE_IMG_2, FNAME_WRITE_IMG_OTA_COMBINED_1}
                ' File.Delete ignores a missing file but throws when the folder is missing. That
                ' exception is caught outside the loop, so any remaining names are skipped.
                System.IO.File.Delete(GetTestFilePath(fileName))
            Next
        Catch ex As System.IO.DirectoryNotFoundException
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Unknown also covers a chip ID that was never read because the open failed.
    ''' </summary>
    Private Enum ChipType
        Unknown = 0
        Bdk = 1
    End Enum

    ''' <summary>
    ''' Reads the chip ID from the master on first use. Id &amp;H2B with a family of at least &amp;H41
    ''' (e.g. &amp;H412B) is Bdk.
    ''' </summary>
    Private Function GetChipType() As ChipType
        ' Zero means the ID has not been read. A failed open leaves it zero, so the next call
        ' opens the master and tries again.
        If mChipId = 0 Then
            Dim handle As IntPtr
            If OpenWithCloseOnFailure(ConnTarget.MASTER, handle, Nothing) = PASS Then
                RunTest(GetTick, handle, uetGetChipId(handle, mChipId), UET_SUCCESS, "uetGetChipId")
                RunTest(GetTick, handle, uetClose(handle), UET_SUCCESS, "uetClose")
            End If
        End If

        GetChipType = ChipType.Unknown
        ' For &H412B the low byte is &H2B and (&H412B And &HFF00) >> 8 is &H41, which is at least
        ' &H41, so the chip is Bdk. &H402B gives &H40 and stays Unknown.
        If (mChipId And &HFFS) = &H2BS AndAlso ((mChipId And &HFF00) >> 8) >= &H41S Then
            GetChipType = ChipType.Bdk
        End If
    End Function

    Partial Private Class NvmBurner
        ''' <summary>
        ''' Opens the device, loads the image into its cache and writes it to the chip. The first
        ''' failure's code and error text are kept; a failed close replaces a result of 0.
        ''' </summary>
        Sub ThreadFunc()
            ' Starting at Zero lets the checks below tell whether uetOpen produced a handle to
            ' query and close.
            Dim h As IntPtr = IntPtr.Zero
            Reset()
            mResult = uetOpen(mTransOpts, "", h)
            If mResult = UET_SUCCESS Then
                ' Each step runs only after the previous one returned UET_SUCCESS, so mResult
                ' holds the first failing code.
                mResult = uetCsCacheReadFromFile(h, mImageFilePath)
            End If
            If mResult = UET_SUCCESS Then
                ' The last argument is 0 here, while the CS-only chip writes elsewhere in this
                ' class pass 1.
                mResult = uetCsCacheWriteToChip(h, mNvmType, 0)
            End If
            ' The error text is read before the close, while the handle is still open.
            If mResult <> UET_SUCCESS AndAlso h <> IntPtr.Zero Then
                mErrorMsg = Marshal.PtrToStringAnsi(uetGetLastError(h))
            End If
            If h <> IntPtr.Zero Then
                ' The close runs whenever a handle exists, even after a failure, so a failed burn
                ' does not leave its device open.
                Dim closeResult As Integer = uetClose(h)
                ' The close code is kept only when everything before it passed. Otherwise it is
                ' discarded in favour of the earlier failure.
                If mResult = UET_SUCCESS Then
                    mResult = closeResult
                End If
            End If
        End Sub
    End Class

End Class
