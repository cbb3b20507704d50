' Exercises the key cache of the uEnergyTest library in two test plans. Each plan is a chain of
' steps that runs only while the shared status is still 1, and each step passes a call's return
' code to RunTest along with the code it expects. The error-checking plan feeds in bad files, a
' handle from a failed open, out-of-range NVM and merge types, and an unwritable Program Files
' path, and expects -40, -41 or -10. The OTAU plan loads a combined image and edits the crystal
' trim key in two config sections chosen through uetCsCacheOtauApp. It then round-trips the cache
' through a file and the EEPROM, comparing each read with the values it wrote. WindowsIdentity and
' WindowsPrincipal come from the imported namespace and serve the administrator check.
Imports System.Security.Principal

Partial Class Test_uEnergyTest
    Inherits Test

#Region "Test Definitions"
    ''' <summary>
    ''' The read image is the input that the OTAU plan loads into the cache. The write image is the
    ''' output saved after both trim edits, and it is compared by hand with the read image,
    ''' following the log printed after the write.
    ''' </summary>
    Private Const FNAME_READ_IMG_OTA_COMBINED_1 As String = "read_ota_combined1.img"
    Private Const FNAME_WRITE_IMG_OTA_COMBINED_1 As String = "write_ota_combined1.img"

    ''' <summary>
    ''' These three names are handed to the open helpers as inputs that must fail: an unsupported
    ''' extension, a name that should not exist in the test folder, and an XML file, each expected
    ''' to return -40.
    ''' </summary>
    Private Const FNAME_UNSUPPORTED_1 As String = "unsupported.abc"
    Private Const FNAME_NON_EXISTENT_1 As String = "xxx.yyy"
    Private Const FNAME_XML_2 As String = "dummy_csdb.xml"

#End Region

