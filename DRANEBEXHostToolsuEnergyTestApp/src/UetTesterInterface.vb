Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Threading
Imports DRANEBEX.HostTools.Common.TestControl

''' <summary>
''' Tester interface: test equipment on a serial port drives Bluetooth LE direct test mode. The
''' subclasses decode their UART protocol; starts and ends run the radio through the engine.
''' </summary>
Public MustInherit Class UetTesterInterface

    Public Enum TestStatus
        IDLE
        RX_TEST
        TX_TEST
    End Enum

    Public Enum UartProtocol
        TWO_WIRE
        HCI
    End Enum

    Public Shared ReadOnly BaudRates As UInteger() = {9600UI, 19200UI, 38400UI, 57600UI, 115200UI}

    ' Shared, so the control subscribes once for every tester interface it creates.
    Public Shared Event LeTestStarting As EventHandler
    Public Shared Event LeTestStopping As EventHandler
    Public Shared Event ReconnectRequested As EventHandler

    Private ReadOnly mReporter As IReporter
    Private ReadOnly mEngine As UetEngine
    Private mPort As SerialPort
    Private mStatus As TestStatus = TestStatus.IDLE

    Public Sub New(ByVal reporter As IReporter, ByVal engine As UetEngine)
        mReporter = reporter
        mEngine = engine
    End Sub

    Public ReadOnly Property Status() As TestStatus
        Get
            Return mStatus
        End Get
    End Property

    ''' <summary>
    ''' Opens the port and reads it on a thread of its own (Mono's SerialPort raises no
    ''' DataReceived), handing each byte to the protocol.
    ''' </summary>
    Public Sub Open(ByVal port As String, ByVal baud As UInteger)
        Try
            mPort = New SerialPort(port, CInt(baud), Parity.None, 8, StopBits.One)
            mPort.ReadTimeout = 100
            mPort.Open()
        Catch ex As Exception
            mReporter.Report(IReporter.ReportWindows.General, String.Format("ERROR: Tester interface port {0} failed to open ({1})", port, ex.Message))
            Return
        End Try
        Dim reader As New Thread(AddressOf ReadPort)
        reader.IsBackground = True
        reader.Start(mPort)
        mReporter.Report(IReporter.ReportWindows.General, String.Format("Tester interface on {0} at {1} baud", port, baud))
    End Sub

    Public Sub Close()
        If mPort IsNot Nothing Then
            mPort.Close()
            mPort = Nothing
        End If
    End Sub

    Private Sub ReadPort(ByVal state As Object)
        Dim port As SerialPort = DirectCast(state, SerialPort)
        While port.IsOpen
            Try
                ProcessByte(CByte(port.ReadByte()))
            Catch ex As TimeoutException
            Catch ex As Exception
                ' Closed under the reader.
                Exit While
            End Try
        End While
    End Sub

    Protected MustOverride Sub ProcessByte(ByVal b As Byte)

    Protected Sub Send(ByVal ParamArray data As Byte())
        Dim port As SerialPort = mPort
        If port IsNot Nothing Then
            port.Write(data, 0, data.Length)
        End If
    End Sub

    ''' <summary>
    ''' Starts a receiver (pktLen and payload unused) or an endless transmitter test.
    ''' </summary>
    Protected Function StartTest(ByVal test As TestStatus, ByVal channel As Byte, ByVal pktLen As Byte, ByVal payload As Byte) As Boolean
        RaiseOnUiThread(Sub() RaiseEvent LeTestStarting(Me, EventArgs.Empty), True)
        Dim ret As Integer
        If test = TestStatus.RX_TEST Then
            ret = uetRadRxStart(mEngine.ConnHandle, channel)
        Else
            ret = uetRadTxStart(mEngine.ConnHandle, channel, pktLen, payload, 0)
        End If
        If ret = 0 Then
            mStatus = test
            mReporter.Report(IReporter.ReportWindows.General, String.Format("Tester: {0} started, channel {1}", test, channel))
        Else
            ReportError("start")
            RaiseOnUiThread(Sub() RaiseEvent LeTestStopping(Me, EventArgs.Empty), True)
        End If
        Return ret = 0
    End Function

    ''' <summary>
    ''' Stops the radio; packets is the receiver test's count (0 after a transmitter test).
    ''' </summary>
    Protected Function EndTest(ByRef packets As UInt16) As Boolean
        Dim ret As Integer = 0
        packets = 0
        If mStatus = TestStatus.RX_TEST Then
            ret = uetRadRxGetPkts(mEngine.ConnHandle, packets)
        End If
        If ret = 0 Then
            ret = uetRadStop(mEngine.ConnHandle)
        End If
        If ret = 0 Then
            mReporter.Report(IReporter.ReportWindows.General, String.Format("Tester: test end, {0} packets", packets))
        Else
            ReportError("end")
        End If
        mStatus = TestStatus.IDLE
        RaiseOnUiThread(Sub() RaiseEvent LeTestStopping(Me, EventArgs.Empty), True)
        Return ret = 0
    End Function

    ''' <summary>
    ''' Called once the reset is answered: ends a running test and asks for a reconnect, which
    ''' closes this interface, so it is not waited for.
    ''' </summary>
    Protected Sub ResetDevice()
        If mStatus <> TestStatus.IDLE Then
            EndTest(0)
        End If
        mReporter.Report(IReporter.ReportWindows.General, "Tester: reset")
        RaiseOnUiThread(Sub() RaiseEvent ReconnectRequested(Me, EventArgs.Empty), False)
    End Sub

    Private Sub ReportError(ByVal what As String)
        mReporter.Report(IReporter.ReportWindows.General, String.Format("ERROR: Tester test {0} failed ({1})", what, Marshal.PtrToStringAnsi(uetGetLastError(mEngine.ConnHandle))))
    End Sub

    ' The handlers change the user interface, so they run on its thread when there is one.
    Private Sub RaiseOnUiThread(ByVal raise As MethodInvoker, ByVal wait As Boolean)
        Dim ui As ISynchronizeInvoke = TryCast(mReporter, ISynchronizeInvoke)
        If ui Is Nothing OrElse Not ui.InvokeRequired Then
            raise()
        ElseIf wait Then
            ui.Invoke(raise, Nothing)
        Else
            ui.BeginInvoke(raise, Nothing)
        End If
    End Sub

End Class

''' <summary>
''' The 2-wire UART protocol of LE direct test mode: 2-byte commands and events, MSB first.
''' Command bits 15-14: 0 reset, 1 receiver test, 2 transmitter test, 3 test end; bits 13-8
''' channel, 7-2 length, 1-0 payload. Events: 0x0000/0x0001 status (success/error), 0x8000 Or
''' count for the packet report.
''' </summary>
Public Class UetTesterInterfaceTwoWire
    Inherits UetTesterInterface

    Private mFirstByte As Integer = -1

    Public Sub New(ByVal reporter As IReporter, ByVal engine As UetEngine)
        MyBase.New(reporter, engine)
    End Sub

    Protected Overrides Sub ProcessByte(ByVal b As Byte)
        If mFirstByte < 0 Then
            mFirstByte = b
            Return
        End If
        Dim command As Integer = (mFirstByte << 8) Or b
        mFirstByte = -1
        Dim channel As Byte = CByte((command >> 8) And &H3F)
        Dim ok As Boolean
        Select Case command >> 14
            Case 0
                ' Only the reset form (control 0) is supported.
                ok = channel = 0
                SendEvent(If(ok, 0, 1))
                If ok Then ResetDevice()
            Case 1
                SendEvent(If(StartTest(TestStatus.RX_TEST, channel, 0, 0), 0, 1))
            Case 2
                SendEvent(If(StartTest(TestStatus.TX_TEST, channel, CByte((command >> 2) And &H3F), CByte(command And 3)), 0, 1))
            Case 3
                Dim packets As UInt16
                ok = EndTest(packets)
                SendEvent(If(ok, &H8000 Or (packets And &H7FFF), 1))
        End Select
    End Sub

    Private Sub SendEvent(ByVal value As Integer)
        Send(CByte(value >> 8), CByte(value And &HFF))
    End Sub

End Class

''' <summary>
''' LE test commands as UART HCI command packets (0x01, opcode LSB first, parameter length,
''' parameters), each answered with a Command Complete event (0x04 0x0E).
''' </summary>
Public Class UetTesterInterfaceHci
    Inherits UetTesterInterface

    Private Const HCI_COMMAND_PKT As Byte = &H1
    Private Const HCI_RESET As Integer = &HC03
    Private Const HCI_LE_RECEIVER_TEST As Integer = &H201D
    Private Const HCI_LE_TRANSMITTER_TEST As Integer = &H201E
    Private Const HCI_LE_TEST_END As Integer = &H201F
    Private Const HCI_UNKNOWN_COMMAND As Byte = &H1
    Private Const HCI_UNSPECIFIED_ERROR As Byte = &H1F

    Private ReadOnly mPacket As New List(Of Byte)

    Public Sub New(ByVal reporter As IReporter, ByVal engine As UetEngine)
        MyBase.New(reporter, engine)
    End Sub

    Protected Overrides Sub ProcessByte(ByVal b As Byte)
        ' Bytes outside a command packet are skipped.
        If mPacket.Count = 0 AndAlso b <> HCI_COMMAND_PKT Then Return
        mPacket.Add(b)
        If mPacket.Count < 4 OrElse mPacket.Count < 4 + mPacket(3) Then Return

        Dim opcode As Integer = mPacket(1) Or (CInt(mPacket(2)) << 8)
        Dim p As Byte() = mPacket.GetRange(4, mPacket(3)).ToArray()
        mPacket.Clear()
        Select Case opcode
            Case HCI_RESET
                SendCommandComplete(opcode, 0)
                ResetDevice()
            Case HCI_LE_RECEIVER_TEST
                SendCommandComplete(opcode, If(p.Length = 1 AndAlso StartTest(TestStatus.RX_TEST, p(0), 0, 0), 0, HCI_UNSPECIFIED_ERROR))
            Case HCI_LE_TRANSMITTER_TEST
                SendCommandComplete(opcode, If(p.Length = 3 AndAlso StartTest(TestStatus.TX_TEST, p(0), p(1), p(2)), 0, HCI_UNSPECIFIED_ERROR))
            Case HCI_LE_TEST_END
                Dim packets As UInt16
                Dim status As Byte = If(EndTest(packets), 0, HCI_UNSPECIFIED_ERROR)
                SendCommandComplete(opcode, status, CByte(packets And &HFF), CByte(packets >> 8))
            Case Else
                SendCommandComplete(opcode, HCI_UNKNOWN_COMMAND)
        End Select
    End Sub

    Private Sub SendCommandComplete(ByVal opcode As Integer, ByVal status As Byte, ByVal ParamArray returnParams As Byte())
        Dim evt As New List(Of Byte)({&H4, &HE, CByte(4 + returnParams.Length), 1, CByte(opcode And &HFF), CByte(opcode >> 8), status})
        evt.AddRange(returnParams)
        Send(evt.ToArray())
    End Sub

End Class
