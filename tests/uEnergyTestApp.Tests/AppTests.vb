Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports DRANEBEX.HostTools.Common.Dialogs
Imports DRANEBEX.HostTools.uEnergyTestApp

''' <summary>
''' Every test here drives the one Testdialog that AppDriver keeps for the whole run. Test
''' parallelization is off for the assembly, so the tests take turns on it and each sees the state
''' the previous test left.
''' </summary>
Public Class ConnectionTests

    ''' <summary>
    ''' OK connects, reports the chip and the ptest build info, and fills the CS cache from the
    ''' chosen source (the chip's NVM holds version 5, the file version 7).
    ''' </summary>
    <Theory>
    <InlineData("PTEST", Nothing)>
    <InlineData("CHIP_NVM", "  CS Source Version ID = 5 (0x0005)")>
    <InlineData("FILE", "  CS Source Version ID = 7 (0x0007)")>
    Public Sub ConnectConfiguresChipPtestAndCsCache(ByVal source As String, ByVal csVersion As String)
        ' The path is fixed, so every theory case rewrites the same temp file. Its name goes into
        ' the dialog in all three cases, and the radio buttons decide which CS source is used.
        Dim csFile As String = Path.Combine(Path.GetTempPath(), "uet-app-cs.xuv")
        File.WriteAllText(csFile, "@000000 C5DB" & vbLf & "@000001 0007" & vbLf & "@000002 001F" & vbLf & "@000003 000F" & vbLf & "@000004 0040" & vbLf & "@00001F 0020" & vbLf & "@000020 0020" & vbLf)
        ' Connect has already chosen ptest as CS source, OTAU CS disabled and no tester; this
        ' lambda only overrides those defaults. For "PTEST" both source buttons are set False and
        ' OTAU stays disabled. For "FILE" the chip button is False, the file button True and the
        ' OTAU version button True.
        Dim log As String = Connect(Sub(s)
                                        s.RadBtnCsSourceChip.Checked = source = "CHIP_NVM"
                                        s.RadBtnCsSourceFile.Checked = source = "FILE"
                                        s.TextBoxCsSourceFile.Text = csFile
                                        s.RadBtnOtauDranebexVer.Checked = source <> "PTEST"
                                    End Sub)
        Assert.Contains("DRANEBEX101x (Hardware ID 0x412B)", log)
        Assert.Contains("ptest firmware loaded", log)
        Assert.Contains("  Build Info = bdk", log)
        Assert.Contains("  API Version = 0x00010001", log)
        ' Comparing two booleans checks both directions: the OTAU line must appear for CHIP_NVM
        ' and FILE and must be absent for PTEST.
        Assert.Equal(csVersion IsNot Nothing, log.Contains("  Using OTAU App CS"))
        If csVersion IsNot Nothing Then Assert.Contains(csVersion, log)
        Assert.DoesNotContain("ERROR", log)
    End Sub

    ''' <summary>
    ''' A bad OTAU offset is refused with its message and the dialog stays; a valid OK saves the
    ''' choices, which the next dialog loads.
    ''' </summary>
    <Fact>
    Public Sub BadOtauOffsetIsRefusedAndChoicesAreSaved()
        ' Started connects only when no program is running; ConnectionDialog then presses
        ' Reconnect on the running one.
        Started()
        Dim settings As ConnectionSettings = ConnectionDialog()
        OnUiDo(Sub()
                   settings.ChkBoxTesterIfEnable.Checked = False
                   settings.RadBtnCsSourceChip.Checked = True
                   settings.RadBtnNvmTypeSpiFlash.Checked = True
                   settings.RadBtnOtauAppOffset.Checked = True
                   ' An empty offset with the app-offset option chosen is the input that must be
                   ' refused.
                   settings.TextBoxOtauAppOffset.Text = ""
               End Sub)
        ' BeginInvoke is needed because the OK handler shows a modal message box. A blocking
        ' Invoke would wait on it, and the test thread could not close it.
        Dim refusing As IAsyncResult = Later(AddressOf settings.BtnOk.PerformClick)
        Assert.Equal("Invalid value for OTAU application offset. Must be hexadecimal, max value 0xFFFF.", CloseMessageBox())
        ' A click made before this handler returns (inside the closing message box's loop) would
        ' have its OK undone by this handler.
        WaitFor("the refusal", Function() refusing.IsCompleted)
        ' Still visible after the refusal means the dialog was not accepted.
        Assert.True(OnUi(Function() settings.Visible))

        ' "0" is a valid offset; it is the value later expected back as the saved offset.
        OnUiDo(Sub() settings.TextBoxOtauAppOffset.Text = "0")
        Assert.Contains("  Using OTAU App CS", PressOk(settings))
        ' A fresh dialog is shown on the UI thread so it loads the saved choices; Using disposes
        ' it afterwards. The joined order is source, NVM type, OTAU option, offset and tester
        ' flag.
        Dim saved As String = OnUi(Function()
                                       Using again As New ConnectionSettings()
                                           again.Show()
                                           Return String.Join(" ", again.DeviceConfigSource, again.DeviceNvmType, again.OtauAppCsOption, again.OtauAppOffsetBytes, again.TesterIfEnabled)
                                       End Using
                                   End Function)
        Assert.Equal("CHIP_NVM SPI_FLASH APP_OFFSET 0 False", saved)
    End Sub

    ''' <summary>
    ''' Closing the test panel, as the window's closing does, releases the chip's handle (the
    ''' stand-in refuses to close it again); Reconnect opens a new one.
    ''' </summary>
    <Fact>
    Public Sub ClosingThePanelReleasesTheChip()
        Started()
        ' The handle must be read before Close, while the panel still holds its engine.
        Dim handle As IntPtr = OnUi(Function() Control().TestEngine.ConnHandle)
        OnUiDo(Sub() Control().Close())
        ' A nonzero result from a second close shows the panel's Close already released this
        ' handle.
        Assert.NotEqual(0, uEnergyTest.uetClose(handle))
        ' Reconnecting leaves a live connection for the tests that follow.
        Assert.Contains("ptest firmware loaded", Connect())
    End Sub

End Class

''' <summary>
''' RunTest returns only what the Test report gained during the call. The Progress report keeps
''' growing across tests, so its checks see everything reported so far.
''' </summary>
Public Class TestPanelTests

    ''' <summary>
    ''' Every one-shot test of the radio, pin/LED and UART groups reports "successful"; the Get
    ''' tests report what the Set tests put.
    ''' </summary>
    <Fact>
    Public Sub EachTestGroupRunsAndReportsSuccess()
        Started()
        For Each name As String In {"CW TRANSMIT", "CRYSTAL TRIM SET", "RADIO STOP", "TX POWER LEVEL SET", "PIO SET", "PIO GET", "AIO SET", "AIO GET", "LED SET", "UART LOOPBACK"}
            ' The values fill grid rows in order: row 0 is always kept, and only AIO SET gets
            ' "1200" in row 1.
            Assert.Contains(name & " successful", RunTest(name, Nothing, If(name = "AIO SET", "1200", Nothing)))
        Next
        Assert.Contains("PIO Direction: 0xFFFFF000", Report("Progress"))
        Assert.Contains("AIO Voltage: 1200", Report("Progress"))
    End Sub

    <Fact>
    Public Sub BadParameterValueReportsOverflow()
        Started()
        ' The bad value is typed into row 0 and rejected before the test runs; the second run
        ' shows the same row accepts "39".
        Assert.Contains("Overflow during parameter conversion. Correct the parameter value(s).", RunTest("CW TRANSMIT", "300"))
        Assert.Contains("CW TRANSMIT successful", RunTest("CW TRANSMIT", "39"))
    End Sub

    <Fact>
    Public Sub PacketTransmitCountsDownToAllSent()
        Started()
        ' Only row 3 is changed, to "2000"; rows 0–2 keep their shown values.
        Assert.Contains("PACKET TRANSMIT successful", RunTest("PACKET TRANSMIT", Nothing, Nothing, Nothing, "2000"))
        WaitFor("all packets sent", Function() Report("Progress").Contains("All packets sent"))
        Assert.Contains("Packets left to send = ", Report("Progress"))
    End Sub

    <Fact>
    Public Sub ReceiveReportsPacketsAndRssiUntilStopped()
        Started()
        Assert.Contains("RECEIVE successful", RunTest("RECEIVE"))
        WaitFor("RSSI", Function() Report("Progress").Contains("Average RSSI (approx.) = -60 dBm"))
        Assert.Contains("Packets received = ", Report("Progress"))
        OnUiDo(Sub() Click("Stop"))
        ' The length is recorded just after Stop; if it is unchanged 1.5 s later, no more progress
        ' was reported.
        Dim stopped As Integer = Report("Progress").Length
        Thread.Sleep(1500)
        Assert.Equal(stopped, Report("Progress").Length)
    End Sub

    ''' <summary>Cold reset reloads the firmware and puts the parameters back to their defaults.</summary>
    <Fact>
    Public Sub ColdResetRestoresDefaultsAndReconnectConnectsAgain()
        Started()
        ' The trim is first moved off its default so that the reset has something to restore.
        RunTest("CRYSTAL TRIM SET", "10")
        Dim start As Integer = Report("General").Length
        OnUiDo(Sub() Click("Cold Reset"))
        Assert.Contains("Chip cold reset: Success", Report("General").Substring(start))
        ' Parameter reselects the test and reads row 0, which must show the default again.
        Assert.Equal("32", Parameter("CRYSTAL TRIM SET", 0))
        Dim log As String = Connect()
        Assert.Contains("Opening ", log)
        Assert.Contains("ptest firmware loaded", log)
    End Sub

    <Fact>
    Public Sub AboutOpensFromTheMenu()
        Started()
        ' The About dialog is modal, so the click goes through BeginInvoke and CloseModal waits
        ' for it. The About entry is item 0 of the window's context menu.
        Later(Sub() Control().FindForm().ContextMenu.MenuItems(0).PerformClick())
        Assert.IsType(Of AboutDialog)(CloseModal("AboutDialog"))
    End Sub

