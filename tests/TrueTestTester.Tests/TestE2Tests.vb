''' <summary>
''' Runs the TestE2 plans through the real window on simulated hardware described by environment
''' variables, asserting each plan's verdict and failure count, and for failing runs the step line
''' that names the failure. Any TE2_SIM setting a test makes is cleared in Dispose.
''' </summary>
Public Class TestE2Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the class instance after each test, so clearing the three settings here
    ''' returns the next test to the default simulated hardware.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name As String In {"TE2_SIM_FITTED", "TE2_SIM_CHIP", "TE2_SIM_UNLOCK_KEY"}
            Environment.SetEnvironmentVariable(name, Nothing)
        Next
    End Sub

    ' Every plan on the default simulated hardware: BlueCore devices at gang positions 0 and 1.
    <Theory>
    <InlineData("TestVersion")>
    <InlineData("TestHeader")>
    <InlineData("TestHeaderAllFs")>
    <InlineData("TestNonBlocking")>
    <InlineData("TestBlocking")>
    <InlineData("TestMSpiBlocking")>
    <InlineData("TestGangBlocking")>
    <InlineData("TestGangBlockingAuto")>
    <InlineData("TestSpiTransSelect")>
    <InlineData("TestE2NotOpened")>
    <InlineData("TestE2AlternatePIOs(standard)")>
    <InlineData("TestE2SpiUnlock")>
    Public Sub PlanPasses(ByVal plan As String)
        PlanRunner.AssertPlan(PlanRunner.RunPlan("TestE2", plan), plan, True, 0)
    End Sub

    ' Plans on other hardware: fitted gang positions, chip family (device and GUI), unlock key
    ' (device and typed); a failing plan names its failing step.
    <Theory>
    <InlineData("TestGangBlockingPartialFailure", "0x0001", "BlueCore", Nothing, Nothing, "te2Verify (dev 1): PASSED")>
    <InlineData("TestGangBlocking", "0x0001", "BlueCore", Nothing, Nothing, "te2FillBroad: FAILED (expected: 0 got: 18)")>
    <InlineData("TestHeader", "0x0003", "UniFi", Nothing, Nothing, "te2WriteBcHeader: PASSED")>
    <InlineData("TestE2SpiUnlock", "0x0003", "BlueCore", "fedcba9876543210", "fedcba9876543210", "te2OpenSpiUnlock: PASSED")>
    <InlineData("TestE2SpiUnlock", "0x0003", "BlueCore", Nothing, "fedcba9876543210", "te2OpenSpiUnlock: FAILED (expected: 0 got: -1)")>
    Public Sub PlanOnOtherHardware(ByVal plan As String, ByVal fitted As String, ByVal chip As String, ByVal deviceKey As String, ByVal typedKey As String, ByVal stepLine As String)
        Environment.SetEnvironmentVariable("TE2_SIM_FITTED", fitted)
        Environment.SetEnvironmentVariable("TE2_SIM_CHIP", chip)
        Environment.SetEnvironmentVariable("TE2_SIM_UNLOCK_KEY", deviceKey)
        ' The chip name goes both to the simulation and to the window's option, and a typedKey
        ' that is not Nothing ticks SPI unlock and types the key; the last row types a key the
        ' device was not given, so te2OpenSpiUnlock fails.
        Dim log As String = PlanRunner.RunPlan("TestE2", plan, option1:=chip, unlockKey:=typedKey)
        PlanRunner.AssertStep(log, plan, stepLine)
    End Sub

    <Fact>
    Public Sub MissingTestFileFailsThePlan()
        ' CreateDirectory succeeds when the folder already exists, so reruns reuse it; with no
        ' test files in it, the program step fails with 4.
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "te2-empty")).FullName
        Dim log As String = PlanRunner.RunPlan("TestE2", "TestBlocking", testFiles:=folder)
        PlanRunner.AssertPlan(log, "TestBlocking", False, 1)
        Assert.Contains("te2Program: FAILED (expected: 0 got: 4)", log)
    End Sub

End Class
