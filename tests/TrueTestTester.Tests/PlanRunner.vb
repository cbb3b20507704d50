Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real MainWindow as a user does: it owns a UI thread with the window's message loop,
''' chooses the DLL, the plan and the options, presses Run and waits for the worker to finish.
''' </summary>
Friend Module PlanRunner
    Private window As MainWindow

    Public ReadOnly RepoRoot As String = CType(GetType(PlanRunner).Assembly.GetCustomAttributes(GetType(AssemblyMetadataAttribute), False)(0), AssemblyMetadataAttribute).Value

    Public ReadOnly TestFilesFolder As String = IO.Path.Combine(RepoRoot, "TrueTestTester", "devHost", "ProdTest", "TrueTestTester", "TestFiles")

    Public Function Form() As MainWindow
        If window Is Nothing Then
            ' A control touched from another thread throws, as it does under a debugger.
            Control.CheckForIllegalCrossThreadCalls = True
            Dim shown As New ManualResetEvent(False)
            Dim ui As New Thread(Sub()
                                     Dim w As MainWindow = MainWindow.DefInstance
                                     AddHandler w.Shown, Sub() shown.Set()
                                     window = w
                                     Application.Run(w)
                                 End Sub)
            ui.SetApartmentState(ApartmentState.STA)
            ui.IsBackground = True
            ui.Start()
            shown.WaitOne()
        End If
        Return window
    End Function

    ''' <summary>
    ''' Runs a function on the window's UI thread and returns its result.
    ''' </summary>
    Public Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        Return CType(Form().Invoke(f), T)
    End Function

    Public Sub OnUi(ByVal a As Action)
        Form().Invoke(a)
    End Sub

    ''' <summary>
    ''' Chooses the subject DLL (reloading its plans and ports) and returns the log text.
    ''' </summary>
    Public Function SelectDll(ByVal dll As String) As String
        Return OnUi(Function()
                        window.DllSel.SelectedIndex = 0
                        window.DllSel.SelectedItem = dll
                        Return window.EditLog.Text
                    End Function)
    End Function

    ''' <summary>
    ''' Runs one plan and returns the on-screen log of the run. Options left Nothing keep the
    ''' window's default choice. With wait False the log so far is returned once Run is pressed.
    ''' </summary>
    Public Function RunPlan(ByVal dll As String, ByVal plan As String, Optional ByVal nvmSize As String = Nothing, Optional ByVal option1 As String = Nothing, Optional ByVal masterPort As String = Nothing, Optional ByVal slavePort As String = Nothing, Optional ByVal unlockKey As String = Nothing, Optional ByVal attempts As Integer = 1, Optional ByVal testFiles As String = Nothing, Optional ByVal wait As Boolean = True) As String
        SelectDll(dll)
        Dim worker As Thread = OnUi(Function()
                                        CType(GetType(MainWindow).GetProperty("TestFilesFolderEdit", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window), TextBox).Text = If(testFiles, TestFilesFolder)
                                        window.TestPlanSelector.SelectedItem = plan
                                        Choose(window.NvmSizeCombo, nvmSize)
                                        Choose(window.TestOpt1Combo, option1)
                                        Choose(window.MasterPortCombo, masterPort)
                                        Choose(window.SlavePortCombo, slavePort)
                                        window.CheckBoxSPIUnlock.Checked = unlockKey IsNot Nothing
                                        window.TextBoxSPIUnlockKey.Text = If(unlockKey, "")
                                        window.NumTests.Text = attempts.ToString()
                                        GetType(MainWindow).GetMethod("ToolBar1_ButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(window, New Object() {window.ToolBar1, New ToolBarButtonClickEventArgs(window.RunTests)})
                                        Return LastWorker()
                                    End Function)
        If worker IsNot Nothing AndAlso wait Then
            Assert.True(worker.Join(TimeSpan.FromMinutes(5)), "plan " & plan & " did not finish")
        End If
        Return OnUi(Function() window.EditLog.Text)
    End Function

    Private Function LastWorker() As Thread
        Return CType(GetType(MainWindow).GetField("testThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window), Thread)
    End Function

    ''' <summary>
    ''' Closes the window as its menu does and returns the worker of its last run; the next Form
    ''' call opens a new window.
    ''' </summary>
    Public Function CloseWindow() As Thread
        Dim last As Thread = LastWorker()
        OnUi(Sub() window.Close())
        window = Nothing
        Return last
    End Function

    Private Sub Choose(ByVal combo As ComboBox, ByVal text As String)
        If text IsNot Nothing Then
            combo.SelectedIndex = combo.FindStringExact(text)
        End If
    End Sub

    ''' <summary>
    ''' Asserts the plan's verdict and the run's failure count as the log states them.
    ''' </summary>
    Public Sub AssertPlan(ByVal log As String, ByVal plan As String, ByVal passed As Boolean, ByVal failures As Integer)
        Assert.Contains("* PLAN " & plan & If(passed, " PASSED", " FAILED"), log)
        Assert.Contains("TOTAL OF " & failures & " FAILURE(S)", log)
    End Sub

    ''' <summary>
    ''' Asserts the step line the plan logged: a PASSED step means the plan passed with 0 failures,
    ''' any other means it failed with that one failure.
    ''' </summary>
    Public Sub AssertStep(ByVal log As String, ByVal plan As String, ByVal stepLine As String)
        Dim passed As Boolean = stepLine.EndsWith("PASSED")
        AssertPlan(log, plan, passed, If(passed, 0, 1))
        Assert.Contains(stepLine, log)
    End Sub
End Module
