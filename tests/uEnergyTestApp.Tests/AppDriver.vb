Imports System.Reflection
Imports System.Threading
Imports DRANEBEX.HostTools.uEnergyTestApp

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real Testdialog as a user does: its own UI thread runs the message loop, the
''' connection dialog is answered when it shows, and tests run through the test panel's buttons.
''' </summary>
Friend Module AppDriver
    Private dialog As Testdialog

    Public Function OnUi(Of T)(ByVal f As Func(Of T)) As T
        Return CType(dialog.Invoke(f), T)
    End Function

    Public Sub OnUiDo(ByVal a As Action)
        dialog.Invoke(a)
    End Sub

    ''' <summary>Runs a at once on the UI thread without waiting (it may show a modal window).</summary>
    Public Function Later(ByVal a As Action) As IAsyncResult
        Return dialog.BeginInvoke(a)
    End Function

    Public Sub WaitFor(ByVal what As String, ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 60)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        While Not OnUi(condition)
            Assert.True(Date.Now < until, "timed out waiting for " & what)
            Thread.Sleep(50)
        End While
    End Sub

    Public Function Control() As uEnergyTestControl
        Return dialog.Controls.OfType(Of uEnergyTestControl)().First()
    End Function

    Public Function Find(Of C As System.Windows.Forms.Control)(ByVal parent As System.Windows.Forms.Control, ByVal text As String) As C
        For Each child As System.Windows.Forms.Control In parent.Controls
            If TypeOf child Is C AndAlso (text Is Nothing OrElse child.Text = text) Then Return CType(child, C)
            Dim inner As C = Find(Of C)(child, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>The text of a report area ("General", "Test" or "Progress").</summary>
    Public Function Report(ByVal area As String) As String
        Return OnUi(Function() Find(Of GroupBox)(Control(), area).Controls(0).Text)
    End Function

    Public Function OpenForm(Of F As Form)() As F
        Return OnUi(Function() Application.OpenForms.OfType(Of F)().FirstOrDefault(Function(x) x.Visible))
    End Function

    ''' <summary>
    ''' Starts the program, or presses Reconnect (unless the program asks by itself), and returns
    ''' the connection dialog once it shows.
    ''' </summary>
    Public Function ConnectionDialog(Optional ByVal reconnect As Boolean = True) As ConnectionSettings
        If dialog Is Nothing Then
            Dim ui As New Thread(Sub()
                                     dialog = New Testdialog()
                                     Application.Run(dialog)
                                 End Sub)
            ui.SetApartmentState(ApartmentState.STA)
            ui.IsBackground = True
            ui.Start()
            While dialog Is Nothing OrElse Not dialog.IsHandleCreated
                Thread.Sleep(50)
            End While
        ElseIf reconnect Then
            Later(Sub() Click("Reconnect"))
        End If
        WaitFor("the connection dialog", Function() OpenForm(Of ConnectionSettings)() IsNot Nothing)
        Return OpenForm(Of ConnectionSettings)()
    End Function

    ''' <summary>
    ''' Answers the connection dialog with the given choices (on top of: the ptest firmware beside
    ''' the tests, CS from ptest, no OTAU CS, no tester interface) and OK; returns what the General report gained.
    ''' </summary>
    Public Function Connect(Optional ByVal choose As Action(Of ConnectionSettings) = Nothing, Optional ByVal reconnect As Boolean = True) As String
        Dim settings As ConnectionSettings = ConnectionDialog(reconnect)
        OnUiDo(Sub()
                   settings.RadBtnCsSourcePtest.Checked = True
                   settings.RadBtnOtauCsDisabled.Checked = True
                   settings.ChkBoxTesterIfEnable.Checked = False
                   ' The ptest firmware file as the user browses to it: the one beside the tests.
                   GetType(ConnectionSettings).GetField("mPtestFirmwarePath", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(settings, IO.Path.GetFullPath("ptest_DRANEBEX101x.xbv"))
                   If choose IsNot Nothing Then choose(settings)
               End Sub)
        Return PressOk(settings)
    End Function

    Public Function PressOk(ByVal settings As ConnectionSettings) As String
        Dim start As Integer = Report("General").Length
        Later(AddressOf settings.BtnOk.PerformClick)
        WaitFor("the connection", Function() Report("General").IndexOf("ptest firmware loaded", start) >= 0 OrElse Report("General").IndexOf("ERROR", start) >= 0)
        WaitFor("the buttons", Function() Find(Of Button)(Control(), "Run").Enabled OrElse Report("General").IndexOf("ERROR", start) >= 0)
        Return Report("General").Substring(start)
    End Function

    ''' <summary>The program, connected once with the default choices.</summary>
    Public Sub Started()
        If dialog Is Nothing Then Connect()
    End Sub

    Public Sub Click(ByVal text As String)
        Find(Of Button)(Control(), text).PerformClick()
    End Sub

    ''' <summary>
    ''' Selects a test, enters its parameter values in the grid as typed (Nothing keeps one) and
    ''' presses Run; returns what the Test report gained.
    ''' </summary>
    Public Function RunTest(ByVal name As String, ParamArray values As String()) As String
        Dim start As Integer = Report("Test").Length
        OnUiDo(Sub()
                   Dim list As ListBox = Find(Of ListBox)(Control(), Nothing)
                   list.SelectedIndex = list.FindStringExact(name)
                   Dim grid As DataGridView = Find(Of DataGridView)(Control(), Nothing)
                   For i As Integer = 0 To values.Length - 1
                       If values(i) IsNot Nothing Then grid.Rows(i).Cells(1).Value = values(i)
                   Next
                   Click("Run")
               End Sub)
        Return Report("Test").Substring(start)
    End Function

    ''' <summary>The value shown for a test's parameter.</summary>
    Public Function Parameter(ByVal test As String, ByVal index As Integer) As String
        Return OnUi(Function()
                        Dim list As ListBox = Find(Of ListBox)(Control(), Nothing)
                        list.SelectedIndex = list.FindStringExact(test)
                        Return CStr(Find(Of DataGridView)(Control(), Nothing).Rows(index).Cells(1).Value)
                    End Function)
    End Function

    ''' <summary>Waits for a modal window of the given type name, closes it and returns it.</summary>
    Public Function CloseModal(ByVal typeName As String) As Form
        WaitFor(typeName, Function() Application.OpenForms.Cast(Of Form)().Any(Function(x) x.GetType().Name = typeName AndAlso x.Visible))
        Return OnUi(Function()
                        Dim box As Form = Application.OpenForms.Cast(Of Form)().First(Function(x) x.GetType().Name = typeName AndAlso x.Visible)
                        box.Close()
                        Return box
                    End Function)
    End Function

    ''' <summary>Closes the message box on show and returns its text.</summary>
    Public Function CloseMessageBox() As String
        Dim box As Form = CloseModal("MessageBoxForm")
        Return CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
    End Function
End Module
