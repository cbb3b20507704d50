' Hosts the test panel for the device. It plugs a UetEngine into the test-control base as its
' device control, defines the list of tests, runs them and reports the results, and adds
' cold-reset and reconnect buttons. ConfigureDevice reads the chip version before loading
' firmware. After a successful connection, a tester interface can be opened on its own port. That
' interface's Shared start and stop events switch manual tests off and on, and
' mTesterIfTestsRunning records the state so Reconnect can warn before interrupting it.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.IO

Imports DRANEBEX.HostTools.Common.Transport
Imports DRANEBEX.HostTools.Common.TestControl
Imports DRANEBEX.HostTools.Common.Dialogs

Public Class uEnergyTestControl
    Inherits TestControlBase

    Public Sub New()

        Me.InitializeComponent()

        ' The engine receives Me as its reporter, so its messages appear in this control's report
        ' windows; it is stored as the base DeviceControl.
        TestEngine = New UetEngine(Me)

        MyBase.ButtonUser1.Text = "Cold Reset"
        MyBase.ButtonUser2.Text = "Reconnect"
        MyBase.Option1.Text = "Standard"
        MyBase.Option2.Text = "PER"
        MyBase.Option2.Enabled = False
        ' IMPORTANT NOTE: currently, PER mode is disabled as there are firmware problems
        ' with the OTA core. This mode should remain disabled until issue VMXLVI-2026 is
        ' resolved.

        AddHandler UetTesterInterface.LeTestStarting, AddressOf Me.testerIf_LeTestStarting
        ' These are Shared events, so the handlers fire for any tester interface instance and keep
        ' this control referenced until Dispose removes them.
        AddHandler UetTesterInterface.LeTestStopping, AddressOf Me.testerIf_LeTestStopping
        AddHandler UetTesterInterface.ReconnectRequested, AddressOf Me.testerIf_ReconnectRequested

    End Sub

    ''' <summary>
    ''' Set and cleared by the tester interface start and stop events, and checked by the Reconnect
    ''' button.
    ''' </summary>
    Private mTesterIfTestsRunning As Boolean = False
    ''' <summary>
    ''' Stays Nothing until a connection succeeds with the tester interface enabled.
    ''' </summary>
    Private mTesterIf As UetTesterInterface = Nothing

    ' =========================================================================
    ' Properties
    ' =========================================================================
    Public Property TestEngine() As UetEngine
        Get
            ' DirectCast throws if DeviceControl holds anything other than a UetEngine.
            Return DirectCast(DeviceControl, UetEngine)
        End Get
        Set(ByVal value As UetEngine)
            DeviceControl = value
        End Set
    End Property


    ''' <summary>
    ''' Hidden from the designer and not serialized. The setter gives the settings to the engine
    ''' before the base, so the engine's Connect and ConnectionSettings work with the same object.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Overloads Property Transport As ConnectionSettings
        Get
            Return DirectCast(MyBase.Transport, ConnectionSettings)
        End Get
        Set(ByVal value As ConnectionSettings)
            TestEngine.Transport = value
            MyBase.Transport = value
        End Set
    End Property

    Public ReadOnly Property TesterIf() As UetTesterInterface
        Get
            Return mTesterIf
        End Get
    End Property


    ' =========================================================================
    ' Methods
    ' =========================================================================


    ' ------------------------------------- Install-related events and methods -------------------------------------
    Public Shared Function IsDllValid(ByRef errorMessage As String) As Boolean
        ' valid stays False unless the library answers with zero, and errorMessage is left
        ' untouched on success. The relative file name resolves against the current directory. The
        ' version bytes are read only to prove that the library loads and responds; a load failure
        ' lands in the Catch as its exception message.
        Dim valid As Boolean
        Dim vl As Byte
        Dim vh As Byte
        Dim build As Byte
        Dim flags As Byte

        If File.Exists("uEnergyTest.dll") Then
            Try
                Dim ret As Integer = uetGetVersion(vl, vh, build, flags)
                valid = (ret = 0)
                If Not valid Then
                    errorMessage = String.Format("Unexpected response from '{0}'", "uEnergyTest.dll")
                End If
            Catch ex As Exception
                errorMessage = ex.Message
            End Try
        Else
            errorMessage = String.Format("File '{0}' not found.", "uEnergyTest.dll")
        End If
        Return valid
    End Function

    ''' <summary>
    ''' Both validity hooks delegate to the test's own GetExecuteValidity.
    ''' </summary>
    Protected Overrides Function IsTestValid(theTest As TestBase) As Boolean
        Return theTest.GetExecuteValidity()
    End Function
    Protected Overrides Function ReportTestValidity(theTest As TestBase) As Boolean
        Return theTest.GetExecuteValidity()
    End Function

    ' =========================================================================
    ' Protected Methods
    ' =========================================================================

    ' Device control
    Protected Overrides Sub OnButtonUser1Click(e As EventArgs)
        ' Perform cold reset of chip.
        ' Stop any test already in progress (hanging test may be part of problem)
        StopCurrentTest()
        ' The EnableButtons override below still leaves Reconnect enabled, which remains available
        ' after a failed reset closes the connection.
        EnableButtons(False)
        ' Reset chip via a full load of the patch application firmware
        Dim res As Integer = TestEngine.LoadPtFirmware(True)
        ' LoadPtFirmware(True) skips the CS cache and the version reports, so only the firmware
        ' check and the load decide the outcome.
        If res <> 0 Then
            TestEngine.Close()
        End If
        If res = 0 Then
            ' Reset test parameters to defaults
            ResetTests()
            Report(IReporter.ReportWindows.General, "Chip cold reset: Success")
            EnableButtons(True)
        Else
            Report(IReporter.ReportWindows.General, "Chip cold reset: Failed")
        End If
        MyBase.OnButtonUser1Click(e)
    End Sub


    ''' <summary>
    ''' Asks for confirmation only while tester-driven tests are running. Declining skips both the
    ''' reconnect and the base handler.
    ''' </summary>
    Protected Overrides Sub OnButtonUser2Click(e As EventArgs)
        Dim reconn As Boolean = True

        ' User wants to reopen COM port.
        If mTesterIfTestsRunning Then
            Dim res As DialogResult = MessageBox.Show("Tester driven tests are in progress. Reconnecting will cause them to terminate, and may cause the test equipment to report errors." +
                ControlChars.CrLf +
                " Continue?", "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If res <> DialogResult.Yes Then
                reconn = False
            End If
        End If
        If reconn Then
            DoReconnect()
            MyBase.OnButtonUser2Click(e)
        End If
    End Sub


    ' =========================================================================
    ' Private Methods
    ' =========================================================================

    ' Tester i/f events
    Private Sub testerIf_LeTestStarting(ByVal sender As Object, ByVal e As EventArgs)
        ' Stops the running manual test, then disables the tests and the cold-reset button, so no
        ' manual action runs alongside tester-driven tests until LeTestStopping enables them
        ' again.
        StopCurrentTest()
        mTesterIfTestsRunning = True
        ' Disable test user i/f
        EnableTests(False)
        EnableControl(ButtonUser1, False)
    End Sub

    Private Sub testerIf_LeTestStopping(ByVal sender As Object, ByVal e As EventArgs)
        mTesterIfTestsRunning = False
        ' Enable test user i/f
        EnableTests(True)
        EnableControl(ButtonUser1, True)
    End Sub

    ''' <summary>
    ''' Lets the tester interface use the same reconnect path as the button, without the
    ''' confirmation prompt.
    ''' </summary>
    Private Sub testerIf_ReconnectRequested(ByVal sender As Object, ByVal e As EventArgs)
        DoReconnect()
    End Sub

    ''' <summary>
    ''' TWO_WIRE selects the two-wire interface and any other protocol selects the HCI one; it opens
    ''' on the tester port and baud from the settings. DoReconnect closes the previous interface
    ''' before a new connection is made.
    ''' </summary>
    Private Sub uEnergyTestControl_ConnectionSuccess(sender As Object, e As EventArgs) Handles Me.ConnectionSuccess
        If Transport.TesterIfEnabled Then
            Report(IReporter.ReportWindows.Test, "*** TESTER INTERFACE ENABLED ***")
            If Transport.TesterIfProtocol = UetTesterInterface.UartProtocol.TWO_WIRE Then
                mTesterIf = New UetTesterInterfaceTwoWire(Me, TestEngine)
            Else
                mTesterIf = New UetTesterInterfaceHci(Me, TestEngine)
            End If
            mTesterIf.Open(Transport.TesterIfPort, Transport.TesterIfBaud)
        End If
    End Sub

    ''' <summary>
    ''' Tears down in order. It stops the test and the connection timer so nothing keeps using the
    ''' engine, closes the engine and the tester interface, resets the UI, then shows the settings
    ''' dialog. Only OK restarts the connection timer; otherwise everything stays closed.
    ''' </summary>
    Private Sub DoReconnect()
        StopCurrentTest()
        StopConnectionTimer()

        TestEngine.Close()
        If mTesterIf IsNot Nothing Then
            mTesterIf.Close()
        End If

        ResetUI()

        If TestEngine.ConnectionSettings.ShowDialog() = DialogResult.OK Then
            StartConnectionTimer()
        End If

    End Sub

    ''' <summary>
    ''' The order of the calls sets the list order. The two TestBase.NoTest entries sit between the
    ''' radio, I/O and UART loopback groups.
    ''' </summary>
    Protected Overrides Sub DefineTests()
        AddTest(New CarrierWaveTest())
        AddTest(New XtalTrimTest())
        AddTest(New RadioStopTest())
        AddTest(New SetTxPowerLevelTest())
        AddTest(New TransmitPktTest())
        AddTest(New ReceiveTest())

        AddTest(TestBase.NoTest)

        AddTest(New SetPioTest())
        AddTest(New GetPioTest())
        AddTest(New SetAioTest())
        AddTest(New GetAioTest())
        AddTest(New SetLedTest())

        AddTest(TestBase.NoTest)

        AddTest(New UartLbTest())
    End Sub

    ''' <summary>
    ''' RunTest returns 0 for success, 1 for success with a warning, and anything else for failure.
    ''' theMessage is a format string whose {0} becomes "successful" or "failed", and theWarning
    ''' carries the warning or error text. For example, result 1 gives the successful line and then
    ''' a tabbed Warning line. Only result 0 with a nonzero period makes the test the
    ''' ContinuousTest. Exceptions are reported, not rethrown.
    ''' </summary>
    Protected Overrides Sub PerformTest(theTest As TestBase)
        Try
            ' Run the test.
            Dim result As Integer
            Dim theMessage As String = ""

            Dim theWarning As String = ""

            result = theTest.RunTest(theMessage, theWarning)

            ' Report the outcome.
            If Not String.IsNullOrEmpty(theMessage) Then
                If (result = 0) Or (result = 1) Then
                    Report(IReporter.ReportWindows.Test, String.Format(theMessage, "successful"))
                    If result = 1 Then
                        Report(IReporter.ReportWindows.Test, String.Format("{0}Warning: {1}", ControlChars.Tab, theWarning))
                    End If
                Else
                    Report(IReporter.ReportWindows.Test, String.Format(theMessage, "failed"))
                    Report(IReporter.ReportWindows.Test, String.Format("{0}Error: {1}", ControlChars.Tab, theWarning))
                End If
            End If
            If result = 0 Then
                Dim continuousTestPeriodMs As Integer = theTest.GetContinuousTestPeriod()
                If continuousTestPeriodMs <> 0 Then
                    ContinuousTest = theTest
                    ' The timer interval is now set based on ContinuousTest.GetContinuousTestPeriod()
                End If
            End If

            ' Deal with exceptions expected...
        Catch ovflt As OverflowException
            ' An exception has been thrown in the parsing of the test parameters.
            Report(IReporter.ReportWindows.Test, "Overflow during parameter conversion. Correct the parameter value(s).")

            ' Deal with any other exceptions...
        Catch generalEx As Exception
            Report(IReporter.ReportWindows.Test, "Exception thrown by test: " + generalEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only tests derived from ContinuousTest (not the base type itself) that have continuous
    ''' mode on; otherwise it returns -1 without a report. A nonzero result reports the library's
    ''' last-error text, as a warning for 1 and as an error otherwise.
    ''' </summary>
    Protected Overrides Function PerformContinuousTest(theTest As TestBase) As Integer
        Dim ret As Integer = -1
        If theTest.[GetType]().IsSubclassOf(GetType(ContinuousTest)) AndAlso DirectCast(theTest, ContinuousTest).IsContinuousEnabled() Then
            ret = theTest.PerformContinuousTest()

            If ret <> 0 Then
                Dim msg As String = Marshal.PtrToStringAnsi(uetGetLastError(TestEngine.ConnHandle))
                If ret = 1 Then
                    Report(IReporter.ReportWindows.Test, String.Format("{0}Warning: {1}", ControlChars.Tab, msg))
                Else
                    Report(IReporter.ReportWindows.Test, String.Format("{0}Error: {1}", ControlChars.Tab, msg))
                End If
            End If
        End If
        Return ret
    End Function

    Protected Overrides Function ConfigureDevice() As Boolean
        ' The chip version is read first so that mChipName is set for the firmware target check.
        ' If that read fails, the load is skipped and False is returned.
        Dim ret As Integer = TestEngine.GetChipVersion()
        If ret = 0 Then
            ret = TestEngine.LoadPtFirmware()
        End If
        Return ret = 0
    End Function

    ''' <summary>
    ''' Reconnect is enabled whatever the value of enable, so the user can always reopen the
    ''' connection.
    ''' </summary>
    Protected Overrides Sub EnableButtons(enable As Boolean)
        MyBase.EnableButtons(enable)
        EnableControl(MyBase.ButtonUser2, True)
    End Sub


End Class
' class uEnergyTestControl
