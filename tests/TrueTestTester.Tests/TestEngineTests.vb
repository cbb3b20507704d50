''' <summary>
''' Runs the TestEngine version plan and checks that a log file written during the run records the
''' passing verdict, as the window does.
''' </summary>
Public Class TestEngineTests

    <Fact>
    Public Sub VersionPlanPassesIntoTheLogFile()
        ' Starting a second early lets a file written in the same second as the start still count
        ' as this run's.
        Dim started As Date = Date.Now.AddSeconds(-1)
        PlanRunner.AssertPlan(PlanRunner.RunPlan("TestEngine", "TestVersion"), "TestVersion", True, 0)
        ' The log file this run wrote holds its verdict (the window keeps the file open).
        Dim logFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ZalriDor", "TrueTestTester")
        Assert.Contains(IO.Directory.GetFiles(logFolder, "TestLog*.txt").Where(Function(f) IO.File.GetLastWriteTime(f) >= started),
                        Function(f)
                            Using reader As New IO.StreamReader(New IO.FileStream(f, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                                Return reader.ReadToEnd().Contains("* PLAN TestVersion PASSED")
                            End Using
                        End Function)
    End Sub

End Class
