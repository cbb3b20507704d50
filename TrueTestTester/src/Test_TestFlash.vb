''' <summary>
''' Programs Flash
''' </summary>
Class Test_TestFlash
    Inherits Test

#Region "Test Attributes"

    ''' <summary>
    ''' Reports the subject library as the fixed string "TestFlash". Nothing in this class changes
    ''' it. The test plans registered in the constructor exercise the fl and flm functions and
    ''' compare their results with the TF_ and FLASH_ERROR_ constants declared further down.
    ''' </summary>
    Public Overrides ReadOnly Property SubjectDllName() As String
        Get
            Return "TestFlash"
        End Get
    End Property

    ''' <summary>
    ''' Used to find and identify the DLLs and check their versions
    ''' </summary>
    ''' <remarks>Each DLL used by the test must have exactly one call to this
    ''' method in the test set.  This method should check that the DLL is present,
    ''' and throw a DllNotFoundException (from System.Runtime.InteropServices)
    ''' if it is not.</remarks>
    Public Overrides Sub DllsExistTestFunc()
        ' A 256-character buffer is allocated because flGetVersion writes its version text into a
        ' StringBuilder; TestTFVersion makes the same call with a 200-character buffer. Here the
        ' text and the return code are both discarded. The call is made only so that the library
        ' is reached, and any exception raised while doing so goes straight to the caller.
        Dim version = New System.Text.StringBuilder(256)
        flGetVersion(version)
    End Sub

    ''' <summary>
    ''' Override this method if the test_set supports more than one chip,
    ''' and thus requires an extra option
    ''' </summary>
    Public Overrides Sub SetOption1(ByVal selection As String)
        ' Enum.Parse matches selection against the ChipFamilies member names, case-sensitively,
        ' and throws ArgumentException for a name that is not a member. The boxed result goes into
        ' chipFamily, which the chip-specific plans check before choosing flash type, test file,
        ' or whether to run at all. For example "uEnergy" selects ChipFamilies.uEnergy, which
        ' makes DetermineTestFile use the chip-ID based lookup.
        chipFamily = System.Enum.Parse(GetType(ChipFamilies), selection)
    End Sub

    ''' <summary>
    ''' Override this method if the test_set supports more than one chip,
    ''' and thus requires an extra option
    ''' </summary>
    Public Overrides Function GetOption1List() As List(Of String)
        ' Returns the chipFams list object itself, not a copy. A caller that changes the returned
        ' list therefore changes what later calls return.
        Return chipFams
    End Function

    ''' <summary>
    ''' Override this method if the test_set supports more than one chip,
    ''' and thus requires an extra option
    ''' </summary>
    Public Overrides Function GetOption1Label() As String
        ' The label comes from the CHIP_FAMILY_LABEL constant. Together with GetOption1List and
        ' SetOption1 it forms the chip-family selector whose choice ends up in chipFamily.
        Return CHIP_FAMILY_LABEL
    End Function

    '''<summary>Allows test code to specify a closing routine, if any
    '''is needed for their test_set. Is called when TrueTest is closed. </summary>
    Public Overrides Sub Close()
        'Nothing to do.
    End Sub

    ''' <summary>
    ''' The three sizes registered here (512, 1024 and 4096 kbits) matter to DetermineTestFile,
    ''' which reads NvmSizeKbits. It maps 512 to read1.xuv and any other size N to
    ''' flash_all_0_N_kbits, so a size added here needs a matching test file under uEnergyTest\bdk.
    ''' </summary>
    Public Sub New()
        nvmSupportedSizesKbits.Add(512UI)
        nvmSupportedSizesKbits.Add(1024UI)
        nvmSupportedSizesKbits.Add(4096UI)

        ' Each plan is registered with a name, the method it runs, a connection type for each of
        ' the two targets, and a description. This plan uses NONE twice because TestTFVersion
        ' never calls GetConn. The dual-device plans further down pass SPIBLE twice because their
        ' methods also read GetConn(ConnTarget.SLAVE).
        AddTestPlan("TestFlashVersion", AddressOf TestTFVersion, ConnType.NONE, ConnType.NONE, _
                    "This tests the version function of the TestFlash library.")
        ' The Standard, SpiFlash and SqifFlash variants of the erase, program, verify and info
        ' plans all call one shared helper with flash type 0, 1 and 2 respectively. Only the
        ' public wrapper differs, and that wrapper checks chipFamily first.
        AddTestPlan("TestFlashEraseStandard", AddressOf TestFlashEraseStandard, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flash erase function of the TestFlash library." & vbCrLf & _
                    "You should note that it will erase the firmware of the attached device." & vbCrLf & _
                    "The flash should be checked with BlueFlash after running this test.")
        AddTestPlan("TestFlashEraseSpiFlash", AddressOf TestFlashEraseSpiFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flash erase function of the TestFlash library." & vbCrLf & _
                    "You should note that it will erase the SPI flash of the attached device." & vbCrLf & _
                    "The flash should be checked with NvsCmd after running this test.")
        ' The description is built with CStr from ALT_SPIF_PIO_SCLK and ALT_SPIF_PIO_MISO, so it
        ' reads SLCK = 11, MISO = 9 and follows any change to those constants. The AltPios
        ' wrappers set mUseAltSpifPios, so the shared helper calls SetPios with these same two
        ' values.
        AddTestPlan("TestFlashEraseSpiFlashAltPios", AddressOf TestFlashEraseSpiFlashAltPios, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flash erase function of the TestFlash library." & vbCrLf & _
                    "You should note that it will erase the SPI flash of the attached device." & vbCrLf & _
                    "Alternative PIOs will be used for this test (SLCK = " & CStr(ALT_SPIF_PIO_SCLK) & _
                    ", MISO = " & CStr(ALT_SPIF_PIO_MISO) & ")." & vbCrLf & _
                    "The flash should be checked with NvsCmd after running this test.")
        AddTestPlan("TestFlashEraseSqifFlash", AddressOf TestFlashEraseSqifFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flash erase function of the TestFlash library." & vbCrLf & _
                    "You should note that it will erase the SQIF flash of the attached device." & vbCrLf & _
                    "The flash should be checked with NvsCmd after running this test.")
        ' TestFlashBlock is the single-device programming plan that uses the blocking
        ' ProgramBlock. The NonBlocking plans below go through TestFlashSpawn, which spawns
        ' programming and polls progress until it reaches 100.
        AddTestPlan("TestFlashBlocking", AddressOf TestFlashBlock, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flash writing function of the TestFlash library in blocking mode." & vbCrLf & _
                    "Requires a BC4-EXT or uEnergy device." & vbCrLf & _
                    "TestFlashEraseStandard (TestFlashEraseSpiFlash in the case of uEnergy) should be executed before this test." & vbCrLf & _
                    "You should note that it will overwrite the firmware of the attached device." & vbCrLf & _
                    "The flash should be checked with BlueFlash / nvscmd after running this test.")
        AddTestPlan("TestFlashNonBlockingStandard", AddressOf TestFlashSpawnStandard, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flash writing function of the TestFlash library in non-blocking mode." & vbCrLf & _
                    "Requires a BC4-EXT. Execute TestFlashEraseStandard before this test if confirming afterwards." & vbCrLf & _
                    "You should note that it will overwrite the firmware of the attached device." & vbCrLf & _
                    "The flash should be checked with BlueFlash after running this test.")
        AddTestPlan("TestFlashNonBlockingSpiFlash", AddressOf TestFlashSpawnSpiFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the SPI flash writing function of the TestFlash library in non-blocking mode." & vbCrLf & _
                    "Requires a Dale (or other BlueCore chip) with SPI Flash, or a uEnergy device." & vbCrLf & _
                    "Execute TestFlashEraseSpiFlash before this test if confirming afterwards." & vbCrLf & _
                    "The flash should be checked with NvsCmd after running this test.")
        AddTestPlan("TestFlashNonBlockingSpiFlashAltPios", AddressOf TestFlashSpawnSpiFlashAltPios, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the SPI flash writing function of the TestFlash library in non-blocking mode." & vbCrLf & _
                    "Requires a uEnergy device." & vbCrLf & _
                    "Execute TestFlashEraseSpiFlash before this test if confirming afterwards." & vbCrLf & _
                    "Alternative PIOs will be used for this test (SLCK = " & CStr(ALT_SPIF_PIO_SCLK) & _
                    ", MISO = " & CStr(ALT_SPIF_PIO_MISO) & ")." & vbCrLf & _
                    "The flash should be checked with NvsCmd after running this test.")
        AddTestPlan("TestFlashNonBlockingSqifFlash", AddressOf TestFlashSpawnSqifFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the SQIF flash writing function of the TestFlash library in non-blocking mode." & vbCrLf & _
                    "Requires a Gordon (or other chip) with SQIF Flash. Execute TestFlashEraseSqifFlash before this test if confirming afterwards." & vbCrLf & _
                    "The flash should be checked with NvsCmd after running this test.")
        ' The gang plans open a legacy connection through Open and then call the fl gang functions
        ' directly. TestFlashGangErase ends with flErase and flClose.
        AddTestPlan("TestFlashGangErase", AddressOf TestFlashGangErase, ConnType.SPIBLE, ConnType.NONE, "This tests the flash erase function of the TestFlash library over a gang programmer.")
        AddTestPlan("TestFlashGangBlock", AddressOf TestFlashGangBlock, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests flash programming over a multi-spi connection in blocking mode." & vbCrLf & _
                    "This test is set up to auto-detect devices and program all." & vbCrLf & _
                    "TestFlashGangErase should be executed before this test." & vbCrLf & _
                    "Requires two BC4-EXT or uEnergy devices connected to positions 0 & 1 on a gang programmer ." & vbCrLf & _
                    "You should note that it will overwrite the firmware of the attached devices." & vbCrLf & _
                    "The flash should be checked with BlueFlash / nvscmd after running this test.")
        AddTestPlan("TestFlashGangSpawn", AddressOf TestFlashGangSpawn, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests flash programming over a multi-spi connection in non-blocking mode." & vbCrLf & _
                    "This test is set up to auto-detect devices and program all." & vbCrLf & _
                    "TestFlashGangErase should be executed before this test." & vbCrLf & _
                    "Requires two BC4-EXT or uEnergy devices connected to positions 0 & 1 on a gang programmer ." & vbCrLf & _
                    "You should note that it will overwrite the firmware of the attached devices." & vbCrLf & _
                    "The flash should be checked with BlueFlash / nvscmd after running this test.")
        ' TestFlashGangBlockAuto differs from TestFlashGangBlock only in passing broadcast mask 0
        ' instead of 3 to TestFlashGangBlockMain. With mask 0, that method also logs
        ' flGetDetectedDevices.
        AddTestPlan("TestFlashGangBlockAuto", AddressOf TestFlashGangBlockAuto, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests flash programming over a multi-spi connection in blocking mode." & vbCrLf & _
                    "This test is set up to auto-detect devices and program all." & vbCrLf & _
                    "TestFlashGangErase should be executed before this test." & vbCrLf & _
                    "Requires two BC4-EXT or uEnergy devices connected to positions 0 & 1 on a gang programmer ." & vbCrLf & _
                    "You should note that it will overwrite the firmware of the attached devices." & vbCrLf & _
                    "The flash should be checked with BlueFlash / nvscmd after running this test.")
        AddTestPlan("TestFlashGangSpawnAutoStandard", AddressOf TestFlashGangSpawnAutoStandard, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests flash programming over a multi-spi connection in non-blocking mode." & vbCrLf & _
                    "This test is set up to auto-detect devices and program all." & vbCrLf & _
                    "TestFlashGangErase should be executed before this test." & vbCrLf & _
                    "Requires two BC4-EXT devices connected to positions 0 & 1 on a gang programmer." & vbCrLf & _
                    "You should note that it will overwrite the firmware of the attached devices." & vbCrLf & _
                    "The flash should be checked with BlueFlash after running this test.")
        AddTestPlan("TestFlashGangSpawnAutoSpiFlash", AddressOf TestFlashGangSpawnAutoSpiFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests flash programming over a multi-spi connection in non-blocking mode." & vbCrLf & _
                    "This test is set up to auto-detect devices and program all." & vbCrLf & _
                    "TestFlashGangErase should be executed before this test." & vbCrLf & _
                    "Requires a Dale (or other BlueCore chip) with SPI Flash, or a uEnergy device with SPI flash, connected to positions 0 & 1 on a gang programmer." & vbCrLf & _
                    "The flash should be checked with NvsCmd after running this test.")
        AddTestPlan("TestFlashGangSpawnAutoSqiFlash", AddressOf TestFlashGangSpawnAutoSqifFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests flash programming over a multi-spi connection in non-blocking mode." & vbCrLf & _
                    "This test is set up to auto-detect devices and program all." & vbCrLf & _
                    "TestFlashGangErase should be executed before this test." & vbCrLf & _
                    "Requires two Gordon (or other chip) devices with SQIF flash connected to positions 0 & 1 on a gang programmer." & vbCrLf & _
                    "The flash should be checked with NvsCmd after running this test.")
        ' TestPS requires the BlueCore family and opens the store by the master port number
        ' through open_ps, not through the TestFlash_Interface classes.
        AddTestPlan("TestPS", AddressOf TestPS, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the persistent store functions of the TestFlash library." & vbCrLf & _
                    "It is only supported for LPT SPI")
        AddTestPlan("TestXapStop", AddressOf TestXapStop, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flStopProcessor function. " & vbCrLf & _
                    "Use BlueFlash to verify that the processor has stopped." & vbCrLf & _
                    "It requires a BlueCore / uEnergy device connected over a SPI interface")
        AddTestPlan("TestXapStart", AddressOf TestXapStart, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flStartProcessor function. " & vbCrLf & _
                    "Use BlueFlash to verify the processor has started." & vbCrLf & _
                    "It requires a BlueCore / uEnergy device connected over a SPI interface")
        AddTestPlan("TestFlashSpiDetect", AddressOf TestFlashSpiDetect, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flGetAvailableSpiPorts and flInitTrans functions." & vbCrLf & _
                    "It requires a BlueCore / uEnergy device connected over a SPI interface")
        AddTestPlan("TestFlashFirmwareIds", AddressOf TestFlashFirmwareIds, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flGetFirmwareIds function." & vbCrLf & _
                    "It requires a BlueCore device connected over a SPI interface." & vbCrLf & _
                    "The BlueCore device needs a valid firmware image to give a meaningful result.")
        AddTestPlan("TestFlashVerifyStandard", AddressOf TestFlashVerifyStandard, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flVerify function." & vbCrLf & _
                    "It requires a BC4-EXT device connected over a SPI interface." & vbCrLf & _
                    "Note that a full flash erase is performed as part of the test.")
        AddTestPlan("TestFlashVerifySpiFlash", AddressOf TestFlashVerifySpiFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flVerify function." & vbCrLf & _
                    "It requires a Dale (or other BlueCore chip), or uEnergy device connected over a SPI interface with a SPI flash." & vbCrLf & _
                    "Note that a full flash erase is performed as part of the test.")
        AddTestPlan("TestFlashVerifySpiFlashAltPios", AddressOf TestFlashVerifySpiFlashAltPios, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flVerify function." & vbCrLf & _
                    "It requires a uEnergy device connected over a SPI interface with a SPI flash." & vbCrLf & _
                    "Alternative PIOs will be used for this test (SLCK = " & CStr(ALT_SPIF_PIO_SCLK) & _
                    ", MISO = " & CStr(ALT_SPIF_PIO_MISO) & ")." & vbCrLf & _
                    "Note that a full flash erase is performed as part of the test.")
        AddTestPlan("TestFlashVerifySqifFlash", AddressOf TestFlashVerifySqifFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flVerify function." & vbCrLf & _
                    "It requires a Gordon (or other chip) device connected over a SPI interface with a SQIF flash." & vbCrLf & _
                    "Note that a full flash erase is performed as part of the test.")
        AddTestPlan("TestFlashInfoStandard", AddressOf TestFlashInfoStandard, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flGetFlashInfo function analysing standard flash." & vbCrLf & _
                    "It requires a BlueCore Flash device connected over a SPI interface.")
        AddTestPlan("TestFlashInfoSpiFlash", AddressOf TestFlashInfoSpiFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flGetFlashInfo function analysing SPI flash." & vbCrLf & _
                    "It requires a BlueCore or uEnergy device (with SPI Flash) connected over a SPI interface.")
        AddTestPlan("TestFlashInfoSpiFlashAltPios", AddressOf TestFlashInfoSpiFlashAltPios, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flGetFlashInfo function analysing SPI flash." & vbCrLf & _
                    "Alternative PIOs will be used for this test (SLCK = " & CStr(ALT_SPIF_PIO_SCLK) & _
                    ", MISO = " & CStr(ALT_SPIF_PIO_MISO) & ")." & vbCrLf & _
                    "It requires a uEnergy device (with SPI Flash) connected over a SPI interface.")
        AddTestPlan("TestFlashInfoSqifFlash", AddressOf TestFlashInfoSqifFlash, ConnType.SPIBLE, ConnType.NONE, _
                    "This tests the flGetFlashInfo function analysing SQIF flash." & vbCrLf & _
                    "It requires a BlueCore device (with SQIF Flash) connected over a SPI interface.")
        ' This plan and TestFlashUnitTest read GetConn(ConnTarget.SLAVE) as well as MASTER. Both
        ' refuse to run unless both connections are USB_SPI.
        AddTestPlan("TestFlashDualDevice", AddressOf TestFlashDualDevice, ConnType.SPIBLE, ConnType.SPIBLE, _
                    "This tests running TestFlash on multiple devices." & vbCrLf & _
                    "It requires two BlueCore / uEnergy Flash devices connected over USB-SPI interfaces.")
        AddTestPlan("TestFlashUnitTest", AddressOf TestFlashUnitTest, ConnType.SPIBLE, ConnType.SPIBLE, _
                    "This test requires two BlueCore / uEnergy Flash devices connected over USB-SPI interfaces.")
        ' The method behind this plan opens devices by number (0 to 31) without calling GetConn,
        ' which is why both connection types are NONE.
        AddTestPlan("TestFlashUnitTest_T1_10_BCDE", AddressOf TestFlashUnitTest_T1_10_Special, ConnType.NONE, ConnType.NONE, _
                    "This tests boundary conditions to do with opening large numbers of devices." & vbCrLf & _
                    "It requires a special babelmap.txt mapping devices 0 to 31 to the same USB-SPI device." & vbCrLf & _
                    "Only one USB-SPI device should be connected to the machine." & vbCrLf & vbCrLf & _
                    "IMPORTANT: babelmap.txt should be renamed or deleted after running this test, otherwise it can" & vbCrLf & _
                    "cause problems with other tests.")
        ' Flash16Devices and Flash4Devices pass a fixed device mask to FlashDevices, which opens
        ' each set bit's index as a device number. &HFFFF covers devices 0 to 15 and &HF covers
        ' devices 0 to 3.
        AddTestPlan("Flash16Devices", AddressOf Flash16Devices, ConnType.NONE, ConnType.NONE, _
                    "This test is for performance comparison between multiple USB-SPI devices and gang programmers." & vbCrLf & _
                    "It requires 16 BlueCore / uEnergy Flash devices attached via USB-SPI devices.")
        ' The GangProgram plans open one legacy connection on the master port and pass the device
        ' mask to flGangProgramBlock, instead of opening each device separately.
        AddTestPlan("GangProgram16Devices", AddressOf GangProgram16Devices, ConnType.SPIBLE, ConnType.NONE, _
                    "This test is for performance comparison between multiple USB-SPI devices and gang programmers." & vbCrLf & _
                    "It requires 16 BlueCore / uEnergy Flash Devices attached via a gang programmer.")
        AddTestPlan("Flash1Device", AddressOf FlashOneDevice, ConnType.SPIBLE, ConnType.NONE, _
                    "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
                    "It requires a BlueCore / uEnergy Flash device attached via a USB-SPI device.")
        AddTestPlan("GangProgram1Device", AddressOf GangProgramOneDevice, ConnType.SPIBLE, ConnType.NONE, _
                    "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
                    "It requires a single BlueCore / uEnergy Flash device attached via a gang programmer (position 0).")
        AddTestPlan("Flash4Devices", AddressOf Flash4Devices, ConnType.NONE, ConnType.NONE, _
                    "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
                    "It requires 4 BlueCore / uEnergy Flash devices attached via USB-SPI interfaces.")
        AddTestPlan("GangProgram4Devices", AddressOf GangProgram4Devices, ConnType.SPIBLE, ConnType.NONE, _
                    "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
                    "It requires 4 BlueCore / uEnergy Flash devices attached via a gang programmer (positions 0 - 3).")
        AddTestPlan("GangProgram2DevicesSqif", AddressOf GangProgram2DevicesSqif, ConnType.SPIBLE, ConnType.NONE, _
                    "This test is for performance comparison between USB-SPI devices and gang programmers." & vbCrLf & _
                    "It requires 2 BlueCore devices with SQIF attached via a gang programmer (positions 0 - 1).")
        ' The method opens with Nothing, with INVALID_FORMAT_UNLOCK_KEY and with WRONG_UNLOCK_KEY
        ' before it calls Open, so SPIUnlockKey must hold the correct key for the two final opens
        ' to pass.
        AddTestPlan("TestFlashSpiUnlockSqifUnitTest", AddressOf TestFlashSpiUnlockSqifUnitTest, ConnType.SPIBLE, ConnType.NONE, _
                    "This test requires a locked device supporting temporary (not persisting across resets) SPI locking (e.g. Vultan)." & vbCrLf & _
                    "It tests the interface for opening TestEngine with a lockable chip." & vbCrLf & _
                    "Note: the test requires the user to supply the appropriate SPI-unlock key via the GUI.")
    End Sub

    ''' <summary>
    '''  This sets the NVM size if worth changing based on the chip ID.
    ''' For uEnergy this just means certain SPI Flash sizes.
    ''' </summary>
    ''' <param name="iteration">iteration number starting at 1</param>
    ''' <param name="numIterations">Total number of iterations being tested on this chip type</param>
    Public Overrides Sub TestBoundary(ByVal iteration As UInt32, ByVal numIterations As UInt32)
        Dim ret As Integer
        Dim str_err As String

        ' Only the first iteration reads the chip ID, so mChipId keeps that value for the
        ' remaining iterations of the same chip type. For families other than uEnergy it is forced
        ' to 0, which GetUenergyChipType reports as Unknown.
        If iteration = 1 Then
            If (chipFamily = ChipFamilies.uEnergy) Then
                ' mChipId is cleared before the query so that a failed open or chip-ID read leaves
                ' 0 rather than a value from an earlier run. GetUenergyChipType then returns
                ' Unknown, and DetermineTestFile logs that it cannot choose a file.
                mChipId = 0
                Dim uet As IntPtr = IntPtr.Zero
                str_err = ""

                ' A short-lived uEnergyTest connection is opened on the master connection's
                ' spiTransOpts only to read the chip ID; uet receives the handle. The handle
                ' starts as IntPtr.Zero so the later checks can tell whether the open produced
                ' one.
                ret = uEnergyTest.uetOpen(GetConn(ConnTarget.MASTER).spiTransOpts, "", uet)
                If (ret <> 0) Then
                    str_err = "ERROR: Failed to open uEnergyTest connection (to get chip ID)"
                Else
                    ret = uEnergyTest.uetGetChipId(uet, mChipId)
                    If (ret <> 0) Then
                        str_err = "ERROR: Failed to get chip ID using uEnergyTest"
                    End If
                End If
                ' ret here holds the result of whichever call failed: the open or the chip-ID
                ' read. The library's error text is appended only when a handle exists, because
                ' uetGetLastError is asked through that handle. For example, a failed uetGetChipId
                ' logs "ERROR: Failed to get chip ID using uEnergyTest: " followed by that text,
                ' and counts one failure.
                If (ret <> 0) Then
                    If (uet <> IntPtr.Zero) Then
                        str_err = str_err & ": " & System.Runtime.InteropServices.Marshal.PtrToStringAnsi(uEnergyTest.uetGetLastError(uet))
                    End If
                    Log(str_err)
                    IncrementFailures()
                End If

                ' The handle is closed whenever one was obtained, including after a failed chip-ID
                ' read. A failing close is logged and counted as a separate failure.
                If (uet <> IntPtr.Zero) Then
                    ret = uEnergyTest.uetClose(uet)
                    If (ret <> 0) Then
                        Log("ERROR: Failed to close uEnergyTest connection")
                        IncrementFailures()
                    End If
                End If

            Else
                ' Non-uEnergy families leave mChipId at 0. DetermineTestFile does not consult the
                ' chip ID for those families; it chooses by flash type instead.
                mChipId = 0
                Log("NOTE: NVM size ingored for this chip type")
            End If
        End If
    End Sub

