Public Class FlashScratchTmp
    <Fact>
    Public Sub DumpAll()
        Dim plans As String = Environment.GetEnvironmentVariable("FLASH_PLANS")
        If plans Is Nothing Then Return
        For Each spec As String In plans.Split(";"c)
            Dim p As String() = spec.Split("|"c)
            ' name|family|nvm|slave|key|envs(k=v,k=v)
            For Each kv As String In p(5).Split(","c)
                If kv.Contains("=") Then Environment.SetEnvironmentVariable(kv.Split("="c)(0), kv.Split("="c)(1))
            Next
            Dim log As String = PlanRunner.RunPlan("TestFlash", p(0), nvmSize:=If(p(2) = "", Nothing, p(2)), option1:=p(1), slavePort:=If(p(3) = "", Nothing, p(3)), unlockKey:=If(p(4) = "", Nothing, p(4)))
            IO.File.WriteAllText("/tmp/flash/" & p(0) & "_" & p(1) & p(2) & ".log", log)
            For Each kv As String In p(5).Split(","c)
                If kv.Contains("=") Then Environment.SetEnvironmentVariable(kv.Split("="c)(0), Nothing)
            Next
        Next
    End Sub
End Class
