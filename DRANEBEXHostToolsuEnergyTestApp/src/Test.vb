' Wraps each uEnergyTest native call as a named test object with editable parameters, built on
' TestBase. RunTest calls a subclass's PerformTest, which passes that test's parameter values
' along with the shared engine's connection handle. On a non-zero result, RunTest fetches the
' library's last error text. ContinuousTest adds a polling pair: PerformContinuousTest reads
' progress from the device and reports it through mReporter, and IsContinuousEnabled says whether
' polling should go on. Parameters are read by index, so each PerformTest must follow the order in
' which its constructor added them.
Imports DRANEBEX.HostTools.Common.TestControl

''' <summary>
''' Base class for all Tests
''' This gives us common functionality e.g. access to the EngineInterface
''' from the DeviceControl
''' </summary>
Public MustInherit Class Test
    Inherits TestBase

    ''' <summary>
    ''' Shared, so every test uses the same device connection; it returns mDeviceControl typed as
    ''' UetEngine.
    ''' </summary>
    Public Shared ReadOnly Property TestEngine() As UetEngine
        Get
            Return mDeviceControl
        End Get
    End Property

    ''' <summary>
    ''' Public names handed to the constructors of the packet transmit, receive and radio stop
    ''' tests.
    ''' </summary>
    Public Const PKT_TX_TEST_NAME As String = "PACKET TRANSMIT"
    Public Const RX_TEST_NAME As String = "RECEIVE"
    Public Const RAD_STOP_TEST_NAME As String = "RADIO STOP"

    Protected Const DEFAULT_RF_CHANNEL As Byte = 0
    Protected Const DEFAULT_FREQUENCY_MHZ As UInt16 = 0

    Protected Const HexFormat16 As String = "0x{0:X4}"
    Protected Const HexFormat32 As String = "0x{0:X8}"

    ''' <summary>
    ''' Returns the test name followed by a "{0}" placeholder, left for whoever formats it; RunTest
    ''' passes it out unformatted.
    ''' </summary>
    Protected Overrides Function GetReport() As String
        Return Name & " {0}"
    End Function


    ''' <summary>
    ''' Runs the test once and returns PerformTest's result unchanged, with zero meaning success.
    ''' Error text is fetched only when that result is non-zero, straight after the failing call,
    ''' and errorString is left untouched on success. The report string is set in both cases.
    ''' </summary>
    Public Overrides Function RunTest(ByRef reportString As String, _
                                      ByRef errorString As String) As Integer

        Dim retVal As Integer

        retVal = PerformTest()
        If retVal <> 0 Then
            ' uetGetLastError returns a pointer to a C string, which PtrToStringAnsi copies into a
            ' managed string as ANSI text.
            errorString = Runtime.InteropServices.Marshal.PtrToStringAnsi(uEnergyTest.uetGetLastError(TestEngine.ConnHandle))
        End If

        reportString = GetReport()

        Return retVal
    End Function

    ''' <summary>
    ''' The default result of -1 is non-zero, so RunTest reports any subclass that does not override
    ''' PerformTest as a failure.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Return -1
    End Function

    ''' <summary>
    ''' Same -1 default for tests that have no polling step.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer
        Return -1
    End Function


    ''' <summary>
    ''' No class here overrides this, so every test may be executed.
    ''' </summary>
    Public Overrides Function GetExecuteValidity() As Boolean
        Return True
    End Function

    Public Sub New(ByVal Name As String)
        ' Registers every test as a TEST_COMMAND under the given display name.
        MyBase.New(CommandType.TEST_COMMAND, Name)
    End Sub

End Class

''' <summary>
''' Tests that can be run continuously, override this instead of test
''' </summary>
Public MustInherit Class ContinuousTest

    Inherits Test

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    ''' <summary>
    ''' Lets subclasses decide whether polling continues: TransmitPktTest changes its answer at run
    ''' time, while ReceiveTest always answers True.
    ''' </summary>
    Public MustOverride Function IsContinuousEnabled() As Boolean

    ''' <summary>
    ''' Fixed period of 1000 for every continuous test here, since no subclass overrides it.
    ''' </summary>
    Public Overrides Function GetContinuousTestPeriod() As Integer
        Return 1000
    End Function

End Class

#Region "Radio Tests"

