' Exercises the uEnergyTest NVM read/write API on EEPROM and SPI-flash of an attached device and
' reports PASS or FAIL per test plan. Each step hands a uEnergyTest call and the return code it
' expects to RunTest, and later steps run only while the running Result is still PASS, so the
' first mismatch skips the remaining checks while uetClose still runs at the end. The TestPlan_
' functions choose an NVM type and call either TestNvmCustomReadWrite, which works through the CS
' cache and the custom NVM area, or TestNvmReadWrite, which uses direct word addresses and passes
' its pattern checks to NvmReadWriteTests. SPI-flash file tests first burn an image through
' TestFlash in BurnFlash, then load the same image into the cache, so the cache and the chip agree
' before any custom read or write. ParallelNvmBurn reads the chip ID over port 0, then runs one
' NvmBurner thread per USB SPI port and polls until all of them finish.
Imports System.Math
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Friend Class Test_uEnergyTest
    Inherits Test

    ''' <summary>
    ''' CS cache key whose first word gives the custom NVM area size in words;
    ''' TestNvmCustomReadWrite uses it to size its buffers and to build the one-past-the-end
    ''' request.
    ''' </summary>
    Const CUST_NVM_SIZE_KEY_NAME As String = "nvm_size"

    ''' <summary>
    ''' Runs the custom-area sequence for one NVM type on a fresh handle: bad type, empty cache,
    ''' load cache from chip, size bound, then full-area 0xFFFF, zero and offset random passes; the
    ''' order matters because the offset pass relies on the zero pass having cleared the words it
    ''' does not write.
    ''' </summary>
    Private Function TestNvmCustomReadWrite(ByVal nvmType As Byte) As Integer
        ' Keeps its initial 0 if the open fails, otherwise takes the test outcome, and is forced
        ' to FAIL if uetClose fails.
        Dim rv As Integer = 0
        Dim devHandle As IntPtr
        Dim Result As Integer
        Dim ii As Integer
        Dim writeBuff() As UShort
        Dim readBuff() As UShort

        ' If the open fails, the function returns rv's initial 0 without running any step;
        ' OpenWithCloseOnFailure is expected to release the handle itself on that path.
        If OpenWithCloseOnFailure(ConnTarget.MASTER, devHandle, Nothing) <> PASS Then
            Return rv
        End If

        'Resize for first test, just so it contains at least a sub addr and one data word
        ReDim writeBuff(31)
        ReDim readBuff(31)

        'Test with invalid NVM type
        Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomWrite(devHandle, &HFF, 0, writeBuff(0), writeBuff.Length), -10, "uetNvmCustomWrite (invalid type)")
        If Result = PASS Then
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomRead(devHandle, &HFF, 0, readBuff(0), readBuff.Length), -10, "uetNvmCustomRead (invalid type)")
        End If

        'Test with empty cache
        If Result = PASS Then
            ' Nothing has been loaded into the CS cache yet, so custom write and read must both be
            ' refused with -6.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomWrite(devHandle, nvmType, 0, writeBuff(0), writeBuff.Length), -6, "uetNvmCustomWrite (empty CS cache)")
        End If

        If Result = PASS Then
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomRead(devHandle, nvmType, 0, readBuff(0), readBuff.Length), -6, "uetNvmCustomRead (empty CS cache)")
        End If

        'Cache/read custom NVM data from chip
        If Result = PASS Then
            ' Loads the cache from the chip for this NVM type; the nvm_size lookup and every later
            ' custom read or write depend on this cache being filled.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetCsCacheReadFromChip(devHandle, nvmType, 1), uEnergyTest.UET_SUCCESS, "uetCsCacheReadFromChip")
        End If

        'Get NVM size (in words) from CS key
        Dim custTestSize(2) As UShort 'CS assumes a buffer of size = length of key name (which is 4) + 2... so use a generous buffer
        Dim custTestSizeReadLen As UShort = 1
        Dim testLen As UShort = 0

        If Result = PASS Then
            ' custTestSize is declared with three elements (indices 0 to 2) although only one word
            ' is asked for, leaving room for whatever the cache call writes into it.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetCsCacheReadItem(devHandle, CUST_NVM_SIZE_KEY_NAME, custTestSize, custTestSizeReadLen), uEnergyTest.UET_SUCCESS, "uetCsCacheReadItem (NVM size)")

            If Result = PASS Then
                ' The first word of the key is taken as the custom area length in words and
                ' becomes the buffer length for the remaining passes.
                testLen = custTestSize(0)

                'Try to write too much data
                Dim tooBigVal As UShort = testLen + 1
                ' Requests one word more than the area holds, e.g. nvm_size 32 gives a 33-word
                ' request, which must be rejected with -10 for both write and read.
                Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomWrite(devHandle, nvmType, 0, writeBuff(0), tooBigVal), -10, "uetNvmCustomWrite (too big)")

                If Result = PASS Then
                    Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomRead(devHandle, nvmType, 0, readBuff(0), tooBigVal), -10, "uetNvmCustomRead (too big)")
                End If
            End If
        End If

        If Result = PASS Then
            ' Buffers are resized to exactly the reported area size only when all earlier steps
            ' passed; otherwise they keep 32 words and the later steps are skipped anyway.
            Array.Resize(writeBuff, testLen)
            Array.Resize(readBuff, writeBuff.Length)
        End If

        'Test writing all 0xFFFF words
        For ii = 0 To writeBuff.Length - 1
            writeBuff(ii) = &HFFFF
        Next

        If Result = PASS Then
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomWrite(devHandle, nvmType, 0, writeBuff(0), writeBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomWrite (0xFFFF)")
        End If
        If Result = PASS Then
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomRead(devHandle, nvmType, 0, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomRead (0xFFFF)")
            If Result = PASS Then
                ' CompareArray checks every word of the area, so any word that did not survive the
                ' round trip fails the pass.
                If Not CompareArray(readBuff, writeBuff, readBuff.Length) Then
                    Result = FAIL
                End If
            End If
        End If

        'Test writing all 0x0000 words
        For ii = 0 To writeBuff.Length - 1
            writeBuff(ii) = 0
        Next

        If Result = PASS Then
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomWrite(devHandle, nvmType, 0, writeBuff(0), writeBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomWrite (zeros)")
        End If
        If Result = PASS Then
            ' Prefilling with 0xFFFF means a read that leaves the buffer untouched cannot pass the
            ' zero comparison by accident.
            For ii = 0 To readBuff.Length - 1
                readBuff(ii) = &HFFFF
            Next
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomRead(devHandle, nvmType, 0, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomRead (zeros)")
            If Result = PASS Then
                If Not CompareArray(readBuff, writeBuff, readBuff.Length) Then
                    Result = FAIL
                End If
            End If
        End If

        'Test writing random data words
        For ii = 0 To writeBuff.Length - 1
            ' Rnd returns a value in [0, 1), so 65536 * Rnd truncated by Int lies in 0 to 65535
            ' and always fits in a UShort.
            writeBuff(ii) = CUShort(Int(65536 * Rnd()))
        Next

        Const TEST_OFFSET As Integer = 2
        Const TEST_PAD_SIZE As Integer = 2
        ' Leaves TEST_OFFSET untouched words at the start and TEST_PAD_SIZE at the end; e.g. a
        ' 32-word area gives testSize 28, written to indices 2 to 29.
        Dim testSize As Integer = writeBuff.Length - (TEST_OFFSET + TEST_PAD_SIZE)

        'NOTE: If changing TEST_OFFSET, make sure test size makes sense
        If testSize <= 0 Then
            'This is a test procedure problem
            Log("ERROR (test procedure): Chosen TEST_OFFSET value doesn't allow any data to be changed")
            Result = FAIL
            IncrementFailures()
        End If

        If Result = PASS Then
            ' Writes only the middle region, starting from writeBuff(TEST_OFFSET) so the device
            ' offset and the buffer index line up word for word.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomWrite(devHandle, nvmType, TEST_OFFSET, writeBuff(TEST_OFFSET), testSize), uEnergyTest.UET_SUCCESS, "uetNvmCustomWrite (random, offset)")
        End If
        If Result = PASS Then
            ' Reads the whole area back from offset 0 so the untouched edges can be checked as
            ' well as the written middle.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmCustomRead(devHandle, nvmType, 0, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomRead (random, offset)")
            If Result = PASS Then
                For ii = 0 To readBuff.Length - 1
                    'read values outside of written data subaddress range should be 0, confirm it
                    If ii < TEST_OFFSET Or ii >= testSize + TEST_OFFSET Then
                        If readBuff(ii) <> &H0 Then
                            Log("ERROR: Data at index " & ii & " should be zero")
                            Result = FAIL
                        End If
                    Else
                        If readBuff(ii) <> writeBuff(ii) Then
                            Log("ERROR: Data read does not match what was written")
                            Result = FAIL
                        End If
                    End If

                    ' Failures are counted once and the scan stops at the first bad word, so one
                    ' logged error stands for the whole read.
                    If Result = FAIL Then
                        IncrementFailures()
                        Exit For
                    End If
                Next
            End If
        End If

        ' The test outcome is saved before closing so a close failure can only lower the result,
        ' never raise a failed test to PASS.
        rv = Result

        Result = RunTest(GetTick, devHandle, uEnergyTest.uetClose(devHandle), uEnergyTest.UET_SUCCESS, "uetClose")
        If Result <> PASS Then
            rv = FAIL
        End If

        Return rv
    End Function

    ''' <summary>
    ''' Runs the direct NVM sequence for one type: bad type, write before unlock, bad unlock range,
    ''' optional alternate SPI-flash PIOs, load a known image into cache and write it to the chip,
    ''' then pattern tests just past the image's last data line and in the last 8 words of the
    ''' device.
    ''' </summary>
    Private Function TestNvmReadWrite(ByVal nvmType As Byte) As Integer
        Dim rv As Integer = 0
        Dim devHandle As IntPtr
        Dim Result As Integer

        If OpenWithCloseOnFailure(ConnTarget.MASTER, devHandle, Nothing) <> PASS Then
            Return rv
        End If

        Dim writeBuff() As UShort
        Dim readBuff() As UShort

        'Resize for first test, just so it contains at least a 2 addrs and one data word
        ReDim writeBuff(7)
        ReDim readBuff(7)

        'Test with invalid NVM type
        Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmWrite(devHandle, &HFF, 0, writeBuff(0), writeBuff.Length), -10, "uetNvmWrite (invalid type)")
        If Result = PASS Then
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmRead(devHandle, &HFF, 0, readBuff(0), readBuff.Length), -10, "uetNvmRead (invalid type)")
        End If

        'Test while not unlocked
        If Result = PASS Then
            ' No range has been unlocked yet on this handle, so a direct write must be refused
            ' with -6.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmWrite(devHandle, nvmType, 0, writeBuff(0), writeBuff.Length), -6, "uetNvmWrite (not unlocked)")
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''
        'Test unlocking with invalid addresses
        ''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            ' Start address 10 is above end address 5, an inverted range that must be rejected
            ' with -10.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmUnlock(devHandle, nvmType, 10, 5), -10, "uetNvmUnlock (bad addresses)")
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''
        'For SPI-Flash, invoke function to set SFLASH PIOs
        ''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS AndAlso nvmType = uEnergyTest.TUNER_NVM_TYPE_SFLASH AndAlso mUseAltSpifPios Then
            ' Runs only for SPI-flash when TestPlan_NvmSpiFlashAltPios has set mUseAltSpifPios;
            ' the numeric PIO arguments are passed through as they stand.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetNvmSetSFlashPios(devHandle, 11, 9, 0), uEnergyTest.UET_SUCCESS, "uetNvmSetSFlashPios")
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''
        'First, read one of our read files into cache
        '  This file was created with an offset that results in only 
        '  two subaddress lines out of the 8 being used
        '''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim readFileName As String = GetTestFilePath(FNAME_READ_IMG_1)
        If Result = PASS Then
            If nvmType = uEnergyTest.TUNER_NVM_TYPE_SFLASH Then
                readFileName = GetTestFilePath(FNAME_READ_XUV_1)
            End If
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetCsCacheReadFromFile(devHandle, readFileName), uEnergyTest.UET_SUCCESS, "uetCsCacheReadFromFile")
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''
        'Next, write what we just read into flash
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            ' Writes the loaded image to the chip so the region before the test address holds
            ' known data when the partial tests run.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetCsCacheWriteToChip(devHandle, nvmType, 0), uEnergyTest.UET_SUCCESS, "uetCsCacheWriteToChip")
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Test partial reads/writes near the end of the read file...
        'load the read file into an array to extract the one line
        '  of data the file uses
        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            Dim readFileLines() As String = System.IO.File.ReadAllLines(readFileName)
            ' The final line of the image file is taken as its last data line; its leading
            ' character is an @ and the next six characters are read as a hex address.
            Dim lastLineStr As String = readFileLines(readFileLines.Length - 1)
            lastLineStr = lastLineStr.Remove(0, 1) ' remove @
            lastLineStr = lastLineStr.Remove(6) 'extract address
            ' The address text is parsed as base-16, e.g. "@000004 ..." yields 4.
            Dim lastLineAddr As UInt32 = Convert.ToUInt16(lastLineStr, 16)
            'Divide by 2 for EEPROM, because it uses word addresses, not byte addresses
            If nvmType = uEnergyTest.TUNER_NVM_TYPE_EEPROM Then
                ' Image addresses are byte addresses, while EEPROM calls take word addresses, so
                ' the value is halved before use.
                lastLineAddr /= 2
            End If
            Dim testAddr As UInt32 = lastLineAddr + 1
            ' Tests the 8 words directly after the image's last line, e.g. last line at EEPROM
            ' byte 8 gives word 4 and a test range of 5 to 12.
            Result = NvmReadWriteTests(devHandle, nvmType, testAddr, 8)
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Test partial reads/writes near the end of the device...
        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            ' Converts the device size from kilobits to words; e.g. 512 Kbits is 524288 bits,
            ' 65536 bytes and 32768 words.
            Dim testAddr As UInt32 = (NvmSizeKbits * 1024\8) \ 2 'NVM Size in KBits -> bytes -> words
            ' Backing off 8 words puts the test range on the last words of the device, e.g. 32760
            ' to 32767 for 32768 words.
            testAddr -= 8 'Go back 8 words 
            Result = NvmReadWriteTests(devHandle, nvmType, testAddr, 8)
        End If

        rv = Result

        Result = RunTest(GetTick, devHandle, uEnergyTest.uetClose(devHandle), uEnergyTest.UET_SUCCESS, "uetClose")
        If Result <> PASS Then
            rv = FAIL
        End If

        Return rv
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    'Generic test known to work for both EEPROM and Flash, can be 
    '  called with different arguments to run different tests
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function NvmReadWriteTests(ByVal handle As IntPtr, ByVal nvmType As Byte, ByVal startTestAddress As UInt32, ByVal testDataLen As UInt16) As Integer
        Dim writeBuff(testDataLen - 1) As UShort
        Dim readBuff(testDataLen - 1) As UShort
        Dim ii As Integer
        Dim jj As UInt16
        Dim Result As Integer

        'Unlock the test range before attempting R/W, some devices disallow R/W until after unlock
        Result = RunTest(GetTick, handle, uEnergyTest.uetNvmUnlock(handle, nvmType, startTestAddress, startTestAddress + testDataLen - 1), uEnergyTest.UET_SUCCESS, "uetNvmUnlock")

        If Result = PASS Then
            ' Asks for one word beyond the unlocked range, e.g. 100 to 108, which must fail with
            ' -6.
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmWrite(handle, nvmType, startTestAddress, writeBuff(0), writeBuff.Length + 1), -6, "uetNvmWrite (one too many)")
        End If
        If Result = PASS Then
            ' Starts right after the unlocked range, e.g. 108 to 115, which must also fail with
            ' -6.
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmWrite(handle, nvmType, startTestAddress + writeBuff.Length, writeBuff(0), writeBuff.Length), -6, "uetNvmWrite (not unlocked area)")
        End If

        'Test writing all 0xFFFF words
        For ii = 0 To writeBuff.Length - 1
            writeBuff(ii) = &HFFFF
        Next

        If Result = PASS Then
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmWrite(handle, nvmType, startTestAddress, writeBuff(0), writeBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmWrite (0xFFFF)")
        End If
        If Result = PASS Then
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmRead(handle, nvmType, startTestAddress, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmRead (0xFFFF)")
            If Result = PASS Then
                If Not CompareArray(readBuff, writeBuff, readBuff.Length) Then
                    Result = FAIL
                End If
            End If
        End If

        'Test writing all 0x0000 words
        For ii = 0 To writeBuff.Length - 1
            writeBuff(ii) = 0
        Next

        If Result = PASS Then
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmWrite(handle, nvmType, startTestAddress, writeBuff(0), writeBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmWrite (0x0000)")
        End If
        If Result = PASS Then
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmRead(handle, nvmType, startTestAddress, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmRead (0x0000)")
            If Result = PASS Then
                If Not CompareArray(readBuff, writeBuff, readBuff.Length) Then
                    Result = FAIL
                End If
            End If
        End If

        'Test writing ascending values
        For jj = 0 To writeBuff.Length - 1
            ' jj is a UInt16 so the values 1 to testDataLen are stored without conversion, e.g. 1
            ' to 8 for an 8-word test.
            writeBuff(jj) = jj + 1
        Next

        If Result = PASS Then
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmWrite(handle, nvmType, startTestAddress, writeBuff(0), writeBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmWrite (ascending)")
        End If
        If Result = PASS Then
            ' Prefilled with 0xFFFF so leftover zeros from the previous pass cannot hide a read
            ' that did not fill the buffer.
            For ii = 0 To readBuff.Length - 1
                readBuff(ii) = &HFFFF
            Next
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmRead(handle, nvmType, startTestAddress, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmRead (ascending)")
            If Result = PASS Then
                If Not CompareArray(readBuff, writeBuff, readBuff.Length) Then
                    Result = FAIL
                End If
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Programs an image file into SPI-flash through TestFlash over the master connection's SPI
    ''' port: init, select flash type, erase, load the file, program, then close; any failing step
    ''' skips the rest, logs an error and counts a failure.
    ''' </summary>
    Private Function BurnFlash(ByVal file As String) As Integer
        Dim rv As Integer = 0
        ' SPI type 2 is the default and 1 is used when the master connection is an LPT SPI link.
        Dim theSpiType As Integer = 2
        Dim ftStatus As Integer

        If GetConn(ConnTarget.MASTER).SpiType = Transports.SpiTypes.LPT_SPI Then
            theSpiType = 1
        End If

        Log("Updating flash with " & file)

        ftStatus = TestFlash.flInit(Transports.GetSpiPortNumber(GetConn(ConnTarget.MASTER).spiTransOpts), 26, 1, theSpiType)
        If ftStatus = TestFlash.FTSUCCESS Then
            ftStatus = TestFlash.flSetFlashType(1)
            If ftStatus = TestFlash.FTSUCCESS Then
                ftStatus = TestFlash.flErase()
            End If
            If ftStatus = TestFlash.FTSUCCESS Then
                ftStatus = TestFlash.flReadProgramFiles(GetTestFilePath(file))
            End If
            If ftStatus = TestFlash.FTSUCCESS Then
                ftStatus = TestFlash.flProgramBlock()
            End If
            ' Close runs whenever init succeeded, including when a later step failed, so the
            ' TestFlash session is never left open after a successful init.
            TestFlash.flClose()
        End If

        If ftStatus <> TestFlash.FTSUCCESS Then
            Log("ERROR: Failure attempting to burn SPI-Flash image")
            rv = FAIL
            IncrementFailures()
        Else
            Log("Successfully updated flash with " & file)
            rv = PASS
        End If

        Return rv

    End Function

    ''' <summary>
    ''' Runs on an already open handle: burns and caches the read XUV image, checks the custom area
    ''' reads as empty, round-trips two words at offset 2, then chains four file-update tests whose
    ''' expected values 1, 3, 7 and 14 come from the burned images.
    ''' </summary>
    Private Function TestNvmCustomReadWriteSpiFlashFiles(ByVal handle As IntPtr) As Integer
        Dim Result As Integer

        Dim writeBuff(1) As UShort
        Dim readBuff(1) As UShort

        Dim fileName As String = FNAME_READ_XUV_1

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'First, burn in flash file that works with SPI-Flash Read/Write test
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Result = BurnFlash(fileName)

        ''''''''''''''''''''''''''''''''''''''''
        'Then, read the file into cache
        ''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            Result = RunTest(GetTick, handle, uEnergyTest.uetCsCacheReadFromFile(handle, GetTestFilePath(fileName)), uEnergyTest.UET_SUCCESS, "uetCsCacheReadFromFile")
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Now, read expects empty
        '''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            ' With this image in cache the custom area is expected to hold no data, so the read
            ' must return -24.
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmCustomRead(handle, uEnergyTest.TUNER_NVM_TYPE_SFLASH, 0, readBuff(0), readBuff.Length), -24, "uetNvmCustomRead (empty)")
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Next, write some data based on the settings the read file sets up
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            writeBuff(0) = &HFEED
            writeBuff(1) = &HFADE

            ' Two marker words are written at offset 2 and read back from the same offset; both
            ' must match exactly.
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmCustomWrite(handle, uEnergyTest.TUNER_NVM_TYPE_SFLASH, 2, writeBuff(0), writeBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomWrite (test)")
            If Result = PASS Then
                Result = RunTest(GetTick, handle, uEnergyTest.uetNvmCustomRead(handle, uEnergyTest.TUNER_NVM_TYPE_SFLASH, 2, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomRead (test)")
                If Result = PASS Then
                    If (readBuff(0) <> &HFEED) Or (readBuff(1) <> &HFADE) Then
                        Log("ERROR: Data read does not match what was written")
                        Result = FAIL
                        IncrementFailures()
                    End If
                End If
            End If
        End If

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Now, test files that use different setups and combine write
        '  and read so one is biasing off the other
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            ' Each file test burns its own image first, so a failure stops the chain and the later
            ' images are not burned.
            Result = TestNvmFileUpdate(handle, "custNvm1_1.xuv", 1)
        End If
        If Result = PASS Then
            Result = TestNvmFileUpdate(handle, "custNvm1_3.xuv", 3)
        End If
        If Result = PASS Then
            Result = TestNvmFileUpdate(handle, "custNvm1_7.xuv", 7)
        End If
        If Result = PASS Then
            Result = TestNvmFileUpdate(handle, "custNvm2_7.xuv", 14)
        End If


        Return Result

    End Function

    'This test burns flash with a particular file, loads the cache with the
    '  same file, reads the data back and checks it against the expected value,
    '  and then increments that data and writes it back to the chip for the next test
    Private Function TestNvmFileUpdate(ByVal handle As IntPtr, ByVal testFile As String, ByVal expectedTestValue As UInt16) As Integer
        Dim Result As Integer

        ' Burning comes first so the chip and the cache loaded next from the same file hold the
        ' same image.
        Result = BurnFlash(testFile)

        ''''''''''''''''''''''''''''''''''''''''
        'Read the test file into cache, note it must read the whole
        '  image, because further tests write to the chip without
        '  checking if the file it reads is within the mask range, 
        '  partial writes could hamper future tests
        ''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            Result = RunTest(GetTick, handle, uEnergyTest.uetCsCacheReadFromFile(handle, GetTestFilePath(testFile)), uEnergyTest.UET_SUCCESS, "uetCsCacheReadFromFile (" & testFile & ")")
        End If

        Dim writeBuff(1) As UShort
        Dim readBuff(1) As UShort

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Read test data, verify it matches what we expect, then write 
        '  incremented version to flash 
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Result = PASS Then
            Result = RunTest(GetTick, handle, uEnergyTest.uetNvmCustomRead(handle, uEnergyTest.TUNER_NVM_TYPE_SFLASH, 0, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomRead (" & testFile & ")")
            If Result = PASS Then
                ' Only the second word is checked against the file's expected value; the first
                ' word is copied back unchanged.
                If readBuff(1) <> expectedTestValue Then
                    Log("ERROR: Data read is not as expected")
                    Result = FAIL
                    IncrementFailures()
                Else
                    writeBuff(0) = readBuff(0)
                    ' Writes the checked value plus one, e.g. custNvm1_3.xuv reads 3 and writes 4,
                    ' then reads back into a buffer prefilled with 0xFFFF to confirm both words.
                    writeBuff(1) = readBuff(1) + 1

                    Result = RunTest(GetTick, handle, uEnergyTest.uetNvmCustomWrite(handle, uEnergyTest.TUNER_NVM_TYPE_SFLASH, 0, writeBuff(0), writeBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomWrite (" & testFile & ")")
                    If Result = PASS Then
                        readBuff(0) = &HFFFF
                        readBuff(1) = &HFFFF
                        Result = RunTest(GetTick, handle, uEnergyTest.uetNvmCustomRead(handle, uEnergyTest.TUNER_NVM_TYPE_SFLASH, 0, readBuff(0), readBuff.Length), uEnergyTest.UET_SUCCESS, "uetNvmCustomRead (" & testFile & ", incremented)")
                        If Result = PASS Then
                            If readBuff(0) <> writeBuff(0) Or readBuff(1) <> writeBuff(1) Then
                                Log("ERROR: Data read does not match what was written")
                                Result = FAIL
                                IncrementFailures()
                            End If
                        End If
                    End If
                End If
            End If
        End If

        Return Result
    End Function

    Private Function TestPlan_NvmCustomEeprom() As Integer
        '  NVM custom read/write line depth test
        Return TestNvmCustomReadWrite(uEnergyTest.TUNER_NVM_TYPE_EEPROM)
    End Function

    ''' <summary>
    ''' Runs the generic custom test for SPI-flash and, only if it passed, opens a second handle for
    ''' the Bdk-only file tests and closes it again.
    ''' </summary>
    Private Function TestPlan_NvmCustomSpiFlash() As Integer
        'Sub-routine performs spi-flash NVM custom read/write tests
        Dim rv As Integer = TestNvmCustomReadWrite(uEnergyTest.TUNER_NVM_TYPE_SFLASH)

        Dim Result As Integer
        Dim devHandle As IntPtr

        If rv = PASS Then
            ' FAIL is returned directly here, unlike the other open paths in this file, which
            ' return 0.
            If OpenWithCloseOnFailure(ConnTarget.MASTER, devHandle, Nothing) <> PASS Then
                Return FAIL
            End If

            ' The file tests run only on Bdk.
            If rv = PASS And GetChipType() = ChipType.Bdk Then 'Bdk specific test
                rv = TestNvmCustomReadWriteSpiFlashFiles(devHandle)
            ElseIf rv = PASS Then
                Log("Skipping TestNvmCustomReadWriteSpiFlashFiles, only supported on Bdk")
            End If

            ' Runs after the file tests, or after their skip message on other chips, so the second
            ' handle is closed whether they ran or not.
            Result = RunTest(GetTick, devHandle, uEnergyTest.uetClose(devHandle), uEnergyTest.UET_SUCCESS, "uetClose")
            If Result <> PASS Then
                rv = FAIL
            End If
        End If

        Return rv
    End Function

    Private Function TestPlan_NvmEeprom() As Integer
        '  EEPROM R/W function test
        Return TestNvmReadWrite(uEnergyTest.TUNER_NVM_TYPE_EEPROM)
    End Function

    Private Function TestPlan_NvmSpiFlash() As Integer
        '  SPI-Flash read/write function test
        Return TestNvmReadWrite(uEnergyTest.TUNER_NVM_TYPE_SFLASH)
    End Function

    Private Function TestPlan_NvmSpiFlashAltPios() As Integer
        '  SPI-Flash read/write function test with alt PIOs
        mUseAltSpifPios = True

        Dim rv As Integer = TestNvmReadWrite(uEnergyTest.TUNER_NVM_TYPE_SFLASH)

        mUseAltSpifPios = False
        Return rv
    End Function

    ''' <summary>
    ''' Set only for the duration of TestPlan_NvmSpiFlashAltPios and read in TestNvmReadWrite to
    ''' decide whether to call uetNvmSetSFlashPios.
    ''' </summary>
    Private mUseAltSpifPios As Boolean
    ''' <summary>
    ''' Filled by ParallelNvmBurn from the port 0 device before any burn thread starts.
    ''' </summary>
    Private mChipId As UShort

    Partial Private Class NvmBurner
        ''' <summary>
        ''' mResult starts at -1, so a burner whose thread never sets it is reported as failing the
        ''' UET_SUCCESS check.
        ''' </summary>
        Public mResult As Integer = -1, mErrorMsg As String
        Private mImageFilePath As String
        Private mTransOpts As String
        Private mNvmType As Byte
        Private mWorkerThread As Thread = Nothing
        Sub New(ByVal transOpts As String, ByVal imageFilePath As String, ByVal nvmType As Byte)
            mTransOpts = transOpts
            mImageFilePath = imageFilePath
            mNvmType = nvmType
        End Sub
        Sub StartBurn()
            ' The thread runs ThreadFunc on this instance and is stored so IsBusy can poll it.
            mWorkerThread = New Thread(AddressOf Me.ThreadFunc)
            mWorkerThread.Start()
        End Sub
        ''' <summary>
        ''' False before StartBurn and after the thread ends; true only while the worker thread is
        ''' alive.
        ''' </summary>
        Function IsBusy() As Boolean
            Dim rv As Boolean = False
            If mWorkerThread IsNot Nothing Then
                If mWorkerThread.IsAlive Then
                    rv = True
                End If
            End If
            Return rv
        End Function
        Private Sub Reset()
            mResult = -1
            mErrorMsg = ""
        End Sub
    End Class

    ''' <summary>
    ''' Checks that a device answers on USB SPI port 0 and reads its chip ID, closes it, then burns
    ''' the read image into numDevices devices in parallel, one port each from 0 up, and fails if
    ''' any burner did not report UET_SUCCESS.
    ''' </summary>
    Private Function ParallelNvmBurn(ByVal numDevices As UInteger, ByVal nvmType As Byte) As Integer
        Dim rv As Integer = PASS
        Dim devHandle As IntPtr = IntPtr.Zero
        If RunTest(GetTick, uEnergyTest.uetOpen("SPITRANS=USB SPIPORT=0", "", devHandle), uEnergyTest.UET_SUCCESS, "uetOpen", False) <> PASS Then
            If devHandle = IntPtr.Zero Then
                Log("ERROR: Null handle returned")
            Else
                ' When a handle exists, the library's last error text is logged to explain the
                ' failed open.
                Log("ERROR: " & Marshal.PtrToStringAnsi(uEnergyTest.uetGetLastError(devHandle)))
            End If
            rv = FAIL
        Else
            If RunTest(GetTick, devHandle, uEnergyTest.uetGetChipId(devHandle, mChipId), uEnergyTest.UET_SUCCESS, "uetGetChipId") <> PASS Then
                rv = FAIL
            End If
        End If
        ' Closes whenever a handle was returned, including after a failed open or chip ID read.
        If devHandle <> IntPtr.Zero Then
            If RunTest(GetTick, devHandle, uEnergyTest.uetClose(devHandle), uEnergyTest.UET_SUCCESS, "uetClose") <> PASS Then
                rv = FAIL
            End If
        End If
        If rv = PASS Then
            Dim burnList As List(Of NvmBurner) = New List(Of NvmBurner)
            ' Burners are created and started one after another, so each device begins burning
            ' without waiting for the others.
            For nn As UInteger = 0 To numDevices - 1
                Dim transOpts As String = "SPITRANS=USB SPIPORT=" & nn.ToString
                Dim currNvmBurner As NvmBurner = New NvmBurner(transOpts, Me.GetTestFilePath(FNAME_READ_IMG_1), nvmType)
                burnList.Add(currNvmBurner)
                currNvmBurner.StartBurn()
            Next
            Dim busyCount As UInteger
            ' Polls every 200 ms, counting live threads, until a full pass finds none busy;
            ' results are read only after that.
            Do
                busyCount = 0
                For Each nb As NvmBurner In burnList
                    If nb.IsBusy Then
                        busyCount += 1
                    End If
                Next
                If busyCount > 0 Then
                    Thread.Sleep(200)
                End If
            Loop While busyCount > 0
            Dim errCount As UInteger = 0
            ' Each burner is checked and logged separately, so one failed device does not hide the
            ' results of the others.
            For ii As Integer = 0 To numDevices - 1
                If RunTest(burnList(ii).mResult, uEnergyTest.UET_SUCCESS, "Burn dev" & ii, False) <> PASS Then
                    Log("Device " & ii & " error = " & burnList(ii).mErrorMsg)
                    errCount += 1
                End If
            Next
            If errCount > 0 Then
                rv = FAIL
            Else
                Log("All devices completed successfully")
            End If
        End If
        Return rv
    End Function

    Private Function TestPlan_2DeviceParallelEepromBurn() As Integer
        Return ParallelNvmBurn(2, uEnergyTest.TUNER_NVM_TYPE_EEPROM)
    End Function
    Private Function TestPlan_4DeviceParallelEepromBurn() As Integer
        Return ParallelNvmBurn(4, uEnergyTest.TUNER_NVM_TYPE_EEPROM)
    End Function
    Private Function TestPlan_8DeviceParallelEepromBurn() As Integer
        Return ParallelNvmBurn(8, uEnergyTest.TUNER_NVM_TYPE_EEPROM)
    End Function
    Private Function TestPlan_16DeviceParallelEepromBurn() As Integer
        Return ParallelNvmBurn(16, uEnergyTest.TUNER_NVM_TYPE_EEPROM)
    End Function

End Class
