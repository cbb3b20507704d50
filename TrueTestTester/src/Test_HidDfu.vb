Imports System.Runtime.InteropServices

''' <summary>
''' Test subject for the HidDfu library. Apart from SendCommand, the plans expect the device to be
''' enumerated in DFU mode before they start.
''' </summary>
Friend Class Test_HidDfu
    Inherits Test

    ''' <summary>
    ''' IDs used to find the device in DFU mode. SendCommand uses PID &amp;H1001 instead, for the
    ''' running firmware.
    ''' </summary>
    Private Const DFU_MODE_VID As UShort = &HA02
    Private Const DFU_MODE_PID As UShort = &HFFFE
    Private Const DFU_MODE_USAGE As UShort = &H1
    Private Const DFU_MODE_USAGE_PAGE As UShort = &HFF00

    ''' <summary>
    ''' Must already exist as a read-only file in the test folder. The backup into it starts with 0
    ''' and ends with -3.
    ''' </summary>
    Private Const FNAME_BACKUP_READ_ONLY As String = "readonly.dfu"
    Private Const FNAME_BACKUP As String = "backup.dfu"
    Private Const FNAME_BACKUP_POST_UPGRADE As String = "backup_post_upgrade.dfu"

    Public Overrides ReadOnly Property SubjectDllName As String
        Get
            Return "HidDfu"
        End Get
    End Property

    Public Overrides Sub Close()
        'Nothing to do because this is dynamically loaded and will cause an exception if called
    End Sub

    ''' <summary>
    ''' Any call into HidDfu makes the runtime load the DLL. The version query is used as the probe
    ''' because its outputs are simply discarded.
    ''' </summary>
    Public Overrides Sub DllsExistTestFunc()
        Dim major As UShort, minor As UShort
        Dim release As UShort, build As UShort
        HidDfu.hidDfuGetVersion(major, minor, release, build)
    End Sub

    Public Sub New()
        ' HOW TO ADD TEST PLAN
        ' 1) Call AddTestPlan (see below)
        ' 2) Create new testplan function with signature "Private Function
        '    TestPlan_X() As Integer", where X is a unique identifier
        ' 3) Assign testplan function to delegate - TestPlanFunc

        AddTestPlan("Versions", AddressOf TestPlan_Versions, ConnType.NONE, ConnType.NONE, "This tests version related functions.")

        AddTestPlan("ConnectDisconnect", _
                    AddressOf TestPlan_ConnectDisconnect, _
                    ConnType.NONE, _
                    ConnType.NONE, _
                    "This tests connection and disconnection functions using Gordon/Elvis " & _
                     "hardware and firmware as mentioned in TOOL-240. " & vbCrLf & _
                     "The device must be in DFU mode prior to testing (""btcli USB"", " & _
                     """rawbcset 37"", ""quit""). " & vbCrLf & _
                     "The device is not reset after this test.")

        AddTestPlan("BackupUpgrade", _
                    AddressOf TestPlan_BackupUpgrade, _
                    ConnType.NONE, _
                    ConnType.NONE, _
                    "This tests backup and upgrade functions using Gordon/Elvis " & _
                     "hardware and firmware as mentioned in TOOL-240. " & vbCrLf & _
                     "The device must be in DFU mode prior to testing (""btcli USB"", " & _
                     """rawbcset 37"", ""quit""). " & vbCrLf & _
                     "The device not reset after this test, and therefore should be put in " & _
                     "DFU mode prior to each test run.")

        AddTestPlan("SendCommand", _
                    AddressOf TestPlan_SendCommand, _
                    ConnType.NONE, _
                    ConnType.NONE, _
                    "This tests sending custom commands using Gordon hardware." & vbCrLf & _
                     "The firmware attached to B-135239 must be running (and device reset) " & _
                     "prior to running this test.")
    End Sub

    ''' <summary>
    ''' Adds a per-library subfolder, e.g. TestFilesFolder &amp; "HidDfu\" &amp; "backup.dfu".
    ''' </summary>
    Protected Overrides Function GetTestFilePath(ByRef fileName As String) As String
        Return Me.TestFilesFolder + Me.SubjectDllName + "\" + fileName 'we add a subfolder for the different functions
    End Function

    'override because SPI ports are not used for this interface
    Public Overrides Function GetCurrentSpiPorts(ByRef ports As System.Text.StringBuilder, ByRef trans As System.Text.StringBuilder, ByRef count As UShort) As Boolean
        'display that there are no ports/trans available for this interface
        count = 0
        ' True with count 0 reports success with an empty port list; ports and trans are left
        ' untouched.
        Return True
    End Function

    ''' <summary>
    ''' Wraps the base timed check and appends the library's last-error text whenever the call
    ''' returned nonzero. It is labelled "Error" when that code was not expected and "Expected
    ''' error" when it was. A 0 result logs no extra text, even when a failure code was expected.
    ''' </summary>
    Private Overloads Function RunTest(ByVal startTick As Integer, ByVal result As Integer, ByVal expected As Integer, ByRef Name As String) As Integer
        Dim ret As Integer = MyBase.RunTest(startTick, result, expected, Name)
        If (expected <> result) AndAlso (result <> 0) Then
            Log(vbTab & "Error = " & Marshal.PtrToStringAnsi(HidDfu.hidDfuGetLastError))
        ElseIf result <> 0 Then
            Log(vbTab & "Expected error, detail = " & Marshal.PtrToStringAnsi(HidDfu.hidDfuGetLastError))
        End If
        Return ret
    End Function

    Private Function TestPlan_Versions() As Integer
        Dim build, major, minor, release As UShort

        'start test
        Dim ret As Integer = Me.RunTest(HidDfu.hidDfuGetVersion(major, minor, release, build), 0, "hidDfuGetVersion")

        ' If a command issue occurs don't continue to list the version, just return ret to get the failure.
        If ret <> Test.PASS Then
            ' The version call goes through the base untimed RunTest, so no last-error text is
            ' logged for it.
            Return ret
        End If
        ' A command issue did not occure so log the version number.
        Log("Version number:")
        Log(vbTab & "Major = " & major)
        Log(vbTab & "Minor = " & minor)
        Log(vbTab & "Release = " & release)
        Log(vbTab & "Build = " & build)

        Return Test.PASS
    End Function

    ''' <summary>
    ''' Polls every 500 ms and logs each reading. The loop ends only when progress reads exactly
    ''' 100, so even a failing operation must reach 100 before its result code is read. The
    ''' read-only backup step relies on this.
    ''' </summary>
    Private Function WaitForCompletion() As Integer
        Dim progress As Byte = 0

        Do
            progress = HidDfu.hidDfuGetProgress
            Log("Progress = " & progress & "%")
            Threading.Thread.Sleep(500)
        Loop While progress <> 100

        Return HidDfu.hidDfuGetResult()
    End Function

    ''' <summary>
    ''' File.Delete does nothing for a missing file, and a missing folder is ignored here. Any other
    ''' I/O error propagates out of the plan.
    ''' </summary>
    Private Sub DeleteTestFiles()
        Try
            System.IO.File.Delete(Me.GetTestFilePath(FNAME_BACKUP))
            System.IO.File.Delete(Me.GetTestFilePath(FNAME_BACKUP_POST_UPGRADE))
        Catch ex As System.IO.DirectoryNotFoundException
            'Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Each connect step runs only if the previous steps passed. The disconnect steps run
    ''' regardless, so the handle is released after a failed connect, and a failing disconnect
    ''' forces FAIL.
    ''' </summary>
    Private Function TestPlan_ConnectDisconnect() As Integer
        Dim ret As Integer = Test.PASS

        ' Try to disconnect when not connected.
        ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuDisconnect(), 0, "hidDfuDisconnect (not opened)")

        ' Try to connect with ingored usage params, should pass if VID, PID, are corect.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, 0, 0), 0, "hidDfuConnect (ingore usage params)")
        End If

        ' Try to disconnect after connecting with ingored params, should pass.
        If Me.RunTest(Me.GetTick(), HidDfu.hidDfuDisconnect(), 0, "hidDfuDisconnect") <> Test.PASS Then
            ret = Test.FAIL
        End If

        ' Try to connect with usage params, should pass if VID, PID, usage, usage page are corect.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, DFU_MODE_USAGE, DFU_MODE_USAGE_PAGE), 0, "hidDfuConnect (with usage params)")
        End If

        ' Try to connect a 2nd time while alrady connected, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, DFU_MODE_USAGE, DFU_MODE_USAGE_PAGE), -2, "hidDfuConnect (2nd time)")
        End If

        ' Try to disconnect after connecting with params, should pass.
        If Me.RunTest(Me.GetTick(), HidDfu.hidDfuDisconnect(), 0, "hidDfuDisconnect") <> Test.PASS Then
            ret = Test.FAIL
        End If

        ' Try to disconnect when not connected.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuDisconnect(), 0, "hidDfuDisconnect (Again after disconnect)")
        End If

        ' Try to connect with invalid params, should fail.
        If ret = Test.PASS Then
            ' -2 is the code expected both for a second connect while connected and for unknown
            ' IDs.
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuConnect(0, 0, 0, 0), -2, "hidDfuConnect (bad params)")
        End If

        Return ret
    End Function

    Private Function TestPlan_BackupUpgrade() As Integer
        Dim ret As Integer = Test.PASS

        ' Removes outputs of earlier runs, so a stale backup.dfu cannot satisfy the comparison
        ' further down.
        DeleteTestFiles()

        'connect
        ret = Me.RunTest( _
            Me.GetTick(), _
            HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, 0, 0), _
            0, _
            "hidDfuConnect")

        ' Try to backup with an invalid file name, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuBackup(""), -11, "hidDfuBackup (invalid file name)")
        End If

        'backup to a read-only file, wait for it to fail
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuBackup(Me.GetTestFilePath(FNAME_BACKUP_READ_ONLY)), 0, "hidDfuBackup (read-only file)")
        End If
        If ret = Test.PASS Then
            ' The backup start returned 0 above. The write failure only shows up as -3 in the
            ' final result.
            ret = Me.RunTest(Me.GetTick(), WaitForCompletion(), -3, "WaitForCompletion (backup, read-only file)")
        End If

        'backup to result file
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuBackup(Me.GetTestFilePath(FNAME_BACKUP)), 0, "hidDfuBackup")
        End If

        ' Try to backup again while the backup is running, should fail.
        If ret = Test.PASS Then
            ' The -14 busy checks must come right after the start call and before
            ' WaitForCompletion. Once the operation has finished, these calls would get other
            ' codes.
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuBackup(Me.GetTestFilePath(FNAME_BACKUP)), -14, "hidDfuBackup (while backup running)")
        End If

        ' Try to upgrade while the backup is running, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuUpgrade(Me.GetTestFilePath(FNAME_BACKUP)), -14, "hidDfuUpgrade (while backup running)")
        End If

        ' Try to reset while the backup is running, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuResetDevice, -14, "hidDfuResetDevice (while backup running)")
        End If

        ' Try to disconnect while the backup is running, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuDisconnect, -14, "hidDfuDisconnect (while backup running)")
        End If

        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), WaitForCompletion(), 0, "WaitForCompletion (backup)")
        End If

        ' Try to upgrade with an invalid file name, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuUpgrade(""), -11, "hidDfuUpgrade (invalid file name)")
        End If

        'upgrade from backup file
        If ret = Test.PASS Then
            ' Upgrades with the image just backed up, so the device content should not change. The
            ' post-upgrade backup must then be byte-identical to it.
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuUpgrade(Me.GetTestFilePath(FNAME_BACKUP)), 0, "hidDfuUpgrade")
        End If

        ' Try to upgrade again while the upgrade is running, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuUpgrade(Me.GetTestFilePath(FNAME_BACKUP)), -14, "hidDfuUpgrade (while upgrade running)")
        End If

        ' Try to backup while the upgrade is running, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuBackup(Me.GetTestFilePath(FNAME_BACKUP)), -14, "hidDfuBackup (while upgrade running)")
        End If

        ' Try to reset while the upgrade is running, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuResetDevice, -14, "hidDfuResetDevice (while upgrade running)")
        End If

        ' Try to disconnect while the upgrade is running, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuDisconnect, -14, "hidDfuDisconnect (while upgrade running)")
        End If

        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), WaitForCompletion(), 0, "WaitForCompletion (upgrade)")
        End If

        ' Backup again and make sure that the backup and the previous backup to file match.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuBackup(Me.GetTestFilePath(FNAME_BACKUP_POST_UPGRADE)), 0, "hidDfuBackup (post upgrade)")
        End If
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), WaitForCompletion(), 0, "WaitForCompletion (backup, post upgrade)")
        End If
        If ret = Test.PASS Then
            ret = Me.FilesMatch(Me.GetTestFilePath(FNAME_BACKUP), Me.GetTestFilePath(FNAME_BACKUP_POST_UPGRADE))
            If ret <> Test.PASS Then
                Me.Log("ERROR: DFU files don't match (" & Me.GetTestFilePath(FNAME_BACKUP) & ", " & Me.GetTestFilePath(FNAME_BACKUP_POST_UPGRADE) & ")")
                ' FilesMatch bypasses RunTest, so its failure is counted here.
                Me.IncrementFailures()
            End If
        End If

        ' Try to reset.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuResetDevice, 0, "hidDfuResetDevice")
        End If

        'try reset again, should fail
        If ret = Test.PASS Then
            ' After a successful reset the handle is still open, but reset, upgrade and backup are
            ' all expected to return -1.
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuResetDevice, -1, "hidDfuResetDevice (2nd call)")
        End If

        ' Try to upgrade after the reset, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuUpgrade(Me.GetTestFilePath(FNAME_BACKUP)), -1, "hidDfuUpgrade (after reset)")
        End If

        ' Try to backup after the reset, should fail.
        If ret = Test.PASS Then
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuBackup(Me.GetTestFilePath(FNAME_BACKUP)), -1, "hidDfuBackup (after reset)")
        End If

        'disconnect
        If Me.RunTest(Me.GetTick(), HidDfu.hidDfuDisconnect(), 0, "hidDfuDisconnect") <> Test.PASS Then
            ' Disconnect always runs so the handle is closed even when an earlier step failed.
            ret = Test.FAIL
        End If

        ' Wait for re-enumeration, then try to reconnect to the device after the reset, should fail.
        If ret = Test.PASS Then
            ' After the reset the DFU-mode IDs must no longer be found, so -2 is expected. For the
            ' same reason each run needs the device put back into DFU mode first.
            Me.Log("Waiting for " & 3000 & "ms for re-enumeration")
            Threading.Thread.Sleep(3000)

            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuConnect(DFU_MODE_VID, DFU_MODE_PID, 0, 0), -2, "hidDfuConnect (after reset)")
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Connects with PID &amp;H1001 rather than DFU_MODE_PID, to the running firmware the note
    ''' above names. The connect can fail intermittently while that firmware starts up.
    ''' </summary>
    Private Function TestPlan_SendCommand() As Integer
        'NOTE: This test plan requires that the "RUNNING_FW_B-135239" file be running on the HID Dfu device

        Dim ret As Integer = Test.PASS

        ' Try to connect. The firmware takes a very long time to start up, throughout that time the USB device is sometimes
        ' enumerated and other times not. This means connecting sometimes fails and sometimes succeeds.
        ret = Me.RunTest( _
            Me.GetTick(), _
            HidDfu.hidDfuConnect(DFU_MODE_VID, &H1001, DFU_MODE_USAGE, DFU_MODE_USAGE_PAGE), _
            0, _
            "hidDfuConnect")

        ' Byte 0 stays 0 for both commands; only bytes 1 and 2 change. 00 01 is the step named
        ' LED0 on and 00 02 the step named LED0 off.
        Dim command(0 To 2) As Byte
        command(0) = &H0
        If ret = Test.PASS Then
            command(1) = &H0
            command(2) = &H1
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuSendCommand(command(0), command.Length), 0, "hidDfuSendCommand (LED0 on)")
            If ret = Test.PASS Then
                Me.Log("LED0 on for " & (3000.ToString & "ms"))
                ' Holds each LED state for 3 s, the duration written to the log.
                Threading.Thread.Sleep(3000)
            End If
        End If
        If ret = Test.PASS Then
            command(1) = &H0
            command(2) = &H2
            ret = Me.RunTest(Me.GetTick(), HidDfu.hidDfuSendCommand(command(0), command.Length), 0, "hidDfuSendCommand (LED0 off)")
            If ret = Test.PASS Then
                Me.Log("LED0 now off")
                Threading.Thread.Sleep(3000)
            End If
        End If

        'disconnect
        If Me.RunTest(Me.GetTick(), HidDfu.hidDfuDisconnect(), 0, "hidDfuDisconnect") <> Test.PASS Then
            ' Runs regardless of ret so the connection is always released.
            ret = Test.FAIL
        End If

        Return ret
    End Function

End Class
