Imports DRANEBEX.HostTools.Common.Transport

Namespace TestControl

    ''' <summary>
    ''' The test panel: a list of the tests DefineTests adds, the selected test's parameters, Run and
    ''' Stop, two user buttons and options for the subclass, Close, and one report area per
    ''' ReportWindows value. It lays out its own controls for a size of 500x528.
    ''' Setting Transport starts the connection: one tick of the connection timer raises
    ''' ConnectionAttempt, connects and configures the device, and on success enables the buttons
    ''' and raises ConnectionSuccess. A failure is reported and leaves the tests disabled.
    ''' </summary>
    Public MustInherit Class TestControlBase
        Inherits UserControl
        Implements IReporter

        Public Event ConnectionAttempt As EventHandler
        Public Event ConnectionSuccess As EventHandler
        Public Event ButtonCloseClick As EventHandler

        Protected ReadOnly ButtonUser1 As New Button With {.Bounds = New Rectangle(3, 222, 90, 23)}
        Protected ReadOnly ButtonUser2 As New Button With {.Bounds = New Rectangle(99, 222, 90, 23)}
        Protected ReadOnly Option1 As New RadioButton With {.Bounds = New Rectangle(300, 222, 95, 23), .Checked = True}
        Protected ReadOnly Option2 As New RadioButton With {.Bounds = New Rectangle(400, 222, 95, 23)}

        ' The tests' part, disabled as a whole by EnableTests.
        Friend ReadOnly TestPanel As New Panel With {.Bounds = New Rectangle(0, 0, 500, 218)}
        Friend WithEvents TestList As New ListBox With {.Bounds = New Rectangle(3, 3, 190, 182), .IntegralHeight = False}
        Friend WithEvents ParameterGrid As New DataGridView With {.Bounds = New Rectangle(199, 3, 298, 182),
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        Friend WithEvents ButtonRun As New Button With {.Bounds = New Rectangle(3, 191, 90, 23), .Text = "Run"}
        Friend WithEvents ButtonStop As New Button With {.Bounds = New Rectangle(99, 191, 90, 23), .Text = "Stop"}
        Friend WithEvents ButtonClose As New Button With {.Bounds = New Rectangle(422, 502, 75, 23), .Text = "Close"}
        ' Indexed by IReporter.ReportWindows.
        Friend ReadOnly ReportBoxes As TextBox() = {
            NewReportBox("General", 250, 100), NewReportBox("Test", 352, 90), NewReportBox("Progress", 444, 56)}

        Private WithEvents mConnectionTimer As New Timer With {.Interval = 100}
        Private WithEvents mContinuousTimer As New Timer
        Private mTransport As ITransport
        Private mContinuousTest As TestBase

        ''' <summary>
        ''' Scales the size limits a parent sets along with the control, so the scaled layout fits.
        ''' </summary>
        Protected Overrides Sub ScaleControl(ByVal factor As SizeF, ByVal specified As BoundsSpecified)
            MinimumSize = New Size(CInt(MinimumSize.Width * factor.Width), CInt(MinimumSize.Height * factor.Height))
            MaximumSize = New Size(CInt(MaximumSize.Width * factor.Width), CInt(MaximumSize.Height * factor.Height))
            MyBase.ScaleControl(factor, specified)
        End Sub

        Public Sub New()
            ParameterGrid.Columns.Add("Parameter", "Parameter")
            ParameterGrid.Columns.Add("Value", "Value")
            ParameterGrid.Columns(0).ReadOnly = True
            TestPanel.Controls.AddRange(New Control() {TestList, ParameterGrid, ButtonRun, ButtonStop})
            Controls.AddRange(New Control() {TestPanel, ButtonUser1, ButtonUser2, Option1, Option2, ButtonClose})
            AddHandler ButtonUser1.Click, Sub(sender, e) OnButtonUser1Click(e)
            AddHandler ButtonUser2.Click, Sub(sender, e) OnButtonUser2Click(e)
            Size = New Size(500, 528)
            DefineTests()
            If TestList.Items.Count > 0 Then TestList.SelectedIndex = 0
            ' Nothing runs until the device is connected.
            EnableButtons(False)
        End Sub

        Private Function NewReportBox(title As String, top As Integer, height As Integer) As TextBox
            Dim box As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                .Bounds = New Rectangle(6, 16, 482, height - 22)}
            Dim group As New GroupBox With {.Text = title, .Bounds = New Rectangle(3, top, 494, height)}
            group.Controls.Add(box)
            Controls.Add(group)
            Return box
        End Function

        ' =========================================================================
        ' Properties
        ' =========================================================================
        ''' <summary>
        ''' The engine every test uses; it is held by TestBase, so all tests share it.
        ''' </summary>
        Public Property DeviceControl As IDeviceControl
            Get
                Return TestBase.mDeviceControl
            End Get
            Set(value As IDeviceControl)
                TestBase.mDeviceControl = value
            End Set
        End Property

        ''' <summary>
        ''' Set once the connection settings are chosen; setting it starts the connection.
        ''' </summary>
        Public Property Transport As ITransport
            Get
                Return mTransport
            End Get
            Set(value As ITransport)
                mTransport = value
                StartConnectionTimer()
            End Set
        End Property

        Public Property HelpFilePath As String

        ''' <summary>
        ''' The test being polled every GetContinuousTestPeriod milliseconds; Nothing stops polling.
        ''' </summary>
        Public Property ContinuousTest As TestBase
            Get
                Return mContinuousTest
            End Get
            Set(value As TestBase)
                mContinuousTimer.Stop()
                mContinuousTest = value
                If value IsNot Nothing Then
                    mContinuousTimer.Interval = value.GetContinuousTestPeriod()
                    mContinuousTimer.Start()
                End If
            End Set
        End Property

        ' =========================================================================
        ' For the subclass
        ' =========================================================================
        Protected MustOverride Sub DefineTests()
        Protected MustOverride Sub PerformTest(theTest As TestBase)
        Protected MustOverride Function PerformContinuousTest(theTest As TestBase) As Integer
        Protected MustOverride Function ConfigureDevice() As Boolean
        ''' <summary>Whether Run is enabled while the test is selected.</summary>
        Protected MustOverride Function IsTestValid(theTest As TestBase) As Boolean
        ''' <summary>Asked when Run is pressed; False (after telling the user why) runs nothing.</summary>
        Protected MustOverride Function ReportTestValidity(theTest As TestBase) As Boolean

        Protected Overridable Sub OnButtonUser1Click(e As EventArgs)
        End Sub

        Protected Overridable Sub OnButtonUser2Click(e As EventArgs)
        End Sub

        Protected Overridable Sub EnableButtons(enable As Boolean)
            EnableTests(enable)
            EnableControl(ButtonUser1, enable)
            EnableControl(ButtonUser2, enable)
        End Sub

        Protected Sub AddTest(test As TestBase)
            test.mReporter = Me
            TestList.Items.Add(test)
        End Sub

        ' =========================================================================
        ' Methods
        ' =========================================================================
        ''' <summary>
        ''' Safe from any thread: another thread's call is passed to the control's own thread.
        ''' </summary>
        Public Sub Report(window As IReporter.ReportWindows, text As String) Implements IReporter.Report
            If InvokeRequired Then
                BeginInvoke(New Action(Of IReporter.ReportWindows, String)(AddressOf Report), window, text)
            Else
                ReportBoxes(window).AppendText(text & Environment.NewLine)
            End If
        End Sub

        Public Sub ReportBits(window As IReporter.ReportWindows, format As String, value As UInt32) Implements IReporter.ReportBits
            Report(window, String.Format(format, value))
        End Sub

        ''' <summary>
        ''' Safe from any thread, like Report.
        ''' </summary>
        Public Sub EnableControl(control As Control, enable As Boolean)
            If InvokeRequired Then
                BeginInvoke(New Action(Of Control, Boolean)(AddressOf EnableControl), control, enable)
            Else
                control.Enabled = enable
            End If
        End Sub

        Public Sub EnableTests(enable As Boolean)
            EnableControl(TestPanel, enable)
        End Sub

        ''' <summary>
        ''' Ends the polling of a continuous test; safe from any thread.
        ''' </summary>
        Public Sub StopCurrentTest()
            If InvokeRequired Then
                BeginInvoke(New MethodInvoker(AddressOf StopCurrentTest))
            Else
                ContinuousTest = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Puts every test's parameters back to their defaults.
        ''' </summary>
        Public Sub ResetTests()
            For Each test As TestBase In TestList.Items
                test.Parameters.ForEach(Sub(p) p.Reset())
            Next
            ShowParameters()
        End Sub

        ''' <summary>
        ''' Back to the unconnected look: buttons disabled, test and progress reports cleared.
        ''' </summary>
        Public Sub ResetUI()
            EnableButtons(False)
            ReportBoxes(IReporter.ReportWindows.Test).Clear()
            ReportBoxes(IReporter.ReportWindows.PROGRESS).Clear()
        End Sub

        Public Sub StartConnectionTimer()
            mConnectionTimer.Start()
        End Sub

        Public Sub StopConnectionTimer()
            mConnectionTimer.Stop()
        End Sub

        ''' <summary>
        ''' Stops both timers and disconnects the device, for the owner's closing.
        ''' </summary>
        Public Sub Close()
            StopCurrentTest()
            StopConnectionTimer()
            If DeviceControl IsNot Nothing AndAlso DeviceControl.Connected Then
                DeviceControl.Disconnect()
            End If
        End Sub

        ' =========================================================================
        ' Private Methods
        ' =========================================================================
        Private Sub mConnectionTimer_Tick(sender As Object, e As EventArgs) Handles mConnectionTimer.Tick
            ' One try per start: configuring may show a message box, whose message loop must not
            ' tick again.
            StopConnectionTimer()
            RaiseEvent ConnectionAttempt(Me, EventArgs.Empty)
            If DeviceControl.Connect() AndAlso ConfigureDevice() Then
                EnableButtons(True)
                RaiseEvent ConnectionSuccess(Me, EventArgs.Empty)
            Else
                Report(IReporter.ReportWindows.General, "ERROR: Device not ready, tests disabled")
                EnableButtons(False)
            End If
        End Sub

        Private Sub mContinuousTimer_Tick(sender As Object, e As EventArgs) Handles mContinuousTimer.Tick
            If PerformContinuousTest(mContinuousTest) <> 0 Then
                ContinuousTest = Nothing
            End If
        End Sub

        Private Sub TestList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TestList.SelectedIndexChanged
            ShowParameters()
            ButtonRun.Enabled = IsTestValid(CType(TestList.SelectedItem, TestBase))
        End Sub

        Private Sub ButtonRun_Click(sender As Object, e As EventArgs) Handles ButtonRun.Click
            Dim test As TestBase = CType(TestList.SelectedItem, TestBase)
            If ReportTestValidity(test) Then
                StopCurrentTest()
                PerformTest(test)
            End If
        End Sub

        Private Sub ButtonStop_Click(sender As Object, e As EventArgs) Handles ButtonStop.Click
            StopCurrentTest()
        End Sub

        Private Sub ButtonClose_Click(sender As Object, e As EventArgs) Handles ButtonClose.Click
            RaiseEvent ButtonCloseClick(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' One row per parameter of the selected test; allowed values become a drop-down.
        ''' </summary>
        Private Sub ShowParameters()
            ParameterGrid.Rows.Clear()
            If TestList.SelectedItem Is Nothing Then Return
            For Each param As TestParameter In CType(TestList.SelectedItem, TestBase).Parameters
                Dim row As DataGridViewRow = ParameterGrid.Rows(ParameterGrid.Rows.Add(param.Name, param.Text))
                If param.AllowedValues IsNot Nothing Then
                    Dim combo As New DataGridViewComboBoxCell
                    For Each allowed As Long In param.AllowedValues
                        combo.Items.Add(allowed.ToString())
                    Next
                    row.Cells(1) = combo
                    combo.Value = param.Text
                End If
                row.Tag = param
            Next
        End Sub

        ''' <summary>
        ''' An entry that does not fit the parameter is reported and replaced by the kept value.
        ''' </summary>
        Private Sub ParameterGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles ParameterGrid.CellValueChanged
            If e.RowIndex < 0 OrElse e.ColumnIndex <> 1 Then Return
            Dim cell As DataGridViewCell = ParameterGrid.Rows(e.RowIndex).Cells(1)
            Dim param As TestParameter = CType(ParameterGrid.Rows(e.RowIndex).Tag, TestParameter)
            If param Is Nothing Then Return
            Try
                param.Text = CStr(cell.Value)
            Catch ex As Exception When TypeOf ex Is OverflowException OrElse TypeOf ex Is FormatException
                Report(IReporter.ReportWindows.Test, String.Format("{0}: {1}", param.Name, ex.Message))
            End Try
            If Not param.Text.Equals(cell.Value) Then cell.Value = param.Text
        End Sub

    End Class

End Namespace
