Imports System.IO

Public Class StartupTests

    <Fact>
    Public Sub StartsWithSubjectsAndLogFile()
        Dim form As MainWindow = PlanRunner.Form()
        Dim subjects As String() = PlanRunner.OnUi(Function() form.DllSel.Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToArray())
        Assert.Equal(New String() {"Select a DLL...", "TestEngine", "TestFlash", "TestE2", "uEnergyTest", "HidDfu"}, subjects)
        Dim logFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ZalriDor", "TrueTestTester")
        Assert.NotEmpty(Directory.GetFiles(logFolder, "TestLog*.txt"))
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

    <Theory>
    <InlineData("SPITRANS=USB SPIPORT=3", 2, 3)>
    <InlineData("SPITRANS=LPT SPIPORT=1", 1, 1)>
    <InlineData(Nothing, 0, 0)>
    Public Sub SpiOptionStringGivesTypeAndPort(ByVal opts As String, ByVal type As Integer, ByVal port As Integer)
        Assert.Equal(CType(type, Transports.SpiTypes), New TransportConfig(ConnType.SPIBLE, "p", opts).SpiType())
        Assert.Equal(port, Transports.GetSpiPortNumber(opts))
    End Sub

End Class
