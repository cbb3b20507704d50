' Drives the TestE2 EEPROM library through a set of registered test plans, each a method that
' returns 1 on pass and 0 on fail. A plan opens a session with Init or InitOverrideKey, then runs
' te2 calls through RunTE2Test or one of its variants. These compare each return code with an
' expected code, log the te2GetLastError text, and decide whether to close the session. RunTE2Test
' closes the session on a failed check, so a plan can return straight away. RunTE2TestNoClose
' leaves it open for follow-up queries such as the gang device masks. Test data files are named
' from the selected NVM size, and the chosen chip family decides which steps run and which codes
' are expected.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Friend Class Test_TestE2
    Inherits Test

    ''' <summary>
    ''' Upper bound for the gang mask loops: one bit per multi-spi position in a UInt16 mask,
    ''' scanned from bit 0 to bit 15.
    ''' </summary>
    Const MAX_MULTISPI_DEVICES As UInt16 = 16
    ''' <summary>
    ''' Prefix, units and extension are the fixed parts of every test file name that GetTestFilePath
    ''' builds.
    ''' </summary>
    Private Const TE2_FILE_PREFIX As String = "te2_"
    Private Const TE2_FILE_SIZE_UNITS As String = "kbit"
    Private Const TE2_FILE_EXTENSION As String = ".xpv"

    Public Overrides ReadOnly Property SubjectDllName() As String
        Get
            Return "TestE2"
        End Get
    End Property

    Public Overrides Sub Close()
        ' Ends any session still held by the library, for example one left open after a plan
        ' stopped early through a path that does not close.
        te2Close()
    End Sub

    Public Overrides Sub DllsExistTestFunc()
        Dim versionNo As New StringBuilder(256)
        ' The call is made only to reach the library; the version text it fills is discarded.
        te2GetVersion(versionNo)
    End Sub

    Public Overrides Sub SetOption1(ByVal selection As String)
        ' Enum.Parse is case-sensitive here and throws ArgumentException if the text names no
        ' ChipFamilies member, so the selection must come from GetOption1List.
        chipFamily = CType([Enum].Parse(GetType(ChipFamilies), selection), ChipFamilies)
    End Sub

    Public Overrides Function GetOption1List() As List(Of String)
        Return chipFams
    End Function

    Public Overrides Function GetOption1Label() As String
        Return CHIP_FAMILY_LABEL
    End Function

    Public Sub New()
        ' NVM sizes in te2 are in kbits
        nvmSupportedSizesKbits.Add(8)
        ' These are the EEPROM sizes the framework may select, and GetTestFilePath embeds the
        ' selected one in each data file name.
        nvmSupportedSizesKbits.Add(16)
        nvmSupportedSizesKbits.Add(32)
        nvmSupportedSizesKbits.Add(128)
        nvmSupportedSizesKbits.Add(512)
        nvmSupportedSizesKbits.Add(1024)

        ' Each registration pairs a display name with the plan method, the connection types it
        ' needs and a help text. Only TestVersion needs no SPI connection; every other plan
        ' requires SPIBLE on the master.
        AddTestPlan("TestVersion", AddressOf TestVersion, ConnType.NONE, ConnType.NONE, "This tests the version function of the TestE2 library.")
        AddTestPlan("TestHeader", AddressOf TestHeader, ConnType.SPIBLE, ConnType.NONE, _
            "This tests writing a header to an EEPROM device." & vbNewLine & _
            "The test zero's all locations, then writes the BlueCore header")
        AddTestPlan("TestHeaderAllFs", AddressOf TestHeaderAllFs, ConnType.SPIBLE, ConnType.NONE, _
            "This tests that the EEPROM header gets written correctly when the contents of the " & vbNewLine & _
            "EEPROM are all 0xff. " & vbNewLine & _
            "The test writes 0xff to all locations, then writes the BlueCore header")
        AddTestPlan("TestNonBlocking", AddressOf TestNonBlocking, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the functions of the TestE2 library in non-blocking mode.")
        AddTestPlan("TestBlocking", AddressOf TestBlocking, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the functions of the TestE2 library in blocking mode.")
        AddTestPlan("TestMSpiBlocking", AddressOf TestMSpiBlocking, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the functions of the TestE2 library in blocking mode " & vbNewLine & _
            "using a device connected via a multi-spi (gang programmer), position 1 (zero indexed).")
        AddTestPlan("TestGangBlocking", AddressOf TestGangBlocking, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the broadcast write function of the TestE2 library in blocking mode " & vbNewLine & _
            "using two identical devices connected via a multi-spi (gang programmer), positions 0 and 1.")
        AddTestPlan("TestGangBlockingAuto", AddressOf TestGangBlockingAuto, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the broadcast write function of the TestE2 library in blocking mode " & vbNewLine & _
            "while in Auto-detect mode using two identical devices connected via a multi-spi (gang programmer), " & vbNewLine & _
            "positions 0 and 1.")
        AddTestPlan("TestGangBlockingPartialFailure", AddressOf TestGangBlockingPartialFailure, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the broadcast write function of the TestE2 library in blocking mode " & vbNewLine & _
            "when one of the devices specified is not connected. The setup consists of one device " & vbNewLine & _
            "connected via a multi-spi (gang programmer), in position 0.")
        AddTestPlan("TestSpiTransSelect", AddressOf TestSpiTransSelect, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the TestE2 functions used to get a list of available SPI transports, " & vbNewLine & _
            "and open a session to the device using the transport option strings provided.")
        AddTestPlan("TestE2NotOpened", AddressOf TestE2NotOpened, ConnType.SPIBLE, ConnType.NONE, _
            "This tests that there is no crash, and an appropriate error message if EEPROM " & vbNewLine & _
            "operations are attempted without first called te2Open / te2OpenTrans.")
        AddTestPlan("TestE2AlternatePIOs(standard)", AddressOf TestE2AlternatePiosStd, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the selecting of alternative PIOs for the EEPROM I2C lines." & vbCrLf & _
            "This should pass for boards that use the standard connections of SDA = PIO 7, SCL = PIO 6, WP = PIO 8 or WP is hardwire enabled.")
        AddTestPlan("TestE2AlternatePIOs(Gemini: SCL=3 and SDA=4)", AddressOf TestE2AlternatePios3And4, ConnType.SPIBLE, ConnType.NONE, _
            "This tests the selecting of alternative PIOs for the EEPROM I2C lines." & vbCrLf & _
            "This should pass for (Gemini) boards that use the alternate connections of SDA = PIO 4, SCL = PIO 3, WP = PIO 8 or WP is hardwire enabled.")
        AddTestPlan("TestE2SpiUnlock", AddressOf TestE2SpiUnlock, ConnType.SPIBLE, ConnType.NONE, _
                    "This test requires a locked device supporting temporary (not persisting across resets) SPI locking (e.g. Vultan)." & vbCrLf & _
                    "This tests the interface for opening TestE2 with a lockable chip." & vbCrLf & _
                    "Note: the test requires the user to supply the appropriate SPI-unlock key via the GUI.")

    End Sub

#Region "Init general houskeeping"

    ''' <summary>
    ''' The sense is inverted from the helper below: the helper returns 0 on success, so this
    ''' returns True only when ports were listed and at least one transport exists.
    ''' </summary>
    Public Overrides Function GetCurrentSpiPorts(ByRef ports As StringBuilder, ByRef trans As StringBuilder, ByRef count As UInt16) As Boolean

        If GetAvailableSpiPorts(ports, trans, count) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns 0 on success, the library's nonzero code if the query fails, or -1 if the query
    ''' succeeds but reports no transports. Both StringBuilders are replaced, so callers receive new
    ''' objects through ByRef.
    ''' </summary>
    Private Function GetAvailableSpiPorts(ByRef ports As StringBuilder, ByRef trans As StringBuilder, ByRef count As UInt16) As Integer
        Dim maxChars As UInt16 = 256
        Dim res As Integer

        ports = New StringBuilder(maxChars)
        trans = New StringBuilder(maxChars)

        res = te2GetAvailableSpiPorts(maxChars, ports, trans, count)

        ' A nonzero first result with a nonzero maxChars is treated as a too-small buffer. Both
        ' builders are grown to maxChars and the query is repeated once; a second failure is
        ' reported below.
        If Not (res = 0) And Not (maxChars = 0) Then
            Log("Resizing storage for port strings")
            ports.Capacity = maxChars
            trans.Capacity = maxChars
            res = te2GetAvailableSpiPorts(maxChars, ports, trans, count)
        End If

        ' res is an Integer tested as a Boolean, so any nonzero library code counts as an error.
        If res Then
            Log("Error getting transports")
            Return res
        Else
            If count = 0 Then
                Log("No available SPI transports found")
                Return -1
            Else
                ' convert ports from stringbuilder to string array
                SetSpiStringArrays(ports.ToString(), trans.ToString(), count)
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Example: with NvmSizeKbits = 32 and identifier "_prog", the name part is
    ''' "te2_32kbit_prog.xpv", appended directly to TestFilesFolder, which therefore must end with a
    ''' separator.
    ''' </summary>
    Private Shadows Function GetTestFilePath(ByVal identifier As String) As String
        Return TestFilesFolder & TE2_FILE_PREFIX & NvmSizeKbits & TE2_FILE_SIZE_UNITS & _
        identifier & TE2_FILE_EXTENSION
    End Function

    ' default unlock key assumed
    Private Function Init(ByVal devPos As Int16) As Integer
        ' Uses whatever key the GUI supplied.
        Return InitOverrideKey(devPos, SPIUnlockKey)
    End Function

    Private Function InitOverrideKey(ByVal devPos As Int16, ByRef unlockKey As String) As Integer
        Dim spiIface As Integer

        ' The interface number passed to the library depends on the master's SPI type: 1 for the
        ' parallel-port adapter and 2 for every other type.
        If Not GetConn(Test.ConnTarget.MASTER).SpiType() = Transports.SpiTypes.LPT_SPI Then
            spiIface = 2  ' 2 means the 2nd version of the interface ( USB version)
        Else
            spiIface = 1
        End If
        ' A key that is Nothing or has characters goes through te2OpenSpiUnlock, and only a
        ' zero-length key uses plain te2Open. This lets TestE2SpiUnlock pass Nothing deliberately
        ' and expect the unlock call to reject it.
        If (unlockKey Is Nothing) OrElse (unlockKey <> String.Empty) Then
            Return te2OpenSpiUnlock(spiIface, Transports.GetSpiPortNumber(GetConn(Test.ConnTarget.MASTER).spiTransOpts), devPos, unlockKey)
        Else
            Return te2Open(spiIface, Transports.GetSpiPortNumber(GetConn(Test.ConnTarget.MASTER).spiTransOpts), devPos)
        End If
    End Function

    ''' <summary>
    ''' Checks a te2 return code against the expected one via RunTest, which yields 1 on a match.
    ''' Any nonzero result has the library's last-error text logged, labelled as an error when
    ''' unexpected and as detail when expected.
    ''' </summary>
    Private Function RunTE2Test(ByVal result As Integer, ByVal expected As Integer, ByRef Name As String, Optional ByRef Separator As Boolean = False) As Integer
        Dim res As Integer

        res = RunTest(result, expected, Name, Separator)

        If (result <> expected) AndAlso (result <> 0) Then
            Log(vbTab & "Error = " & Marshal.PtrToStringAnsi(te2GetLastError()))
        ElseIf result <> 0 Then
            Log(vbTab & "Expected error, detail = " & Marshal.PtrToStringAnsi(te2GetLastError()))
        End If

        ' on a failed test close the connection (may have multiple connections due to TestE2AlternatePios)
        If (res <> 1) Then
            ' Closing here means a plan that returns right after a failed check leaves no session
            ' open.
            te2Close()
        End If

        Return res
    End Function

    ' function for a case no Close is required
    Private Function RunTE2TestNoClose(ByVal result As Integer, ByVal expected As Integer, ByRef Name As String, Optional ByRef Separator As Boolean = False) As Integer
        Dim res As Integer
        Dim errorMsg As String

        res = RunTest(result, expected, Name, Separator)

        If res <> 1 Then
            errorMsg = Marshal.PtrToStringAnsi(te2GetLastError())
            Log("  te2GetLastError returned: " & errorMsg)
        End If

        Return res
    End Function

#End Region

#Region "TestE2 Test Plan functions"

    Public Function TestVersion() As Integer
        Dim result As Integer = 0

        Dim versionNo As New StringBuilder(200)
        te2GetVersion(versionNo)

        ' A zero-length string from te2GetVersion counts as failure, and any non-empty text
        ' passes.
        If versionNo.Length = 0 Then
            Log("ERROR: te2GetVersion() returned zero length string")
        Else
            Log("Version = " & versionNo.ToString())
            result = 1
        End If

        Return result
    End Function

    Public Function TestHeader() As Integer
        Dim result As Integer = 0

        If RunTE2Test(Init(0), 0, "te2Open") <> 1 Then Return result

        ' Fills every location with 0 first, so the verify file describes the expected contents of
        ' a zeroed device plus the header. The trailing 1 is the value the blocking plans pass,
        ' while TestNonBlocking passes 0 and polls.
        If RunTE2Test(te2Fill(0, 1), 0, "te2Fill") <> 1 Then Return result

        Dim errorCode As Integer = 0
        ' For chip families other than BlueCore, the header write is expected to be refused with
        ' code 19. A matching refusal counts as a pass and the plan continues.
        If chipFamily <> ChipFamilies.BlueCore Then
            errorCode = 19 ' te2_bad_chip_family
        End If
        If RunTE2Test(te2WriteBcHeader(), errorCode, "te2WriteBcHeader") <> 1 Then Return result

        ' Vulcan and later don't have a useful checksum Hdr
        If chipFamily = ChipFamilies.BlueCore Then
            If RunTE2Test(te2Verify(GetTestFilePath("_hdr_00"), 1), 0, "te2Verify") <> 1 Then Return result
        End If

        te2Close()
        result = 1

        Return result
    End Function

    Public Function TestHeaderAllFs() As Integer
        Dim result As Integer = 0

        ' The all-0xFF header comparison file only applies to BlueCore, so any other family fails
        ' at once and is counted as a failure.
        If chipFamily <> ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Return result
        End If

        If RunTE2Test(Init(0), 0, "te2Open") <> 1 Then Return result

        If RunTE2Test(te2Fill(&HFFFF, 1), 0, "te2Fill") <> 1 Then Return result
        If RunTE2Test(te2WriteBcHeader(), 0, "te2WriteBcHeader") <> 1 Then Return result
        If RunTE2Test(te2Verify(GetTestFilePath("_hdr_ff"), 1), 0, "te2Verify") <> 1 Then Return result

        te2Close()
        result = 1

        Return result
    End Function

    Public Function TestNonBlocking() As Integer
        Dim result As Integer = 0

        If RunTE2Test(Init(0), 0, "te2Open") <> 1 Then Return result

        ' Each operation is started with 0 and only queued. Its own return code shows only that it
        ' started, and the real outcome comes from WaitForCompletion.
        If RunTE2Test(te2Fill(&H1A3, 0), 0, "te2Fill") <> 1 Then Return result
        If RunTE2Test(WaitForCompletion(), 0, "WaitForCompletion") <> 1 Then Return result

        If RunTE2Test(te2Dump(GetTestFilePath("_dump_fill"), 0), 0, "te2Dump") <> 1 Then Return result
        If RunTE2Test(WaitForCompletion(), 0, "WaitForCompletion") <> 1 Then Return result

        If RunTE2Test(te2Program(GetTestFilePath("_prog"), 0), 0, "te2Program") <> 1 Then Return result
        If RunTE2Test(WaitForCompletion(), 0, "WaitForCompletion") <> 1 Then Return result

        If RunTE2Test(te2Dump(GetTestFilePath("_dump_prog"), 0), 0, "te2Dump") <> 1 Then Return result
        If RunTE2Test(WaitForCompletion(), 0, "WaitForCompletion") <> 1 Then Return result

        If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 0), 0, "te2Verify - matching") <> 1 Then Return result
        If RunTE2Test(WaitForCompletion(), 0, "WaitForCompletion") <> 1 Then Return result

        If RunTE2Test(te2Verify(GetTestFilePath("_prog_alt"), 0), 0, "te2Verify - unmatching") <> 1 Then Return result
        ' The mismatch code 16 shows up in the completion result here, not in the te2Verify start
        ' code, which is checked for 0 on the line above.
        If RunTE2Test(WaitForCompletion(), 16, "WaitForCompletion") <> 1 Then Return result

        te2Close()
        result = 1

        Return result
    End Function

    Public Function TestBlocking() As Integer
        Dim result As Integer = 0
        Dim devSel As UInt16
        Dim byteAddr As UInt16
        Dim size As UInt16

        If RunTE2Test(Init(0), 0, "te2Open") <> 1 Then Return result

        ' te2GetSize and te2GetInfo fill their ByRef arguments only for logging; nothing later
        ' depends on the values.
        If RunTE2Test(te2GetSize(size), 0, "te2GetSize") <> 1 Then Return result
        Log("EEPROM size = " & size & " kbits")

        If RunTE2Test(te2GetInfo(devSel, byteAddr), 0, "te2GetInfo") <> 1 Then Return result
        Log("EEPROM info:")
        Log("    Device Select bits = 0x" & Hex(devSel))
        Log("    Byte Addressing = " & byteAddr & " byte(s)")

        If RunTE2Test(te2Fill(&HA5, 1), 0, "te2Fill") <> 1 Then Return result

        If RunTE2Test(te2Program(GetTestFilePath("_prog"), 1), 0, "te2Program") <> 1 Then Return result
        ' The header is only written for BlueCore, matching the check in TestHeader.
        If chipFamily = ChipFamilies.BlueCore Then
            If RunTE2Test(te2WriteBcHeader(), 0, "te2WriteBcHeader") <> 1 Then Return result
        End If

        If RunTE2Test(te2Dump(GetTestFilePath("_dump_prog"), 1), 0, "te2Dump") <> 1 Then Return result

        If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 1), 0, "te2Verify - matching") <> 1 Then Return result
        ' Verifying against a different file must fail with code 16; a 0 here would fail the plan.
        If RunTE2Test(te2Verify(GetTestFilePath("_prog_alt"), 1), 16, "te2Verify - unmatching") <> 1 Then Return result

        te2Close()
        result = 1

        Return result
    End Function

    Public Function TestMSpiBlocking() As Integer
        Dim result As Integer = 0
        Dim size As UInt16

        ' Same sequence as TestBlocking but opened at multi-spi position 1 instead of 0.
        If RunTE2Test(Init(1), 0, "te2Open") <> 1 Then Return result

        If RunTE2Test(te2GetSize(size), 0, "te2GetSize") <> 1 Then Return result
        Log("EEPROM size = " & size & " kbits")

        If RunTE2Test(te2Fill(&HA5, 1), 0, "te2Fill") <> 1 Then Return result

        If RunTE2Test(te2Program(GetTestFilePath("_prog"), 1), 0, "te2Program") <> 1 Then Return result
        If chipFamily = ChipFamilies.BlueCore Then
            If RunTE2Test(te2WriteBcHeader(), 0, "te2WriteBcHeader") <> 1 Then Return result
        End If

        If RunTE2Test(te2Dump(GetTestFilePath("_dump_prog"), 1), 0, "te2Dump") <> 1 Then Return result

        If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 1), 0, "te2Verify - matching") <> 1 Then Return result
        If RunTE2Test(te2Verify(GetTestFilePath("_prog_alt"), 1), 16, "te2Verify - unmatching") <> 1 Then Return result

        te2Close()
        result = 1

        Return result
    End Function

    ' wrapper function for gang auto case
    Public Function TestGangBlockingAuto() As Integer
        ' Mask 0 asks the library to choose targets itself, while expected mask 3 (bits 0 and 1)
        ' says positions 0 and 1 must be found.
        Return TestGangBlockingMain(0, 3)
    End Function

    ' wrapper function for gang success
    Public Function TestGangBlocking() As Integer
        ' Broadcasts to positions 0 and 1 (mask 3) and expects both to succeed.
        Return TestGangBlockingMain(3, 3)
    End Function

    ' wrapper function for gang partial failure case
    Public Function TestGangBlockingPartialFailure() As Integer
        ' Broadcasts to positions 0 and 1 but expects only position 0 (mask 1). The masks differ,
        ' so the broadcast calls must return 18.
        Return TestGangBlockingMain(3, 1)
    End Function

    ' main function for gang testing
    ' inputs: broadcastmask = mask to pass into spi gang function
    '         expectedmask = PIO based mask to show which devices are present and/or can perform requested action
    ' for most cases, expectedMask should be the same as broadcastmask, except in special cirmunstances
    ' i.e. partial failure where one device is not programmed (for whatever reason)
    Private Function TestGangBlockingMain(ByVal broadcastMask As UInt16, ByVal expectedMask As UInt16) As Integer
        Dim maskTranslation As UInt16
        Dim deviceCount, resultExpected As Integer
        Dim i As Integer
        Dim sawError As Boolean

        ' do a sanity checks on provided values before even running
        sawError = False
        resultExpected = 0
        ' are the values valid
        If ((broadcastMask <> 0) And (broadcastMask <> expectedMask)) Then
            sawError = True
            resultExpected = 18 ' te2_bad_multispi_mask
        End If

        ' open SPI handle
        If RunTE2Test(Init(0), 0, "te2Open") <> 1 Then Return 0

        ' The session is opened once at position 0 and is used for the broadcast fill and program
        ' of all masked positions.
        If RunTE2TestNoClose(te2FillBroad(0, broadcastMask, 1), resultExpected, "te2FillBroad") <> 1 Then
            ' verify the failure is the right failure
            ' which requires a valid broadcastMask to remove
            ' bad case
            If broadcastMask = 0 Then
                ' With an auto-detect broadcast, the library's detected mask is compared with the
                ' expected one, and a mismatch is logged and counted as a failure.
                If Not CheckForDetectedDevices(expectedMask) Then
                    te2Close()
                    Return 0
                End If
            End If
            ' Every path through this failure block returns 0; the device-mask queries only add
            ' log lines explaining which devices failed.
            If CheckForFailedDevices(expectedMask) Then
                te2Close()
                Return 0
            End If
            ' close handle and return
            te2Close()
            Return 0
        End If

        ' Program erase
        If RunTE2TestNoClose(te2ProgramBroad(GetTestFilePath("_prog"), broadcastMask, 1), resultExpected, "te2ProgramBroad") <> 1 Then
            ' verify the failure is the right failure
            ' which requires a valid broadcastMask to remove
            ' bad case
            If broadcastMask = 0 Then
                If Not CheckForDetectedDevices(expectedMask) Then
                    te2Close()
                    Return 0
                End If
            End If
            If CheckForFailedDevices(expectedMask) Then
                te2Close()
                Return 0
            End If
            ' close handle and return
            te2Close()
            Return 0
        End If

        ' close handle
        te2Close()

        ' get the mask to compare to expected
        maskTranslation = broadcastMask
        ' For auto-detect the broadcast mask is 0, so the expected mask decides which positions
        ' are checked one by one below.
        If (broadcastMask = 0) Then
            maskTranslation = expectedMask
        End If

        deviceCount = 0
        For i = 0 To MAX_MULTISPI_DEVICES - 1
            ' check to see if in mask
            If (maskTranslation >> i And &H1) = &H1 Then
                ' determine error code
                resultExpected = 0
                ' A position that is broadcast to but absent from expectedMask must fail its
                ' verify with -1. Opening it must still return 0.
                If (expectedMask >> i And &H1) = 0 Then
                    resultExpected = -1
                End If

                ' re-open SPI handle
                If RunTE2Test(Init(i), 0, "te2Open") <> 1 Then Return 0

                ' run verify (which also opens devices)
                If RunTE2Test(te2Verify(GetTestFilePath("_prog"), 1), resultExpected, "te2Verify (dev " & i & ")") <> 1 Then
                    ' The extra log line only applies to a position that should have verified; an
                    ' expected failure that did not occur is reported by RunTE2Test alone.
                    If resultExpected = 0 Then
                        Log(String.Format("Device ({0:X}) in mask failed to verify", i))
                    End If
                    te2Close()
                    Return 0
                End If

                ' verify poped results
                If resultExpected = 0 Then
                    ' if success
                    deviceCount = deviceCount + 1

                End If

                ' close spi interface
                te2Close()

            End If
        Next

        ' special case where the broadcast mask should have failed, but it did not
        ' this can happen on boards with mulitple multi-spi connectors but only one device is populated
        ' i.e. the second device might be provided by oscilating pio-drivers.  If this is the case
        ' deviceCount will be greater than 1 (depending on the OSCs provided)
        If sawError And deviceCount > 1 Then
            Log(String.Format("Make sure second device is disconnected"))
            IncrementFailures()
            Return 0
        End If

        ' success
        Return 1
    End Function

    ''' <summary>
    ''' Lists the SPI transports, finds the one selected for the master connection by exact string
    ''' match, and opens it by its option string instead of by port number.
    ''' </summary>
    Public Function TestSpiTransSelect() As Integer
        Dim result As Integer = 0
        Dim spiTransIndex As Integer = 0
        Dim spiTranFound As Boolean
        Dim layerRes As Integer
        Dim transportPorts As System.Text.StringBuilder = Nothing
        Dim transport As System.Text.StringBuilder = Nothing
        Dim numTransports As UInt16
        Dim eepromSizeKbits As UInt16
        Dim unlockKey As String

        ' Getting available ports does a close at the end
        If RunTE2Test(GetAvailableSpiPorts(transportPorts, transport, numTransports), 0, "te2GetAvailableSpiPorts") <> 1 Then Return result

        ' search for transport option string
        spiTranFound = False
        ' Linear search of the transport strings held by the base class; spiTransIndex ends at the
        ' matching entry or at the array length.
        While (Not spiTranFound) And (spiTransIndex < spiTransArray.Length)
            If spiTransArray(spiTransIndex).Equals(GetConn(Test.ConnTarget.MASTER).spiTransOpts) Then
                spiTranFound = True
            Else
                spiTransIndex += 1
            End If
        End While
        If Not spiTranFound Then
            Log("Error: Could not find selected SPI transport")
            IncrementFailures()
            Return result
        End If

        ' Call open, get size, close
        unlockKey = SPIUnlockKey
        ' Unlike InitOverrideKey, a key that is Nothing and a zero-length key both lead to the
        ' plain open here.
        If String.IsNullOrEmpty(unlockKey) Then
            layerRes = RunTE2Test(te2OpenTrans(spiTransArray(spiTransIndex)), 0, "te2OpenTrans")
        Else
            layerRes = RunTE2Test(te2OpenSpiUnlockTrans(spiTransArray(spiTransIndex), unlockKey), 0, "te2OpenSpiUnlockTrans")
        End If
        If layerRes <> 1 Then Return result

        If RunTE2Test(te2GetSize(eepromSizeKbits), 0, "te2GetSize") <> 1 Then Return result
        Log("EEPROM size = " & eepromSizeKbits & " kbits")
        te2Close()

        result = 1
        Return result
    End Function

    Public Function TestE2NotOpened() As Integer
        Dim result As Integer = 0

        ' No open is done first, so the fill must return -1 for the plan to pass. RunTE2Test then
        ' logs the reported error text as expected detail.
        If RunTE2Test(te2Fill(&H0, 1), -1, "te2Fill") <> 1 Then Return result

        result = 1

        Return result

    End Function

    ''' <summary>
    ''' Sleeps 100 ms before each check of te2IsBusy, so even an already finished operation costs
    ''' one delay. It returns only once the library reports not busy, giving the queued operation's
    ''' final code.
    ''' </summary>
    Private Function WaitForCompletion() As Integer
        Do
            Thread.Sleep(100)
        Loop While te2IsBusy()

        Return te2GetResult()
    End Function

    ' checkform detected devices from spi gang test
    Private Function CheckForDetectedDevices(ByVal expectedDevices As UInt16) As Boolean
        Dim detectedDevices As UInt16 = 0

        ' check for detected devices
        If RunTE2TestNoClose(te2GetDetectedDevices(detectedDevices), 0, "te2GetDetectedDevices") <> 1 Then Return False
        Log(String.Format("Detected devices = 0x{0:X4}", detectedDevices))

        ' compare
        If detectedDevices <> expectedDevices Then
            Log(String.Format("Detected devices (0x{0:X4}) does not match the devices physically connected (0x{1:X4})", detectedDevices, expectedDevices))
            IncrementFailures()
            Return False
        End If

        Return True
    End Function

    ' checkform failed devices from spi gang test
    Private Function CheckForFailedDevices(ByVal expectedDevices As UInt16) As Boolean
        Dim failedDevices As UInt16 = 0

        ' check for failed devices
        If RunTE2TestNoClose(te2GetFailedDevices(failedDevices), 0, "te2GetFailedDevices") <> 1 Then Return True
        Log(String.Format("Failed devices = 0x{0:X4}", failedDevices))

        ' determine if one of the expected devices did not fail
        Dim i As UInt16
        For i = 0 To (MAX_MULTISPI_DEVICES - 1)
            ' AND the masks first, then test one bit per position; any shared bit ends the scan.
            If ((failedDevices And expectedDevices) >> i And &H1) = 1 Then
                Return True
            End If
        Next

        Return False
    End Function

#Region "Gemini testing"

    ' Runs a test which is expected to suceed
    ' Its success is dependent on PIO settings
    Private Function RunTE2PiosTest(ByVal result As Integer, ByVal expectsucc As Boolean, ByRef Name As String, Optional ByRef Separator As Boolean = False) As Integer
        Dim res As Integer
        If expectsucc Then
            res = RunTest(result, 0, Name, Separator)
        Else
            If result <> 11 Then
                res = RunTest(result, 10, Name, Separator)
            Else
                res = RunTest(result, 11, Name, Separator)
            End If
        End If

        ' Unlike RunTE2Test, this logs the last error only on a failed check, and closes the
        ' session then.
        If res <> 1 Then
            Dim errorMsg As String = Marshal.PtrToStringAnsi(te2GetLastError())
            Log("  te2GetLastError returned: " & errorMsg)
            ' on a failed test close the connection (may have multiple connections due to TestE2AlternatePios)
            te2Close()
        End If

        Return res
    End Function

    ''' <summary>
    ''' Opens position 0, applies the given SDA, SCL and WP pins, then runs size, program and
    ''' verify, judging each by whether success was expected. te2SetI2cPios itself must return 0
    ''' even for a pin set expected to fail later.
    ''' </summary>
    Private Function TestE2AlternatePiosSingle(ByVal aPioSda As Byte, ByVal aPioScl As Byte, ByVal aPioWp As Byte, ByVal expectsucc As Boolean) As Integer
        Dim result As Integer = 0

        Dim size As UInt16

        ' uEnergy is refused here as well as in TestE2AlternatePios, so this helper also rejects
        ' that family when called directly.
        If chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Return result
        End If

        If RunTE2Test(Init(0), 0, "te2Open") <> 1 Then Return result
        If RunTE2Test(te2SetI2cPios(aPioSda, aPioScl, aPioWp), 0, "te2SetI2cPios") <> 1 Then Return result

        If RunTE2PiosTest(te2GetSize(size), expectsucc, "te2GetSize") <> 1 Then Return result
        If RunTE2PiosTest(te2Program(GetTestFilePath("_prog"), 1), expectsucc, "te2Program") <> 1 Then Return result
        If RunTE2PiosTest(te2Verify(GetTestFilePath("_prog"), 1), expectsucc, "te2Verify - matching") <> 1 Then Return result

        te2Close()
        result = 1

        Return result
    End Function

    Public Function TestE2AlternatePios(ByVal aPioSda As Byte, ByVal aPioScl As Byte, ByVal aPioWp As Byte) As Integer
        Dim result As Integer = 0

        If chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Return result
        End If

        ' Three passes in order: 255 for all pins must succeed, SDA and SCL swapped with WP 255
        ' must fail, and the given assignment must succeed. The argument order on the second call
        ' swaps the two pins.
        If TestE2AlternatePiosSingle(255, 255, 255, True) <> 1 Then Return result
        If TestE2AlternatePiosSingle(aPioScl, aPioSda, 255, False) <> 1 Then Return result
        If TestE2AlternatePiosSingle(aPioSda, aPioScl, aPioWp, True) <> 1 Then Return result

        result = 1

        Return result
    End Function


    Public Function TestE2AlternatePiosStd() As Integer
        ' Arguments are SDA, SCL, WP, so this checks SDA 7, SCL 6 and WP 8.
        Return TestE2AlternatePios(7, 6, 8)
    End Function

    Public Function TestE2AlternatePios3And4() As Integer
        ' SDA 4, SCL 3 and WP 8, the alternate wiring named in the plan's description.
        Return TestE2AlternatePios(4, 3, 8)
    End Function

#End Region

    Public Overrides ReadOnly Property SupportsSPIUnlocking() As Boolean
        ' SPI-unlocking supported in TestE2 (via te2OpenSpiUnlock - require upgrade to Xapi 4.3.2 BTW)
        ' Vultan is locked down by default and unlocked on-demand (by TestE2), Saga uses Pios to unlock/lock
        Get
            ' Tells the framework that this library accepts an SPI unlock key, which Init passes
            ' through InitOverrideKey.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Hummingbird (and presumably Greencomb, Sparrow and Whitcomb) use OTP to store a SPI-lock by defualt: 
    ''' “TestE2SpiUnlock” tests the calling of a “te2OpenSpiUnlock” API with appropriate error-codes and outcomes. 
    ''' Requires the OTP-write protection to be overridden via CFG option set in the options file. (Future chips will override on-the-fly)
    ''' </summary>    
    Public Function TestE2SpiUnlock() As Integer
        Dim result As Integer = 0

        ' Position -1 is used for every open in this plan. Each bad key must be rejected with -1,
        ' and a matching rejection passes without closing, since no session was opened.
        If RunTE2Test(InitOverrideKey(-1, Nothing), -1, "te2OpenSpiUnlock") <> 1 Then Return result
        If RunTE2Test(InitOverrideKey(-1, INVALID_FORMAT_UNLOCK_KEY), -1, "te2OpenSpiUnlock") <> 1 Then Return result
        If RunTE2Test(InitOverrideKey(-1, WRONG_UNLOCK_KEY), -1, "te2OpenSpiUnlock") <> 1 Then Return result

        'Acid to unlock Fw and set correct unlock key (as maybe different from Vultan's default)
        If RunTE2Test(Init(-1), 0, "te2OpenSpiUnlock") <> 1 Then Return result
        te2Close()
        'open other chip-family (depending on chip running the test) and include Acid to lock it
        If RunTE2Test(Init(-1), 0, "te2OpenSpiUnlock") <> 1 Then Return result
        te2Close()

        result = 1

        Return result

    End Function

#End Region

End Class