Public Class CarrierWaveTest
    Inherits Test

    Public Sub New()
        MyBase.New("CW TRANSMIT")

        ' Parameter 0 is the channel and parameter 1 the frequency override; PerformTest reads
        ' them in this order and narrows the channel to Byte.
        Parameters.Add(New TestParameter("Channel (0-39)", DEFAULT_RF_CHANNEL, TestParameter.eDataType.UINT16))
        Parameters.Add(New TestParameter("Freq. Override (MHz)", DEFAULT_FREQUENCY_MHZ, TestParameter.eDataType.UINT16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Both values go straight to uetRadCwStart, with no check against the 0-39 range given in
        ' the label.
        Return uEnergyTest.uetRadCwStart(TestEngine.ConnHandle, _
                                         CType(Parameters(0).Value, Byte), _
                                         CType(Parameters(1).Value, UInt16))
    End Function

End Class

Public Class RadioStopTest
    Inherits Test

    Public Sub New()
        MyBase.New(RAD_STOP_TEST_NAME)
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' Takes no parameters and returns the uetRadStop result for the shared handle directly.
        Return uEnergyTest.uetRadStop(TestEngine.ConnHandle)
    End Function

End Class

Public Class XtalTrimTest
    Inherits Test

    Public Sub New()
        MyBase.New("CRYSTAL TRIM SET")
        ' The default trim of 32 sits mid-way in the labelled 0-63 range.
        Parameters.Add(New TestParameter("Trim Value (0-63)", 32, TestParameter.eDataType.UINT16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return uEnergyTest.uetRadSetXtalTrim(TestEngine.ConnHandle, _
                                             CType(Parameters(0).Value, UInt16))
    End Function

End Class

Public Class TransmitPktTest
    Inherits ContinuousTest

    ''' <summary>
    ''' Set by PerformTest and cleared by PerformContinuousTest once the device reports no packets
    ''' left, so polling ends by itself.
    ''' </summary>
    Private mIsContinuousEnabled As Boolean

    Public Sub New()
        MyBase.New(PKT_TX_TEST_NAME)

        Parameters.Add(New TestParameter("Channel (0-39)", DEFAULT_RF_CHANNEL, TestParameter.eDataType.UINT16))
        Parameters.Add(New TestParameter("Pkt. Length (0-37)", 37, TestParameter.eDataType.UINT16))
        Parameters.Add(New TestParameter("Payload Type (0-7)", 0, TestParameter.eDataType.UINT16))
        Parameters.Add(New TestParameter("Num. Pkts. (0-65535)", 0, TestParameter.eDataType.UINT16))
        mIsContinuousEnabled = False
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' A non-zero packet count turns polling on. With a count of zero the flag stays False and
        ' no progress polling follows. For example, Num. Pkts. 100 enables polling, which reports
        ' the count going down until it reaches 0.
        mIsContinuousEnabled = (Parameters(3).Value <> 0)

        ' Channel, length and payload type are narrowed to Byte, while the packet count stays
        ' UInt16 to match the 0-65535 label.
        Return uEnergyTest.uetRadTxStart(TestEngine.ConnHandle, _
                                         CType(Parameters(0).Value, Byte), _
                                         CType(Parameters(1).Value, Byte), _
                                         CType(Parameters(2).Value, Byte), _
                                         CType(Parameters(3).Value, UInt16))
    End Function

    Public Overrides Function IsContinuousEnabled() As Boolean
        Return mIsContinuousEnabled
    End Function

    ''' <summary>
    ''' Reads how many packets are still to send. On success it reports that number, and once it
    ''' reaches zero it reports completion and clears the flag. A failed read leaves the flag set
    ''' and returns the error code.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer
        Dim retVal As Integer
        Dim pktsLeft As UInt16

        retVal = uEnergyTest.uetRadTxGetPkts(TestEngine.ConnHandle, pktsLeft)

        If retVal = 0 Then
            mReporter.Report(IReporter.ReportWindows.PROGRESS, String.Format("Packets left to send = {0}", pktsLeft))
            If pktsLeft = 0 Then
                mReporter.Report(IReporter.ReportWindows.PROGRESS, "All packets sent")
                mIsContinuousEnabled = False
            End If
        End If

        Return retVal
    End Function

End Class

Public Class SetTxPowerLevelTest
    Inherits Test

    Public Sub New()
        MyBase.New("TX POWER LEVEL SET")
        ' Declared as UINT32 but narrowed to Byte for uetRadTxSetPowerLevel; the default level of
        ' 4 lies within the labelled 0-7.
        Parameters.Add(New TestParameter("Power Level (0-7)", 4, TestParameter.eDataType.UINT32))
    End Sub

    Public Overrides Function PerformTest() As Integer
        Return uEnergyTest.uetRadTxSetPowerLevel(TestEngine.ConnHandle, _
                                                 CType(Parameters(0).Value, Byte))
    End Function

End Class

Public Class ReceiveTest
    Inherits ContinuousTest

    ' uetRadRxGetResults() is only available with firmware API version 65537 or greater
    Private Const RX_RESULTS_SUPPORTED_FROM_API_VER As UInteger = 65537

    Public Sub New()
        MyBase.New(RX_TEST_NAME)

        Parameters.Add(New TestParameter("Channel (0-39)", DEFAULT_RF_CHANNEL, TestParameter.eDataType.UINT16))
    End Sub

    ''' <summary>
    ''' Starts receiving on the chosen channel; results are collected later by
    ''' PerformContinuousTest.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Return uEnergyTest.uetRadRxStart(TestEngine.ConnHandle, _
                                         CType(Parameters(0).Value, Byte))
    End Function

    ''' <summary>
    ''' Polls receive results. Firmware API 65537 or above gets the packet count together with mean
    ''' RSSI from uetRadRxGetResults, while older firmware gets only the count from uetRadRxGetPkts.
    ''' Average RSSI is reported only on the newer path and only once at least one packet has
    ''' arrived.
    ''' </summary>
    Public Overrides Function PerformContinuousTest() As Integer

        Dim retVal As Integer
        Dim pktsReceived As UInt16
        Dim meanRssi As Short
        Dim meanVsample As Integer

        If TestEngine.FirmwareApiVersion >= RX_RESULTS_SUPPORTED_FROM_API_VER Then
            retVal = uEnergyTest.uetRadRxGetResults(TestEngine.ConnHandle, pktsReceived, meanRssi, meanVsample)
        Else
            retVal = uEnergyTest.uetRadRxGetPkts(TestEngine.ConnHandle, pktsReceived)
        End If

        If retVal = 0 Then
            mReporter.Report(IReporter.ReportWindows.PROGRESS, String.Format("Packets received = {0}", pktsReceived))
            ' Same version check as above, so meanRssi is printed only when uetRadRxGetResults
            ' filled it.
            If TestEngine.FirmwareApiVersion >= RX_RESULTS_SUPPORTED_FROM_API_VER Then
                If pktsReceived > 0 Then
                    mReporter.Report(IReporter.ReportWindows.PROGRESS, String.Format("Average RSSI (approx.) = {0} dBm", meanRssi))
                End If
            End If
        End If

        Return retVal

    End Function

    ''' <summary>
    ''' Always True, so this class never ends its own polling.
    ''' </summary>
    Public Overrides Function IsContinuousEnabled() As Boolean
        Return True
    End Function

End Class

#End Region


#Region "Set and Get tests"
''' PIO TESTS

Public Class SetPioTest
    Inherits Test

    Public Sub New()
        MyBase.New("PIO SET")
        Parameters.Add(New TestParameter("Mask", -4096, TestParameter.eDataType.HEX32))
        Parameters.Add(New TestParameter("Direction", -4096, TestParameter.eDataType.HEX32))
        Parameters.Add(New TestParameter("State", -1, TestParameter.eDataType.HEX32))
    End Sub

    ''' <summary>
    ''' Works in two steps: uetPioAssign applies mask and direction first, and only if that succeeds
    ''' does uetPioSet write the state. The write mask is Mask And Direction, so only masked lines
    ''' with a direction bit set are written. For example, mask 0x0F with direction 0x05 gives a
    ''' write mask of 0x05, and the state bits 1 and 3 are ignored.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer

        retVal = uEnergyTest.uetPioAssign(TestEngine.ConnHandle, _
                                          CType(Parameters(0).Value, UInt32), _
                                          CType(Parameters(1).Value, UInt32))
        If retVal <> 0 Then
            ' On failure uetPioSet is skipped and the assign error code is returned; RunTest then
            ' adds the library's last error text.
            mReporter.Report(IReporter.ReportWindows.PROGRESS, "ERROR: Failed to assign requested PIOs as outputs")
        Else
            Dim PioMask As UInt32 = CType(Parameters(0).Value, UInt32) And CType(Parameters(1).Value, UInt32)
            retVal = uEnergyTest.uetPioSet(TestEngine.ConnHandle, _
                                           PioMask, _
                                           CType(Parameters(2).Value, UInt32))
        End If
        Return retVal
    End Function

End Class

Public Class GetPioTest
    Inherits Test

    Public Sub New()
        MyBase.New("PIO GET")
    End Sub

    ''' <summary>
    ''' Reads direction and line states in one call, and ReportBits receives the raw 32-bit values
    ''' with a hex format string.
    ''' </summary>
    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        Dim pioDirection As UInt32 = 0
        Dim pioStates As UInt32 = 0
        retVal = uEnergyTest.uetPioGet(TestEngine.ConnHandle, pioDirection, pioStates)
        If retVal = 0 Then
            mReporter.ReportBits(IReporter.ReportWindows.PROGRESS, "PIO Direction: 0x{0:X8}", pioDirection)
            mReporter.ReportBits(IReporter.ReportWindows.PROGRESS, "PIO Lines: 0x{0:X8}", pioStates)
        End If
        Return retVal
    End Function

End Class

''' AIO TESTS

Public Class SetAioTest
    Inherits Test

    Public Sub New()
        MyBase.New("AIO SET")
        ' The AIO line is narrowed to Byte, and the voltage is passed in millivolts as UInt16.
        Parameters.Add(New TestParameter("AIO Line", 0, TestParameter.eDataType.UINT16))
        Parameters.Add(New TestParameter("Voltage (mV)", 0, TestParameter.eDataType.UINT16))
    End Sub

    ''' <summary>
    ''' Same name-plus-placeholder format as Test.GetReport.
    ''' </summary>
    Protected Overrides Function GetReport() As String
        Return Name & " {0}"
    End Function

    Public Overrides Function PerformTest() As Integer
        Return uEnergyTest.uetAioSet(TestEngine.ConnHandle, _
                                     CType(Parameters(0).Value, Byte), _
                                     CType(Parameters(1).Value, UInt16))
    End Function

End Class

Public Class GetAioTest
    Inherits Test

    Public Sub New()
        MyBase.New("AIO GET")
        Parameters.Add(New TestParameter("AIO Line", 0, TestParameter.eDataType.UINT16))
    End Sub

    Protected Overrides Function GetReport() As String
        Return Name & " {0}"
    End Function

    Public Overrides Function PerformTest() As Integer
        Dim retVal As Integer
        Dim aioVoltage As UInt16 = 0

        retVal = uEnergyTest.uetAioGet(TestEngine.ConnHandle, _
                                       CType(Parameters(0).Value, Byte), _
                                       aioVoltage)
        If retVal = 0 Then
            ' Prints the raw UInt16 returned by uetAioGet with no unit conversion.
            mReporter.Report(IReporter.ReportWindows.PROGRESS, String.Format("AIO Voltage: {0}", aioVoltage))
        End If
        Return retVal
    End Function

End Class

#End Region

Public Class SetLedTest
    Inherits Test

    Public Sub New()
        MyBase.New("LED SET")
        Parameters.Add(New TestParameter("Mask", -1, TestParameter.eDataType.HEX32))
        Parameters.Add(New TestParameter("Mode", 1, TestParameter.eDataType.UINT16))
        Parameters.Add(New TestParameter("Interval (ms)", 250, TestParameter.eDataType.UINT16))
        Parameters.Add(New TestParameter("Brightness (%)", 100, TestParameter.eDataType.UINT16))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' The mask passes as UInt32, mode and brightness are narrowed to Byte, and the interval in
        ' milliseconds stays UInt16.
        Return uEnergyTest.uetLedSet(TestEngine.ConnHandle, _
                                     CType(Parameters(0).Value, UInt32), _
                                     CType(Parameters(1).Value, Byte), _
                                     CType(Parameters(2).Value, UInt16), _
                                     CType(Parameters(3).Value, Byte))
    End Function
End Class

Public Class UartLbTest
    Inherits Test

    Public Sub New()
        MyBase.New("UART LOOPBACK")
        Parameters.Add(New TestParameter("Port Number", 1, TestParameter.eDataType.UINT16))
        ' Values offered for the baud parameter; the default of 38400 is one of them.
        Dim baud As Long() = {2400, 9600, 19200, 38400, 57600, 115200, 230400, 460800, 921600, 1382400, 1843200, 2764800, 3686400, 5529600}
        Parameters.Add(New TestParameter("Baud Rate", 38400, TestParameter.eDataType.UINT32, baud))
    End Sub

    Public Overrides Function PerformTest() As Integer
        ' The port number becomes a port name before the loopback call, so 1 is sent as "COM1".
        Return uEnergyTest.uetUartLbTest(TestEngine.ConnHandle, _
                  String.Format("COM{0}", Parameters(0).Value), _
                  CType(Parameters(1).Value, UInt32))
    End Function
End Class