End Class

''' <summary>
''' Test equipment on a serial port (socat's pty pair; the process needs the stubs' ptyshim.so in
''' LD_PRELOAD for Mono to open it) starts and ends LE tests; reset asks for a reconnect.
''' </summary>
Public Class TesterInterfaceTests

    ''' <summary>
    ''' Each row gives the enum name for the dialog, the letester mode, and the start and end
    ''' answers that letester prints.
    ''' </summary>
    <Theory>
    <InlineData("TWO_WIRE", "two-wire", "< LE_Test_Status_Event: success", "< LE_Packet_Report_Event: ")>
    <InlineData("HCI", "hci", "< Command Complete opcode 0x201D status 0x00", "< Command Complete opcode 0x201F status 0x00 packets ")>
    Public Sub TesterStartsEndsAndResets(ByVal protocol As String, ByVal mode As String, ByVal startAnswer As String, ByVal endAnswer As String)
        Const port As String = "/dev/ttyUSB9", tester As String = "/tmp/uet-app-tester"
        Started()
        ' Removing any stale link lets socat create the port path afresh.
        File.Delete(port)
        Using socat As Process = Process.Start("socat", String.Format("pty,link={0},raw,echo=0 pty,link={1},raw,echo=0", port, tester))
            Try
                ' The tester side exists once socat has set up the pty pair.
                WaitFor("socat", Function() File.Exists(tester))
                Dim log As String = Connect(Sub(s)
                                                s.ChkBoxTesterIfEnable.Checked = True
                                                s.ComboTesterPort.SelectedItem = port
                                                ' The same 19200 baud is passed to letester, so both
                                                ' ends of the pty pair agree.
                                                s.ComboBoxTesterBaud.SelectedItem = 19200UI
                                                s.ComboBoxTesterProtocol.SelectedItem = [Enum].Parse(GetType(UetTesterInterface.UartProtocol), protocol)
                                            End Sub)
                Assert.True(log.Contains("Tester interface on " & port), log)

                Assert.Contains(startAnswer, LeTester(mode, "rx 3"))
                ' While the tester runs a test, the panel that holds the test list is disabled.
                WaitFor("tests disabled", Function() Not Find(Of ListBox)(Control(), Nothing).Parent.Enabled)
                Assert.Equal(UetTesterInterface.TestStatus.RX_TEST, Control().TesterIf.Status)
                Thread.Sleep(500)
                ' After the receive test has run for about 500 ms, the packet count in the end
                ' answer must fall between 1 and 1000.
                Assert.InRange(Packets(LeTester(mode, "end"), endAnswer), 1, 1000)
                WaitFor("tests enabled", Function() Find(Of ListBox)(Control(), Nothing).Parent.Enabled)
                Assert.Equal(UetTesterInterface.TestStatus.IDLE, Control().TesterIf.Status)

                ' A transmit test ended this way reports zero received packets.
                Assert.Equal(0, Packets(LeTester(mode, "tx 5 37 0 wait 300 end"), endAnswer))
                ' HCI confirms the reset with its own command-complete line; two-wire answers with
                ' the same status line as a start. The program then opens the connection dialog by
                ' itself, so Reconnect is not pressed.
                Assert.Contains(If(mode = "hci", "opcode 0x0C03 status 0x00", startAnswer), LeTester(mode, "reset"))
                Assert.Contains("ptest firmware loaded", Connect(reconnect:=False))
            Finally
                ' Killing socat and deleting both links lets the next theory case recreate them.
                socat.Kill()
                File.Delete(port)
                File.Delete(tester)
            End Try
        End Using
    End Sub

    Private Function Packets(ByVal answers As String, ByVal ended As String) As Integer
        Assert.Contains(ended, answers)
        ' The count is the first word after the end answer. Example: with the two-wire end answer
        ' followed by "42" and a newline, the text after it splits on space and newline, and the
        ' first piece is "42".
        Return Integer.Parse(answers.Substring(answers.IndexOf(ended) + ended.Length).Split(" "c, CChar(vbLf))(0))
    End Function

    Private Function LeTester(ByVal mode As String, ByVal commands As String) As String
        ' letester is run from the test output folder with the tester path, baud, mode and
        ' commands as arguments.
        Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "letester"), "/tmp/uet-app-tester 19200 " & mode & " " & commands)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            ' All output is read before WaitForExit; a full output pipe would otherwise keep the
            ' process from exiting.
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

End Class
