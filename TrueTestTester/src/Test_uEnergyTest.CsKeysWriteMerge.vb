Partial Class Test_uEnergyTest
    Inherits Test

    Private Const FNAME_WRITE_XUV_2 As String = "write2.xuv"
    Private Const FNAME_WRITE_IMG_2 As String = "write2.img"
    Private Const FNAME_READ_KEYR_3 As String = "read3.keyr"

    Private Const BLUETOOTH_DEVICE_ADDR_KEY_NAME As String = "bdaddr"
    Private Const USER_KEYS_KEY_NAME As String = "user_keys"

    ''' <summary>
    ''' Checks that a three-value key can be written and read back, and that writing two or four
    ''' values fails with -10, reports the real size of 3 and leaves the stored value unchanged.
    ''' Returns 1 on pass, 0 otherwise.
    ''' </summary>
    Private Function TestPlan_CsKeysWriteKey() As Integer
        ' rc stays 1 while every step passes; each step runs only under rc = 1, so the first
        ' failure skips the remaining checks.
        Dim rc As Integer = 1

        Dim handle As IntPtr

        Dim legalNumKeys As UInt16 = 10
        Dim actNumKeys As UInt16
        ' VB sizes arrays by upper bound, so both buffers hold 11 elements (0 to 10); the helpers
        ' and the reads use only the first legalNumKeys.
        Dim writtenKey(legalNumKeys) As UInt16
        Dim expectedReadKey(legalNumKeys) As UInt16

        'Make sure that any previously created cache is none.
        rc = internal_uetOpen(Test.ConnTarget.MASTER, handle, Nothing, 0)
        ' The handle is closed even if the open reported failure; rc keeps the open's result, so a
        ' failed open skips the cache steps below.
        If handle <> IntPtr.Zero Then
            If RunTest(GetTick(), handle, uEnergyTest.uetClose(handle), 0, "uetClose") <> 1 Then
                rc = 0
            End If
            handle = IntPtr.Zero
        End If
        ' Exit Function returns the default Integer 0, which the caller reads as failure.
        If OpenWithCloseOnFailure(Test.ConnTarget.MASTER, handle, GetTestFilePath(FNAME_XML_1)) <> 1 Then
            Exit Function
        End If
        CleanCsCacheFiles()

        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadFromFile(handle, GetTestFilePath(FNAME_READ_KEYR_1)), 0, _
                          "uetCsCacheReadFromFile")
        End If

        'Check that writing to a single key without needing an existing value works.
        ResetArray(writtenKey, legalNumKeys)
        ResetArray(expectedReadKey, legalNumKeys)
        If rc = 1 Then
            writtenKey(0) = 555
            writtenKey(1) = 666
            writtenKey(2) = 777
            actNumKeys = 3
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteItem(handle, Test_uEnergyTest.KEY_ID_1003, writtenKey, actNumKeys), 0, _
                        "uetCsCacheWriteItem")
        End If
        If rc = 1 Then
            ' The size is both the buffer capacity going in and the count read coming out, so it
            ' has to be reset to legalNumKeys before every read.
            actNumKeys = legalNumKeys
            ResetArray(writtenKey, legalNumKeys)
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadItem(handle, Test_uEnergyTest.KEY_ID_1003, writtenKey, actNumKeys), 0, _
                "uetCsCacheReadItem")
            If rc = 1 Then
                expectedReadKey(0) = 555
                expectedReadKey(1) = 666
                expectedReadKey(2) = 777
                If Not CompareArray(writtenKey, expectedReadKey, legalNumKeys) Then
                    rc = 0
                End If
            End If
        End If

        'Check that writing too few values causes an error.
        ResetArray(writtenKey, legalNumKeys)
        ResetArray(expectedReadKey, legalNumKeys)
        actNumKeys = legalNumKeys
        If rc = 1 Then
            ' This read fills expectedReadKey with the key's current value (555, 666, 777), so the
            ' check after the rejected write proves the key was left unchanged.
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadItem(handle, Test_uEnergyTest.KEY_ID_1003, expectedReadKey, actNumKeys), 0, _
                        "uetCsCacheReadItem (too few)")

        End If
        If rc = 1 Then
            writtenKey(0) = 55
            writtenKey(1) = 66
            actNumKeys = 2
            ' The write must fail with -10 because the key holds three values; the test also
            ' expects the call to report the key's real length by setting actNumKeys to 3.
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteItem(handle, Test_uEnergyTest.KEY_ID_1003, writtenKey, actNumKeys), -10, _
                        "uetCsCacheWriteItem (too few)")
            If actNumKeys <> 3 Then
                Log("ERROR: The size should have been set to " & 3UI)
                IncrementFailures()
                rc = 0
            End If
        End If
        If rc = 1 Then
            ResetArray(writtenKey, legalNumKeys)
            actNumKeys = legalNumKeys
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadItem(handle, Test_uEnergyTest.KEY_ID_1003, writtenKey, actNumKeys), 0, _
                        "uetCsCacheReadItem (check too few)")
            If rc = 1 Then
                If Not CompareArray(writtenKey, expectedReadKey, legalNumKeys) Then
                    rc = 0
                End If
            End If
        End If

        'Check that writing too many values causes an error.
        ResetArray(writtenKey, legalNumKeys)
        ResetArray(expectedReadKey, legalNumKeys)
        actNumKeys = legalNumKeys
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadItem(handle, Test_uEnergyTest.KEY_ID_1003, expectedReadKey, actNumKeys), 0, _
                        "uetCsCacheReadItem (too many)")

        End If
        If rc = 1 Then
            writtenKey(0) = 55
            writtenKey(1) = 66
            writtenKey(2) = 77
            writtenKey(3) = 88
            actNumKeys = 4
            ' Four values for a three-value key must be rejected the same way as two, with
            ' actNumKeys set back to 3.
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteItem(handle, Test_uEnergyTest.KEY_ID_1003, writtenKey, actNumKeys), -10, _
                        "uetCsCacheWriteItem (too many)")
            If actNumKeys <> 3 Then
                Log("ERROR: The size should have been set to " & 3UI)
                IncrementFailures()
                rc = 0
            End If
        End If
        If rc = 1 Then
            actNumKeys = legalNumKeys
            ResetArray(writtenKey, legalNumKeys)
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadItem(handle, Test_uEnergyTest.KEY_ID_1003, writtenKey, actNumKeys), 0, _
                        "uetCsCacheReadItem (check too many)")
            If rc = 1 Then
                If Not CompareArray(writtenKey, expectedReadKey, legalNumKeys) Then
                    rc = 0
                End If
            End If
        End If

        'Now close the cache
        If RunTest(GetTick(), handle, uEnergyTest.uetClose(handle), 0, "uetClose") <> 1 Then
            rc = 0
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Loads keyr, XUV and IMG files into one cache, checks that writes without a header fail with
    ''' -40, and logs file pairs whose differences must be checked by hand. Key values after a merge
    ''' are read back only in Test_IncompleteKeyrMerge.
    ''' </summary>
    Private Function TestPlan_CsKeysMerge() As Integer
        Dim rc As Integer = 1
        Dim handle As IntPtr
        'Merge sets of keys each from a separate keyr file. Some keys overlap. Others are
        'unique to each file. Each keyr file has different but complementary settings for
        'the crystal trim key (non-default versus default). There are only two legal settings
        'for this key: it is either at its default value or its non-default value. After the merge,
        'the ftrim setting should be non-default. Errors that are checked include:
        '     The cache should not merge default values into the cache
        '     The cache should not lose non-default values.
        '     The cache should check for the presence of headers in each keyr file
        '     The cache should reject legal but as-yet-unsupported (for merging) settings of values.
        '
        ' It is also assumed that if uetCacheStorageFileMerge works for config files, then
        ' it works for the XUV files too (when the firmware version differs).

        If OpenWithCloseOnFailure(Test.ConnTarget.MASTER, handle, Nothing) <> 1 Then
            Exit Function
        End If
        'Make sure that any previously created cache is none.
        CleanCsCacheFiles()

        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadFromFile(handle, GetTestFilePath(FNAME_READ_KEYR_2)), 0, _
                         "uetCsCacheReadFromFile (keyr)")
        End If

        ' Disabled by copy-to-cache refactoring:
        ' -Use of a keyr without version information.
        If rc = 1 Then
            ' Expected to fail with -40: the keyr file just loaded carries no header.
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteToChip(handle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 0), -40, _
                         "uetCsCacheWriteToChip (no header)")
        End If

        ' Disabled by copy-to-cache refactoring:
        ' -Use of a file stored in the XUV format but without XUV file type information, 
        '  thereby leading to use of raw EEPROM contents.
        If rc = 1 Then
            ' The XUV written here has no file-type information, so -40 is expected as well.
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteToFile(handle, GetTestFilePath(FNAME_WRITE_XUV_1)), -40, _
                         "uetCsCacheWriteToFile (no header)")
        End If

        'Explicitly specifying the file type should be enough to allow it to pass (though it is also necessary 
        'that there are no other errors, which we assume isn't the case).
        If rc = 1 Then
            ' The last argument is 1 here and 0 in the later merges labelled "CS"; the step labels
            ' call this the firmware case.
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheFileMerge(handle, GetTestFilePath(FNAME_READ_XUV_1), 1), 0, _
                        "uetCsCacheFileMerge (xuv, firmware)")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteToFile(handle, GetTestFilePath(FNAME_WRITE_XUV_1)), 0, _
                        "uetCsCacheWriteToFile (xuv #1)")
        End If
        If rc = 1 Then
            Log("MANUAL CHECK REQUIRED:")
            Log("(1) The following two files - " & GetTestFilePath(FNAME_READ_XUV_1) & " and " & GetTestFilePath(FNAME_WRITE_XUV_1) & " - should only differ (apart from comments) by the following lines:")
            Log("    i)   @000000 ....")
            Log("    ii)  @000006 ....")
            ' 13 * 2 + 2 = 28, printed as six hex digits: @00001C.
            Log(String.Format("    iii) @{0:X6} 0000 vs 1510", 13UI * 2UI + 2UI))
        End If

        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheFileMerge(handle, GetTestFilePath(FNAME_READ_IMG_1), 1), 0, _
                         "uetCsCacheFileMerge (img, firmware)")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteToFile(handle, GetTestFilePath(FNAME_WRITE_IMG_1)), 0, _
                         "uetCsCacheWriteToFile (img)")
        End If
        If rc = 1 Then
            Log("MANUAL CHECK REQUIRED:")
            Log("(1) The following two files - " & GetTestFilePath(FNAME_READ_IMG_1) & " and " & GetTestFilePath(FNAME_WRITE_IMG_1) & " - should only differ (apart from comments) by the following lines:")
            Log("    i)   @000000 ....")
            Log("    ii)  @00000C ....")
            ' 56 prints as @000038.
            Log(String.Format("    iii) @{0:X6} 0000 vs 1510", 56L))
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Successful merge tests
        ''''''''''''''''''''''''''''''''''''''''''''''''''''

        ' Test XUV.
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadFromFile(handle, GetTestFilePath(FNAME_READ_XUV_1)), 0, _
                         "uetCsCacheReadFromFile (xuv)")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheFileMerge(handle, GetTestFilePath(FNAME_READ_KEYR_2), 0), 0, _
                         "uetCsCacheFileMerge (keyr, CS)")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteToFile(handle, GetTestFilePath(FNAME_WRITE_XUV_2)), 0, _
                        "uetCsCacheWriteToFile (xuv #2)")
        End If
        If rc = 1 Then
            Log("MANUAL CHECK REQUIRED:")
            Log("(1) The following two files - " & GetTestFilePath(FNAME_READ_XUV_1) & " and " & GetTestFilePath(FNAME_WRITE_XUV_2) & " - should only differ (apart from comments) by the following lines:")
            Log("    i)   @000000 ....")
            Log("    ii)  @000006 ....")
            Log(String.Format("    iii) @{0:X6} 0000 vs 1510", 13UI * 2UI + 2UI))
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Incomplete key tests
        ''''''''''''''''''''''''''''''''''''''''''''''''''''

        If rc = 1 Then
            ' Starts by reading the XUV file into the cache, then writes its own keys before
            ' merging.
            rc = Test_IncompleteKeyrMerge(handle)
        End If

        If RunTest(GetTick(), handle, uEnergyTest.uetClose(handle), 0, "uetClose") <> 1 Then
            rc = 0
        End If

        Return rc
    End Function
    ''' <summary>
    ''' Writes bdaddr, crystal_ftrim and user_keys into the cache, merges read3.keyr, and checks
    ''' that the first two take the file's values while user_keys keeps its marker. Returns 1 on
    ''' pass, 0 otherwise; the handle stays open for the caller to close.
    ''' </summary>
    Private Function Test_IncompleteKeyrMerge(ByVal handle As IntPtr) As Integer
        Dim rc As Integer = 1

        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Incomplete key tests
        ''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim i As UInt16
        Dim data() As UInt16
        Dim keyReadSize, maxNumKeys As UInt16

        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadFromFile(handle, GetTestFilePath(FNAME_READ_XUV_1)), 0, _
                         "uetCsCacheReadFromFile (xuv)")
        End If

        'Write a key with a default value but do not commit it. The merge should treat this as
        'non-existent.
        maxNumKeys = 9
        ' Nine elements, indices 0 to 8; the largest write below uses eight.
        ReDim data(maxNumKeys - 1)

        ' key_id_1034_offset_12_length_4 (bdaddr) -
        '   This is the BDADDR key, which shouldn't be defined at uEnergy.
        '   This shouldn't cause any problem.
        data(0) = &H1510S
        data(1) = &H5A00S
        data(2) = &H1234S
        keyReadSize = 3
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteItem(handle, BLUETOOTH_DEVICE_ADDR_KEY_NAME, data, keyReadSize), 0, _
            "uetCsCacheWriteItem (bdaddr)")
        End If
        If rc = 1 Then
            ' key_id_1041_offset_0_length_1 (crystal_ftrim) -
            '   A value of 0 is non-default, so this shouldn't lose this value.
            data(0) = &H0S
            keyReadSize = 1
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteItem(handle, XTAL_TRIM_KEY_NAME, data, keyReadSize), 0, _
                         "uetCsCacheWriteItem (xtal_trim)")
        End If
        If rc = 1 Then
            For i = 0US To 7US
                ' A recognisable marker, so any change made by the merge shows up in the
                ' read-back.
                data(i) = &HDEADUS
            Next
            keyReadSize = 8
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteItem(handle, USER_KEYS_KEY_NAME, data, keyReadSize), 0, _
                                "uetCsCacheWriteItem (user_keys)")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheFileMerge(handle, GetTestFilePath(FNAME_READ_KEYR_3), 0), 0, _
                         "uetCsCacheFileMerge (incomplete keyr, CS)")
        End If
        If rc = 1 Then
            ' Clearing the buffer first stops values left from the writes above from passing the
            ' comparison.
            ResetArray(data, data.Length)
            keyReadSize = 3
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadItem(handle, BLUETOOTH_DEVICE_ADDR_KEY_NAME, data, keyReadSize), 0, _
                "uetCsCacheReadItem (bdaddr)")
            If rc = 1 Then

                ' These are the values expected from the keyr file, not the 1510, 5A00, 1234
                ' written above, so a match shows the merge overwrote the cached key.
                If data(0) = &H0S AndAlso data(1) = &H5B00S AndAlso data(2) = &H2S Then
                    ' This is the correct reply.
                Else
                    Log("ERROR: Value set in keyr file did not merge")
                    IncrementFailures()
                    rc = 0
                End If
            End If

            ResetArray(data, data.Length)
            keyReadSize = 1
            If rc = 1 Then rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadItem(handle, XTAL_TRIM_KEY_NAME, data, keyReadSize), 0, _
                "uetCsCacheReadItem (xtal_trim)")
            If rc = 1 Then
                ' The earlier write set the trim to 0; the merge is expected to replace it with
                ' &H20 from the keyr file.
                If data(0) <> &H20S Then
                    Log("ERROR: Explicit set to default in keyr file did not merge")
                    IncrementFailures()
                    rc = 0
                End If
            End If

            ResetArray(data, data.Length)
            keyReadSize = 8
            If rc = 1 Then rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadItem(handle, USER_KEYS_KEY_NAME, data, keyReadSize), 0, _
                "uetCsCacheReadItem (user_keys)")
            If rc = 1 Then
                For i = 0US To 7US
                    ' Any value other than the &HDEAD marker shows the merge changed a key the
                    ' keyr file does not set.
                    If data(i) <> &HDEADUS Then
                        Log("ERROR: Value not set by keyr was affected by merge")
                        IncrementFailures()
                        rc = 0
                        Exit For
                    End If
                Next
            End If
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Writes the cache built from read1.xuv to the chip and saves it as img1, then on a new handle
    ''' reads the chip back into img2; the two files must match.
    ''' </summary>
    Private Function TestPlan_CsKeysCrossTarget() As Integer
        Dim rc As Integer = 1
        Dim returnValue As Integer = 0
        Dim handle As IntPtr

        If OpenWithCloseOnFailure(Test.ConnTarget.MASTER, handle, Nothing) <> 1 Then
            Exit Function
        End If
        'Make sure that any previously created cache is none.
        CleanCsCacheFiles()

        ' Set a value in the cache and store it.
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadFromFile(handle, GetTestFilePath(FNAME_READ_XUV_1)), 0, _
                         "uetCsCacheReadFromFile (xuv)")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteToChip(handle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 0), 0, _
                         "uetCsCacheWriteToChip")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteToFile(handle, GetTestFilePath(FNAME_WRITE_IMG_1)), 0, _
                         "uetCsCacheWriteToFile (img1)")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetClose(handle), 0, "uetClose")
            ' Jumping past the final uetClose avoids closing the handle a second time; returnValue
            ' is still 0 here, so the test reports failure.
            If rc <> 1 Then GoTo NoClose
        End If

        ' After a failed step the first handle is left for the final uetClose; none is reopened.
        If rc = 1 AndAlso OpenWithCloseOnFailure(Test.ConnTarget.MASTER, handle, Nothing) <> 1 Then
            ' Same jump: returnValue is still 0 and the final uetClose is skipped.
            GoTo NoClose
        End If

        ' Now read from the chip, and save it for comparison.
        If rc = 1 Then
            ' Reading on a new handle means img2 reflects what the chip returns, which the
            ' comparison checks against what was written.
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheReadFromChip(handle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 0), 0, _
                         "uetCsCacheReadFromChip")
        End If
        If rc = 1 Then
            rc = RunTest(GetTick(), handle, uEnergyTest.uetCsCacheWriteToFile(handle, GetTestFilePath(FNAME_WRITE_IMG_2)), 0, _
                         "uetCsCacheWriteToFile (img2)")
        End If
        ' Compare the two images for equality.
        If rc = 1 Then
            If FilesMatch(GetTestFilePath(FNAME_WRITE_IMG_1), GetTestFilePath(FNAME_WRITE_IMG_2)) <> 1 Then
                Log("ERROR: IMG files don't match (" & GetTestFilePath(FNAME_WRITE_IMG_1) & ", " & GetTestFilePath(FNAME_WRITE_IMG_2) & ")")
                rc = 0
                IncrementFailures()
            End If
        End If

        If RunTest(GetTick(), handle, uEnergyTest.uetClose(handle), 0, "uetClose") <> 1 Then
            rc = 0
        End If

        returnValue = rc
NoClose:
        Return returnValue
    End Function

    ''' <summary>
    ''' Opens with the given XML file expecting expectedRc, and closes any handle the open produced,
    ''' so no handle is left open whether the open passes or fails. Returns 1 on pass.
    ''' </summary>
    Private Function CsXmlOpenErrorCheckerHelper(ByRef handle As IntPtr, ByVal xmlFileName As String, ByVal expectedRc As Integer) As Integer
        Dim returnValue As Integer = 1

        Dim displayedXmlFileName As String
        ' In VB, = Nothing on a String is also true for an empty string, so both show as
        ' "(Default)".
        If xmlFileName = Nothing Then
            displayedXmlFileName = "(Default)"
        Else
            displayedXmlFileName = xmlFileName

        End If

        Log("Attempting to open with XML file " & displayedXmlFileName)
        returnValue = internal_uetOpen(ConnTarget.MASTER, handle, xmlFileName, expectedRc)
        If handle <> IntPtr.Zero Then
            If RunTest(GetTick(), handle, uEnergyTest.uetClose(handle), 0, "uetClose") <> 1 Then
                returnValue = 0
            End If
            ' Zeroing the ByRef handle stops the caller using the closed one.
            handle = IntPtr.Zero
        End If

        ' Assigning to the function name sets the return value.
        CsXmlOpenErrorCheckerHelper = returnValue
    End Function

End Class
