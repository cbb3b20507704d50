Public Class TestEngineTests

    <Fact>
    Public Sub VersionPlanPasses()
        PlanRunner.AssertPlan(PlanRunner.RunPlan("TestEngine", "TestVersion"), "TestVersion", True, 0)
    End Sub

End Class
