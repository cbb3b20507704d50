' Windows Forms front end that lets the user pick a Test subject, one of its test plans and master
' and slave transports, then runs that plan a chosen number of times on a worker thread. Choosing
' a subject in DllSel fills the plan, NVM size and option lists; choosing a plan fills the
' transport type lists; choosing a transport type fills its port list. Run copies the control
' values into testCfg, and RunTestFunc on the worker reads that copy plus currentTestObj and
' testPlans, reaching back to the form only through Log, ClearMessages, SetAppState and Invoke,
' which marshal to the UI thread. Most enabling of controls is recomputed in SetAppState from
' currentState. Log lines go both to EditLog and to a text file opened at load and closed when the
' form closes, when the test files folder is also saved to the per-user registry.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.IO
Imports Microsoft.Win32

Friend Class MainWindow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Key under HKEY_CURRENT_USER holding the test files folder between sessions; read in
    ''' MainWindow_Load and written in MainWindow_Closed.
    ''' </summary>
    Private Const APP_TOP_REG_KEY_PATH As String = "Software\ZalriDor\Internal Test Tools\TrueTestTester"
    Private Const TEST_FILES_FOLDER_REG_VALUE_NAME As String = "Test Files Folder"

    ''' <summary>
    ''' Relative path, resolved by Path.GetFullPath against the process's current directory, used
    ''' when the registry has no value or when the shown folder no longer exists at browse time.
    ''' </summary>
    Public Const DEFAULT_REL_PATH_TO_TEST_FILES As String = "..\..\..\..\devHost\ProdTest\TrueTestTester\TestFiles"
    ''' <summary>
    ''' Folder for log files: local application data plus the company and product names from the
    ''' assembly info; created on load if missing.
    ''' </summary>
    Private Shared ReadOnly LOCAL_APP_DATA_PATH As String = _
        String.Format( _
            "{0}\{1}\{2}", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), My.Application.Info.CompanyName, My.Application.Info.ProductName)

    ''' <summary>
    ''' Snapshot of the UI choices taken on the UI thread when Run is clicked, so the worker reads
    ''' plain values instead of controls.
    ''' </summary>
    Private Structure TestConfig
        Public Name As String
        Public ConnMaster As TransportConfig 'Transport
        Public ConnSlave As TransportConfig 'Transport
        Public Desc As String
        ''' <summary>
        ''' Index into testPlans, equal to TestPlanSelector's index at the moment Run was clicked.
        ''' </summary>
        Public TestIndex As Integer
        ''' <summary>
        ''' Kilobits; 0 when the size combo is blank.
        ''' </summary>
        Public NvmSize As UInteger
        Public Option1 As String
        ''' <summary>
        ''' Folder text with a backslash appended.
        ''' </summary>
        Public TestFilesFolder As String
        ''' <summary>
        ''' At least 1, because NumTests_TextChanged rewrites 0 or unparsable text to 1.
        ''' </summary>
        Public NumAttempts As UInteger
        Public StopOnFail As Boolean
    End Structure
    ''' <summary>
    ''' Uninitialised until a subject DLL is chosen, Idle when a run may start, Running while the
    ''' worker thread runs a plan.
    ''' </summary>
    Private Enum State As Integer
        State_Uninitialised = 0
        State_Idle = 1
        State_Running = 2
    End Enum

    ''' <summary>
    ''' The first form built becomes the default instance: either the one the DefInstance getter
    ''' creates (flag set), or the first instance of the entry point's declaring type, which is this
    ''' class since Main is declared here. Reflection failures are swallowed by the empty Catch.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    'For the start-up form, the first instance created is the default instance.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#Region "Upgrade Support "
    Private Shared m_vb6FormDefInstance As MainWindow
    Private Shared m_InitializingDefInstance As Boolean
    ''' <summary>
    ''' Lazily creates a new form when none exists or the last one was disposed;
    ''' m_InitializingDefInstance tells the constructor to adopt it. Log, ClearMessages, SetAppState
    ''' and the toolbar handler all act through this instance.
    ''' </summary>
    Public Shared Property DefInstance() As MainWindow
        Get
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New MainWindow
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As MainWindow)
            m_vb6FormDefInstance = Value
        End Set
    End Property
#End Region

    'Delegate to allow the worker thread
    'to place text in the GUI log,
    'Delegate to allow the worker thread
    'to configure application state,
    #Region "Multi-threading Delegates"
    Private Delegate Sub SetAppStateCallback(ByVal aState As State)
    Private Delegate Sub SetTextCallback(ByVal [text] As String)
    Private Delegate Sub ClrTextCallback()
    #End Region

    Private logFile As Object
    Private testPlans As List(Of Test.TestPlan)
    Private currentTestObj As Test
    Private testFlashTester As New Test_TestFlash
    Private testEngineTester As New Test_TestEngine
    Private testE2Tester As New Test_TestE2
    Private testuEnergyTester As New Test_uEnergyTest
    Private testHidDfu As New Test_HidDfu

    Private testThread As System.Threading.Thread
    Private testCfg As New TestConfig
    Private transports As New Transports

    Private currentState As State = State.State_Uninitialised


    <STAThread()> _
    Shared Sub Main()
        ' My.Forms creates the form through the constructor, which records it as DefInstance
        ' because it is the entry point's type.
        Application.Run(My.Forms.MainWindow)
    End Sub

    ''' <summary>
    ''' Called from both threads. On the worker, InvokeRequired is true and the call is re-posted to
    ''' the UI thread with Invoke, which waits until the line is shown and written. On the UI thread
    ''' it appends the text and a newline, moves the caret to the end, scrolls, then writes the same
    ''' line to the log file, so logFile must already be open.
    ''' </summary>
    Sub Log(ByVal text As String)
        If EditLog.InvokeRequired Then
            Dim d As New SetTextCallback(AddressOf Log)
            DefInstance.Invoke(d, New Object() {[text]})
        Else
            DefInstance.EditLog.Text = DefInstance.EditLog.Text & text & vbNewLine
            DefInstance.EditLog.SelectionStart = Len(EditLog.Text)
            DefInstance.EditLog.SelectionLength = 0
            DefInstance.EditLog.ScrollToCaret()
            ' Refresh repaints at once, so each line appears even while the UI thread is busy.
            DefInstance.Refresh()

            ' logFile is a late-bound FileSystemObject text stream; WriteLine is resolved at run
            ' time under Option Strict Off.
            DefInstance.logFile.WriteLine(text)
        End If
    End Sub

    ''' <summary>
    ''' Empties only the on-screen log; the log file keeps every earlier run.
    ''' </summary>
    Private Sub ClearMessages()
        If EditLog.InvokeRequired Then
            Dim d As New ClrTextCallback(AddressOf ClearMessages)
            DefInstance.Invoke(d, New Object() {})
        Else
            DefInstance.EditLog.Text = ""
        End If
    End Sub

    Private Sub MainWindow_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim logBase As String
        Dim logName As String
        Dim suffix As UInteger
        Dim regKey As RegistryKey

        ' Shows the form before the slower setup below.
        Me.Show()

        If Not Directory.Exists(LOCAL_APP_DATA_PATH) Then
            Try
                Directory.CreateDirectory(LOCAL_APP_DATA_PATH)
            Catch ex As Exception
                MessageBox.Show( _
                    String.Format("Could not create directory {0}{1}{2}", LOCAL_APP_DATA_PATH, Environment.NewLine, ex.Message), _
                    "Create Directory Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If

        ' The name carries the start time to the minute, so starts within the same minute collide;
        ' the loop below then tries _1 up to _100. If TestLogX.txt and TestLogX_1.txt exist, it
        ' tries _1, then _2, which is free, leaving suffix at 3.
        logBase = LOCAL_APP_DATA_PATH & "\TestLog" & Format(Now, "yyyyMMddHHmm")
        logName = logBase & ".txt"

        Dim fileSystem As Object = CreateObject("Scripting.FileSystemObject")

        suffix = 1
        Do While (fileSystem.FileExists(logName) AndAlso suffix <= 100)
            logName = logBase & "_" & suffix.ToString & ".txt"
            suffix = suffix + 1
        Loop
        ' Reached once the name _100 has been tried; then no log file is opened and no DLLs are
        ' listed.
        If suffix > 100 Then
            'Unlikely that we'd need such a big suffix, unless running on year 2999 or something
            MessageBox.Show("Unable to create log file. Click OK to exit.", "Application Limitation", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        Else
            ' Overwrite is True, but the name was just checked to be free.
            logFile = fileSystem.CreateTextFile(logName, True)

            'Add the test targets to the main line selector combobox
            AddTestTargets()
        End If

        'Restore the last-used test files folder from the registry
        regKey = Registry.CurrentUser.OpenSubKey(APP_TOP_REG_KEY_PATH)
        ' An absent key means the first session, so the default path is used; GetValue's default
        ' covers a key that lacks the value.
        If regKey IsNot Nothing Then
            TestFilesFolderEdit.Text = regKey.GetValue(TEST_FILES_FOLDER_REG_VALUE_NAME, DEFAULT_REL_PATH_TO_TEST_FILES).ToString()
            regKey.Close()
        Else
            TestFilesFolderEdit.Text = DEFAULT_REL_PATH_TO_TEST_FILES
        End If
        ' Turns the relative default into an absolute path; an empty stored value is left empty
        ' because GetFullPath rejects an empty string.
        If TestFilesFolderEdit.Text.Length > 0 Then
            TestFilesFolderEdit.Text = Path.GetFullPath(TestFilesFolderEdit.Text)
        End If
    End Sub

    'This is the heavy part, function executes in it's own
    'thread, therefore sparingly, and with caution should
    'the GUI thread be called upon by this function.
    Private Sub RunTestFunc()
        'Close down any existing handles
        currentTestObj.Close()

        'Number of attempts
        Dim numAttempts As UInteger = testCfg.NumAttempts

        ' Reset per run so the summary reports only this run's failures.
        currentTestObj.NumFailures = 0

        currentTestObj.TestFilesFolder = testCfg.TestFilesFolder

        ' Clears only the screen before the banner; the file keeps everything.
        ClearMessages()

        ' NVM size and option are handed to the subject before the connections and the first
        ' attempt.
        currentTestObj.NvmSizeKbits = testCfg.NvmSize
        currentTestObj.SetOption1(testCfg.Option1)

        'Check for both slave and master using the same port
        If Not testCfg.ConnMaster.connType = ConnType.NONE And Not testCfg.ConnSlave.connType = ConnType.NONE And testCfg.ConnMaster.port = testCfg.ConnSlave.port Then
            ' Reached when both ends use a transport other than NONE with the same port text; the
            ' run ends before any connection is set, and Idle re-enables Run.
            Log("ERROR: Can't use the same ports for Master and Slave")
            SetAppState(State.State_Idle)
            Exit Sub
        End If

        ' An unused end is passed as a NONE configuration.
        currentTestObj.SetConn(Test.ConnTarget.MASTER, testCfg.ConnMaster)
        currentTestObj.SetConn(Test.ConnTarget.SLAVE, testCfg.ConnSlave)

        Log("***********************************************************")
        Log("* TESTS STARTING")
        Log("* SUBJECT = " & currentTestObj.SubjectDllName)
        Log("* PLAN = " & testCfg.Name)
        Log("* MASTER = " & testCfg.ConnMaster.connType & ", " & testCfg.ConnMaster.port)
        Log("* SLAVE  = " & testCfg.ConnSlave.connType & ", " & testCfg.ConnSlave.port)
        Log("* " & testCfg.Desc)
        Log("***********************************************************")

        ' Starting at 1 (pass) lets the first attempt run even with StopOnFail; a plan function
        ' returns 1 on pass and any other value counts as a failure.
        Dim testStatus As Integer = 1
        Dim attempt As UInteger = 1
        Dim timeBefore As Integer
        Dim duration_s As Double

        ' With 5 attempts and StopOnFail, a failure in attempt 2 ends the loop with attempt at 3,
        ' so completedAttempts is 2 and the stop message is logged since 2 is below 5.
        Do While (attempt <= numAttempts) And ((testStatus = 1) OrElse (Not testCfg.StopOnFail))
            Log("***********************************************************")
            Log("ATTEMPT " & attempt & "/" & numAttempts)
            Log("***********************************************************")

            logFile.Write("ATTEMPT " & attempt & "/" & numAttempts & vbNewLine)
            ' Invoke runs the lambda on the UI thread and waits, so the captured attempt value is
            ' current when the label is set.
            DefInstance.Invoke(New MethodInvoker(Sub() DefInstance.TestStatus.Text = attempt & "/" & numAttempts))
            currentTestObj.TestBoundary(attempt, numAttempts)
            ' TickCount is in milliseconds; 12345 ms gives 12.345 s, shown in fixed-point with the
            ' culture's default number of decimals.
            timeBefore = Environment.TickCount
            ' The selected plan runs here, on the worker thread.
            testStatus = testPlans(testCfg.TestIndex).Func.Invoke()
            duration_s = (Environment.TickCount - timeBefore) / 1000

            'Log our time
            Log("***********************************************************")
            If (testStatus = 1) Then
                Log("* PLAN " & testCfg.Name & " PASSED in " & String.Format("{0:F}", duration_s) & "s")
            Else
                Log("* PLAN " & testCfg.Name & " FAILED in " & String.Format("{0:F}", duration_s) & "s")
            End If

            attempt = attempt + 1
        Loop

        ' attempt is one past the last attempt run.
        Dim completedAttempts As UInteger = attempt - 1

        Log("***********************************************************")
        Log("* " & completedAttempts & " of " & numAttempts & " TESTS COMPLETED WITH A TOTAL OF " & currentTestObj.NumFailures & " FAILURE(S)")
        If testCfg.StopOnFail AndAlso completedAttempts < numAttempts Then
            Log("* Stop on fail option prevented further tests")
        End If
        Log("***********************************************************")

        ' Marshals to the UI thread, where Run and the inputs are enabled again.
        SetAppState(State.State_Idle)
    End Sub

    ''' <summary>
    ''' Rebuilds the transport type list from the plan's ConnType bit mask in a fixed order, keeping
    ''' the earlier choice when it is still offered, else taking the first. Selecting a type raises
    ''' the type combo's SelectedIndexChanged, whose handler refills the port list through SetPorts;
    ''' the port text saved first is then reselected if the new list still holds it.
    ''' </summary>
    Private Sub SetTransportOptions(ByRef connTypeCombo As ComboBox, ByVal connFlags As Integer, ByVal portCombo As ComboBox)
        Dim connStr As String = connTypeCombo.Text
        Dim portStr As String = portCombo.Text

        connTypeCombo.Items.Clear()
        If (connFlags And ConnType.NONE) Then connTypeCombo.Items.Add(Transports.GetConnTypeString(ConnType.NONE))
        If (connFlags And ConnType.BCSP) Then connTypeCombo.Items.Add(Transports.GetConnTypeString(ConnType.BCSP))
        If (connFlags And ConnType.H4) Then connTypeCombo.Items.Add(Transports.GetConnTypeString(ConnType.H4))
        If (connFlags And ConnType.USB) Then connTypeCombo.Items.Add(Transports.GetConnTypeString(ConnType.USB))
        If (connFlags And ConnType.H5) Then connTypeCombo.Items.Add(Transports.GetConnTypeString(ConnType.H5))
        If (connFlags And ConnType.SPI) Then connTypeCombo.Items.Add(Transports.GetConnTypeString(ConnType.SPI))
        If (connFlags And ConnType.SPIUSB) Then connTypeCombo.Items.Add(Transports.GetConnTypeString(ConnType.SPIUSB))
        If (connFlags And ConnType.SPIBLE) Then connTypeCombo.Items.Add(Transports.GetConnTypeString(ConnType.SPIBLE))

        If (connTypeCombo.Items.Contains(connStr)) Then
            connTypeCombo.SelectedItem = connStr
        ElseIf (connTypeCombo.Items.Count > 0) Then
            connTypeCombo.SelectedIndex = 0
        End If

        If (portCombo.Items.Contains(portStr)) Then
            portCombo.SelectedItem = portStr
        ElseIf (portCombo.Items.Count > 0) Then
            portCombo.SelectedIndex = 0
        End If

        'Update the application state
        SetAppState(currentState)
    End Sub

    Private Sub MainWindow_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' A run still going is ended as Stop ends it. Its last log lines are let through while it
        ' unwinds, so it has finished before the log file closes.
        If Not testThread Is Nothing AndAlso testThread.IsAlive Then
            ' The worker may be blocked in Invoke waiting for the UI thread; pumping messages
            ' between short joins lets it finish instead of both threads waiting on each other.
            testThread.Abort()
            Do
                Application.DoEvents()
            Loop Until testThread.Join(50)
            currentTestObj.Close()
        End If
        logFile.Close()

        'The test files folder is our configuration data
        Dim regKey As RegistryKey = Registry.CurrentUser.CreateSubKey(APP_TOP_REG_KEY_PATH)
        If regKey IsNot Nothing Then
            regKey.SetValue(TEST_FILES_FOLDER_REG_VALUE_NAME, TestFilesFolderEdit.Text)
            regKey.Close()
        End If

    End Sub

    ''' <summary>
    ''' The button is told apart by its text: Run builds testCfg here on the UI thread and starts
    ''' the worker; any other button stops a live worker.
    ''' </summary>
    Private Sub ToolBar1_ButtonClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick

        If e.Button.Text = "Run" Then
            ' An end is acceptable when its type text is NONE or both its type and its port are
            ' selected; a master of USB with no port selected, for example, gives the error.
            If Not DefInstance.ConnMaster.Text = "NONE" AndAlso (DefInstance.ConnMaster.SelectedIndex < 0 OrElse DefInstance.MasterPortCombo.SelectedIndex < 0) OrElse Not (DefInstance.ConnSlave.Text = "NONE" OrElse (DefInstance.ConnSlave.SelectedIndex >= 0 AndAlso DefInstance.SlavePortCombo.SelectedIndex >= 0)) Then
                Log("ERROR: Required transports are not defined")
                Exit Sub
            End If

            testCfg.Name = testPlans(TestPlanSelector.SelectedIndex).Name

            If DefInstance.ConnMaster.SelectedIndex >= 0 AndAlso DefInstance.MasterPortCombo.SelectedIndex >= 0 Then
                Dim spiTransOpt As String = Nothing
                ' SPIBLE connections also carry an option string, looked up by the port combo's
                ' position, which for SPIBLE lists spiPortNames.
                If (Transports.GetConnType(DefInstance.ConnMaster.Text) = ConnType.SPIBLE) Then
                    spiTransOpt = transports.spiTransOpts(DefInstance.MasterPortCombo.SelectedIndex)
                End If
                testCfg.ConnMaster = New TransportConfig(Transports.GetConnType(DefInstance.ConnMaster.Text), DefInstance.MasterPortCombo.Text, spiTransOpt)
            Else
                testCfg.ConnMaster = New TransportConfig(ConnType.NONE, Nothing, Nothing)
            End If

            If DefInstance.ConnSlave.SelectedIndex >= 0 AndAlso DefInstance.SlavePortCombo.SelectedIndex >= 0 Then
                Dim spiTransOpt As String = Nothing
                If (Transports.GetConnType(DefInstance.ConnSlave.Text) = ConnType.SPIBLE) Then
                    spiTransOpt = transports.spiTransOpts(DefInstance.SlavePortCombo.SelectedIndex)
                End If
                testCfg.ConnSlave = New TransportConfig(Transports.GetConnType(DefInstance.ConnSlave.Text), DefInstance.SlavePortCombo.Text, spiTransOpt)
            Else
                testCfg.ConnSlave = New TransportConfig(ConnType.NONE, Nothing, Nothing)
            End If

            testCfg.Desc = testPlans(TestPlanSelector.SelectedIndex).Desc
            testCfg.TestIndex = TestPlanSelector.SelectedIndex

            ' Blank size text means 0.
            If NvmSizeCombo.Text <> "" Then testCfg.NvmSize = CType(NvmSizeCombo.Text, UInteger) Else testCfg.NvmSize = 0

            testCfg.Option1 = TestOpt1Combo.Text

            ' The trailing backslash lets the subject append file names directly.
            testCfg.TestFilesFolder = Me.TestFilesFolderEdit.Text & "\"

            ' NumTests holds only digits and at least 1, kept so by its handlers.
            testCfg.NumAttempts = CType(NumTests.Text, UInteger)
            testCfg.StopOnFail = StopOnFailChkBox.Checked

            'Launch new thread
            testThread = New System.Threading.Thread(AddressOf RunTestFunc)
            testThread.Start()

            ' Running disables every input except the stop button.
            SetAppState(State.State_Running)
        ElseIf Not testThread Is Nothing AndAlso testThread.IsAlive Then
            'Kill the thread if it is running
            testThread.Abort()

            'Close any open handles
            currentTestObj.Close()

            ' Unlike the close path, stopping does not wait for the worker to end before closing
            ' handles and returning to Idle.
            Log("***********************************************************")
            Log("* TESTS ABORTED *")
            Log("***********************************************************")

            SetAppState(State.State_Idle)
        End If
    End Sub

    ''' <summary>
    ''' Shows the plan's description and rebuilds both transport lists from the plan's Master and
    ''' Slave masks.
    ''' </summary>
    Private Sub TestPlanSelector_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestPlanSelector.SelectedIndexChanged
        DefInstance.Description.Text = testPlans(TestPlanSelector.SelectedIndex).Desc

        SetTransportOptions(ConnMaster, CType(testPlans(TestPlanSelector.SelectedIndex).Master, Integer), MasterPortCombo)
        SetTransportOptions(ConnSlave, CType(testPlans(TestPlanSelector.SelectedIndex).Slave, Integer), SlavePortCombo)
    End Sub

    ''' <summary>
    ''' Closing the form runs MainWindow_Closed, which ends a live run and saves the folder.
    ''' </summary>
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuItem2.Click
        DefInstance.Close()
    End Sub

    ''' <summary>
    ''' Index 0 is a placeholder that DllSel_SelectedIndexChanged treats as no subject; setting the
    ''' index to 0 raises that handler, which sets Uninitialised.
    ''' </summary>
    Private Sub AddTestTargets()
        DllSel.Items.Add("Select a DLL...")
        DllSel.Items.Add(testEngineTester.SubjectDllName)
        DllSel.Items.Add(testFlashTester.SubjectDllName)
        DllSel.Items.Add(testE2Tester.SubjectDllName)
        DllSel.Items.Add(testuEnergyTester.SubjectDllName)
        DllSel.Items.Add(testHidDfu.SubjectDllName)

        DllSel.SelectedIndex = 0
    End Sub

    Private Sub DllSel_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DllSel.SelectedIndexChanged

        Dim testPlan As Test.TestPlan
        Dim opt1Str As String
        'Clear out the combobox and reset it
        TestPlanSelector.Items.Clear()
        ' The plan list is cleared and locked first, so a failed or placeholder selection leaves
        ' no plans from the previous subject.
        TestPlanSelector.Text = ""
        TestPlanSelector.Enabled = False

        ' The subject is matched by SubjectDllName text; if two names were equal, the first match
        ' would win.
        If DllSel.SelectedIndex > 0 Then
            'Check for which subject dll is selected
            If DllSel.SelectedItem.ToString = testEngineTester.SubjectDllName Then
                currentTestObj = testEngineTester
            ElseIf DllSel.SelectedItem.ToString = testFlashTester.SubjectDllName Then
                currentTestObj = testFlashTester
            ElseIf DllSel.SelectedItem.ToString = testE2Tester.SubjectDllName Then
                currentTestObj = testE2Tester
            ElseIf DllSel.SelectedItem.ToString = testuEnergyTester.SubjectDllName Then
                currentTestObj = testuEnergyTester
            ElseIf DllSel.SelectedItem.ToString = testHidDfu.SubjectDllName Then
                currentTestObj = testHidDfu
            End If

            ' A missing DLL is logged and the selector is reset to 0, which re-enters this handler
            ' and sets Uninitialised.
            If Not currentTestObj.TargetDllsExist Then
                Log(currentTestObj.SubjectDllName & ".dll or one of its dependencies could not be found.")

                DllSel.SelectedIndex = 0
            Else
                'Available transports
                transports.GetAvailablePorts(currentTestObj)
                ' Ports were fetched just above, before the plan list is filled, because selecting
                ' the first plan below refreshes the transport and port lists from them.
                testPlans = currentTestObj.TestPlans

                'Test plans
                For Each testPlan In testPlans
                    TestPlanSelector.Items.Add(testPlan.Name)
                Next

                If TestPlanSelector.Items.Count > 0 Then
                    ' Raises TestPlanSelector_SelectedIndexChanged, which fills the transport
                    ' lists.
                    TestPlanSelector.SelectedIndex = 0
                End If

                'NVM sizes
                AddNvmDevices(currentTestObj.GetSupportedNvmSizesInKbits)

                'Determine Option 1 Parameter support
                TestOpt1Combo.Items.Clear()
                ' A subject with no option list leaves the combo empty, so SetAppState keeps it
                ' disabled.
                TestOpt1Label.Text = currentTestObj.GetOption1Label()
                If Not currentTestObj.GetOption1List Is Nothing Then
                    For Each opt1Str In currentTestObj.GetOption1List
                        TestOpt1Combo.Items.Add(opt1Str)
                    Next
                    If TestOpt1Combo.Items.Count > 0 Then
                        TestOpt1Combo.SelectedIndex = 0
                    End If
                End If
                ' Idle enables Run now that a subject and its lists are loaded.
                SetAppState(State.State_Idle)
            End If
        Else
            SetAppState(State.State_Uninitialised)
        End If

    End Sub

    ''' <summary>
    ''' Lists sizes in kilobits in the given order and selects the first; Run later reads the chosen
    ''' size back from the combo's text.
    ''' </summary>
    Private Sub AddNvmDevices(ByRef devices As List(Of UInteger))
        NvmSizeCombo.Items.Clear()

        Dim enumerator As IEnumerator = devices.GetEnumerator()
        Do While enumerator.MoveNext()
            NvmSizeCombo.Items.Add(enumerator.Current())
        Loop

        If NvmSizeCombo.Items.Count > 0 Then
            NvmSizeCombo.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' SPIBLE lists spiPortNames, USB lists usbDevs, and every other type, NONE included, lists
    ''' comPorts; the first port is selected.
    ''' </summary>
    Private Sub SetPorts(ByRef connTypeCombo As ComboBox, ByRef portCombo As ComboBox)
        portCombo.Items.Clear()

        If connTypeCombo.Text = Transports.GetConnTypeString(ConnType.SPIBLE) Then
            portCombo.Items.AddRange(transports.spiPortNames.ToArray())
        ElseIf connTypeCombo.Text = Transports.GetConnTypeString(ConnType.USB) Then
            portCombo.Items.AddRange(transports.usbDevs.ToArray())
        Else
            portCombo.Items.AddRange(transports.comPorts.ToArray())
        End If

        If portCombo.Items.Count > 0 Then
            portCombo.SelectedIndex = 0
        End If
    End Sub

    Private Sub ConnMaster_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnMaster.SelectedIndexChanged
        SetPorts(ConnMaster, MasterPortCombo)
        EnableSPIUnlock()
    End Sub

    Private Sub ConnSlave_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConnSlave.SelectedIndexChanged
        SetPorts(ConnSlave, SlavePortCombo)
        EnableSPIUnlock()
    End Sub

    ''' <summary>
    ''' Only digits and control keys such as backspace are accepted; pasted text is not filtered
    ''' here, so TextChanged deals with it.
    ''' </summary>
    Private Sub NumTests_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles NumTests.KeyPress
        If Not Char.IsDigit(e.KeyChar) And Not Char.IsControl(e.KeyChar) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Empty, pasted or too-large text fails conversion and becomes "1", as does 0; setting Text
    ''' re-enters this handler with valid text. Stop on fail is offered only for more than one
    ''' attempt.
    ''' </summary>
    Private Sub NumTests_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NumTests.TextChanged
        Dim num As UInteger = 1
        Try
            num = CType(NumTests.Text, UInteger)
        Catch ex As Exception
            NumTests.Text = num.ToString()
        End Try

        If num = 0 Then
            num = 1
            NumTests.Text = num.ToString()
        End If

        StopOnFailChkBox.Enabled = 1 < num

    End Sub

    ''' <summary>
    ''' Enabled when the subject supports SPI unlocking and either end's type is exactly "SPI", so
    ''' SPIUSB and SPIBLE do not count.
    ''' </summary>
    Private Sub EnableSPIUnlock()
        CheckBoxSPIUnlock.Enabled = currentTestObj.SupportsSPIUnlocking AndAlso (ConnMaster.SelectedItem = "SPI" OrElse ConnSlave.SelectedItem = "SPI")
    End Sub

    Private Sub CheckBoxSPIUnlock_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxSPIUnlock.CheckedChanged
        ' The key box needs the checkbox both checked and enabled; the EnabledChanged handler
        ' below keeps it in step when the checkbox is disabled while checked.
        TextBoxSPIUnlockKey.Enabled = CheckBoxSPIUnlock.Checked And CheckBoxSPIUnlock.Enabled
        If (TextBoxSPIUnlockKey.Enabled) Then
            TextBoxSPIUnlockKey.Focus()
        End If
    End Sub

    Private Sub CheckBoxSPIUnlock_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxSPIUnlock.EnabledChanged
        TextBoxSPIUnlockKey.Enabled = CheckBoxSPIUnlock.Checked And CheckBoxSPIUnlock.Enabled
    End Sub

    ''' <summary>
    ''' Marshals to the UI thread when called from the worker, then recomputes every enable flag
    ''' from the new state. Running leaves only StopTest active; DllSel stays usable in
    ''' Uninitialised and Idle. A transport combo whose only entry is NONE stays disabled, as do its
    ''' ports.
    ''' </summary>
    Private Sub SetAppState(ByVal aState As State)
        If InvokeRequired Then
            Dim d As New SetAppStateCallback(AddressOf SetAppState)
            DefInstance.Invoke(d, New Object() {aState})
        Else
            currentState = aState

            RunTests.Enabled = (currentState = State.State_Idle)
            StopTest.Enabled = (currentState = State.State_Running)
            DllSel.Enabled = (currentState <> State.State_Running)
            TestPlanSelector.Enabled = (currentState = State.State_Idle) AndAlso (TestPlanSelector.Items.Count > 0)

            ConnMaster.Enabled = (currentState = State.State_Idle) AndAlso (ConnMaster.Items.Count > 0) AndAlso Not (ConnMaster.Items.Count <= 1 AndAlso ConnMaster.Items(0).ToString = Transports.GetConnTypeString(ConnType.NONE))
            MasterPortCombo.Enabled = (currentState = State.State_Idle) AndAlso ConnMaster.Enabled AndAlso (MasterPortCombo.Items.Count > 0)

            ConnSlave.Enabled = (currentState = State.State_Idle) AndAlso (ConnSlave.Items.Count > 0) AndAlso Not (ConnSlave.Items.Count <= 1 AndAlso ConnSlave.Items(0).ToString = Transports.GetConnTypeString(ConnType.NONE))
            SlavePortCombo.Enabled = (currentState = State.State_Idle) AndAlso ConnSlave.Enabled AndAlso (SlavePortCombo.Items.Count > 0)

            NumTests.Enabled = (currentState = State.State_Idle)
            ' The conversion relies on the NumTests handlers keeping its text numeric.
            StopOnFailChkBox.Enabled = (currentState = State.State_Idle) AndAlso (CType(NumTests.Text, UInteger) > 1)

            ' Needs a chosen subject reporting at least one NVM size.
            NvmSizeCombo.Enabled = (currentState = State.State_Idle) AndAlso (currentTestObj IsNot Nothing) AndAlso (0 < (currentTestObj.GetSupportedNvmSizesInKbits.Count))
            NvmSizeLbl.Enabled = NvmSizeCombo.Enabled

            TestOpt1Combo.Enabled = (currentState = State.State_Idle) AndAlso (TestOpt1Combo.Items.Count > 0)
            TestOpt1Label.Enabled = TestOpt1Combo.Enabled

            ' The folder controls work before a subject is chosen and are locked only during a
            ' run.
            TestFilesBrowseBtn.Enabled = (currentState = State.State_Idle) OrElse (currentState = State.State_Uninitialised)
            TestFilesFolderEdit.Enabled = (currentState = State.State_Idle) OrElse (currentState = State.State_Uninitialised)
        End If
    End Sub

    ''' <summary>
    ''' Browsing starts at the shown folder if it exists, else at the resolved default; cancelling
    ''' leaves the text unchanged.
    ''' </summary>
    Private Sub TestFilesBrowseBtn_Click(sender As System.Object, e As System.EventArgs) Handles TestFilesBrowseBtn.Click

        If (Directory.Exists(TestFilesFolderEdit.Text)) Then
            'Initialize the browser with current dir
            FolderBrowserDlg.SelectedPath = TestFilesFolderEdit.Text
        Else
            FolderBrowserDlg.SelectedPath = Path.GetFullPath(DEFAULT_REL_PATH_TO_TEST_FILES)
        End If

        Dim result As DialogResult = FolderBrowserDlg.ShowDialog()

        If (result = Windows.Forms.DialogResult.OK) Then
            TestFilesFolderEdit.Text = FolderBrowserDlg.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+A selects the whole log.
    ''' </summary>
    Private Sub EditLog_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles EditLog.KeyDown
        If e.Control And e.KeyCode = Keys.A Then
            EditLog.SelectAll()
        End If
    End Sub

End Class
