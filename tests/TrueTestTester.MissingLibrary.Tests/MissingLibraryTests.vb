''' <summary>
''' Choosing TestE2 when its DLL cannot load logs the missing-dependency message and puts the
''' selector back on its placeholder.
''' </summary>
Public Class MissingLibraryTests

    <Fact>
    Public Sub SubjectWithoutItsLibraryIsReportedAndDeselected()
        Dim log As String = PlanRunner.SelectDll("TestE2")
        Assert.Contains("TestE2.dll or one of its dependencies could not be found.", log)
        Assert.Equal("Select a DLL...", PlanRunner.OnUi(Function() PlanRunner.Form().DllSel.Text))
    End Sub

End Class
