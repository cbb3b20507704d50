Public Class HidDfuTests

    ' The plans in the order one device goes through them: ConnectDisconnect and BackupUpgrade need
    ' it in DFU mode, and the reset at the end of BackupUpgrade starts the firmware SendCommand needs.
    <Fact>
    Public Sub PlansPassOnOneDevice()
        Environment.SetEnvironmentVariable("HIDDFU_SIM_OP_MS", "1000")
        Environment.SetEnvironmentVariable("HIDDFU_SIM_MODE", "dfu")
        Try
            For Each plan As String In {"Versions", "ConnectDisconnect", "BackupUpgrade", "SendCommand"}
                PlanRunner.AssertPlan(PlanRunner.RunPlan("HidDfu", plan), plan, True, 0)
            Next
        Finally
            Environment.SetEnvironmentVariable("HIDDFU_SIM_OP_MS", Nothing)
        End Try
    End Sub

End Class
