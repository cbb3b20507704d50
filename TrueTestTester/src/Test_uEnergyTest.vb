' Checks a native CS key cache library through a handle opened on the J3 connection, moving key
' sets between chip storage (EEPROM or SPI flash), image and XUV files, keyr files and the
' in-memory cache. Each plan opens a handle, calls CleanCsCacheFiles, then runs a chain of
' uetCsCache calls through RunTest, each gated on retVal still being 1, so the first unexpected
' return code skips the remaining steps. uetClose is always attempted once a handle is open.
' NudgeXtalTrimVal is shared by the plans to change the crystal_ftrim item and report the delta,
' which feeds logged manual file comparisons. Plans return 1 on success and 0 otherwise.
Option Strict On
Option Explicit On

Imports System.IO

Partial Friend Class Test_uEnergyTest
    Inherits Test

    '----------------------------------------------------------------------
    ' File Name Constants
    '----------------------------------------------------------------------


    Private Const FNAME_WRITE_XUV_1 As String = "write1.xuv"
    ''' <summary>
    ''' File names are relative; every use passes them through GetTestFilePath first. The XUV write
    ''' name is used only in the chip plan, where the write is expected to fail.
    ''' </summary>
    Private Const FNAME_WRITE_IMG_1 As String = "write1.img"
    Private Const FNAME_WRITE_KEYR_1 As String = "write1.keyr"
    Private Const FNAME_WRITE_KEYR_2 As String = "write2.keyr"
    Private Const FNAME_WRITE_KEYR_3 As String = "write3.keyr"
    Private Const FNAME_WRITE_KEYR_4 As String = "write4.keyr"
    Private Const FNAME_WRITE_KEYR_5 As String = "write5.keyr"

    ''' <summary>
    ''' Input files must already exist. TestPlan_CsKeysFromFile also requires the IMG and XUV inputs
    ''' to be marked read-only and fails the run if they are not.
    ''' </summary>
    Private Const FNAME_READ_KEYR_1 As String = "read1.keyr"
    Private Const FNAME_READ_KEYR_2 As String = "read2.keyr"
    Private Const FNAME_READ_XUV_1 As String = "read1.xuv"
    Private Const FNAME_READ_IMG_1 As String = "read1.img"

    ''' <summary>
    ''' Passed when the handle is reopened in TestPlan_CsKeysReadKey, before the KEY_ID items are
    ''' read.
    ''' </summary>
    Private Const FNAME_XML_1 As String = "special_csdb.xml"

    '----------------------------------------------------------------------
    ' Key ID Constants
    '----------------------------------------------------------------------

    Private Const KEY_ID_1001 As String = "key_id_1001_offset_2_length_1"
    ''' <summary>
    ''' TestPlan_CsKeysReadKey expects one, two and three values back for these three IDs
    ''' respectively.
    ''' </summary>
    Private Const KEY_ID_1002 As String = "key_id_1002_offset_3_length_2"
    Private Const KEY_ID_1003 As String = "key_id_1003_offset_9_length_3"

    '----------------------------------------------------------------------
    ' Key Name Constants
    '----------------------------------------------------------------------

    Private Const XTAL_TRIM_KEY_NAME As String = "crystal_ftrim"

    '----------------------------------------------------------------------
    ' Test Plan Functions
    '----------------------------------------------------------------------

    Private Function TestPlan_CsKeysEeprom() As Integer
        ' The error-checking plan runs only if the chip round trip returned 1. A failure in either
        ' step returns 0.
        If TestPlan_CsKeysFromChip(TUNER_NVM_TYPE_EEPROM) <> 1 Then
            TestPlan_CsKeysEeprom = 0
            Exit Function
        End If

        If TestPlan_CsKeysErrorChecking(TUNER_NVM_TYPE_EEPROM) <> 1 Then
            TestPlan_CsKeysEeprom = 0
            Exit Function
        End If

        TestPlan_CsKeysEeprom = 1
    End Function

    ''' <summary>
    ''' Same sequence as the EEPROM plan, but targets SPI flash.
    ''' </summary>
    Private Function TestPlan_CsKeysSpiFlash() As Integer
        If TestPlan_CsKeysFromChip(TUNER_NVM_TYPE_SFLASH) <> 1 Then
            TestPlan_CsKeysSpiFlash = 0
            Exit Function
        End If

        If TestPlan_CsKeysErrorChecking(TUNER_NVM_TYPE_SFLASH) <> 1 Then
            TestPlan_CsKeysSpiFlash = 0
            Exit Function
        End If

        TestPlan_CsKeysSpiFlash = 1
    End Function

    ''' <summary>
    ''' Both file plans share one body and differ only in the input and output names.
    ''' </summary>
    Private Function TestPlan_CsKeysImgFile() As Integer
        TestPlan_CsKeysImgFile = TestPlan_CsKeysFromFile(FNAME_READ_IMG_1, FNAME_WRITE_IMG_1)
    End Function

    Private Function TestPlan_CsKeysXuvFile() As Integer
        TestPlan_CsKeysXuvFile = TestPlan_CsKeysFromFile(FNAME_READ_XUV_1, FNAME_WRITE_XUV_1)
    End Function

    ''' <summary>
    ''' Changes the value in place through ByRef and returns the applied delta, so callers can log
    ''' the expected difference. For example, 61 becomes 63 and returns 2, while 62 becomes 60 and
    ''' returns -2. Small values always go up and large ones down, so neither CUShort step can wrap
    ''' the UInt16.
    ''' </summary>
    Private Function NudgeXtalTrimVal(ByRef xtalTrim As UInt16) As Integer
        ' If we are in range, let's add 2, otherwise subtract 2
        If xtalTrim <= 61 Then
            xtalTrim += CUShort(2)
            NudgeXtalTrimVal = 2
        Else
            xtalTrim -= CUShort(2)
            NudgeXtalTrimVal = -2
        End If
    End Function

    ''' <summary>
    ''' Early exits leave the function's default return value of 0. An invalid NVM type also counts
    ''' as a failure; an open failure returns without calling uetClose here.
    ''' </summary>
    Private Function TestPlan_CsKeysFromChip(ByVal nvmType As Byte) As Integer

        Dim versionOfFile As UInt16
        Dim retVal As Integer = 1
        Dim hUET As IntPtr
        Dim dataArraySize As UInt16
        ' Eleven elements, but only index 0 is used, because each item read and write passes a
        ' size of 1.
        Dim dataArray(10) As UInt16
        Dim xtalTrimDelta As Integer
        Dim versionOfFileCsOnly As UInt16

        If (nvmType <> TUNER_NVM_TYPE_EEPROM) And (nvmType <> TUNER_NVM_TYPE_SFLASH) Then
            Log("Invalid parameter passed to TestPlan_CsKeysFromChip (" & nvmType & ")")
            IncrementFailures()
            Exit Function
        End If

        ' hUET is used only when this returns 1.
        If OpenWithCloseOnFailure(Test.ConnTarget.CONN_J3, hUET, Nothing) <> 1 Then
            Exit Function
        End If

        CleanCsCacheFiles()

        If retVal = 1 Then
            ' The third argument is 0 for this full load and 1 in the later "(CS only)" load. The
            ' same pairing is used for uetCsCacheWriteToChip.
            retVal = RunTest(GetTick, hUET, uetCsCacheReadFromChip(hUET, nvmType, 0), 0, "uetCsCacheReadFromChip")
        End If

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheGetVersion(hUET, versionOfFile), 0, "uetCsCacheGetVersion")
            Log("Version of CS Keys: " & versionOfFile)
        End If

        If retVal = 1 Then
            ' KEYR_1 is written to a fresh path, and KEYR_2 is then written twice. Manual check
            ' (1) expects both files to match, which shows that overwriting an existing file gives
            ' the same content.
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_1)), 0, "uetCsCacheWriteToFile (doesn't exist)")
        End If

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_2)), 0, "uetCsCacheWriteToFile (exists #1)")

            If retVal = 1 Then
                retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_2)), 0, "uetCsCacheWriteToFile (exists #2)")
            End If
        End If

        If retVal = 1 Then
            dataArraySize = 1
            ' dataArraySize is reset before every item call because the library reports the item
            ' length back through it, as TestPlan_CsKeysReadKey verifies.
            retVal = RunTest(GetTick, hUET, uetCsCacheReadItem(hUET, XTAL_TRIM_KEY_NAME, dataArray, dataArraySize), 0, "uetCsCacheReadItem")
        End If

        If retVal = 1 Then
            ' The nudged dataArray(0) is what gets written back. xtalTrimDelta is kept for the
            ' manual check message.
            xtalTrimDelta = NudgeXtalTrimVal(dataArray(0))

            dataArraySize = 1
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteItem(hUET, XTAL_TRIM_KEY_NAME, dataArray, dataArraySize), 0, "uetCsCacheWriteItem")
        End If

        If retVal = 1 Then
            ' KEYR_3 is written after the single-item change, so it should differ from KEYR_2 only
            ' in crystal_ftrim.
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_3)), 0, "uetCsCacheWriteToFile (alt)")
        End If

        If retVal = 1 Then
            ' Let's ask the user to confirm that the output files are as expected
            Log("MANUAL CHECK REQUIRED:")
            Log("(1) The following two files should be equivalent - " & GetTestFilePath(FNAME_WRITE_KEYR_1) & " and " & GetTestFilePath(FNAME_WRITE_KEYR_2))
            Log("(2) The following two files should differ only by one line, the 'crystal_ftrim' key should be adjusted by " & xtalTrimDelta.ToString &
                " in the second file - " & GetTestFilePath(FNAME_WRITE_KEYR_2) & " and " & GetTestFilePath(FNAME_WRITE_KEYR_3))
        End If

        ' Let's write all key values to persistent storage for another evaluative step
        If retVal = 1 Then
            ' Stores the modified full cache in the chip NVM selected by nvmType. The CS-only
            ' reload below reads from this stored state.
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToChip(hUET, nvmType, 0), 0, "uetCsCacheWriteToChip")
        End If

        ' Read from persistent storage, but only read CS keys
        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheReadFromChip(hUET, nvmType, 1), 0, "uetCsCacheReadFromChip (CS only)")
        End If

        ' Writing the CS keys to a file is expected to fail with -40 (access failure indication)
        If retVal = 1 Then
            ' Any other return, including 0, makes RunTest report a mismatch and stops the chain.
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_XUV_1)), -40, "uetCsCacheWriteToFile (CS only check)")
        End If

        ' Check version of the reloaded cache items
        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheGetVersion(hUET, versionOfFileCsOnly), 0, "uetCsCacheGetVersion (csOnly)")
            Log("Version of CS Keys: " & versionOfFileCsOnly)
        End If

        If retVal = 1 Then
            ' Unlike the XUV write above, a keyr write is expected to succeed with the CS-only
            ' cache.
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_4)), 0, "uetCsCacheWriteToFile (CS only)")
        End If

        If retVal = 1 Then
            dataArraySize = 1
            retVal = RunTest(GetTick, hUET, uetCsCacheReadItem(hUET, XTAL_TRIM_KEY_NAME, dataArray, dataArraySize), 0, "uetCsCacheReadItem (CS only)")
        End If

        If retVal = 1 Then
            ' This second nudge overwrites xtalTrimDelta, so check (3) reports this delta rather
            ' than the first one.
            xtalTrimDelta = NudgeXtalTrimVal(dataArray(0))

            dataArraySize = 1
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteItem(hUET, XTAL_TRIM_KEY_NAME, dataArray, dataArraySize), 0, "uetCsCacheWriteItem (CS only)")
        End If

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_5)), 0, "uetCsCacheWriteToFile (CS only alt)")
        End If

        If retVal = 1 Then
            ' Let's ask the user to confirm that the output files are as expected
            Log("MANUAL CHECK REQUIRED:")
            Log("(3) The following two files should differ only by one line, the 'crystal_ftrim' key should be adjusted by " & xtalTrimDelta.ToString &
                " in the second file - " & GetTestFilePath(FNAME_WRITE_KEYR_4) & " and " & GetTestFilePath(FNAME_WRITE_KEYR_5))
        End If

        ' Now save the CS keys to persistent storage
        If retVal = 1 Then
            ' Saves the CS-only cache with the nudged trim back to the same NVM type.
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToChip(hUET, nvmType, 1), 0, "uetCsCacheWriteToChip (CS only)")
        End If

        ' Runs regardless of retVal, so an opened handle is always closed. A close failure turns
        ' an otherwise passing run into 0.
        If RunTest(GetTick, hUET, uetClose(hUET), 0, "uetClose") <> 1 Then
            retVal = 0
        End If

        TestPlan_CsKeysFromChip = retVal
        Exit Function

    End Function

    ''' <summary>
    ''' Loads keys from an IMG or XUV input, confirms that writing back to the read-only input
    ''' fails, then writes the nudged cache to outFile for manual comparison. Returns 0 if the open
    ''' fails.
    ''' </summary>
    Private Function TestPlan_CsKeysFromFile(ByVal inFile As String, ByVal outFile As String) As Integer
        Dim versionOfFile As UInt16
        Dim retVal As Integer = 1
        Dim hUET As IntPtr
        Dim dataArraySize As UInt16
        Dim dataArray(10) As UInt16
        Dim xtalTrimDelta As Integer

        If OpenWithCloseOnFailure(Test.ConnTarget.CONN_J3, hUET, Nothing) <> 1 Then
            Exit Function
        End If

        CleanCsCacheFiles()

        ' Paths are resolved once so the library calls, the FileInfo check and the log messages
        ' all refer to the same full path.
        inFile = GetTestFilePath(inFile)
        outFile = GetTestFilePath(outFile)

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheReadFromFile(hUET, inFile), 0, "uetCsCacheReadFromFile")
        End If

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheGetVersion(hUET, versionOfFile), 0, "uetCsCacheGetVersion")
            Log("Version of CS Keys: " & versionOfFile)
        End If

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_1)), 0, "uetCsCacheWriteToFile (doesn't exist)")
        End If

        If retVal = 1 Then
            dataArraySize = 1
            retVal = RunTest(GetTick, hUET, uetCsCacheReadItem(hUET, XTAL_TRIM_KEY_NAME, dataArray, dataArraySize), 0, "uetCsCacheReadItem")
        End If

        If retVal = 1 Then
            xtalTrimDelta = NudgeXtalTrimVal(dataArray(0))

            dataArraySize = 1
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteItem(hUET, XTAL_TRIM_KEY_NAME, dataArray, dataArraySize), 0, "uetCsCacheWriteItem")
        End If

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_2)), 0, "uetCsCacheWriteToFile (exists #1)")
            If retVal = 1 Then
                retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_2)), 0, "uetCsCacheWriteToFile (exists #2)")
            End If
        End If

        ' If the file is marked as read-only, an attempt to write to it should fail with -40

        If retVal = 1 Then
            Dim info As FileInfo
            ' Requires the read-only attribute before attempting the write. If it is missing, the
            ' write is skipped and counted as a failure, which also leaves the reference input
            ' unchanged.
            info = My.Computer.FileSystem.GetFileInfo(inFile)
            If info.IsReadOnly Then
                retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, inFile), -40, "uetCsCacheWriteToFile (read-only)")
            Else
                Log("ERROR: The file " & inFile & " needs to be read-only for this test to be performed")
                IncrementFailures()
                retVal = 0
            End If
        End If

        If retVal = 1 Then
            ' outFile receives the cache with the nudged trim, for comparison against inFile.
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, outFile), 0, "uetCsCacheWriteToFile")
        End If

        If retVal = 1 Then
            ' Let's ask the user to confirm that the output files are as expected
            Log("MANUAL CHECK REQUIRED:")
            Log("(1) The following two files should differ only by three lines: " & inFile & " and " & outFile)
            Log("    i)   @000000 ....")
            Log("    ii)  @000006 .... [for .XUV] or @00000C .... [for .IMG]")
            ' X6 formats both offsets as six-digit hex, to match the @-prefixed lines logged
            ' above.
            Log(String.Format("    ii)  @{0:X6} .... [for .XUV] or @{1:X6} .... [for .IMG]; [The newer file will be adjusted by {2} vs. the older file]",
                31UI, 62L,
                xtalTrimDelta.ToString))
        End If

        ' As in the chip plan, close is attempted even after a failed step.
        If RunTest(GetTick, hUET, uetClose(hUET), 0, "uetClose") <> 1 Then
            retVal = 0
        End If

        TestPlan_CsKeysFromFile = retVal
        Exit Function

    End Function

    ''' <summary>
    ''' Keyr-to-keyr round trip: loads read2.keyr, nudges crystal_ftrim, and writes write2.keyr. The
    ''' two files should then differ only in that key.
    ''' </summary>
    Private Function TestPlan_CsKeysKeyrFile() As Integer

        Dim versionOfFile As UInt16
        Dim retVal As Integer = 1
        Dim hUET As IntPtr
        Dim dataArraySize As UInt16
        Dim dataArray(10) As UInt16
        Dim xtalTrimDelta As Integer

        If OpenWithCloseOnFailure(Test.ConnTarget.CONN_J3, hUET, Nothing) <> 1 Then
            Exit Function
        End If

        CleanCsCacheFiles()

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheReadFromFile(hUET, GetTestFilePath(FNAME_READ_KEYR_2)), 0, "uetCsCacheReadFromFile")
        End If

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheGetVersion(hUET, versionOfFile), 0, "uetCsCacheGetVersion")
            Log("Version of CS Keys: " & versionOfFile)
        End If

        If retVal = 1 Then
            dataArraySize = 1
            retVal = RunTest(GetTick, hUET, uetCsCacheReadItem(hUET, XTAL_TRIM_KEY_NAME, dataArray, dataArraySize), 0, "uetCsCacheReadItem")
        End If

        If retVal = 1 Then
            xtalTrimDelta = NudgeXtalTrimVal(dataArray(0))
            dataArraySize = 1
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteItem(hUET, XTAL_TRIM_KEY_NAME, dataArray, dataArraySize), 0, "uetCsCacheWriteItem")
        End If

        If retVal = 1 Then
            ' Reuses the KEYR_2 output name from the other plans, so this run's output replaces
            ' any earlier file with that name.
            retVal = RunTest(GetTick, hUET, uetCsCacheWriteToFile(hUET, GetTestFilePath(FNAME_WRITE_KEYR_2)), 0, "uetCsCacheWriteToFile")
        End If


        If retVal = 1 Then
            ' Let's ask the user to confirm that the output file contains only a one value change
            Log("MANUAL CHECK REQUIRED:")
            Log("(1) The following two files should differ only by one line, the 'crystal_ftrim' key should be adjusted by " & xtalTrimDelta.ToString &
                " in the second file - " & GetTestFilePath(FNAME_READ_KEYR_2) & " and " & GetTestFilePath(FNAME_WRITE_KEYR_2))
        End If

        If RunTest(GetTick, hUET, uetClose(hUET), 0, "uetClose") <> 1 Then
            retVal = 0
        End If

        TestPlan_CsKeysKeyrFile = retVal

    End Function

    ''' <summary>
    ''' Fills the first arraySize elements with the 9999 sentinel. Callers reset both the actual and
    ''' the expected arrays, so elements the library does not write stay equal and only wrong or
    ''' missing values show up. The sum arraySize - 1 widens to Integer, so a size of 0 runs no
    ''' iterations. arraySize must not exceed the array's length.
    ''' </summary>
    Private Sub ResetArray(ByRef dataArray() As UInt16, ByVal arraySize As UInt16)
        Dim idx As Integer

        For idx = 0 To arraySize - 1
            dataArray(idx) = 9999 ' any arbitrary value that is unlikely to be inserted as dataArray values by the target
        Next
    End Sub

    ''' <summary>
    ''' Checks every index instead of stopping at the first mismatch, logging and counting a failure
    ''' for each one. Callers pass 10, so index 10 of the 11-element arrays is never compared.
    ''' </summary>
    Private Function CompareArray(ByVal dataArrayFirst() As UInt16, ByVal dataArraySecond() As UInt16, ByVal arraySize As Integer) As Boolean
        Dim idx As Integer
        Dim status As Boolean = True

        For idx = 0 To arraySize - 1
            If dataArrayFirst(idx) <> dataArraySecond(idx) Then
                Log("ERROR: Array contents are different in index " & idx & ": First = " & dataArrayFirst(idx) & ", Second = " & dataArraySecond(idx))
                IncrementFailures()
                status = False
            End If
        Next

        CompareArray = status
    End Function

    ''' <summary>
    ''' Opens and closes a plain handle first, then reopens with the special XML and reads three
    ''' keys, checking the values, the reported lengths and the insufficient-buffer case.
    ''' </summary>
    Private Function TestPlan_CsKeysReadKey() As Integer
        Dim retVal As Integer = 1
        Dim hUET As IntPtr
        Dim dataArraySize As UInt16 = 10

        Dim dataArray(10) As UInt16
        Dim dataArrayExpected(10) As UInt16

        ' The value returned here is kept in retVal, so the key checks below run only if it was 1
        ' and the close succeeded.
        retVal = internal_uetOpen(Test.ConnTarget.CONN_J3, hUET, Nothing, 0)

        If hUET <> IntPtr.Zero Then
            If RunTest(GetTick, hUET, uetClose(hUET), 0, "uetClose") <> 1 Then
                retVal = 0
            End If
            ' Cleared so the reopen below does not reuse the closed handle.
            hUET = IntPtr.Zero
        End If

        If OpenWithCloseOnFailure(Test.ConnTarget.CONN_J3, hUET, GetTestFilePath(FNAME_XML_1)) <> 1 Then
            Exit Function
        End If

        CleanCsCacheFiles()

        If retVal = 1 Then
            retVal = RunTest(GetTick, hUET, uetCsCacheReadFromFile(hUET, GetTestFilePath(FNAME_READ_KEYR_1)), 0, "uetCsCacheReadFromFile")
        End If

        If retVal = 1 Then
            Dim ver As UInt16
            retVal = RunTest(GetTick, hUET, uetCsCacheGetVersion(hUET, ver), 0, "uetCsCacheGetVersion")
            Log("Version of CS Keys: " & ver)
        End If

        ResetArray(dataArray, 10)
        ResetArray(dataArrayExpected, 10)

        If retVal = 1 Then
            ' dataArraySize still holds 10 from its declaration, which is larger than needed. The
            ' library must shrink it to the item's actual length of 1.
            retVal = RunTest(GetTick, hUET, uetCsCacheReadItem(hUET, KEY_ID_1001, dataArray, dataArraySize), 0, "uetCsCacheReadItem (Len = 1)")
            If retVal = 1 Then
                dataArrayExpected(0) = 42
                If CompareArray(dataArray, dataArrayExpected, 10) = False Then
                    retVal = 0
                End If
                If dataArraySize <> 1 Then
                    Log("ERROR: The size should have been set to 1")
                    IncrementFailures()
                    retVal = 0
                End If
            End If
        End If

        ResetArray(dataArray, 10)
        ResetArray(dataArrayExpected, 10)

        If retVal = 1 Then
            dataArraySize = 2
            ' The buffer size equals the item length exactly. The reported size is not checked
            ' afterward.
            retVal = RunTest(GetTick, hUET, uetCsCacheReadItem(hUET, KEY_ID_1002, dataArray, dataArraySize), 0, "uetCsCacheReadItem (Len = 2, exact len given)")
            If retVal = 1 Then
                dataArrayExpected(0) = 12
                dataArrayExpected(1) = 34
                If CompareArray(dataArray, dataArrayExpected, 10) = False Then
                    retVal = 0
                End If
            End If
        End If

        ResetArray(dataArray, 10)
        ResetArray(dataArrayExpected, 10)

        If retVal = 1 Then
            dataArraySize = 10
            ' A buffer of 10 for a three-value item. Elements 3 to 9 must still hold the sentinel.
            retVal = RunTest(GetTick, hUET, uetCsCacheReadItem(hUET, KEY_ID_1003, dataArray, dataArraySize), 0, "uetCsCacheReadItem (Len = 3)")
            If retVal = 1 Then
                dataArrayExpected(0) = 123
                dataArrayExpected(1) = 4040
                dataArrayExpected(2) = 56789
                If CompareArray(dataArray, dataArrayExpected, 10) = False Then
                    retVal = 0
                End If
            End If
        End If

        ResetArray(dataArray, 10)
        ResetArray(dataArrayExpected, 10)

        If retVal = 1 Then
            dataArraySize = 1
            ' A size of 1 for a two-value item must return -10. dataArrayExpected is left entirely
            ' at 9999, so the comparison passes only if nothing was written, and dataArraySize
            ' must report the needed length of 2.
            retVal = RunTest(GetTick, hUET, uetCsCacheReadItem(hUET, KEY_ID_1002, dataArray, dataArraySize), -10, "uetCsCacheReadItem (insufficient space)")
            If retVal = 1 Then
                If CompareArray(dataArray, dataArrayExpected, 10) = False Then
                    retVal = 0
                End If
                If dataArraySize <> 2 Then
                    Log("ERROR: The size should have been set to 2")
                    IncrementFailures()
                    retVal = 0
                End If
            End If
        End If

        ' Always closes the reopened handle, even after earlier failures.
        If RunTest(GetTick, hUET, uetClose(hUET), 0, "uetClose") <> 1 Then
            retVal = 0
        End If

        TestPlan_CsKeysReadKey = retVal

    End Function

End Class