#Region "Test Plan Functions"
    ''' <summary>
    ''' Runs the negative checks on the key cache, with nvmType as the one valid NVM type, and
    ''' returns 1 only if every step, including the final close, gives its expected code. Both Exit
    ''' Function paths leave the return value unassigned, so a failed close after the invalid-handle
    ''' block, or a failed dongle open, returns the Integer default 0.
    ''' </summary>
    Private Function TestPlan_CsKeysErrorChecking(ByVal nvmType As Byte) As Integer
        Dim fStatus As Integer = 1
        Dim uetHandle As IntPtr
        Dim csVersion As UInt16

        ' Open by xml
        If (fStatus = 1) Then
            ' Each XML open must fail with -40. Because every later step checks fStatus, the first
            ' mismatch here skips everything down to the closing uetClose.
            fStatus = CsXmlOpenErrorCheckerHelper(uetHandle, GetTestFilePath(FNAME_NON_EXISTENT_1), -40)
        End If
        If (fStatus = 1) Then
            fStatus = CsXmlOpenErrorCheckerHelper(uetHandle, GetTestFilePath(FNAME_UNSUPPORTED_1), -40)
        End If
        If (fStatus = 1) Then
            fStatus = CsXmlOpenErrorCheckerHelper(uetHandle, GetTestFilePath(FNAME_XML_2), -40)
        End If

        ' Open real
        If (fStatus = 1) Then
            ' The open is pointed at a missing file and must fail with -40. The handle it leaves
            ' behind is then reused for every cache call in this block, and each call must report
            ' -41 rather than act on it.
            fStatus = internal_uetOpen(ConnTarget.DONGLE, uetHandle, GetTestFilePath(FNAME_NON_EXISTENT_1), -40)
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromChip(uetHandle, nvmType, 0), -41, "uetCsCacheReadFromChip (invalid handle)")
            End If
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToChip(uetHandle, nvmType, 0), -41, "uetCsCacheWriteToChip (invalid handle)")
            End If
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromFile(uetHandle, GetTestFilePath(FNAME_READ_KEYR_1)), -41, "uetCsCacheReadFromFile (invalid handle)")
            End If
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToFile(uetHandle, "temp.keyr"), -41, "uetCsCacheWriteToFile (invalid handle)")
            End If
            ' VB sizes an array by its upper bound, so valueBuffer(10) holds 11 elements, indices
            ' 0 to 10. A length of 1 only needs to be well formed, since both item calls are
            ' expected to return -41.
            Dim valueBuffer(10) As UInt16
            Dim length As UInt16 = 1
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), -41, "uetCsCacheReadItem (invalid handle)")
            End If
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), -41, "uetCsCacheWriteItem (invalid handle)")
            End If
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheGetVersion(uetHandle, csVersion), -41, "uetCsCacheGetVersion (invalid handle)")
            End If
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheFileMerge(uetHandle, "source.xuv", 0), -41, "uetCsCacheFileMerge (invalid handle)")
            End If
            ' This close runs whether or not the invalid-handle checks passed, but it must itself
            ' return 0. If it fails, the function exits before the second open.
            If (RunTest(GetTick(), uetHandle, uEnergyTest.uetClose(uetHandle), 0, "uetClose") <> 1) Then
                Exit Function
            End If
        End If

        ' Open dongle
        If (fStatus = 1) Then
            ' The remaining checks need a real dongle handle, so a failed open ends the plan with
            ' 0 at once instead of running them.
            If (OpenWithCloseOnFailure(ConnTarget.DONGLE, uetHandle, Nothing) <> 1) Then
                Exit Function
            End If
        End If

        ' Cs get/write
        If (fStatus = 1) Then
            ' NVM types 0 and 3 must be rejected with -10 before the valid nvmType is used.
            fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromChip(uetHandle, 0, 0), -10, "uetCsCacheReadFromChip (invalid type #1)")
        End If
        If (fStatus = 1) Then
            fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromChip(uetHandle, 3, 0), -10, "uetCsCacheReadFromChip (invalid type #2)")
        End If
        If (fStatus = 1) Then
            ' Because 0 and 3 were just required to give -10, a caller passing either of them as
            ' nvmType cannot pass this step.
            fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromChip(uetHandle, nvmType, 0), 0, "uetCsCacheReadFromChip")
        End If

        ' On Windows Vista or higher version, verify UAC
        If (fStatus = 1) Then
            ' The check runs only on major version 6 or higher. On older systems, or when the
            ' process runs as an administrator, the whole UAC step is skipped and fStatus keeps
            ' its value.
            If (System.Environment.OSVersion.Version.Major >= 6) Then
                Dim currentIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
                Dim currentPrincipal As WindowsPrincipal = New WindowsPrincipal(currentIdentity)
                Dim hasAdministrativeRight As Boolean = currentPrincipal.IsInRole(WindowsBuiltInRole.Administrator)

                If (hasAdministrativeRight = False) Then
                    ' The target sits directly under the Program Files folder, which a
                    ' non-administrator process is expected not to be able to write, so the
                    ' library call should fail with -40.
                    Dim uacTestFile As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) & "\uet_test_uac.keyr"

                    fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToFile(uetHandle, uacTestFile), -40, "uetCsCacheWriteToFile (UAC error)")
                    ' A matching -40 is not enough, because the file must also be absent. If it
                    ' exists, the step fails even though RunTest passed, and the file is deleted
                    ' so it cannot carry over into the next run.
                    If (System.IO.File.Exists(uacTestFile) = True) Then
                        Log("ERROR: File should not have been written")
                        fStatus = 0
                        IncrementFailures()
                        System.IO.File.Delete(uacTestFile)
                    End If
                End If
            End If
        End If

        ' Invalid type check
        If (fStatus = 1) Then
            ' WriteToChip gets the same two invalid types as ReadFromChip and must reject them
            ' with -10 as well.
            fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToChip(uetHandle, 0, 0), -10, "uetCsCacheWriteToChip (invalid type #1)")
        End If
        If (fStatus = 1) Then
            fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToChip(uetHandle, 3, 0), -10, "uetCsCacheWriteToChip (invalid type #2)")
        End If
        If (fStatus = 1) Then
            ' Each merge pairs a file name with a type argument, .xuv with 2 and .keyr with 1, and
            ' both pairs must return -10.
            fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheFileMerge(uetHandle, "source.xuv", 2), -10, "uetCsCacheFileMerge (invalid type #1)")
        End If
        If (fStatus = 1) Then
            fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheFileMerge(uetHandle, "source.keyr", 1), -10, "uetCsCacheFileMerge (invalid type #2)")
        End If

        ' This close sits outside the fStatus gates, so it runs after any failed step, and it
        ' turns the result to 0 if it fails.
        If (RunTest(GetTick(), uetHandle, uEnergyTest.uetClose(uetHandle), 0, "uetClose") <> 1) Then
            fStatus = 0
        End If

        ' fStatus is 1 here only when every gated step and the close gave their expected codes.
        TestPlan_CsKeysErrorChecking = fStatus
    End Function


    ''' <summary>
    ''' Checks that the cache holds the crystal trim key separately for two config sections of a
    ''' combined image, selected with uetCsCacheOtauApp by version and offset. It also checks that
    ''' edits survive writes to a file and to EEPROM, both full and config-only (last argument 1).
    ''' crystalFTrimBootloaderValue and crystalFTrimAppValue hold the last value written to each
    ''' section, and every later read is compared with them.
    ''' </summary>
    Private Function TestPlan_CsKeysOtauApp() As Integer
        Dim fStatus As Integer = 1
        Dim uetHandle As IntPtr

        ' The buffer holds 11 UInt16 values, and each read and write is given a length of 10.
        Dim valueBuffer(10) As UInt16
        Dim length As UInt16 = 10

        Dim crystalFTrimAppValue As UInt16
        Dim crystalFTrimBootloaderValue As UInt16

        If (OpenWithCloseOnFailure(ConnTarget.DONGLE, uetHandle, Nothing) = 1) Then
            CleanCsCacheFiles()

            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromFile(uetHandle, GetTestFilePath(FNAME_READ_IMG_OTA_COMBINED_1)), 0, "uetCsCacheReadFromFile")
            End If

            ' Check the key is loaded as expected
            If (fStatus = 1) Then
                ' ResetArray and length are applied before every read, so each read starts from
                ' the same inputs and a value left by an earlier step cannot satisfy a later
                ' comparison.
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (bootloader)")
            End If

            ' Update the keys
            If (fStatus = 1) Then
                ' The cache now holds the section loaded from the file, labelled here as the
                ' bootloader section. Raising its trim by 5 gives the value every bootloader check
                ' compares against; for example, a loaded trim of 20 becomes 25.
                valueBuffer(0) += 5
                crystalFTrimBootloaderValue = valueBuffer(0)

                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheWriteItem (bootloader)")
            End If

            ' OTAU over the main application config section
            If (fStatus = 1) Then
                ' Version &H5 with offset 0 switches the cache to the main application section, so
                ' the next read and write act on that section.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H5, &H0), 0, "uetCsCacheOtauApp (app CS)")
            End If

            ' Check the key is loaded as expected
            If (fStatus = 1) Then
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (app)")
            End If

            ' Update the keys
            If (fStatus = 1) Then
                ' This is applied to the value read after the app CS OTAU above, which is the app
                ' section's trim.
                valueBuffer(0) += 10
                ' With an app trim of 30 in the file, crystalFTrimAppValue becomes 40, while the
                ' bootloader value stays 25.
                crystalFTrimAppValue = valueBuffer(0)

                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheWriteItem (app)")
            End If

            ' Write to the cs file
            If (fStatus = 1) Then
                ' Only the file write is checked here. Nothing in the code compares the file
                ' contents, so whether they are right rests on the manual check logged next.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToFile(uetHandle, GetTestFilePath(FNAME_WRITE_IMG_OTA_COMBINED_1)), 0, "uetCsCacheWriteToFile")
                If (fStatus = 1) Then
                    Log("MANUAL CHECK REQUIRED:")
                    Log("The following two files should differ only by six lines: read_ota_combined1.img and write_ota_combined1.img")
                    Log("    i)   @000000 ....")
                    Log("    ii)  @00000C ....")
                    ' These numbers must track the two increments above: the trim at @000046
                    ' is raised by 5 and the one at @003D3E by 10 (&HA), so changing either
                    ' increment without changing this log sends the tester to check the wrong
                    ' difference.
                    Log(String.Format("    iii)  @000046 [The newer file will be adjusted by {0} vs. the older file]", 5))
                    Log("    iv)   @003D00 ....")
                    Log("    v)  @003D0C ....")
                    Log(String.Format("    vi)  @003D3E [The newer file will be adjusted by {0} vs. the older file]", 10))
                End If
            End If

            ' Write Cs File To Chip
            If (fStatus = 1) Then
                ' A last argument of 0 writes the full cache to EEPROM. Reading it back with 0
                ' then refills the cache from the chip, so the check that follows shows the app
                ' edit reached the chip.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToChip(uetHandle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 0), 0, "uetCsCacheWriteToChip")
            End If

            ' Read from the chip into the cache
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromChip(uetHandle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 0), 0, "uetCsCacheReadFromChip")
            End If

            ' Check the crystal ftrim values for the write
            If (fStatus = 1) Then
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (app check)")
                If (fStatus = 1) Then
                    ' After the full read from chip, the read is compared with the app value, so
                    ' the section selected at this point is expected to be the application one.
                    If (valueBuffer(0) <> crystalFTrimAppValue) Then
                        Log("ERROR: Application crystal trim value is not as expected")
                        fStatus = 0
                        IncrementFailures()
                    End If
                End If
            End If


            ' OTAU over the bootloader config section
            If (fStatus = 1) Then
                ' Version 0 with offset 0 selects the bootloader section again. Its trim must
                ' still be the value raised by 5, showing the app edit left it untouched.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H0, &H0), 0, "uetCsCacheOtauApp (bootloader CS)")
            End If

            ' Check the crystal ftrim values for the write
            If (fStatus = 1) Then
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (bootloader check)")
                If (fStatus = 1) Then
                    If (valueBuffer(0) <> crystalFTrimBootloaderValue) Then
                        Log("ERROR: Bootloader crystal trim value is not as expected")
                        fStatus = 0
                        IncrementFailures()
                    End If
                End If
            End If

            ' OTAU over the main application config section (with offset)
            If (fStatus = 1) Then
                ' &H3D00 is the offset of the second section listed in the manual-check log, so
                ' this should select the same app section as version &H5 did above.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H0, &H3D00), 0, "uetCsCacheOtauApp (app CS with offset)")
            End If

            ' Check the crystal ftrim values for the write
            If (fStatus = 1) Then
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (app check from offset)")
                If (fStatus = 1) Then
                    If (valueBuffer(0) <> crystalFTrimAppValue) Then
                        Log("ERROR: Application crystal trim value is not as expected")
                        fStatus = 0
                        IncrementFailures()
                    End If
                End If
            End If


            ' Read from the chip into the cache (config only)
            If (fStatus = 1) Then
                ' A last argument of 1 limits the chip read to the config section. The app value
                ' must still come back unchanged, so a config-only read must not lose the section
                ' edited earlier.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromChip(uetHandle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 1), 0, "uetCsCacheReadFromChip (CS only)")
            End If

            ' Check the crystal ftrim values for the write
            If (fStatus = 1) Then
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (app check CS only)")
                If (fStatus = 1) Then
                    If (valueBuffer(0) <> crystalFTrimAppValue) Then
                        Log("ERROR: Application crystal trim value is not as expected")
                        fStatus = 0
                        IncrementFailures()
                    End If
                End If
            End If

            ' Update the keys
            If (fStatus = 1) Then
                ' This adds 1 to the app trim just read, so in the example the app value becomes
                ' 41 while the bootloader value is still 25.
                valueBuffer(0) += 1
                crystalFTrimAppValue = valueBuffer(0)

                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheWriteItem (app, CS only)")
            End If

            ' Write to the chip from the cache (config only)
            If (fStatus = 1) Then
                ' Written with the config-only flag, this app change reaches the chip only through
                ' that path.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToChip(uetHandle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 1), 0, "uetCsCacheWriteToChip (CS only, for app update)")
            End If

            ' OTAU over the bootloader config section (config only)
            If (fStatus = 1) Then
                ' After the config-only write of the app edit, switching to the bootloader section
                ' must still give the bootloader value, so writing one section must leave the
                ' other intact.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H0, &H0), 0, "uetCsCacheOtauApp (bootloader CS, CS only)")
            End If

            ' Check the crystal ftrim values for the write
            If (fStatus = 1) Then
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (bootloader check CS only")
                If (fStatus = 1) Then
                    If (valueBuffer(0) <> crystalFTrimBootloaderValue) Then
                        Log("ERROR: Bootloader crystal trim value is not as expected")
                        fStatus = 0
                        IncrementFailures()
                    End If
                End If
            End If

            ' Update the keys
            If (fStatus = 1) Then
                ' This adds 1 to the bootloader trim just read (25 in the example, now 26), while
                ' 41 stays recorded for the final app check.
                valueBuffer(0) += 1
                crystalFTrimBootloaderValue = valueBuffer(0)

                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheWriteItem (bootloader, CS only)")
            End If

            ' Write to the chip (config only)
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheWriteToChip(uetHandle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 1), 0, "uetCsCacheWriteToChip (CS only, for bootloader update)")
            End If

            ' Read from the chip into the cache (config only)
            If (fStatus = 1) Then
                ' The config-only read after the config-only write must return the bootloader
                ' value, confirming the bootloader edit reached the chip without a full write.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadFromChip(uetHandle, uEnergyTest.TUNER_NVM_TYPE_EEPROM, 1), 0, "uetCsCacheReadFromChip (CS only, app check)")
            End If

            ' Check the crystal ftrim values for the write
            If (fStatus = 1) Then
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (bootloader check CS only 2")
                If (fStatus = 1) Then
                    If (valueBuffer(0) <> crystalFTrimBootloaderValue) Then
                        Log("ERROR: Bootloader crystal trim value is not as expected")
                        fStatus = 0
                        IncrementFailures()
                    End If
                End If
            End If

            ' OTAU over the main application config section
            If (fStatus = 1) Then
                ' Version &H5 must now give the app value raised by 1 (41 in the example), so each
                ' section kept its own latest edit through separate config-only writes.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H5, &H0), 0, "uetCsCacheOtauApp (app CS, CS only, check 2)")
            End If

            ' Check the crystal ftrim values for the write
            If (fStatus = 1) Then
                length = 10
                ResetArray(valueBuffer, 10)
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheReadItem(uetHandle, XTAL_TRIM_KEY_NAME, valueBuffer, length), 0, "uetCsCacheReadItem (app check CS only 2)")
                If (fStatus = 1) Then
                    If (valueBuffer(0) <> crystalFTrimAppValue) Then
                        Log("ERROR: Application crystal trim value is not as expected")
                        fStatus = 0
                        IncrementFailures()
                    End If
                End If
            End If

            ' OTAU which should not have an associated image section in the file
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H7, 0), -40, "uetCsCacheOtauApp (bad version)")
            End If

            ' OTAU at invalid offset
            If (fStatus = 1) Then
                ' Offset &H1234 must be rejected with -40 both with version &H5, which alone
                ' selects a section, and with version 0, so a valid version does not rescue a bad
                ' offset.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H5, &H1234), -40, "uetCsCacheOtauApp (bad offset)")
            End If

            ' OTAU at invalid offset
            If (fStatus = 1) Then
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H0, &H1234), -40, "uetCsCacheOtauApp (bad offset, zero ver)")
            End If

            ' OTAU at offset overflow
            If (fStatus = 1) Then
                ' One past the section offset &H3D00 gives -10, while the unmatched offset &H1234
                ' gives -40, so the two rejections are reported with different codes.
                fStatus = RunTest(GetTick(), uetHandle, uEnergyTest.uetCsCacheOtauApp(uetHandle, &H0, &H3D01), -10, "uetCsCacheOtauApp (invalid offset)")
            End If

            ' This runs whatever fStatus is, so the handle opened above is closed even after a
            ' failed step.
            If (RunTest(GetTick(), uetHandle, uEnergyTest.uetClose(uetHandle), 0, "uetClose") <> 1) Then
                fStatus = 0
            End If

            ' This is only set when the open above succeeds. Otherwise the function returns the
            ' Integer default 0.
            TestPlan_CsKeysOtauApp = fStatus
        End If
    End Function
#End Region
End Class
