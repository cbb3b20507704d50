''' <summary>
''' Checks the shared window's starting state through PlanRunner: the subject list in order after
''' its placeholder, the transports a TestE2 SPI plan offers (read from the private transports field
''' by reflection), and that closing the window stops a running plan.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub StartsWithSubjects()
        Dim form As MainWindow = PlanRunner.Form()
        Dim subjects As String() = PlanRunner.OnUi(Function() form.DllSel.Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToArray())
        Assert.Equal(New String() {"Select a DLL...", "TestEngine", "TestFlash", "TestE2", "uEnergyTest", "HidDfu"}, subjects)
    End Sub

    <Fact>
    Public Sub SpiPlanOffersTheSubjectsSpiTransports()
        PlanRunner.SelectDll("TestE2")
        Dim form As MainWindow = PlanRunner.Form()
        PlanRunner.OnUi(Sub() form.TestPlanSelector.SelectedItem = "TestHeader")
        Assert.Equal("SPI", PlanRunner.OnUi(Function() form.ConnMaster.Text))
        Assert.Contains("SPIPORT=", PlanRunner.OnUi(Function() CType(GetType(MainWindow).GetField("transports", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), Transports).spiTransOpts(form.MasterPortCombo.SelectedIndex)))
        Assert.Equal("NONE", PlanRunner.OnUi(Function() form.ConnSlave.Text))
        Assert.False(PlanRunner.OnUi(Function() form.ConnSlave.Enabled))
    End Sub

    ' A plan still running when the window closes ends with it, so nothing goes on logging into
    ' the closed window and log file.
    <Fact>
    Public Sub ClosingTheWindowEndsTheRunningPlan()
        Environment.SetEnvironmentVariable("TF_SIM_PROGRAM_MS", "3000")
        Try
            PlanRunner.RunPlan("TestFlash", "TestFlashBlocking", option1:="BlueCore", wait:=False)
            ' Simulated programming takes 3000 ms, so one second in the plan is still running when
            ' the window closes, and the worker must have ended by the time CloseWindow returns
            ' it.
            Threading.Thread.Sleep(1000)
            Assert.False(PlanRunner.CloseWindow().IsAlive)
        Finally
            Environment.SetEnvironmentVariable("TF_SIM_PROGRAM_MS", Nothing)
        End Try
    End Sub

End Class
