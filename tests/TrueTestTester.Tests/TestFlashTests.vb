''' <summary>
''' Runs the TestFlash plans through the real window with the BlueCore option, on simulated hardware
''' set by TF_SIM environment variables. The constructor shortens simulated programming for every
''' test, and Dispose clears all five settings afterwards, including that one, so each test starts
''' from the defaults. Failing runs are checked by the step line that names the failure.
''' </summary>
Public Class TestFlashTests
    Implements IDisposable

    Private Shared ReadOnly Settings As String() = {"TF_SIM_USB_DEVICES", "TF_SIM_GANG", "TF_SIM_UNLOCK_KEY", "TF_SIM_UNPOWERED_FILE", "TF_SIM_PROGRAM_MS"}

    Public Sub New()
        ' Programming takes 200 ms instead of a second.
        Environment.SetEnvironmentVariable("TF_SIM_PROGRAM_MS", "200")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name As String In Settings
            Environment.SetEnvironmentVariable(name, Nothing)
        Next
    End Sub

    ' One plan per family on the default simulated hardware (16 USB-SPI devices, 16 gang
    ' positions, BlueCore): blocking, spawned, verify, gang, multi-device, PS, unlock, detection.
    <Theory>
    <InlineData("TestFlashBlocking", Nothing)>
    <InlineData("TestFlashNonBlockingSqifFlash", Nothing)>
    <InlineData("TestFlashVerifyStandard", Nothing)>
    <InlineData("TestFlashGangErase", Nothing)>
    <InlineData("TestFlashGangSpawn", Nothing)>
    <InlineData("Flash4Devices", Nothing)>
    <InlineData("TestFlashDualDevice", "USBSPI1")>
    <InlineData("TestPS", Nothing)>
    <InlineData("TestFlashSpiUnlockSqifUnitTest", Nothing)>
    <InlineData("TestFlashSpiDetect", Nothing)>
    Public Sub PlanPasses(ByVal plan As String, ByVal slave As String)
        ' A slave port is chosen only for TestFlashDualDevice; Nothing keeps the window's default.
        PlanRunner.AssertPlan(PlanRunner.RunPlan("TestFlash", plan, option1:="BlueCore", slavePort:=slave), plan, True, 0)
    End Sub

    ' Plans on other simulated hardware, or with a wrong input; a failing plan names its step.
    <Theory>
    <InlineData("TestFlashUnitTest_T1_10_BCDE", "TF_SIM_USB_DEVICES", "32", Nothing, "flmOpen 31 2: PASSED")>
    <InlineData("TestFlashUnitTest_T1_10_BCDE", "TF_SIM_USB_DEVICES", "16", Nothing, "flmOpen 16: FAILED (expected: 0 got: -2)")>
    <InlineData("GangProgram4Devices", "TF_SIM_GANG", "2", Nothing, "flGangProgramBlock 15: FAILED (expected: 0 got: -1)")>
    <InlineData("Flash4Devices", "TF_SIM_UNPOWERED_FILE", "4", Nothing, "flmOpen 2: FAILED (expected: 0 got: -2)")>
    <InlineData("TestFlashSpiUnlockSqifUnitTest", "TF_SIM_UNLOCK_KEY", "fedcba9876543210", "0123456789abcdef", "Init: FAILED (expected: 0 got: -1)")>
    Public Sub PlanOnOtherHardware(ByVal plan As String, ByVal setting As String, ByVal value As String, ByVal typedKey As String, ByVal stepLine As String)
        ' This variable takes a path, so the value "4" is written to a temporary file and value
        ' becomes that file's name.
        If setting = "TF_SIM_UNPOWERED_FILE" Then
            ' The setting names a file holding the mask of ports without power.
            Dim file As String = IO.Path.GetTempFileName()
            IO.File.WriteAllText(file, value)
            value = file
        End If
        ' The other rows set their value directly; for example, 32 USB devices let the unit-test
        ' plan pass its flmOpen 31 2 step, while 16 make it fail at flmOpen 16 with -2.
        Environment.SetEnvironmentVariable(setting, value)
        Dim log As String = PlanRunner.RunPlan("TestFlash", plan, option1:="BlueCore", unlockKey:=typedKey)
        ' The file is removed before the assertions so a failing one does not leave it behind.
        If setting = "TF_SIM_UNPOWERED_FILE" Then IO.File.Delete(value)
        PlanRunner.AssertStep(log, plan, stepLine)
    End Sub

    <Fact>
    Public Sub MissingProgramFileFailsThePlan()
        ' The folder holds no program files, so ReadProgramFiles fails with -1 and the plan counts
        ' that one failure.
        Dim folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "flash-empty")).FullName
        Dim log As String = PlanRunner.RunPlan("TestFlash", "TestFlashBlocking", option1:="BlueCore", testFiles:=folder)
        PlanRunner.AssertPlan(log, "TestFlashBlocking", False, 1)
        Assert.Contains("ReadProgramFiles: FAILED (expected: 0 got: -1)", log)
    End Sub

End Class
