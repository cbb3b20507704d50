Imports DRANEBEX.HostTools.Common.TestControl
Imports DRANEBEX.HostTools.Common.Transport

''' <summary>
''' The test panel as an app uses it: its own tests and engine, driven through the panel's
''' grid, buttons and timers.
''' </summary>
Public Class TestControlBaseTests

    ''' <summary>
    ''' Stands in for the device engine: Connect appends "connect" to Log and succeeds only when a
    ''' test has put "connect" in ConnectOk; Connected is never assigned, so it reads False.
    ''' </summary>
    Private Class FakeEngine
        Implements IDeviceControl
        ''' <summary>
        ''' VB gives each name its own new list, so ConnectOk and Log stay separate.
        ''' </summary>
        Public ConnectOk, Log As New List(Of String)
        Public ReadOnly Property Connected As Boolean Implements IDeviceControl.Connected
        Public Property Transport As ITransport Implements IDeviceControl.Transport
        Public Function Connect() As Boolean Implements IDeviceControl.Connect
            Log.Add("connect")
            Return ConnectOk.Contains("connect")
        End Function
        Public Sub Disconnect() Implements IDeviceControl.Disconnect
        End Sub
    End Class

    ''' <summary>
    ''' The three parameters cover a 32-bit hex value, a 16-bit number and a value limited to a
    ''' choice list, which the grid shows as a combo cell.
    ''' </summary>
    Private Class PollTest
        Inherits TestBase
        Public Sub New()
            MyBase.New(CommandType.TEST_COMMAND, "POLL")
            Parameters.Add(New TestParameter("Mask", -4096, TestParameter.eDataType.HEX32))
            Parameters.Add(New TestParameter("Channel", 0, TestParameter.eDataType.UINT16))
            Parameters.Add(New TestParameter("Baud", 38400, TestParameter.eDataType.UINT32, {9600, 38400}))
        End Sub
    End Class

    ''' <summary>
    ''' DefineTests registers only NoTest, so Poll reaches the grid only once AddPoll adds and
    ''' selects it; the two handlers write attempt and success into the engine's Log, giving one
    ''' ordered trace with connect and configure.
    ''' </summary>
    Private Class AppPanel
        Inherits TestControlBase
        Public ReadOnly Engine As New FakeEngine
        Public ReadOnly Poll As New PollTest
        Sub New()
            DeviceControl = Engine
            AddHandler ConnectionAttempt, Sub() Engine.Log.Add("attempt")
            AddHandler ConnectionSuccess, Sub() Engine.Log.Add("success")
        End Sub
        Protected Overrides Sub DefineTests()
            AddTest(TestBase.NoTest)
        End Sub
        Public Sub AddPoll()
            AddTest(Poll)
            TestList.SelectedItem = Poll
        End Sub
        Protected Overrides Sub PerformTest(theTest As TestBase)
        End Sub
        Protected Overrides Function PerformContinuousTest(theTest As TestBase) As Integer
            Return 0
        End Function
        Protected Overrides Function ConfigureDevice() As Boolean
            Engine.Log.Add("configure")
            Return Engine.ConnectOk.Contains("configure")
        End Function
        Protected Overrides Function IsTestValid(theTest As TestBase) As Boolean
            Return theTest.GetExecuteValidity()
        End Function
        Protected Overrides Function ReportTestValidity(theTest As TestBase) As Boolean
            Return theTest.GetExecuteValidity()
        End Function
    End Class

    ''' <summary>
    ''' Keeps the message loop running on the test's thread while waiting, so the panel's timers and
    ''' events can fire; it returns when done is true or after the given seconds, without failing,
    ''' and leaves the check to the caller.
    ''' </summary>
    Private Shared Sub Pump(done As Func(Of Boolean), Optional seconds As Double = 5)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not done() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    <Fact>
    Public Sub ParametersAreEditedInTheGridAndReset()
        Using panel As New AppPanel
            panel.AddPoll()
            Dim mask As TestParameter = panel.Poll.Parameters(0)
            Dim cells = Function(i As Integer) panel.ParameterGrid.Rows(i).Cells(1)
            ' The constructor's -4096 is held as its unsigned 32-bit form, 4294963200, which is
            ' 0xFFFFF000.
            Assert.Equal(&HFFFFF000UI, CType(mask.Value, UInt32))
            Assert.Equal("0xFFFFF000", cells(0).Value)

            ' Text without a prefix is read as hex: "ff" gives 255, shown again padded to eight
            ' digits.
            cells(0).Value = "ff"
            Assert.Equal(255L, mask.Value)
            Assert.Equal("0x000000FF", cells(0).Value)

            ' 70000 is above the UINT16 limit of 65535, so the value stays 0, the cell shows 0
            ' again and a line naming Channel goes to the Test report.
            cells(1).Value = "70000"
            Assert.Equal(0L, panel.Poll.Parameters(1).Value)
            Assert.Equal("0", cells(1).Value)
            Assert.Contains("Channel:", panel.ReportBoxes(IReporter.ReportWindows.Test).Text)

            Dim baud = Assert.IsType(Of DataGridViewComboBoxCell)(cells(2))
            Assert.Equal({"9600", "38400"}, baud.Items.Cast(Of String)().ToArray())
            baud.Value = "9600"
            Assert.Equal(9600L, panel.Poll.Parameters(2).Value)

            panel.ResetTests()
            Assert.Equal({&HFFFFF000L, 0L, 38400L}, panel.Poll.Parameters.Select(Function(p) p.Value).ToArray())
            Assert.Equal("38400", cells(2).Value)
        End Using
    End Sub

    <Theory>
    <InlineData("connect configure", "attempt connect configure success", True)>
    <InlineData("connect", "attempt connect configure", False)>
    Public Sub ConnectionTriesOnceAndEnablesTestsOnlyOnSuccess(works As String, expected As String, enabled As Boolean)
        Using panel As New AppPanel
            panel.Engine.ConnectOk.AddRange(works.Split(" "c))
            Assert.False(panel.TestPanel.Enabled)
            ' Assigning Transport, even to Nothing, starts a connection attempt.
            panel.Transport = Nothing
            Pump(Function() panel.Engine.Log.Count >= expected.Split(" "c).Length)
            ' The extra 0.3 s lets any second attempt add to the log, which the exact comparison
            ' below would then reject.
            Pump(Function() False, 0.3)
            Assert.Equal(expected, String.Join(" ", panel.Engine.Log))
            Assert.Equal(enabled, panel.TestPanel.Enabled)
            Assert.Equal(Not enabled, panel.ReportBoxes(IReporter.ReportWindows.General).Text.Contains("ERROR"))
        End Using
    End Sub

End Class