#End Region

#Region "Non-test helper methods"

    ''' <summary>
    ''' The chip types GetUenergyChipType can return. Only Bdk has a test file in DetermineTestFile;
    ''' Unknown makes it log an error.
    ''' </summary>
    Private Enum UenergyChipType
        Unknown = 0
        Bdk = 1
    End Enum

    ''' <summary>
    ''' Splits mChipId into its low byte (id) and its high byte (family). Bdk requires id &amp;H2B
    ''' and family at least &amp;H41; anything else is Unknown. For example, &amp;H412B gives id
    ''' &amp;H2B, family &amp;H41 and Bdk, while &amp;H402B gives family &amp;H40 and Unknown. The
    ''' value 0, which TestBoundary leaves after a failed read, is Unknown. The function name is
    ''' assigned first as the default, so falling through both Ifs returns Unknown.
    ''' </summary>
    Private Function GetUenergyChipType() As UenergyChipType
        GetUenergyChipType = UenergyChipType.Unknown

        Dim id As Byte
        Dim family As Byte

        id = mChipId And &HFFS
        family = (mChipId And &HFF00) >> 8

        If id = &H2BS Then
            If family >= &H41S Then
                GetUenergyChipType = UenergyChipType.Bdk
            End If
        End If
    End Function

    ''' <summary>
    ''' Force a lockable chip to reset (if the chip is not lockable, then this
    ''' function returns immediately.
    ''' If the chip has an unlock key and this is not empty string, then
    ''' this function displays a message box instructing to press the reset
    ''' button on the chip. Continues the test when the user clicks "ok".
    ''' Always returns immediately if the chip has an empty string unlock key.
    ''' </summary>
    Private Sub ForceLockableChipReset()
        ' SPIUnlockKey set to Nothing compares equal to "" under Visual Basic string comparison,
        ' so neither Nothing nor an empty key shows the prompt. MsgBox is modal, so the calling
        ' test waits here until the box is dismissed. The tests call this after Close, so the
        ' reset prompt comes with the connection already released.
        If SPIUnlockKey <> "" Then
            MsgBox("Press the reset button on the chip.")
        End If
    End Sub

    ''' <summary>
    ''' Get list of available SPI ports
    ''' </summary>
    Public Overrides Function GetCurrentSpiPorts(ByRef ports As System.Text.StringBuilder, _
                                            ByRef trans As System.Text.StringBuilder, _
                                            ByRef count As UInt16) As Boolean

        ' Converts the TF_ code from GetAvailableSpiPorts into a Boolean. ports, trans and count
        ' are ByRef, so the caller gets back the new StringBuilders that method allocates, not the
        ' ones it passed in.
        If Not GetAvailableSpiPorts(ports, trans, count) = TF_PASS Then
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Get list of available SPI ports
    ''' </summary>
    Private Function GetAvailableSpiPorts(ByRef ports As System.Text.StringBuilder, _
                                            ByRef trans As System.Text.StringBuilder, _
                                            ByRef count As UInt16) As Integer

        ' Both buffers start at 256 characters, and sz carries that size into
        ' flGetAvailableSpiPorts. If the first call does not return TF_PASS and sz is still
        ' nonzero, both capacities are set to sz and the call is repeated once. The retry
        ' therefore uses whatever sz holds after the first call. A failing retry is returned as
        ' its own code.
        Dim sz As UInt16 = 256

        ' New builders are always allocated and handed back through the ByRef parameters. That is
        ' why TestFlashSpiDetect can pass Nothing for trans and still get a usable result.
        ports = New System.Text.StringBuilder(sz)
        trans = New System.Text.StringBuilder(sz)

        Dim ret As Integer = flGetAvailableSpiPorts(sz, ports, trans, count)

        If (ret <> TF_PASS) And (sz <> 0) Then
            Log("Resizing storage for port strings")
            ports.Capacity = sz
            trans.Capacity = sz
            ret = flGetAvailableSpiPorts(sz, ports, trans, count)
        End If

        If ret <> TF_PASS Then
            Log("Error getting transports")
            Return ret
        End If

        ' A call that succeeds but reports no transport is still returned as TF_FAIL.
        ' TestFlashSpiDetect needs at least one entry to search.
        If count = 0 Then
            Log("No available SPI transports found")
            Return TF_FAIL
        End If

        ' The two buffers go to SetSpiStringArrays as plain strings together with the count. This
        ' call is reached only after success and a nonzero count.
        SetSpiStringArrays(ports.ToString, trans.ToString, count)
        Return TF_PASS
    End Function

    ''' <summary>
    ''' Chooses the transport argument from the master connection's SpiType: LPT_SPI gives 1 and
    ''' every other type gives 2. The port comes from GetSpiPortNumber on spiTransOpts. Both
    ''' interface classes take the same pair, so a test written against TestFlash_Interface opens
    ''' the same device either way; the multi class also turns the port into a one-bit mask.
    ''' </summary>
    Private Function Open(ByVal tf As TestFlash_Interface) As Integer
        Dim spi As Integer

        If GetConn(ConnTarget.MASTER).SpiType = Transports.SpiTypes.LPT_SPI Then
            spi = 1
        Else
            spi = 2
        End If

        Return tf.Open(spi, Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts))
    End Function

    ''' <summary>
    ''' Same transport and port choice as Open, but the given unlockKey replaces SPIUnlockKey.
    ''' Passing Nothing takes the unlock path in both implementations, because their Is Nothing test
    ''' runs before the empty-string test.
    ''' </summary>
    Private Function OpenOverrideKey(ByVal tf As TestFlash_Interface, ByRef unlockKey As String) As Integer
        Dim spi As Integer

        If GetConn(ConnTarget.MASTER).SpiType = Transports.SpiTypes.LPT_SPI Then
            spi = 1
        Else
            spi = 2
        End If

        Return tf.OpenOverrideKey(spi, Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts), unlockKey)
    End Function

    ''' <summary>
    ''' Builds fresh instances on every call, legacy first and multi second. The For Each loops in
    ''' the tests therefore run every step once through the fl functions and then once through the
    ''' flm functions. The multi instance starts with device 0 and mask 0 until it is opened.
    ''' </summary>
    Private Function Interfaces() As TestFlash_Interface()
        Dim tfs(1) As TestFlash_Interface
        tfs(0) = New TestFlash_Legacy_Interface()
        tfs(1) = New TestFlash_Multi_Interface()
        Return tfs
    End Function

    ''' <summary>
    ''' This internal class abstracts away differences between legacy (flInitXXX series of) functions
    ''' and multi (flmXXX series of) functions, from the test code point of view.
    ''' </summary>
    MustInherit Class TestFlash_Interface
        ' General:
        Public MustOverride Function Open(ByVal transport As Integer, ByVal port As Integer) As Integer
        ''' <summary>
        ''' OpenOverrideKey is the only member whose key comes from the caller; Open uses
        ''' SPIUnlockKey. Close takes no argument, so each implementation must remember what it
        ''' needs to release. The legacy one needs nothing, while the multi one keeps the device
        ''' mask from its last open.
        ''' </summary>
        Public MustOverride Function OpenOverrideKey(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
        Public MustOverride Sub Close()

        ' These functions do the same thing in legacy and multi:
        Public MustOverride Function StopProcessor() As Integer
        ''' <summary>
        ''' Each member returns the library's raw code. The tests compare it with TF_PASS, TF_FAIL,
        ''' TF_DEVICE_FAIL or a FLASH_ERROR_ value, and they poll GetProgress until it reaches 100.
        ''' </summary>
        Public MustOverride Function ResetAndStart() As Integer
        Public MustOverride Function FlashErase() As Integer
        Public MustOverride Function ReadProgramFiles(ByVal filename As String) As Integer
        Public MustOverride Function ProgramBlock() As Integer
        ''' <summary>
        ''' GetBitErrorField takes no device or mask in either implementation. Its value is
        ''' therefore not tied to the instance it is called through.
        ''' </summary>
        Public MustOverride Function GetBitErrorField() As UInt32
        Public MustOverride Function ProgramSpawn() As Integer
        Public MustOverride Function GetProgress() As Integer
        Public MustOverride Function GetLastError() As Integer

        ' Functions where name differs for legacy and multi:
        Public MustOverride Function GetDownloadTime() As UInt32
        ''' <summary>
        ''' With source 0 the IDs are read from the connected device. The multi implementation sends
        ''' any other source value to the files loaded by ReadProgramFiles, while the legacy one
        ''' passes source straight to flGetFirmwareIds. The names are written into the caller's
        ''' StringBuilders; TestFlashFirmwareIds sizes them at 200 and passes 200 as maxNameLen.
        ''' </summary>
        Public MustOverride Function GetFirmwareIds(ByVal source As Byte, _
                                                    ByRef loaderId As UInt32, ByVal loaderName As System.Text.StringBuilder, _
                                                    ByRef stackId As UInt32, ByVal stackName As System.Text.StringBuilder, _
                                                    ByVal maxNameLen As UInt16) As Integer
        Public MustOverride Function GetFlashInfo(ByRef sectors As UInt16, _
                                                  ByRef sizeMbits As UInt16, _
                                                  ByRef manId As UInt32, _
                                                  ByRef devId As UInt32) As Integer

        ''' <summary>
        ''' The tests pass 0, 1 or 2 to SetFlashType, matching the Standard, SpiFlash and SqifFlash
        ''' wrappers. SetPios is called only with type 1 and only while mUseAltSpifPios is set.
        ''' </summary>
        Public MustOverride Function SetFlashType(ByVal type As Byte) As Integer
        Public MustOverride Function SetPios(ByVal pioScl As Byte, ByVal pioMiso As Byte) As Integer
    End Class

    ''' <summary>
    ''' Maps each operation onto the single-connection fl functions. An instance holds no state, so
    ''' every instance addresses whatever connection the library currently has open. That is why
    ''' LogDownloadTime(New TestFlash_Legacy_Interface()) after a gang operation reports the time
    ''' for a connection opened through a different instance.
    ''' </summary>
    Class TestFlash_Legacy_Interface
        Inherits TestFlash_Interface

        ' General:

        Public Overrides Function Open(ByVal transport As Integer, ByVal port As Integer) As Integer
            ' SPIUnlockKey is read when the call is made, so a key changed after construction is
            ' still used.
            Return DoOpen(transport, port, SPIUnlockKey)
        End Function

        Public Overrides Function OpenOverrideKey(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
            Return DoOpen(transport, port, unlockKey)
        End Function

        Public Overrides Sub Close()
            ' flClose takes no argument, so this releases the library's current connection
            ' whichever instance opened it.
            flClose()
        End Sub

        ' These functions do the same thing in legacy and multi:

        Public Overrides Function StopProcessor() As Integer
            Return flStopProcessor()
        End Function

        Public Overrides Function ResetAndStart() As Integer
            Return flResetAndStart()
        End Function

        Public Overrides Function FlashErase() As Integer
            Return flErase()
        End Function

        Public Overrides Function ReadProgramFiles(ByVal filename As String) As Integer
            Return flReadProgramFiles(filename)
        End Function

        Public Overrides Function ProgramBlock() As Integer
            Return flProgramBlock()
        End Function

        Public Overrides Function GetBitErrorField() As UInteger
            Return flGetBitErrorField()
        End Function

        Public Overrides Function ProgramSpawn() As Integer
            Return flProgramSpawn()
        End Function

        Public Overrides Function GetProgress() As Integer
            Return flGetProgress()
        End Function

        Public Overrides Function GetLastError() As Integer
            Return flGetLastError()
        End Function

        ' Functions where name differs for legacy and multi:

        Public Overrides Function GetDownloadTime() As UInteger
            Return flGetDownloadTime()
        End Function

        Public Overrides Function GetFirmwareIds(ByVal source As Byte, _
                                                 ByRef loaderId As UInteger, ByVal loaderName As System.Text.StringBuilder, _
                                                 ByRef stackId As UInteger, ByVal stackName As System.Text.StringBuilder, _
                                                 ByVal maxNameLen As UInt16) As Integer

            Return flGetFirmwareIds(source, loaderId, loaderName, stackId, stackName, maxNameLen)
        End Function

        Public Overrides Function GetFlashInfo(ByRef sectors As UInt16, _
                                                  ByRef sizeMbits As UInt16, _
                                                  ByRef manId As UInt32, _
                                                  ByRef devId As UInt32) As Integer

            Return flGetFlashInfo(sectors, sizeMbits, manId, devId)
        End Function


        Public Overrides Function SetFlashType(ByVal type As Byte) As Integer
            Return flSetFlashType(type)
        End Function

        Public Overrides Function SetPios(ByVal pioScl As Byte, ByVal pioMiso As Byte) As Integer
            ' The third flSetPios argument is fixed at 0, as is the matching argument to
            ' flmSetPios in the multi class.
            Return flSetPios(pioScl, pioMiso, 0)
        End Function


        ' functions that only exist in the legacy version:

        Public Function Verify() As Integer
            ' Verify is not a member of TestFlash_Interface. It can only be reached through a
            ' variable typed TestFlash_Legacy_Interface, as TestFlashVerify does.
            Return flVerify()
        End Function

        ' --------------------------------------------------------------------------------------------

        Private Function DoOpen(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
            ' A Nothing key is sent to flInitSpiUnlock, because Visual Basic compares Nothing as
            ' equal to "", so without the Is Nothing test it would take the flInit path. Only a
            ' real empty string opens without a key. Both calls pass the port first, then 26 and
            ' 1, then the transport chosen by Open.
            Dim ret As Integer
            'copied from Test_TestFlash.Open(ByVal tf As TestFlash_Interface) and modified
            If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                ret = flInitSpiUnlock(port, 26, 1, transport, unlockKey)
            Else
                ret = flInit(port, 26, 1, transport)
            End If
            Return ret
        End Function

        ''' <summary>
        ''' Same key rule as DoOpen, but the transport is given as a string, and xtal and delays
        ''' come from the caller. TestFlashSpiDetect passes 26 and 1, the same values DoOpen passes
        ''' by position.
        ''' </summary>
        Private Function DoOpenTrans(ByVal trans As String, ByVal xtal As Integer, ByVal delays As Integer, ByRef unlockKey As String) As Integer
            Dim ret As Integer
            'copied from Test_TestFlash.Open(ByVal tf As TestFlash_Interface) and modified
            If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                ret = flInitSpiUnlockTrans(trans, xtal, delays, unlockKey)
            Else
                ret = flInitTrans(trans, xtal, delays)
            End If
            Return ret
        End Function

        ''' <summary>
        ''' The public entry used by TestFlashSpiDetect. It always passes SPIUnlockKey; this class
        ''' has no override-key form of the by-string open.
        ''' </summary>
        Public Function OpenTrans(ByVal trans As String, ByVal xtal As Integer, ByVal delays As Integer) As Integer
            Return DoOpenTrans(trans, xtal, delays, SPIUnlockKey)
        End Function

    End Class

    ''' <summary>
    ''' Addresses one device through the flm functions by keeping its number and a one-bit mask
    ''' built at open. Calls that take a mask use the mask, and calls that take a device use the
    ''' number. Until an open sets them both are 0. ReadProgramFiles and GetBitErrorField take
    ''' neither, which is why some tests load files before opening any device.
    ''' </summary>
    Class TestFlash_Multi_Interface
        Inherits TestFlash_Interface

        Private device As Integer
        Private mask As UInteger

        ''' <summary>
        ''' The highest device number a 32-bit mask can hold. DoFlmOpen returns TF_FAIL for larger
        ''' ports without calling the library.
        ''' </summary>
        Public Const PORT_MAX As UInteger = 31

        ' general:
        Public Function DeviceID() As Integer
            Return device
        End Function

        Public Overrides Sub Close()
            ' Closes the devices in the mask from this instance's latest open. Reopening the
            ' instance through Open or OpenTrans replaces that mask.
            flmClose(mask)
        End Sub

        ' Functions where name differs for legacy and multi:

        Public Overrides Function GetDownloadTime() As UInteger
            Return flmGetDeviceDownloadTime(device)
        End Function

        Public Overrides Function GetFirmwareIds(ByVal source As Byte, _
                                                 ByRef loaderId As UInteger, ByVal loaderName As System.Text.StringBuilder, _
                                                 ByRef stackId As UInteger, ByVal stackName As System.Text.StringBuilder, _
                                                 ByVal maxNameLen As UInt16) As Integer
            ' Source 0 asks for the opened device's IDs by device number. Any other value reads
            ' the IDs of the files loaded by flmReadProgramFiles, which needs no device.
            If source = 0 Then
                Return flmGetDeviceFirmwareIds(device, loaderId, loaderName, stackId, stackName, maxNameLen)
            Else
                Return flmGetFileFirmwareIds(loaderId, loaderName, stackId, stackName, maxNameLen)
            End If
        End Function

        Public Overrides Function GetFlashInfo(ByRef sectors As UInt16, _
                                                  ByRef sizeMbits As UInt16, _
                                                  ByRef manId As UInt32, _
                                                  ByRef devId As UInt32) As Integer

            Return flmGetDeviceFlashInfo(device, sectors, sizeMbits, manId, devId)
        End Function

        Public Overrides Function GetLastError() As Integer
            Return flmGetDeviceError(device)
        End Function

        Public Overrides Function GetProgress() As Integer
            Return flmGetDeviceProgress(device)
        End Function

        Public Overrides Function Open(ByVal transport As Integer, ByVal port As Integer) As Integer
            ' Uses SPIUnlockKey at call time. OpenOverrideKey below passes its own key to the same
            ' DoFlmOpen.
            Return DoFlmOpen(transport, port, SPIUnlockKey)
        End Function

        Private Function DoFlmOpen(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
            ' device is stored before the range check, so a rejected port still changes the number
            ' that DeviceID and the per-device calls use, while mask keeps its previous value. The
            ' shift is done on 1UI, so port 31 gives &H80000000 and port 5 gives &H20. As in the
            ' legacy DoOpen, a Nothing key takes the unlock path.
            device = port
            If (port > PORT_MAX) Then
                Return TF_FAIL
            Else
                mask = 1UI << device
                Dim ret As Integer
                If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                    ret = flmOpenSpiUnlock(mask, 26, transport, unlockKey)
                Else
                    ret = flmOpen(mask, 26, transport)
                End If
                Return ret
            End If
        End Function

        Public Overrides Function OpenOverrideKey(ByVal transport As Integer, ByVal port As Integer, ByRef unlockKey As String) As Integer
            Return DoFlmOpen(transport, port, unlockKey)
        End Function


        Private Function DoOpenTrans(ByVal trans As String, ByVal dev As Integer, ByVal xtal As Integer, ByRef unlockKey As String) As Integer
            ' Device 31 gets the literal &H80000000UI because 1 << 31 on an Integer is negative,
            ' and assigning that to the UInteger mask would raise an overflow. Lower numbers fit
            ' directly; for example, dev 3 gives 8. The caller supplies the number, which
            ' TestFlashSpiDetect takes from flmConvertSpiPort.
            device = dev
            If dev = PORT_MAX Then
                mask = &H80000000UI
            Else
                mask = 1 << dev
            End If
            Dim ret As Integer
            If unlockKey Is Nothing OrElse unlockKey <> String.Empty Then
                ret = flmOpenSpiUnlockTrans(mask, trans, xtal, unlockKey)
            Else
                ret = flmOpenTrans(mask, trans, xtal)
            End If
            Return ret
        End Function

        Public Function OpenTrans(ByVal trans As String, ByVal dev As Integer, ByVal xtal As Integer) As Integer
            Return DoOpenTrans(trans, dev, xtal, SPIUnlockKey)
        End Function

        Public Overrides Function ProgramBlock() As Integer
            ' The three trailing arguments are fixed at 0 for both the blocking and the spawning
            ' call. Both act only on this instance's mask.
            Return flmProgramBlock(mask, 0, 0, 0)
        End Function

        Public Overrides Function ProgramSpawn() As Integer
            Return flmProgramSpawn(mask, 0, 0, 0)
        End Function

        Public Overrides Function ReadProgramFiles(ByVal filename As String) As Integer
            Return flmReadProgramFiles(filename)
        End Function

        Public Overrides Function ResetAndStart() As Integer
            Return flmResetAndStart(mask)
        End Function

        Public Overrides Function StopProcessor() As Integer
            Return flmStopProcessor(mask)
        End Function

        Public Overrides Function SetFlashType(ByVal type As Byte) As Integer
            Return flmSetFlashType(mask, type)
        End Function

        Public Overrides Function SetPios(ByVal pioScl As Byte, ByVal pioMiso As Byte) As Integer
            Return flmSetPios(mask, pioScl, pioMiso, 0)
        End Function

        Public Overrides Function FlashErase() As Integer
            ' FlashErase maps to flmEraseBlock on this instance's mask. The dual-device and unit
            ' tests also call flmEraseBlock directly with wider masks such as 3.
            Return flmEraseBlock(mask)
        End Function

        Public Overrides Function GetBitErrorField() As UInteger
            Return flmGetBitErrorField()
        End Function

        ' functions that only exist in the multi version:

        Public Function Verify() As Integer
            ' flmVerifyBlock is given the mask and 0. As with the legacy Verify, it can only be
            ' reached through a TestFlash_Multi_Interface variable. TestFlashVerify expects
            ' TF_DEVICE_FAIL from it before programming and TF_PASS after.
            Return flmVerifyBlock(mask, 0)
        End Function

    End Class

#End Region

#Region "Tests - General"

    ''' <summary>
    ''' The alternate clock and MISO pin numbers passed to SetPios while mUseAltSpifPios is set. The
    ''' same constants are printed in the AltPios plan descriptions.
    ''' </summary>
    Private Const ALT_SPIF_PIO_SCLK As Byte = 11
    Private Const ALT_SPIF_PIO_MISO As Byte = 9

    ''' <summary>
    ''' Return codes of the fl and flm functions: 0 for success, -1 for a failed call, and -2 for a
    ''' per-device failure. Tests that expect -2 then read flmGetDeviceError and compare it with a
    ''' FLASH_ERROR_ value.
    ''' </summary>
    Private Const TF_PASS As Integer = 0
    Private Const TF_FAIL As Integer = -1
    Private Const TF_DEVICE_FAIL As Integer = -2

    ''' <summary>
    ''' The persistent-store functions used by TestPS follow the opposite convention, where 1 is
    ''' success and 0 is failure. They are therefore checked against TP_PASS and TP_FAIL, never
    ''' TF_PASS.
    ''' </summary>
    Private Const TP_PASS As Integer = 1
    Private Const TP_FAIL As Integer = 0

    ''' <summary>
    ''' PS_MAX_DATA is the word capacity passed to read_ps. The buffers in TestPS have bounds 0 to
    ''' 16, which gives 17 elements, so 16 words fit.
    ''' </summary>
    Private Const PS_MAX_DATA As UShort = 16
    Private Const PSKEY_BDADDR As UShort = 1
    Private Const PSKEY_USR0 As UShort = 650
    Private Const PSKEY_AMUX_AIO1 As UShort = 1056

    ''' <summary>
    ''' Store-selection bits for set_stores. PS_STORES_IFR is I + F + R = 1 + 2 + 4 = 7.
    ''' </summary>
    Private Const PS_STORES_DEFAULT As UShort = 0
    Private Const PS_STORES_I As UShort = 1
    Private Const PS_STORES_F As UShort = 2
    Private Const PS_STORES_R As UShort = 4
    Private Const PS_STORES_T As UShort = 8
    Private Const PS_STORES_IFR As UShort = 7

    ''' <summary>
    ''' Values returned by GetLastError and flmGetDeviceError. The tests expect NONE after
    ''' programming, VERIFY_FAILED from a verify right after an erase, and XAP_ERROR after a device
    ''' has been unpowered during an operation.
    ''' </summary>
    Private Const FLASH_ERROR_NONE As Integer = 0
    Private Const FLASH_ERROR_DOWNLOAD_FAILED As Integer = 1
    Private Const FLASH_ERROR_VERIFY_FAILED As Integer = 2
    Private Const FLASH_ERROR_TIMED_OUT As Integer = 3
    Private Const FLASH_ERROR_CRC_FAILED As Integer = 4
    Private Const FLASH_ERROR_READBACK_FAILED As Integer = 5
    Private Const FLASH_ERROR_COULD_NOT_DOWNLOAD_PROG As Integer = 6
    Private Const FLASH_ERROR_COULD_NOT_STOP_XAP As Integer = 7
    Private Const FLASH_ERROR_BOOT_PROG_HALTED As Integer = 8
    Private Const FLASH_ERROR_ERASE_FAILED As Integer = 9
    Private Const FLASH_ERROR_XAP_ERROR As Integer = 10

    ''' <summary>
    ''' mChipId is filled by TestBoundary on the first iteration and read by GetUenergyChipType.
    ''' mUseAltSpifPios is set True only for the duration of an AltPios wrapper's helper call and
    ''' reset to False afterwards. The shared helpers see it set only through those wrappers.
    ''' </summary>
    Dim mChipId As UInt16
    Dim mUseAltSpifPios As Boolean = False

#End Region

#Region "Tests - TestFlash version"

    ''' <summary>
    ''' Test dll version.  A simple test to verify the dll is communication properly.
    ''' </summary>
    ''' <returns>PASS or FAIL decision</returns>
    Public Function TestTFVersion() As Integer
        ' The function name holds the default result 0, so every Exit Function reports failure and
        ' only the final Return 1 reports success. Every plan below follows the same pattern.
        TestTFVersion = 0

        Dim version = New System.Text.StringBuilder(200)
        ' flGetVersion is called here without opening any connection, which is why this plan is
        ' registered with ConnType.NONE for both targets.
        If Not RunTest(flGetVersion(version), TF_PASS, "flGetVersion") = 1 Then
            Exit Function
        End If
        Log("Version = " + version.ToString)

        Return 1
    End Function

#End Region

#Region "Tests - Flash functionality"

    Public Function TestXapStop() As Integer
        ' Runs the stop once through each interface. A failed Init leaves nothing to close, while
        ' a failed StopProcessor closes before leaving. After a pass the connection is closed
        ' before ForceLockableChipReset, so the reset prompt appears with the port released.
        TestXapStop = 0
        For Each tf As TestFlash_Interface In Interfaces()

            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then
                Exit Function
            End If

            If RunTest(tf.StopProcessor(), TF_PASS, "StopProcessor") <> 1 Then
                tf.Close()
                Exit Function
            End If

            tf.Close()
            ForceLockableChipReset()
        Next

        Return 1
    End Function

    Public Function TestXapStart() As Integer
        ' Same structure as TestXapStop, with ResetAndStart in place of StopProcessor, run once
        ' through the legacy and once through the multi interface.
        TestXapStart = 0

        For Each tf As TestFlash_Interface In Interfaces()

            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then
                Exit Function
            End If

            If RunTest(tf.ResetAndStart(), TF_PASS, "ResetAndStart") <> 1 Then
                tf.Close()
                Exit Function
            End If

            tf.Close()
            ForceLockableChipReset()
        Next

        Return 1
    End Function

    Public Function TestFlashEraseStandard() As Integer
        TestFlashEraseStandard = 0
        ' Standard flash (type 0) is accepted only for the BlueCore family. Any other family is
        ' logged, counted as a failure, and returns 0.
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashEraseStandard = TestFlashErase(0)
        End If
    End Function

    Public Function TestFlashEraseSpiFlash() As Integer
        ' No family check: type 1 (SPI flash) is accepted for every chip family.
        TestFlashEraseSpiFlash = TestFlashErase(1)
    End Function

    Public Function TestFlashEraseSpiFlashAltPios() As Integer
        If Not chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            ' The flag is raised only around the helper call and lowered afterwards, so other
            ' plans that share TestFlashErase do not pick up the alternate pins. For a non-uEnergy
            ' family the function returns its default 0.
            mUseAltSpifPios = True
            TestFlashEraseSpiFlashAltPios = TestFlashErase(1)
            mUseAltSpifPios = False
        End If
    End Function

    Public Function TestFlashEraseSqifFlash() As Integer
        TestFlashEraseSqifFlash = 0
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashEraseSqifFlash = TestFlashErase(2)
        End If
    End Function

    ''' <summary>
    ''' Runs open, SetFlashType, an optional SetPios, and erase through each interface in turn. An
    ''' Exit Function inside the Try still runs the Finally, so every path after a successful open
    ''' closes the connection and offers the reset prompt. A failed open exits before the Try, with
    ''' nothing to close.
    ''' </summary>
    Private Function TestFlashErase(ByVal type As Byte) As Integer
        TestFlashErase = 0

        For Each tf As TestFlash_Interface In Interfaces()

            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then
                Exit Function
            End If

            Try
                If RunTest(tf.SetFlashType(type), TF_PASS, "SetFlashType") <> 1 Then
                    Exit Function
                End If

                ' The alternate pins apply only to SPI flash (type 1). For types 0 and 2 the flag
                ' is ignored even if it is set.
                If type = 1 AndAlso mUseAltSpifPios Then
                    If RunTest(tf.SetPios(ALT_SPIF_PIO_SCLK, ALT_SPIF_PIO_MISO), TF_PASS, "SetPios") <> 1 Then
                        Exit Function
                    End If
                End If

                If RunTest(tf.FlashErase(), TF_PASS, "Erase") <> 1 Then
                    Exit Function
                End If

            Finally
                tf.Close()
                ForceLockableChipReset()
            End Try

        Next

        Return 1
    End Function

#End Region

#Region "Tests - Flash Programming"

    Public Function TestFlashBlock() As Integer
        TestFlashBlock = 0

        ' Each interface gets its own open, and the Finally closes it on every path after a
        ' successful open, including the early exits.
        For Each tf As TestFlash_Interface In Interfaces()

            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then
                Exit Function
            End If

            Try
                ' Both reads are expected to fail with TF_FAIL before the real image is loaded.
                If RunTest(tf.ReadProgramFiles(GetTestFilePath("bc_abc")), TF_FAIL, "ReadProgramFiles") <> 1 Then Exit Function

                If RunTest(tf.ReadProgramFiles(GetTestFilePath("bc_abc.xpv")), TF_FAIL, "ReadProgramFiles") <> 1 Then Exit Function

                ' Standard flash is type 0 and is not set explicitly. For uEnergy the type becomes
                ' 1 and is set before the file is read, so that chip's file is loaded with the SPI
                ' flash type already in effect.
                Dim type As Byte = 0
                If chipFamily = ChipFamilies.uEnergy Then
                    type = 1
                    If RunTest(tf.SetFlashType(type), TF_PASS, "SetFlashType") <> 1 Then
                        Exit Function
                    End If
                End If

                ' For a non-uEnergy chip with type 0 this is bc_cyt.xpv. For uEnergy the type is
                ' ignored and the file comes from the chip ID and NvmSizeKbits.
                If RunTest(tf.ReadProgramFiles(DetermineTestFile(type)), TF_PASS, "ReadProgramFiles") <> 1 Then
                    Exit Function
                End If

                If RunTest(tf.ProgramBlock(), TF_PASS, "ProgramBlock") <> 1 Then
                    Exit Function
                End If

                ' Download time is logged only after ProgramBlock passes, and it is read through
                ' the same interface instance.
                LogDownloadTime(tf)

            Finally
                tf.Close()
            End Try
        Next

        Return 1
    End Function

    Public Function TestFlashSpawnStandard() As Integer
        TestFlashSpawnStandard = 0
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashSpawnStandard = TestFlashSpawn(0)
        End If
    End Function

    Public Function TestFlashSpawnSpiFlash() As Integer
        TestFlashSpawnSpiFlash = TestFlashSpawn(1)
    End Function

    Public Function TestFlashSpawnSpiFlashAltPios() As Integer
        If Not chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            mUseAltSpifPios = True
            TestFlashSpawnSpiFlashAltPios = TestFlashSpawn(1)
            mUseAltSpifPios = False
        End If
    End Function

    Public Function TestFlashSpawnSqifFlash() As Integer
        TestFlashSpawnSqifFlash = 0
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashSpawnSqifFlash = TestFlashSpawn(2)
        End If
    End Function

    ''' <summary>
    ''' Runs open, SetFlashType and optional SetPios, then loads the test file, spawns programming
    ''' through TestFlashProgramAndWait, and finally calls ResetAndStart. Every failure after the
    ''' open exits through the Finally, which closes the connection and offers the reset prompt.
    ''' </summary>
    Private Function TestFlashSpawn(ByVal type As Byte) As Integer
        TestFlashSpawn = 0

        For Each tf As TestFlash_Interface In Interfaces()

            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then Exit Function

            Try
                If RunTest(tf.SetFlashType(type), TF_PASS, "SetFlashType") <> 1 Then Exit Function

                If type = 1 AndAlso mUseAltSpifPios Then
                    If RunTest(tf.SetPios(ALT_SPIF_PIO_SCLK, ALT_SPIF_PIO_MISO), TF_PASS, "SetPios") <> 1 Then
                        Exit Function
                    End If
                End If

                If RunTest(tf.ReadProgramFiles(DetermineTestFile(type)), TF_PASS, "ReadProgramFiles") <> 1 Then Exit Function

                If Not TestFlashProgramAndWait(tf) = 1 Then Exit Function

                If RunTest(tf.ResetAndStart(), TF_PASS, "ResetAndStart") <> 1 Then Exit Function

                LogDownloadTime(tf)

            Finally
                tf.Close()
                ForceLockableChipReset()
            End Try
        Next

        Return 1
    End Function

    Public Function TestFlashGangErase() As Integer
        TestFlashGangErase = 0
        ' A legacy instance is needed only for Open's transport and port choice. The erase and
        ' close then call flErase and flClose directly, which is what that instance's FlashErase
        ' and Close do.
        Dim tf As New TestFlash_Legacy_Interface

        If RunTest(Open(tf), TF_PASS, "flInit") <> 1 Then
            Exit Function
        End If

        Try
            If RunTest(flErase(), TF_PASS, "flErase") <> 1 Then
                Exit Function
            End If
        Finally
            flClose()
        End Try

        Return 1
    End Function

    Public Function TestFlashGangBlock() As Integer
        TestFlashGangBlock = 0
        Dim tf As New TestFlash_Legacy_Interface

        If RunTest(Open(tf), TF_PASS, "flInit") <> 1 Then
            Exit Function
        End If

        Try
            ' The gang tests load DetermineTestFile(0). For uEnergy the type argument is ignored,
            ' and the file is chosen by chip ID and NvmSizeKbits.
            If RunTest(flReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flReadProgramFiles") <> 1 Then
                Exit Function
            End If

            ' Broadcast mask 3 sets bits 0 and 1. The flClose in the Finally runs after
            ' TestFlashGangBlockMain returns, whatever it returned.
            TestFlashGangBlock = TestFlashGangBlockMain(3)
        Finally
            flClose()
        End Try
    End Function

    ''' <summary>
    ''' Does not set broadcast mask. Waits for device detection after the test.
    ''' </summary>
    Public Function TestFlashGangBlockAuto() As Integer
        TestFlashGangBlockAuto = 0
        Dim tf As New TestFlash_Legacy_Interface

        If RunTest(Open(tf), TF_PASS, "flInit") <> 1 Then
            Exit Function
        End If

        Try
            If RunTest(flReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flReadProgramFiles") <> 1 Then
                Exit Function
            End If

            TestFlashGangBlockAuto = TestFlashGangBlockMain(0)
        Finally
            flClose()
        End Try
    End Function

    ''' <summary>
    ''' Expects the legacy connection to be open and the program files loaded. A failing
    ''' SetFlashType exits with the default 0. The flGangProgramBlock result is kept in ret and
    ''' returned at the end. Download time and the bit error field are logged whatever ret was, and
    ''' with broadcast mask 0 the detected-device word is logged too. Both words print as four hex
    ''' digits; for example, 3 appears as 0x0003.
    ''' </summary>
    Private Function TestFlashGangBlockMain(ByVal broadcastmask As UInt16) As Integer
        If chipFamily = ChipFamilies.uEnergy Then
            If RunTest(flSetFlashType(1), TF_PASS, "flSetFlashType") <> 1 Then
                Exit Function
            End If
        End If

        ' The trailing arguments here are 0, 1, 1, whereas GangProgramDevices passes 0, 0, 1 to
        ' the same function.
        Dim ret = RunTest(flGangProgramBlock(broadcastmask, 0, 1, 1), TF_PASS, "flGangProgramBlock")
        LogDownloadTime(New TestFlash_Legacy_Interface())

        Dim flash_ids As UInt16
        If (broadcastmask = 0) Then
            flash_ids = flGetDetectedDevices()
            Log(String.Format("flGetDetectedDevices returned: 0x{0:X4}", flash_ids))
        End If

        Dim err_field As UInt16 = flGetBitErrorField()
        Log(String.Format("flGetBitErrorField returned: 0x{0:X4}", err_field))

        Return ret
    End Function

    ''' <summary>
    ''' SetFlashType is called before the Try, so its failure path needs its own flClose. After that
    ''' point, the Finally covers every exit.
    ''' </summary>
    Public Function TestFlashGangSpawn() As Integer
        TestFlashGangSpawn = 0
        Dim tf As New TestFlash_Legacy_Interface()

        If RunTest(Open(tf), TF_PASS, "flInit") <> 1 Then
            Exit Function
        End If

        If chipFamily = ChipFamilies.uEnergy Then
            If RunTest(flSetFlashType(1), TF_PASS, "flSetFlashType") <> 1 Then
                flClose()
                Exit Function
            End If
        End If

        Try
            If RunTest(flReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flReadProgramFiles") <> 1 Then
                Exit Function
            End If

            TestFlashGangSpawn = TestFlashGangSpawnMain(3)
        Finally
            flClose()
        End Try
    End Function

    Public Function TestFlashGangSpawnAutoStandard() As Integer
        TestFlashGangSpawnAutoStandard = 0
        ' The standard gang spawn needs the BlueCore family. The SPI variant below runs for any
        ' family.
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashGangSpawnAutoStandard = TestFlashGangSpawnAuto(0)
        End If
    End Function

    Public Function TestFlashGangSpawnAutoSpiFlash() As Integer
        TestFlashGangSpawnAutoSpiFlash = TestFlashGangSpawnAuto(1)
    End Function

    Public Function TestFlashGangSpawnAutoSqifFlash() As Integer
        TestFlashGangSpawnAutoSqifFlash = 0
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashGangSpawnAutoSqifFlash = TestFlashGangSpawnAuto(2)
        End If
    End Function

    ''' <summary>
    ''' Sets the flash type through the interface but reads files and closes through the fl
    ''' functions directly; both reach the same legacy connection. Broadcast mask 0 makes
    ''' TestFlashGangSpawnMain log the detected devices.
    ''' </summary>
    Public Function TestFlashGangSpawnAuto(ByVal type As Byte) As Integer
        TestFlashGangSpawnAuto = 0
        Dim tf As New TestFlash_Legacy_Interface

        If RunTest(Open(tf), TF_PASS, "flInit") <> 1 Then
            Exit Function
        End If

        Try
            If RunTest(tf.SetFlashType(type), TF_PASS, "SetFlashType") <> 1 Then
                Exit Function
            End If

            If RunTest(flReadProgramFiles(DetermineTestFile(type)), TF_PASS, "flReadProgramFiles") <> 1 Then
                Exit Function
            End If

            TestFlashGangSpawnAuto = TestFlashGangSpawnMain(0)
        Finally
            flClose()
        End Try
    End Function

    Private Function TestFlashGangSpawnMain(ByVal broadcastmask As UInt16) As Integer
        Dim ret As Integer

        ' Progress is polled only if the spawn passed. The loop sleeps 500 ms before each read and
        ' ends once flGetProgress reports 100 or more. flGetLastError is then logged but not
        ' compared, so the returned value reflects only the spawn call.
        ret = RunTest(flGangProgramSpawn(broadcastmask, 0, 1, 1), TF_PASS, "flGangProgramSpawn")

        If ret = 1 Then
            Dim prg As Integer
            Do
                Threading.Thread.Sleep(500)
                prg = flGetProgress()
                Log("Progress = " & prg)
            Loop While prg < 100

            Log("Finished Programming Flash")

            LogDownloadTime(New TestFlash_Legacy_Interface())

            ' Checking the device status:
            Dim prg_err As Integer = flGetLastError()
            Log("flGetLastError returned: " & prg_err)
        End If

        ' The detected-device word (only for mask 0) and the bit error field are logged even when
        ' the spawn failed.
        If (broadcastmask = 0) Then
            Dim flash_ids As UInt16 = flGetDetectedDevices()
            Log(String.Format("flGetDetectedDevices returned: 0x{0:X4}", flash_ids))
        End If

        Dim err_field As UInt16 = flGetBitErrorField()
        Log(String.Format("flGetBitErrorField returned: 0x{0:X4}", err_field))

        Return ret
    End Function

#End Region

#Region "Tests - Spi detect and firmware ID"

    ''' <summary>
    ''' Checks three things. First, that the master's transport string is among those the library
    ''' reports. Second, that the legacy API can open it by name and stop the processor. Third, that
    ''' flmConvertSpiPort turns the same string into a port name and device number that the multi
    ''' API can open. ports only receives GetAvailableSpiPorts' output; trans is passed as Nothing
    ''' because that method allocates its own builders.
    ''' </summary>
    Public Function TestFlashSpiDetect() As Integer
        TestFlashSpiDetect = 0

        ' Check that the selected SPI transport is detectable
        Dim count As UInt16
        Dim ports As Text.StringBuilder = Nothing
        If RunTest(GetAvailableSpiPorts(ports, Nothing, count), TF_PASS, "flGetAvailableSpiPorts") <> 1 Then
            Exit Function
        End If

        Dim selectedPort As Integer = 0
        Dim portFound As Boolean
        ' Linear search for the first entry equal to the master's spiTransOpts. selectedPort stops
        ' at that index, or ends at spiTransArray.Length with portFound False, which is logged and
        ' counted as a failure.
        While ((portFound = False) And (selectedPort < spiTransArray.Length))
            If spiTransArray(selectedPort).Equals(GetConn(ConnTarget.MASTER).spiTransOpts) Then
                portFound = True
            Else
                selectedPort += 1
            End If
        End While

        If Not portFound Then
            Log("Error: Could not find selected SPI transport")
            IncrementFailures()
            Exit Function
        End If

        ' Initialise flash transport to device
        Dim txf As New TestFlash_Legacy_Interface()

        ' OpenTrans opens by transport string rather than port number, with 26 as xtal and 1 as
        ' delays.
        If RunTest(txf.OpenTrans(spiTransArray(selectedPort), 26, 1), _
                   TF_PASS, _
                   "flInitTrans") <> 1 Then
            Exit Function
        End If

        ' Stop xap running
        Try
            If RunTest(txf.StopProcessor(), _
                        TF_PASS, _
                        "flStopProcessor") <> 1 Then
                Exit Function
            End If

        Finally
            txf.Close()
            ForceLockableChipReset()
        End Try

        ' Check the transport can be converted to a port
        Dim portName As System.Text.StringBuilder = New System.Text.StringBuilder(spiTransArray(selectedPort).Length)
        Dim device As UInt32

        If RunTest(flmConvertSpiPort(spiTransArray(selectedPort), portName, device), _
                    TF_PASS, "flmConvertSpiPort") <> 1 Then
            Exit Function
        End If

        ' CType narrows the UInt32 to Integer and throws OverflowException for values above
        ' Integer.MaxValue. TestFlash_Multi_Interface.OpenTrans then builds the mask from this
        ' number, with 31 handled as the top bit.
        Dim deviceNum As Integer = CType(device, Integer)

        ' Initialise flash transport to device
        Dim tx As New TestFlash_Multi_Interface()

        If RunTest(tx.OpenTrans(portName.ToString, deviceNum, 26), _
                    TF_PASS, _
                    "flmOpenTrans") <> 1 Then
            Exit Function
        End If

        ' Stop xap running
        Try
            If RunTest(tx.StopProcessor(), _
                        TF_PASS, "flmStopProcessor") <> 1 Then
                Exit Function
            End If

        Finally
            tx.Close()
        End Try

        Return 1
    End Function

    Public Function TestFlashFirmwareIds() As Integer
        TestFlashFirmwareIds = 0

        ' Other families fail immediately, before anything is opened.
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Exit Function
        End If

        For Each tf As TestFlash_Interface In Interfaces()

            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then
                Exit Function
            End If

            Try
                Dim loaderId As UInt32 = 0
                Dim loaderName As New Text.StringBuilder(200)
                Dim stackId As UInt32 = 0
                Dim stackName As New Text.StringBuilder(200)

                ' Source 0 reads from the device. The same ID variables and StringBuilders are
                ' reused for the file query after bc_cyt.xpv is loaded, and the IDs are logged
                ' after each call.
                If RunTest(tf.GetFirmwareIds(0, loaderId, loaderName, stackId, stackName, 200), _
                    TF_PASS, "GetFirmwareId") <> 1 Then
                    Exit Function
                End If

                Log("Firmware ids from device:")
                LogFirmwareIds(loaderId, loaderName.ToString, stackId, stackName.ToString)

                ' Try getting the firmware ids from file:
                If RunTest(tf.ReadProgramFiles(GetTestFilePath("bc_cyt.xpv")), TF_PASS, "ReadProgramFiles") <> 1 Then
                    Exit Function
                End If

                If RunTest(tf.GetFirmwareIds(1, loaderId, loaderName, stackId, stackName, 200), _
                    TF_PASS, "GetFirmwareId") <> 1 Then
                    Exit Function
                End If

                Log("Firmware ids from file:")
                LogFirmwareIds(loaderId, loaderName.ToString, stackId, stackName.ToString)

            Finally
                tf.Close()
                ForceLockableChipReset()
            End Try
        Next

        Return 1
    End Function

    ''' <summary>
    ''' When loader and stack share both ID and name, a single firmware id/name pair is logged;
    ''' otherwise both pairs are. IDs appear in decimal and hex; for example, 4660 is logged as
    ''' 4660(0x1234). The names are ByRef but only read.
    ''' </summary>
    Private Sub LogFirmwareIds(ByVal loaderId As UInt32, ByRef loaderName As String, _
                               ByVal stackId As UInt32, ByRef stackName As String)
        If loaderId = stackId And loaderName = stackName Then
            Log(vbTab & "Firmware id: " & CStr(loaderId) & "(0x" & Hex(loaderId) & ")")
            Log(vbTab & "Firmware name: " & loaderName)
        Else
            Log(vbTab & "Loader id: " & CStr(loaderId) & "(0x" & Hex(loaderId) & ")")
            Log(vbTab & "Loader name: " & loaderName)

            Log(vbTab & "Stack id: " & CStr(stackId) & "(0x" & Hex(stackId) & ")")
            Log(vbTab & "Stack name: " & stackName)
        End If
    End Sub

#End Region

#Region "Tests - Panic"

    Public Function TestPS() As Integer
        TestPS = 0

        ' Saves the start of PSKEY_BDADDR, writes four random words and reads them back, then
        ' restores the saved words. It then clears PSKEY_USR0 and expects its read to fail, and
        ' expects a write to PSKEY_AMUX_AIO1 to fail. Every failure after open_ps jumps to
        ' PsFailed so the store is closed.
        Dim firmware_id As Integer
        Dim data(0 To 16) As UInt16
        Dim wordCount As UInt16
        Dim i As Integer

        Dim sizes(0 To 32) As UInt16
        Dim written(0 To 16) As UInt16
        Dim saved(0 To 16) As UInt16
        Dim ver_buf As New System.Text.StringBuilder(32)

        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
            Exit Function
        End If

        ' flGetVersion's return value is kept as uVersion and passed to get_firmware_id. The
        ' version text is logged before the store is opened.
        Dim uVersion As UInt32 = flGetVersion(ver_buf)
        Log("Version = " + ver_buf.ToString)
        Log("")

        ' open_ps takes the master's SPI port number and 0. It signals success with TP_PASS,
        ' unlike the fl functions.
        If RunTest(open_ps(Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts), 0), TP_PASS, "open_ps") <> 1 Then
            Exit Function
        End If

        ' From here on the function's return value is whatever get_firmware_id returned, unless a
        ' later step fails.
        TestPS = get_firmware_id(firmware_id, sizes(0), uVersion)
        Log("Firmware ID = " & CStr(firmware_id))

        ' Reads see all three stores I, F and R, while the writes below go to store I only.
        set_stores(PS_STORES_IFR)
        ' PSKEY_BDADDR is saved first so that its first 4 words can be written back after
        ' the test.
        If RunTest(read_ps(PSKEY_BDADDR, saved(0), PS_MAX_DATA, wordCount), TP_PASS, "read_ps") <> 1 Then
            GoTo PsFailed
        End If
        set_stores(PS_STORES_I)
        ' Randomize seeds Rnd from the system timer, so each run writes different words. Rnd
        ' returns values from 0 up to but not including 1, and CUShort rounds to the nearest whole
        ' number, so each word lies from 0 to 256 inclusive. For example, Rnd = 0.999 gives
        ' 255.74, which becomes 256. data(0) to data(3) are zeroed before the read-back.
        Randomize()
        For i = 0 To 3
            data(i) = 0
            written(i) = CUShort(256 * Rnd())
            Log("RndVal(" & CStr(i) & ") = " & CStr(written(i)))
        Next

        ' Writes the 4 random words starting at written(0). This must return TP_PASS before the
        ' read-back below compares them word by word.
        If RunTest(write_ps_verify(PSKEY_BDADDR, written(0), 4), TP_PASS, "write_ps_verify") <> 1 Then
            GoTo PsFailed
        End If
        set_stores(PS_STORES_IFR)
        If RunTest(read_ps(PSKEY_BDADDR, data(0), PS_MAX_DATA, wordCount), TP_PASS, "read_ps") <> 1 Then
            GoTo PsFailed
        End If

        i = 0
        ' This is a post-test loop, so at least entry 0 is compared even when wordCount is 0.
        Do
            ' With wordCount 4 the loop compares data(0) to data(3) against written(0) to
            ' written(3). The first mismatch is logged, counted as a failure, and sends control to
            ' PsFailed.
            Log("Read value(" & CStr(i) & ") = " & CStr(data(i)))
            If data(i) <> written(i) Then
                Log("ERROR: Data mismatch")
                IncrementFailures()
                GoTo PsFailed
            End If
            i += 1
        Loop While i < wordCount
        set_stores(PS_STORES_I)


        ' Writes the first 4 saved words back to PSKEY_BDADDR in store I, replacing the random
        ' words. saved holds what the IFR read returned before the test.
        If RunTest(write_ps(PSKEY_BDADDR, saved(0), 4), TP_PASS, "write_ps") <> 1 Then
            GoTo PsFailed
        End If
        ' After clear_ps, the read of PSKEY_USR0 must return TP_FAIL, showing the key no longer
        ' reads back.
        If RunTest(clear_ps(PSKEY_USR0), TP_PASS, "clear_ps") <> 1 Then
            GoTo PsFailed
        End If

        If RunTest(read_ps(PSKEY_USR0, data(0), PS_MAX_DATA, wordCount), TP_FAIL, "read_ps") <> 1 Then
            GoTo PsFailed
        End If

        data(0) = 1

        ' The write is expected to fail.
        If RunTest(write_ps_verify(PSKEY_AMUX_AIO1, data(0), 1), TP_FAIL, "write_ps_verify") <> 1 Then
            GoTo PsFailed
        End If

        ' A close failure zeroes the result. On success, TestPS keeps the value get_firmware_id
        ' returned as the plan's result.
        If RunTest(close_ps(), TP_PASS, "close_ps") <> 1 Then
            TestPS = 0
        End If
        Exit Function

PsFailed:
        ' A failed step after open_ps closes the store and fails the plan.
        close_ps()
        TestPS = 0
    End Function

#End Region

#Region "Tests - Flash Verification"

    ''' <summary>
    ''' Starts non-blocking programming, then sleeps 500 ms before each progress read until
    ''' GetProgress reports 100 or more, and finally requires GetLastError to equal
    ''' FLASH_ERROR_NONE. It does not close the connection; the caller's Finally does. The xxx
    ''' labels stand for whichever of the fl or flm calls the instance maps to.
    ''' </summary>
    Private Function TestFlashProgramAndWait(ByVal tf As TestFlash_Interface) As Integer
        Dim prg As Integer
        TestFlashProgramAndWait = 0
        If RunTest(tf.ProgramSpawn(), TF_PASS, "xxxProgramSpawn") <> 1 Then
            Exit Function
        End If

        Do
            Threading.Thread.Sleep(500)
            prg = tf.GetProgress()
            Log("Progress = " & prg)
        Loop While prg < 100

        Log("Finished Programming Flash")

        If RunTest(tf.GetLastError(), FLASH_ERROR_NONE, "xxxGetLastError") <> 1 Then
            Exit Function
        End If

        Return 1
    End Function

    ''' <summary>
    ''' For non-uEnergy families the flash type picks the file: 0 gives bc_cyt.xpv, and 1 or 2 give
    ''' two_sectors_random.xuv. Any other type returns "" without calling GetTestFilePath. For
    ''' uEnergy the type is ignored: a Bdk chip with NvmSizeKbits 512 uses
    ''' uEnergyTest\bdk\read1.xuv, and with 1024 it uses uEnergyTest\bdk\flash_all_0_1024_kbits. An
    ''' Unknown chip logs an error, and GetTestFilePath receives an empty relative path.
    ''' </summary>
    Private Function DetermineTestFile(ByVal type As Byte) As String
        Dim filename As String = ""
        If Not chipFamily = ChipFamilies.uEnergy Then
            If type = 0 Then
                filename = GetTestFilePath("bc_cyt.xpv")
            ElseIf type = 1 Or type = 2 Then
                filename = GetTestFilePath("two_sectors_random.xuv")
            End If
        Else
            Dim chipType As UenergyChipType
            Dim relativePath As String
            chipType = GetUenergyChipType()

            relativePath = ""
            If chipType = UenergyChipType.Bdk Then
                If (NvmSizeKbits = 512) Then
                    relativePath = "uEnergyTest\bdk\read1.xuv"
                Else
                    relativePath = "uEnergyTest\bdk\flash_all_0_" & NvmSizeKbits & "_kbits"
                End If
            Else
                Log("ERROR: Can't determine test file for unknown device type")
            End If

            filename = GetTestFilePath(relativePath)
        End If
        Return filename
    End Function

    Public Function TestFlashVerifyStandard() As Integer
        TestFlashVerifyStandard = 0
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashVerifyStandard = TestFlashVerify(0)
        End If
    End Function

    Public Function TestFlashVerifySpiFlash() As Integer
        TestFlashVerifySpiFlash = TestFlashVerify(1)
    End Function

    Public Function TestFlashVerifySpiFlashAltPios() As Integer
        If Not chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            mUseAltSpifPios = True
            TestFlashVerifySpiFlashAltPios = TestFlashVerify(1)
            mUseAltSpifPios = False
        End If
    End Function

    Public Function TestFlashVerifySqifFlash() As Integer
        TestFlashVerifySqifFlash = 0
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashVerifySqifFlash = TestFlashVerify(2)
        End If
    End Function

    ''' <summary>
    ''' Runs the same sequence first through the legacy functions and then through the multi ones.
    ''' Each half erases, loads the test file, expects the verify to fail, programs with
    ''' TestFlashProgramAndWait, and then expects the verify to pass. Both instances are declared
    ''' with concrete types because Verify is not on TestFlash_Interface. A failure in the legacy
    ''' half exits through its Finally before the multi half opens.
    ''' </summary>
    Private Function TestFlashVerify(ByVal type As Byte) As Integer
        TestFlashVerify = 0

        ' single device:

        Dim tf As New TestFlash_Legacy_Interface
        ' Start with a clean sheet
        If RunTest(Open(tf), TF_PASS, "flInit") <> 1 Then
            Exit Function
        End If

        Try
            If RunTest(tf.SetFlashType(type), TF_PASS, "SetFlashType") <> 1 Then
                Exit Function
            End If

            If type = 1 AndAlso mUseAltSpifPios Then
                If RunTest(tf.SetPios(ALT_SPIF_PIO_SCLK, ALT_SPIF_PIO_MISO), TF_PASS, "SetPios") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(tf.FlashErase(), TF_PASS, "flErase") <> 1 Then
                Exit Function
            End If

            If RunTest(tf.ReadProgramFiles(DetermineTestFile(type)), TF_PASS, "flReadProgramFiles") <> 1 Then
                Exit Function
            End If
            ' Legacy flVerify reports the mismatch as FLASH_ERROR_VERIFY_FAILED (2) in its return
            ' value. The multi flmVerifyBlock below returns TF_DEVICE_FAIL instead and leaves
            ' VERIFY_FAILED in the device error.
            If RunTest(tf.Verify(), FLASH_ERROR_VERIFY_FAILED, "flVerify") <> 1 Then
                Exit Function
            End If

            If Not TestFlashProgramAndWait(tf) = 1 Then
                Exit Function
            End If

            If RunTest(tf.Verify(), TF_PASS, "flVerify") <> 1 Then
                Exit Function
            End If

        Finally
            ForceLockableChipReset()
            tf.Close()
        End Try

        ' Multiple devices:

        Dim tfm As New TestFlash_Multi_Interface

        If RunTest(Open(tfm), TF_PASS, "flmInit") <> 1 Then
            Exit Function
        End If

        Try
            If RunTest(tfm.SetFlashType(type), TF_PASS, "SetFlashType") <> 1 Then
                Exit Function
            End If

            If type = 1 AndAlso mUseAltSpifPios Then
                If RunTest(tfm.SetPios(ALT_SPIF_PIO_SCLK, ALT_SPIF_PIO_MISO), TF_PASS, "SetPios") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(tfm.FlashErase(), TF_PASS, "flmErase") <> 1 Then
                Exit Function
            End If

            If RunTest(tfm.ReadProgramFiles(DetermineTestFile(type)), TF_PASS, "flmReadProgramFiles") <> 1 Then
                Exit Function
            End If
            If RunTest(tfm.Verify(), TF_DEVICE_FAIL, "flmVerify") <> 1 Then
                Exit Function
            End If

            ' The device error is read by the device number stored at open, and it must hold the
            ' VERIFY_FAILED reason behind the TF_DEVICE_FAIL above.
            If RunTest(tfm.GetLastError(), FLASH_ERROR_VERIFY_FAILED, "flmGetDeviceError") <> 1 Then
                Exit Function
            End If

            If Not TestFlashProgramAndWait(tfm) = 1 Then
                Exit Function
            End If

            If RunTest(tfm.Verify(), TF_PASS, "flmVerify") <> 1 Then
                Exit Function
            End If
        Finally
            ' Closes the mask from Open(tfm) on every path after a successful open, including the
            ' early exits.
            tfm.Close()
        End Try

        Return 1
    End Function

#End Region

#Region "Tests - Flash Info"

    Public Function TestFlashInfoStandard() As Integer
        TestFlashInfoStandard = 0
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashInfoStandard = TestFlashInfo(0)
        End If
    End Function

    Public Function TestFlashInfoSpiFlash() As Integer
        TestFlashInfoSpiFlash = TestFlashInfo(1)
    End Function

    Public Function TestFlashInfoSpiFlashAltPios() As Integer
        If Not chipFamily = ChipFamilies.uEnergy Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            mUseAltSpifPios = True
            TestFlashInfoSpiFlashAltPios = TestFlashInfo(1)
            mUseAltSpifPios = False
        End If
    End Function

    Public Function TestFlashInfoSqifFlash() As Integer
        TestFlashInfoSqifFlash = 0
        If Not chipFamily = ChipFamilies.BlueCore Then
            Log("ERROR: Chip type not supported for this test plan")
            IncrementFailures()
        Else
            TestFlashInfoSqifFlash = TestFlashInfo(2)
        End If
    End Function

    ''' <summary>
    ''' No Try block: each failure after a successful open calls tf.Close itself before exiting, and
    ''' the reset prompt follows only a full pass. The four output variables are shared by both
    ''' interfaces, so each log shows what the latest call wrote. IDs are logged as eight hex
    ''' digits; for example, a manufacturer ID of 32 prints as 0x00000020.
    ''' </summary>
    Private Function TestFlashInfo(ByVal type As Byte) As Integer
        Dim manId As UInt32
        Dim devId As UInt32
        Dim sectors As UInt16
        Dim sizeMbits As UInt16
        TestFlashInfo = 0

        For Each tf As TestFlash_Interface In Interfaces()

            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then
                Exit Function
            End If

            If RunTest(tf.SetFlashType(type), TF_PASS, "SetFlashType") <> 1 Then
                tf.Close()
                Exit Function
            End If

            If type = 1 AndAlso mUseAltSpifPios Then
                If RunTest(tf.SetPios(ALT_SPIF_PIO_SCLK, ALT_SPIF_PIO_MISO), TF_PASS, "SetPios") <> 1 Then
                    tf.Close()
                    Exit Function
                End If
            End If

            If RunTest(tf.GetFlashInfo(sectors, sizeMbits, manId, devId), TF_PASS, "GetFlashInfo") <> 1 Then
                tf.Close()
                Exit Function
            End If

            Log("Flash sectors = " & sectors.ToString)
            Log("Flash size = " & sizeMbits.ToString & " Mbits")
            Log(String.Format("Flash manufacturer ID = 0x{0:X8}", manId))
            Log(String.Format("Flash device ID = 0x{0:X8}", devId))

            tf.Close()
            ForceLockableChipReset()
        Next

        Return 1
    End Function

#End Region

#Region "Tests - Multiple devices"

    ''' <summary>
    ''' Programs the master and slave devices together through the multi functions. The program
    ''' files are read before either device is opened, since flmReadProgramFiles takes no device.
    ''' The flm calls after the opens use the fixed mask &amp;H3, which covers devices 0 and 1. The
    ''' nested Finally blocks close the slave before the master.
    ''' </summary>
    Function TestFlashDualDevice() As Integer
        TestFlashDualDevice = 0

        Dim mastertf As New TestFlash_Multi_Interface
        Dim slavetf As New TestFlash_Multi_Interface

        If (GetConn(ConnTarget.MASTER).SpiType <> Transports.SpiTypes.USB_SPI) _
            OrElse (GetConn(ConnTarget.SLAVE).SpiType <> Transports.SpiTypes.USB_SPI) Then
            Log("ERROR: Master and Slave SPI types must both be USB")
            IncrementFailures()
            Exit Function
        End If

        If RunTest(mastertf.ReadProgramFiles(DetermineTestFile(0)), TF_PASS, "ReadProgramFiles") <> 1 Then
            Exit Function
        End If

        ' Transport 2 is passed directly. It is the value Open would choose for a non-LPT
        ' connection, and both targets were checked to be USB_SPI above.
        If RunTest(mastertf.Open(2, Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts)), _
                   TF_PASS, "Master flmInit") <> 1 Then
            Exit Function
        End If

        Try
            If RunTest(slavetf.Open(2, Transports.GetSpiPortNumber(GetConn(ConnTarget.SLAVE).spiTransOpts)), _
                       TF_PASS, "Slave flmInit") <> 1 Then
                Exit Function
            End If

            Try
                If chipFamily = ChipFamilies.uEnergy Then
                    If RunTest(flmSetFlashType(&H3, 1), TF_PASS, "flmSetFlashType") <> 1 Then
                        Exit Function
                    End If
                End If

                If RunTest(flmEraseBlock(&H3), TF_PASS, "flmEraseBlock") <> 1 Then
                    Exit Function
                End If

                If RunTest(flmProgramSpawn(&H3, 0, 0, 0), TF_PASS, "flmProgramSpawn") <> 1 Then
                    Exit Function
                End If

                Dim master_prg As Integer
                Dim slave_prg As Integer
                ' Progress is read per device. The loop continues while either device reports less
                ' than 100, so it stops only when both have reached 100.
                Do
                    Threading.Thread.Sleep(500)
                    master_prg = mastertf.GetProgress()
                    slave_prg = slavetf.GetProgress()
                    Log("Master Progress = " & master_prg)
                    Log("Slave Progress = " & slave_prg)
                Loop While master_prg < 100 Or slave_prg < 100

                Log("Finished Programming Flash")

                If RunTest(mastertf.GetLastError(), FLASH_ERROR_NONE, "Master flmGetDeviceError") <> 1 Then
                    Exit Function
                End If

                If RunTest(slavetf.GetLastError(), FLASH_ERROR_NONE, "Slave flmGetDeviceError") <> 1 Then
                    Exit Function
                End If

                LogDownloadTime(mastertf)
                LogDownloadTime(slavetf)

                ' Start the application running
                If RunTest(flmResetAndStart(&H3), TF_PASS, "Master flmResetAndStart") <> 1 Then
                    Exit Function
                End If
            Finally
                slavetf.Close()
            End Try
        Finally
            mastertf.Close()
        End Try

        Return 1
    End Function

    Function Flash16Devices() As Integer
        Return FlashDevices(&HFFFF)
    End Function

    Function GangProgram16Devices() As Integer
        Return GangProgramDevices(&HFFFF)
    End Function

    Function FlashOneDevice() As Integer
        Return FlashDevices(1)
    End Function

    Function GangProgramOneDevice() As Integer
        Return GangProgramDevices(1)
    End Function

    Function Flash4Devices() As Integer
        Return FlashDevices(&HF)
    End Function

    Function GangProgram4Devices() As Integer
        Return GangProgramDevices(&HF)
    End Function
    Private Function GangProgram2DevicesSqif() As Integer
        Return GangProgramDevices(&H3, 2)
    End Function


    ''' <summary>
    ''' Opens one multi instance per set bit of mask, using the bit index as the device number; for
    ''' example, &amp;HF opens devices 0 to 3. If an open fails, entries 0 to i-1 are closed and the
    ''' function returns 0. The mask is then passed unchanged to flmSetFlashType and
    ''' flmProgramBlock, so one call programs every opened device. The Finally closes every device
    ''' whose bit is set.
    ''' </summary>
    Private Function FlashDevices(ByVal mask As UInteger) As Integer
        FlashDevices = 0

        Dim dev(0 To 31) As TestFlash_Multi_Interface
        For i As Integer = 0 To UBound(dev) Step 1
            ' mask And (1 << i) is nonzero exactly when bit i of mask is set, and a nonzero value
            ' converts to True in the If.
            If (mask And (1 << i)) Then
                dev(i) = New TestFlash_Multi_Interface
                If RunTest(dev(i).Open(2, i), _
                           TF_PASS, _
                           "flmOpen " + Format(i, "")) <> 1 Then
                    For j As Integer = 0 To i - 1
                        dev(j).Close()
                    Next
                    Exit Function
                End If
            End If
        Next

        Try

            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(flmSetFlashType(mask, 1), TF_PASS, "flmSetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(flmReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flmReadProgramFiles") <> 1 Then
                Exit Function
            End If

            If RunTest(flmProgramBlock(mask, 0, 0, 0), TF_PASS, "flmProgramBlock " + Format(mask, "")) _
                <> 1 Then
                Exit Function
            End If

            ' Download times are logged per opened device, each read by its own device number.
            For i As Integer = 0 To UBound(dev) Step 1
                If (mask And (1 << i)) Then
                    LogDownloadTime(dev(i))
                End If
            Next

        Finally
            For i As Integer = 0 To UBound(dev) Step 1
                If (mask And (1 << i)) Then
                    dev(i).Close()
                End If
            Next
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Programs the devices in mask through one legacy connection and flGangProgramBlock. A nonzero
    ''' tflType is set as the flash type; with tflType 0, uEnergy still switches to type 1 and other
    ''' families set no type. The file is DetermineTestFile(tflType); for example, the SQIF
    ''' variant's type 2 on a non-uEnergy chip loads two_sectors_random.xuv.
    ''' </summary>
    Private Function GangProgramDevices(ByVal mask As UInt16, ByRef tflType As Byte) As Integer
        GangProgramDevices = 0
        Dim tf As New TestFlash_Legacy_Interface

        If RunTest(Open(tf), TF_PASS, "flInit") <> 1 Then
            Exit Function
        End If

        Try
            If Not tflType = 0 Then
                If RunTest(flSetFlashType(tflType), TF_PASS, "flSetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If tflType = 0 And chipFamily = ChipFamilies.uEnergy Then
                If RunTest(flSetFlashType(1), TF_PASS, "flSetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(flReadProgramFiles(DetermineTestFile(tflType)), TF_PASS, "flReadProgramFiles") <> 1 Then
                Exit Function
            End If

            ' On failure the bit error field is logged before returning 0. The mask appears in the
            ' log label; for example, &HF prints as flGangProgramBlock 15.
            If RunTest(flGangProgramBlock(mask, 0, 0, 1), TF_PASS, "flGangProgramBlock " + Format(mask, "")) <> 1 Then
                Dim err As UShort = flGetBitErrorField()
                Log(String.Format("flGetBitErrorField returned: 0x{0:X4}", err))
                Exit Function
            End If

            LogDownloadTime(New TestFlash_Legacy_Interface)

        Finally
            flClose()
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Defaults the flash type to 0, so only uEnergy gets an explicit SetFlashType (type 1).
    ''' </summary>
    Private Function GangProgramDevices(ByVal mask As UInt16) As Integer
        Return GangProgramDevices(mask, 0)
    End Function

    ''' <summary>
    ''' Opens device 30, which is expected to fail, then checks the bit error
    ''' field and the device error.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_A() As Integer
        Me.Log("TestFlashUnitTest_T1_10_A")
        TestFlashUnitTest_T1_10_A = 0

        ' Connect to a single device.
        Dim res As Integer
        Dim tf As New TestFlash_Multi_Interface
        ' Device 30 must open with TF_DEVICE_FAIL. If it opens with TF_PASS instead, it is closed
        ' before returning 0, so later tests find it released.
        res = tf.Open(2, 30)
        If RunTest(res, TF_DEVICE_FAIL, "flmOpen") <> 1 Then
            If res = TF_PASS Then
                tf.Close()
            End If
            Exit Function
        End If

        ' &H40000000 is 1 << 30, the bit DoFlmOpen places in the mask for device 30, and the check
        ' requires that bit to be set. The device error, read by device number 30, must then equal
        ' &H1001.
        If RunTest(flmGetBitErrorField() And &H40000000, &H40000000, "flmGetBitErrorField") _
            <> 1 Then
            Exit Function
        End If
        If RunTest(tf.GetLastError(), &H1001, "flmGetDeviceError") <> 1 Then
            Exit Function
        End If

        Return 1
    End Function

    ''' <summary>
    ''' Opens devices 0 to 29, then opens and closes devices 30 and 31 twice
    ''' while the others stay open.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_BC() As Integer
        Me.Log("TestFlashUnitTest_T1_10_BC")
        TestFlashUnitTest_T1_10_BC = 0

        ' Devices 0 to 29 are opened first and stay open while 30 and 31 are opened and closed
        ' twice. This exercises the top two mask bits, including &H80000000 for device 31,
        ' alongside all the others. The outer Finally closes 0 to 29 on every path after they have
        ' all opened.
        Dim tf(0 To 29) As TestFlash_Multi_Interface
        Dim tf30 As New TestFlash_Multi_Interface
        Dim tf31 As New TestFlash_Multi_Interface

        For i As Integer = 0 To UBound(tf) Step 1
            tf(i) = New TestFlash_Multi_Interface
            If RunTest(tf(i).Open(2, i), _
                       TF_PASS, _
                       "flmOpen " + Format(i, "")) <> 1 Then
                For j As Integer = 0 To i - 1
                    tf(j).Close()
                Next
                Exit Function
            End If
        Next

        Try
            If RunTest(tf30.Open(2, 30), _
                        TF_PASS, _
                        "flmOpen " + CStr(30)) <> 1 Then
                Exit Function
            End If

            Try
                If RunTest(tf31.Open(2, 31), _
                            TF_PASS, _
                            "flmOpen " + CStr(31)) <> 1 Then
                    Exit Function
                End If

                tf31.Close()
            Finally
                tf30.Close()
            End Try


            If RunTest(tf30.Open(2, 30), _
                        TF_PASS, _
                        "flmOpen " + CStr(30) + " 2") <> 1 Then
                Exit Function
            End If

            Try
                If RunTest(tf31.Open(2, 31), _
                            TF_PASS, _
                            "flmOpen " + CStr(31) + " 2") <> 1 Then
                    Exit Function
                End If

                tf31.Close()
            Finally
                tf30.Close()
            End Try

        Finally

            For i As Integer = 0 To UBound(tf) Step 1
                tf(i).Close()
            Next
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Opens devices 0 to 31, closes them all and opens them all again.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_D() As Integer
        Me.Log("TestFlashUnitTest_T1_10_D")
        TestFlashUnitTest_T1_10_D = 0

        ' All 32 device numbers are opened, closed, and opened again, to check that closing
        ' releases each one for reuse. If an open fails, the entries before it are closed; the
        ' ones after it were never opened.
        Dim tf(0 To 31) As TestFlash_Multi_Interface
        For i As Integer = 0 To UBound(tf) Step 1
            tf(i) = New TestFlash_Multi_Interface
        Next
        ' Open the devices, make sure sanity is restored by closing and re-opening
        ' each.
        For i As Integer = 0 To UBound(tf) Step 1
            If RunTest(tf(i).Open(2, i), _
                        TF_PASS, _
                        "flmOpen " + Format(i, "")) <> 1 Then
                For j As Integer = 0 To i - 1
                    tf(j).Close()
                Next
                Exit Function
            End If
        Next

        For i As Integer = 0 To UBound(tf) Step 1
            tf(i).Close()
        Next

        For i As Integer = 0 To UBound(tf) Step 1
            If RunTest(tf(i).Open(2, i), _
                        TF_PASS, _
                        "flmOpen " + Format(i, "") + " 2") <> 1 Then
                For j As Integer = 0 To i - 1
                    tf(j).Close()
                Next
                Exit Function
            End If
        Next

        For i As Integer = 0 To UBound(tf) Step 1
            tf(i).Close()
        Next

        Return 1
    End Function

    ''' <summary>
    ''' Connects to device 31 - no transports are open on this device.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10_E() As Integer
        ' Opens and closes device 31 alone, which uses the mask 1UI << 31 = &H80000000 in
        ' DoFlmOpen.
        TestFlashUnitTest_T1_10_E = 0

        Dim tf As New TestFlash_Multi_Interface

        If RunTest(tf.Open(2, 31), TF_PASS, "flmOpen 31") <> 1 Then
            Exit Function
        End If
        tf.Close()

        Return 1
    End Function

    ''' <summary>
    ''' Connect to Device 30 - no transports should be open on this device.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_10() As Integer
        TestFlashUnitTest_T1_10 = 0

        ' Only part A runs here. Parts BC, D and E are run by TestFlashUnitTest_T1_10_Special.
        If TestFlashUnitTest_T1_10_A() <> 1 Then
            Exit Function
        End If
        TestFlashUnitTest_T1_10 = 1
    End Function

    Public Function TestFlashUnitTest_T1_10_Special() As Integer
        ' Runs BC, then D, then E, each only if the previous one returned 1. The reminder below is
        ' logged on every path, including failures.
        TestFlashUnitTest_T1_10_Special = TestFlashUnitTest_T1_10_BC()
        If TestFlashUnitTest_T1_10_Special = 1 Then
            TestFlashUnitTest_T1_10_Special = TestFlashUnitTest_T1_10_D()
        End If

        If TestFlashUnitTest_T1_10_Special = 1 Then
            TestFlashUnitTest_T1_10_Special = TestFlashUnitTest_T1_10_E()
        End If

        Me.Log("IMPORTANT: babelmap.txt used for this test should now be renamed or " + _
               "deleted to avoid problems with other tests or subsequent use of " + _
               "applications using SPI transports.")
    End Function

    ''' <summary>
    ''' Open and close devices repeatedly from two threads over one long test interval.
    ''' Requires two transports.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_20() As Integer
        Me.Log("TestFlashUnitTest_T1_20")
        TestFlashUnitTest_T1_20 = 0

        ' Two workers each open and close their own device (the master and slave port numbers) for
        ' 120 seconds without programming. result starts at TF_FAIL, so a worker that never sets
        ' it counts as failed. Join waits for both workers before their results are checked.
        Dim t1 As New TestFlashUnitTest_T1_20and70_thread
        Dim t2 As New TestFlashUnitTest_T1_20and70_thread
        Dim th1 As New System.Threading.Thread(AddressOf t1.ThreadProc)
        Dim th2 As New System.Threading.Thread(AddressOf t2.ThreadProc)

        t1.device = Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts)
        t2.device = Transports.GetSpiPortNumber(GetConn(ConnTarget.SLAVE).spiTransOpts)
        t1.result = TF_FAIL
        t2.result = TF_FAIL
        t1.duration = 120
        t2.duration = 120
        t1.program = False
        t2.program = False

        th1.Start()
        th2.Start()

        th1.Join()
        th2.Join()

        If RunTest(t1.result, TF_PASS, "Thread 1 result") <> 1 Then
            Exit Function
        End If

        If RunTest(t2.result, TF_PASS, "Thread 2 result") <> 1 Then
            Exit Function
        End If

        Return 1

    End Function

    ''' <summary>
    ''' Erase the flash, then close the device while a background thread is
    ''' programming it.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_30_A() As Integer
        TestFlashUnitTest_T1_30_A = 0
        Log("TestFlashUnitTest_T1_30_A")
        ' The worker owns its own TestFlash_Multi_Interface. This method opens and erases it
        ' before starting a thread that calls ProgramBlock on it. After 100 ms, complete must
        ' still be -1. The device is then closed from this thread, and after another 100 ms
        ' complete must be 0 with a result of TF_PASS. The Finally joins the worker and closes
        ' again.
        Dim t As New TestFlashUnitTest_T1_30_A_thread

        ' load files
        If RunTest(t.tf.ReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flmReadProgramFiles") <> 1 Then
            Exit Function
        End If

        If RunTest(t.tf.Open(2, Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts)), _
                   TF_PASS, _
                   "flmOpen") <> 1 Then
            Exit Function
        End If

        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(t.tf.SetFlashType(1), TF_PASS, "SetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(t.tf.FlashErase(), TF_PASS, "flmEraseBlock") <> 1 Then
                Exit Function
            End If

            Dim th1 As New System.Threading.Thread(AddressOf t.ThreadFunc)
            th1.Start()
            Try
                System.Threading.Thread.Sleep(100)
                ' -1 here means the worker's ProgramBlock had not returned when the sleep ended.
                If RunTest(t.complete, -1, "Thread not complete before close") <> 1 Then
                    Exit Function
                End If

                t.tf.Close()
                System.Threading.Thread.Sleep(100)

                If RunTest(t.complete, 0, "Thread complete after close") <> 1 Then
                    Exit Function
                End If

                If RunTest(t.result, TF_PASS, "Thread result") <> 1 Then
                    Exit Function
                End If
            Finally
                th1.Join()
            End Try
        Finally
            t.tf.Close()
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Worker for T1_30_A. complete starts at -1 and is set to 0 only after ProgramBlock returns,
    ''' so the main thread can tell whether the call is still in progress. result is written before
    ''' complete.
    ''' </summary>
    Public Class TestFlashUnitTest_T1_30_A_thread
        Public tf As New TestFlash_Multi_Interface
        Public complete As Integer = -1
        Public result As Integer
        Public Sub ThreadFunc()
            result = tf.ProgramBlock()
            complete = 0
        End Sub
    End Class

    ''' <summary>
    ''' Program and Erase the flash from another lib call, program and check that 
    ''' another lib call fails while flash is spawning, lib call failure at any time 
    ''' during that operation. Requires flash, quick open use.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_30_B() As Integer
        ' Spawns programming and closes the device while it runs. If progress is already 100 after
        ' 100 ms, the test returns 0. After the close, FlashErase on the closed instance must
        ' return TF_FAIL and the last error must be &H1003. After reopening, verify must return
        ' TF_DEVICE_FAIL with FLASH_ERROR_VERIFY_FAILED, showing the flash does not match the
        ' loaded image.
        TestFlashUnitTest_T1_30_B = 0

        Dim tf As New TestFlash_Multi_Interface

        Me.Log("TestFlashUnitTest_T1_30_B")

        If RunTest(tf.Open(2, Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts)), _
                    TF_PASS, _
                    "flmOpen") <> 1 Then
            Exit Function
        End If

        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(tf.SetFlashType(1), TF_PASS, "SetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(tf.ReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flmReadProgramFiles") <> 1 Then
                Exit Function
            End If

            If RunTest(tf.FlashErase(), TF_PASS, "flmEraseBlock") <> 1 Then
                Exit Function
            End If

            If RunTest(tf.ProgramSpawn(), TF_PASS, "flmProgramSpawn") <> 1 Then
                Exit Function
            End If

            Threading.Thread.Sleep(100)
            If tf.GetProgress() = 100 Then
                Exit Function
            End If
        Finally
            tf.Close()
        End Try

        If RunTest(tf.FlashErase(), TF_FAIL, "flmVerifyBlock") <> 1 Then
            Exit Function
        End If

        If RunTest(flmGetLastError(), &H1003, "flmGetLastError") <> 1 Then
            Exit Function
        End If

        If RunTest(tf.Open(2, Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts)), _
                    TF_PASS, _
                    "flmOpen") <> 1 Then
            Exit Function
        End If

        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(tf.SetFlashType(1), TF_PASS, "SetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(tf.Verify(), TF_DEVICE_FAIL, "flmVerifyBlock") <> 1 Then
                Exit Function
            End If

            If RunTest(tf.GetLastError(), FLASH_ERROR_VERIFY_FAILED, "flmGetDeviceError") <> 1 Then
                Exit Function
            End If
        Finally
            tf.Close()
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Program and Erase the flash from another lib call, program and check that 
    ''' another lib erase fails while flash is spawning, lib call failure at any time 
    ''' during that operation. Requires flash, quick open use.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_30_C() As Integer
        ' Opens the master and slave devices and erases the master while the slave is also open.
        ' It then closes the slave and erases the master again with only that device open. The
        ' nested Finally blocks close the slave before the master.
        TestFlashUnitTest_T1_30_C = 0

        Dim tf As New TestFlash_Multi_Interface
        Dim tf2 As New TestFlash_Multi_Interface

        Me.Log("TestFlashUnitTest_T1_30_C")

        If RunTest(tf.Open(2, Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts)), _
                    TF_PASS, _
                    "flmOpen 1") <> 1 Then
            Exit Function
        End If

        Try
            If RunTest(tf2.Open(2, Transports.GetSpiPortNumber(GetConn(ConnTarget.SLAVE).spiTransOpts)), _
                        TF_PASS, _
                        "flmOpen 2") <> 1 Then
                Exit Function
            End If

            Try
                If chipFamily = ChipFamilies.uEnergy Then
                    If RunTest(tf.SetFlashType(1), TF_PASS, "SetFlashType") <> 1 Then
                        Exit Function
                    End If
                End If

                If RunTest(tf.FlashErase(), TF_PASS, "flmEraseBlock") <> 1 Then
                    Exit Function
                End If
            Finally
                tf2.Close()
            End Try

            If RunTest(tf.FlashErase(), TF_PASS, "flmEraseBlock") <> 1 Then
                Exit Function
            End If
        Finally
            tf.Close()
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Program and Erase the flash 
    ''' </summary>
    Public Function TestFlashUnitTest_T1_30() As Integer
        ' Runs A, B and C in order and stops at the first one that does not return 1.
        TestFlashUnitTest_T1_30 = 0
        If TestFlashUnitTest_T1_30_A() <> 1 Then
            Exit Function
        End If

        If TestFlashUnitTest_T1_30_B() <> 1 Then
            Exit Function
        End If

        If TestFlashUnitTest_T1_30_C() <> 1 Then
            Exit Function
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Erase and Program the flash device with pulled programmer power
    ''' </summary>
    Public Function TestFlashUnitTest_T1_60() As Integer
        TestFlashUnitTest_T1_60 = 0

        ' Open transport and erase
        Me.Log("TestFlashUnitTest_T1_60")
        Dim tf As New TestFlash_Multi_Interface


        ' Run flmProgramBlock() on a device that is not open, and check the last error

        If RunTest(flmProgramBlock(1, 0, 0, 0), TF_FAIL, "flmProgramBlock") <> 1 Then
            Exit Function
        End If
        ' &H1003 is also the last error T1_30_B expects after a call on a closed instance.
        If RunTest(flmGetLastError(), &H1003, "flmGetLastError") <> 1 Then
            Exit Function
        End If

        If RunTest(tf.Open(2, Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts)), _
                    TF_PASS, _
                    "flmOpen") <> 1 Then
            Exit Function
        End If

        Try

            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(tf.SetFlashType(1), TF_PASS, "SetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(tf.FlashErase(), TF_PASS, "flmEraseBlock") <> 1 Then Exit Function

            If RunTest(tf.ReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flmReadProgramFiles") <> 1 Then
                Exit Function
            End If


            ' partial program

            Dim tfthread As New TestFlashUnitTest_T1_60_B_thread
            ' The worker shares this tf, so its background ProgramBlock and the one on this thread
            ' target the same mask. After 100 ms the worker must still be running. The foreground
            ' ProgramBlock must then pass, and once it returns the worker must have completed with
            ' TF_PASS as well.
            tfthread.tf = tf
            Dim th1 As New System.Threading.Thread(AddressOf tfthread.ThreadFunc)
            th1.Start()
            Try
                Threading.Thread.Sleep(100)

                If RunTest(tfthread.complete, -1, "Background thread not complete") _
                    <> 1 Then
                    Exit Function
                End If

                If RunTest(tf.ProgramBlock(), TF_PASS, "flmProgramBlock") _
                    <> 1 Then
                    Exit Function
                End If

                If RunTest(tfthread.complete, 0, "Background thread complete") _
                    <> 1 Then
                    Exit Function
                End If

                If RunTest(tfthread.result, TF_PASS, "Background thread result") <> 1 Then
                    Exit Function
                End If
            Finally
                th1.Join()
            End Try

            ' Test failure conditions while flash spawning

            If RunTest(tf.FlashErase(), TF_PASS, "flmEraseBlock") <> 1 Then Exit Function

            ' While a spawn is in progress, a ProgramBlock on the same device must return TF_FAIL
            ' with last error &H1004. The Finally then waits in 100 ms steps for progress to reach
            ' 100, so the device is idle before the bit error field is checked.
            If RunTest(tf.ProgramSpawn(), TF_PASS, "flmProgramSpawn") <> 1 Then Exit Function

            Try

                If RunTest(tf.ProgramBlock(), TF_FAIL, "flmProgramBlock") _
                    <> 1 Then
                    Exit Function
                End If

                ' calling a function on the same library is ok here
                If RunTest(flmGetLastError(), &H1004, "flmGetLastError") _
                    <> 1 Then
                    Exit Function
                End If
            Finally

                While (tf.GetProgress() < 100)
                    Threading.Thread.Sleep(100)
                End While

            End Try

            ' Only bit 0 is tested, the bit DoFlmOpen uses for device 0, and it must be clear.
            If RunTest(tf.GetBitErrorField() And 1, 0, "flmGetBitErrorField") <> 1 Then
                Exit Function
            End If

        Finally
            tf.Close()
        End Try
        ' Run end to end
        ' Open transport and Test robustness against wiggling power
        ' with a reprogramming occuring:
        If RunTest(flmOpen(3, _
                       26, _
                       2), _
                    TF_PASS, _
                    "flmOpen") <> 1 Then
            Exit Function
        End If


        ' flmOpen(3, 26, 2) opens devices 0 and 1 together under mask 3, with the same 26 and
        ' transport 2 that DoFlmOpen passes. The image is programmed and erased once, then
        ' programmed again with the slave unpowered, which must give TF_DEVICE_FAIL.
        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(flmSetFlashType(3, _
                                           1), _
                           TF_PASS, _
                           "flmSetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(flmReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flmReadProgramFiles") <> 1 Then
                Exit Function
            End If

            If RunTest(flmProgramBlock(3, 0, 0, 0), _
                        TF_PASS, _
                        "flmProgramBlock") <> 1 Then
                Exit Function
            End If

            If RunTest(flmEraseBlock(3), _
                        TF_PASS, _
                        "flmEraseBlock") <> 1 Then
                Exit Function
            End If

            MsgBox("Unplug the power on the Slave device.")
            Try
                If RunTest(flmProgramBlock(3, 0, 0, 0), _
                            TF_DEVICE_FAIL, _
                            "flmProgramBlock") <> 1 Then
                    Exit Function
                End If
            Finally
                MsgBox("Plug the power back in on the Slave device")
            End Try

            ' Masking with 3 keeps bits 0 and 1. The expected 2 means bit 1 (device 1) is set and
            ' bit 0 (device 0) is clear, so a field of &H0002 passes and &H0003 does not.
            ' flmGetDeviceError(1) must then report FLASH_ERROR_XAP_ERROR for device 1.
            If RunTest(flmGetBitErrorField() And 3, _
                       2, _
                       "flmGetBitErrorField") <> 1 Then
                Exit Function
            End If

            If RunTest(flmGetDeviceError(1), FLASH_ERROR_XAP_ERROR, "flmGetDeviceError") <> 1 Then
                Exit Function
            End If

        Finally
            ' flmClose(3) releases both devices opened with mask 3 on every path after that open.
            flmClose(3)
        End Try


        Return 1
    End Function

    ''' <summary>
    ''' Same complete/result protocol as the T1_30_A worker. Here tf is assigned by the caller, so
    ''' the worker can share an instance that is already open.
    ''' </summary>
    Public Class TestFlashUnitTest_T1_60_B_thread
        Public tf As TestFlash_Interface
        Public complete As Integer = -1
        Public result As Integer
        Public Sub ThreadFunc()
            result = tf.ProgramBlock()
            complete = 0
        End Sub
    End Class

    ''' <summary>
    ''' Like T1_20 but runs for 100 seconds with program set to True, so each worker repeatedly
    ''' opens, erases, blocks on ProgramBlock, and closes. The files are loaded once up front, since
    ''' flmReadProgramFiles takes no device.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_70() As Integer
        TestFlashUnitTest_T1_70 = 0
        Log("TestFlashUnitTest_T1_70")

        ' Load files
        If RunTest(flmReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flmReadProgramFiles") <> 1 Then
            Exit Function
        End If

        Dim t1 As New TestFlashUnitTest_T1_20and70_thread
        Dim t2 As New TestFlashUnitTest_T1_20and70_thread
        Dim th1 As New System.Threading.Thread(AddressOf t1.ThreadProc)
        Dim th2 As New System.Threading.Thread(AddressOf t2.ThreadProc)

        t1.device = Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts)
        t2.device = Transports.GetSpiPortNumber(GetConn(ConnTarget.SLAVE).spiTransOpts)
        t1.result = TF_FAIL
        t2.result = TF_FAIL
        t1.duration = 100
        t2.duration = 100
        t1.program = True
        t2.program = True

        th1.Start()
        th2.Start()

        th1.Join()
        th2.Join()

        If RunTest(t1.result, TF_PASS, "Thread 1 result") <> 1 Then
            Exit Function
        End If

        If RunTest(t2.result, TF_PASS, "Thread 2 result") <> 1 Then
            Exit Function
        End If

        Return 1

    End Function

    Public Class TestFlashUnitTest_T1_20and70_thread
        Public device As Integer ' device number
        Public result As Integer ' current test result
        Public program As Boolean ' true if programming is to be carried out
        Public duration As Integer ' duration in seconds

        ''' <summary>
        ''' Repeats until duration seconds have passed since start, counted in whole seconds by
        ''' DateDiff. A failed open counts an error and skips the Try, so nothing is closed. Once
        ''' open, Continue Do inside the Try still runs the Finally, so each iteration closes what
        ''' it opened. The worker passes only with at least one pass and no errors; for example, 40
        ''' passes and 1 error gives TF_FAIL.
        ''' </summary>
        Public Sub ThreadProc()
            Dim start As DateTime = Now
            Dim errors As Integer
            Dim passes As Integer

            Dim tf As New TestFlash_Multi_Interface

            Do While DateDiff(DateInterval.Second, start, Now) < duration

                If tf.Open(2, device) <> TF_PASS Then
                    errors = errors + 1
                    Continue Do
                End If
                Try
                    If program = False Then
                        passes = passes + 1
                        Continue Do
                    Else
                        If tf.FlashErase() <> TF_PASS Then
                            errors = errors + 1
                            Continue Do
                        End If
                        If tf.ProgramBlock() = TF_PASS Then
                            passes = passes + 1
                            Continue Do
                        End If
                        errors = errors + 1
                        Continue Do
                    End If
                Finally
                    tf.Close()
                End Try
            Loop

            If passes > 0 And errors = 0 Then
                result = TF_PASS
            Else
                result = TF_FAIL
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Erase the flash, then verify from one thread while another thread programs
    ''' with the device power pulled.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_80() As Integer
        TestFlashUnitTest_T1_80 = 0
        Log("TestFlashUnitTest_T1_80")

        If RunTest(flmReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flmReadProgramFiles") <> 1 Then
            Exit Function
        End If

        If RunTest(flmOpen(1, 26, 2), TF_PASS, "flmOpen") <> 1 Then
            Exit Function
        End If
        Try
            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(flmSetFlashType(1, 1), TF_PASS, "flmSetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(flmEraseBlock(1), TF_PASS, "flmEraseBlock") <> 1 Then
                Exit Function
            End If

            ' th1 runs flmVerifyBlock on mask 1, and th2 is started only after that call has
            ' returned (step1_done). th2 then prompts for power removal and runs flmProgramBlock.
            ' Each worker waits for step2 before reading flmGetDeviceError(0), and step2 is
            ' released one worker at a time, with a Join after each.
            Dim t1 As New TestFlashUnitTest_T1_80_thread_1
            Dim t2 As New TestFlashUnitTest_T1_80_thread_2
            Dim th1 As New System.Threading.Thread(AddressOf t1.ThreadFunc)
            Dim th2 As New System.Threading.Thread(AddressOf t2.ThreadFunc)

            th1.Start()
            While Not t1.step1_done ' wait for the thread to start and open the port.
                Threading.Thread.Sleep(100)
            End While

            th2.Start()
            While Not t2.step1_done ' wait for the thread to start and try to open the port
                Threading.Thread.Sleep(100)
            End While

            t1.step2 = True
            th1.Join()

            t2.step2 = True
            th2.Join()

            Dim passfail As Integer
            ' Both results are Boolean, so And is a logical and: only True and True gives TF_PASS.
            If t1.result And t2.result Then
                passfail = TF_PASS
            Else
                passfail = TF_FAIL
            End If

            If RunTest(passfail, TF_PASS, "Thread results") <> 1 Then
                Exit Function
            End If
        Finally
            flmClose(1)
        End Try

        Return 1
    End Function

    Public Class TestFlashUnitTest_T1_80_thread_1
        Public step1_done As Boolean = False
        Public step2 As Boolean = False
        Public result As Boolean = False
        ''' <summary>
        ''' result stays False unless the verify returned TF_DEVICE_FAIL and device 0's error is
        ''' FLASH_ERROR_XAP_ERROR. Any other return skips the wait for step2 and ends the thread.
        ''' </summary>
        Public Sub ThreadFunc()
            Dim res As Integer
            res = flmVerifyBlock(1, 0)
            step1_done = True
            If res = TF_DEVICE_FAIL Then
                While Not step2
                    Threading.Thread.Sleep(100)
                End While
                If (flmGetDeviceError(0) = FLASH_ERROR_XAP_ERROR) Then
                    result = True
                End If
            End If
        End Sub
    End Class

    Public Class TestFlashUnitTest_T1_80_thread_2
        Public step1_done As Boolean = False
        Public step2 As Boolean = False
        Public result As Boolean = False
        Public Sub ThreadFunc()
            Dim res As Integer
            ' The modal prompts bracket the program call. The call starts only after the first box
            ' is dismissed, and the Finally shows the second box even if the call throws.
            MsgBox("Unplug the power on the Master device")
            Try
                res = flmProgramBlock(1, 0, 0, 0)
            Finally
                MsgBox("Plug in the power on the Master device")
            End Try
            step1_done = True
            If res = TF_DEVICE_FAIL Then
                While Not step2
                    Threading.Thread.Sleep(100)
                End While
                If (flmGetDeviceError(0) = FLASH_ERROR_XAP_ERROR) Then
                    result = True
                End If
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Erase the flash and start a background program, then check that opening
    ''' and programming from two other threads fail while it runs.
    ''' </summary>
    Public Function TestFlashUnitTest_T1_90() As Integer
        ' Opens device 0 (mask 1), erases it, and spawns a program. Two other threads then check
        ' that, while the spawn runs, a second flmOpen on the same mask fails with last error
        ' &H1002 and a ProgramBlock fails with &H1004. The Finally waits for device 0's progress
        ' to reach 100 whatever happened, so the bit-0 check and flmClose(1) run once programming
        ' has finished.
        TestFlashUnitTest_T1_90 = 0
        Log("TestFlashUnitTest_T1_90")

        If RunTest(flmReadProgramFiles(DetermineTestFile(0)), TF_PASS, "flmReadProgramFiles") <> 1 Then
            Exit Function
        End If

        If RunTest(flmOpen(1, 26, 2), TF_PASS, "flmOpen") <> 1 Then
            Exit Function
        End If
        Try

            If chipFamily = ChipFamilies.uEnergy Then
                If RunTest(flmSetFlashType(1, 1), TF_PASS, "flmSetFlashType") <> 1 Then
                    Exit Function
                End If
            End If

            If RunTest(flmEraseBlock(1), TF_PASS, "flmEraseBlock") <> 1 Then
                Exit Function
            End If
            'Program Spawn
            If RunTest(flmProgramSpawn(1, 0, 0, 0), TF_PASS, "flmProgramSpawn") <> 1 Then
                Exit Function
            End If
            Try

                Dim t1 As New TestFlashUnitTest_T1_90_thread_1
                Dim t2 As New TestFlashUnitTest_T1_90_thread_2
                Dim th1 As New System.Threading.Thread(AddressOf t1.ThreadFunc)
                Dim th2 As New System.Threading.Thread(AddressOf t2.ThreadFunc)

                th1.Start()
                While Not t1.step1_done ' wait for the thread to start and open the port.
                    Threading.Thread.Sleep(100)
                End While

                th2.Start()
                While Not t2.step1_done ' wait for the thread to start and try to open the port
                    Threading.Thread.Sleep(100)
                End While

                t1.step2 = True
                th1.Join()

                t2.step2 = True
                th2.Join()

                Dim result As Integer
                If t1.result And t2.result Then
                    result = TF_PASS
                Else
                    result = TF_FAIL
                End If

                If RunTest(result, TF_PASS, "Thread results") <> 1 Then
                    Exit Function
                End If
            Finally
                Log("Waiting for background program to finish...")
                While flmGetDeviceProgress(0) < 100
                    Threading.Thread.Sleep(100)
                End While
            End Try
            If RunTest(flmGetBitErrorField() And 1, 0, "flmGetBitErrorField") <> 1 Then
                Exit Function
            End If
        Finally
            flmClose(1)
        End Try
        Return 1
    End Function

    Public Class TestFlashUnitTest_T1_90_thread_1
        Public step1_done As Boolean = False
        Public step2 As Boolean = False
        Public result As Boolean = False
        Public Sub ThreadFunc()
            Dim res As Integer
            res = flmOpen(1, 26, 2)
            step1_done = True
            ' result is True only for a TF_FAIL return followed, after step2, by a last error of
            ' &H1002.
            If res = TF_FAIL Then
                While Not step2
                    Threading.Thread.Sleep(100)
                End While
                If (flmGetLastError() = &H1002) Then
                    result = True
                End If
            End If
        End Sub
    End Class

    Public Class TestFlashUnitTest_T1_90_thread_2
        Public step1_done As Boolean = False
        Public step2 As Boolean = False
        Public result As Boolean = False
        Public Sub ThreadFunc()
            Dim res As Integer
            res = flmProgramBlock(1, 0, 0, 0)
            step1_done = True
            ' result is True only for a TF_FAIL return followed, after step2, by a last error of
            ' &H1004.
            If res = TF_FAIL Then
                While Not step2
                    Threading.Thread.Sleep(100)
                End While
                If (flmGetLastError() = &H1004) Then
                    result = True
                End If
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Main test entry point. Runs the individual unit tests in sequence.
    ''' </summary>
    Public Function TestFlashUnitTest() As Integer
        ' Both connections must be USB_SPI because the parts open devices with transport 2 and use
        ' the slave port as a second device. The parts run in the order T1_10, T1_20, T1_30,
        ' T1_60, T1_70, T1_80, T1_90, and the first one that does not return 1 ends the plan with
        ' 0.
        TestFlashUnitTest = 0
        If (GetConn(ConnTarget.MASTER).SpiType <> Transports.SpiTypes.USB_SPI) OrElse (GetConn(ConnTarget.SLAVE).SpiType <> Transports.SpiTypes.USB_SPI) Then
            Log("ERROR: Master and Slave SPI types must both be USB")
            IncrementFailures()
            Exit Function
        End If

        If TestFlashUnitTest_T1_10() <> 1 Then
            Exit Function
        End If

        If TestFlashUnitTest_T1_20() <> 1 Then
            Exit Function
        End If

        If TestFlashUnitTest_T1_30() <> 1 Then
            Exit Function
        End If

        If TestFlashUnitTest_T1_60() <> 1 Then
            Exit Function
        End If

        If TestFlashUnitTest_T1_70() <> 1 Then
            Exit Function
        End If

        If TestFlashUnitTest_T1_80() <> 1 Then
            Exit Function
        End If

        If TestFlashUnitTest_T1_90() <> 1 Then
            Exit Function
        End If

        TestFlashUnitTest = 1
    End Function

    ''' <summary>
    ''' Test locking functions of flash tool.
    ''' </summary>
    Public Function TestFlashSpiUnlockSqifUnitTest() As Integer
        ' Runs the key checks once per interface. A wrong key must fail with TF_FAIL from the
        ' legacy API but TF_DEVICE_FAIL from the multi API. A Nothing key or a key of invalid
        ' format must give TF_FAIL from both. After that, Open with SPIUnlockKey must pass, and
        ' after Close a second Open must pass too.
        Dim wrongKeyResult As Integer
        TestFlashSpiUnlockSqifUnitTest = 0
        For Each tf As TestFlash_Interface In Interfaces()
            ' TypeOf selects the expected wrong-key code for the instance Interfaces() produced,
            ' legacy first and then multi.
            If TypeOf (tf) Is TestFlash_Legacy_Interface Then
                wrongKeyResult = TF_FAIL
            Else
                wrongKeyResult = TF_DEVICE_FAIL
            End If
            'this should fail as no key is supplied but SPI needs it
            If RunTest(OpenOverrideKey(tf, Nothing), TF_FAIL, "Init") <> 1 Then
                Exit Function
            End If
            'test with wrong key
            If RunTest(OpenOverrideKey(tf, INVALID_FORMAT_UNLOCK_KEY), TF_FAIL, "Init") <> 1 Then
                Exit Function
            End If
            'this should fail as wrong key supplied but SPI needs it
            If RunTest(OpenOverrideKey(tf, WRONG_UNLOCK_KEY), wrongKeyResult, "Init") <> 1 Then
                Exit Function
            End If
            'this should set the key
            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then
                Exit Function
            End If
            tf.Close() 'close the connection after setting the key
            'this should pass as the key was already supplied with the last connection
            If RunTest(Open(tf), TF_PASS, "Init") <> 1 Then
                Exit Function
            End If


            ' Each pass ends with a close and the reset prompt before the next interface is tried.
            tf.Close()
            ForceLockableChipReset()
        Next
        Return 1
    End Function

    ''' <summary>
    ''' With / on integers Visual Basic produces a Double, so the value is divided by 1000 without
    ''' truncation; for example, 12345 is logged as "Download time = 12.345 seconds". CStr formats
    ''' the number with the current culture's decimal separator.
    ''' </summary>
    Private Sub LogDownloadTime(ByVal tf As TestFlash_Interface)
        Dim dtime As UInteger = tf.GetDownloadTime()
        Log("Download time = " + CStr(dtime / 1000) + " seconds")
    End Sub

    ''' <summary>
    ''' Always True for this test set.
    ''' </summary>
    Public Overrides ReadOnly Property SupportsSPIUnlocking() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

End Class
