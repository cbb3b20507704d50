''' <summary>
''' Base class for the tester's test suites. A subclass registers named plan functions with
''' AddTestPlan, and each plan checks results through RunTest, which logs PASSED or FAILED lines to
''' the main window and adds every failure to a shared counter that NumFailures exposes. The class
''' also holds per-target transport configurations, NVM size lists, SPI port and transport names,
''' and the folder for test files. SPI unlock settings are read from the main window's checkbox and
''' text box. Overridable members give empty or neutral defaults that subclasses replace.
''' </summary>
Friend MustInherit Class Test

    Public Const WRONG_UNLOCK_KEY As String = "85636fea7dab7993"
    Public Const INVALID_FORMAT_UNLOCK_KEY As String = "j"

    ''' <summary>
    ''' Both connections start as NONE configurations and keep that until SetConn replaces them.
    ''' </summary>
    Private masterConn As TransportConfig = New TransportConfig(ConnType.NONE, Nothing, Nothing)
    Private slaveConn As TransportConfig = New TransportConfig(ConnType.NONE, Nothing, Nothing)
    Private mTestFilesFolder As String
    ''' <summary>
    ''' Each failing RunTest call and each IncrementFailures call adds one; the NumFailures setter
    ''' can put it back to zero before another run.
    ''' </summary>
    Private numTestFailures As UInteger = 0

    Protected Const STR_SEPARATOR As String = "======================================================"
    Public Const PASS As Integer = 1
    Public Const FAIL As Integer = 0

    Protected chipFamily As ChipFamilies = ChipFamilies.BlueCore
    Protected chipFams As New List(Of String)
    Protected Const CHIP_FAMILY_LABEL As String = "Chip Family:"
    Protected nvmSupportedSizesKbits As New List(Of UInteger)
    ''' <summary>
    ''' Stays 0 until the NvmSizeKbits setter stores a selection.
    ''' </summary>
    Private nvmSelectedSize As UInteger = 0
    Protected spiPortsArray() As String
    Protected spiTransArray() As String
    Private tests As New List(Of TestPlan)

    Public MustOverride ReadOnly Property SubjectDllName As String

    Public MustOverride Sub Close()

    Public MustOverride Sub DllsExistTestFunc()

    Public MustOverride Function GetCurrentSpiPorts(ByRef ports As System.Text.StringBuilder, ByRef trans As System.Text.StringBuilder, ByRef count As UShort) As Boolean

    Public ReadOnly Property NvmSizesKbits As List(Of UInteger)
        Get
            Return nvmSupportedSizesKbits
        End Get
    End Property

    Public Property NvmSizeKbits As UInteger
        Get
            Return nvmSelectedSize
        End Get
        Set(ByVal value As UInteger)
            nvmSelectedSize = value
        End Set
    End Property

    ''' <summary>
    ''' Fills chipFams with the ChipFamilies names in declaration order: "BlueCore", "UniFi",
    ''' "uEnergy".
    ''' </summary>
    Protected Sub New()
        Dim family As ChipFamilies
        For Each family In [Enum].GetValues(GetType(ChipFamilies))
            chipFams.Add(family.ToString())
        Next
    End Sub

    Public Overridable Sub TestBoundary(ByVal iteration As UInteger, ByVal numIterations As UInteger)
    End Sub

    Public Overridable Function GetSupportedNvmSizesInKbits() As List(Of UInteger)
        Return nvmSupportedSizesKbits
    End Function

    Public Overridable Sub SetOption1(ByVal selection As String)
    End Sub

    Public Overridable Function GetOption1List() As List(Of String)
        Return Nothing
    End Function

    Public Overridable Function GetOption1Label() As String
        Return "Unused:"
    End Function

    ''' <summary>
    ''' Split with a count returns at most size pieces, and the last piece keeps any remaining
    ''' commas, so "a,b,c" with size 2 gives {"a", "b,c"}.
    ''' </summary>
    Protected Sub SetSpiStringArrays(ByRef ports As String, ByRef trans As String, ByVal size As UShort)
        spiTransArray = trans.Split(New Char() {","c}, size)
        spiPortsArray = ports.Split(New Char() {","c}, size)
    End Sub

    Protected Sub Log(ByRef Text As String)
        MainWindow.DefInstance.Log(Text)
    End Sub

    Protected Function GetTick() As Integer
        Return Environment.TickCount
    End Function

    ''' <summary>
    ''' Timed overload: the caller takes startTick from GetTick before the call under test, so the
    ''' logged duration includes that call.
    ''' </summary>
    Protected Function RunTest(ByVal startTick As Integer, ByVal result As Integer, ByVal expected As Integer, ByRef Name As String, Optional ByRef Separator As Boolean = False) As Integer
        Return RunTestInternal(result, expected, Name, startTick, True, Separator)
    End Function

    ''' <summary>
    ''' Untimed overload: passes 0 as startTick and turns off duration logging, so the meaningless
    ''' tick difference is never shown.
    ''' </summary>
    Protected Function RunTest(ByVal result As Integer, ByVal expected As Integer, ByRef Name As String, Optional ByRef Separator As Boolean = False) As Integer
        Return RunTestInternal(result, expected, Name, 0, False, Separator)
    End Function

    ''' <summary>
    ''' Compares only the two integers; Name is used just for the log line. It returns PASS or FAIL
    ''' so that plans can chain checks on the result.
    ''' </summary>
    Private Function RunTestInternal(ByVal result As Integer, ByVal expected As Integer, ByRef Name As String, ByVal startTick As Integer, ByVal logDuration As Boolean, Optional ByRef Separator As Boolean = False) As Integer
        Dim ret As Integer
        ' Computed even for untimed calls. For example, startTick 1000 and a current tick of 1250
        ' log "Name: PASSED (250ms)".
        Dim duration As Integer = GetTick() - startTick

        If result = expected Then
            If logDuration Then
                Log(Name & ": PASSED (" & duration & "ms)")
            Else
                Log(Name & ": PASSED")
            End If
            ret = PASS
        Else
            If logDuration Then
                Log(Name & ": FAILED (expected: " & expected & " got: " & result & " (" & duration & "ms))")
            Else
                Log(Name & ": FAILED (expected: " & expected & " got: " & result & ")")
            End If
            ' The shared failure count rises here, separately from the FAIL value returned to the
            ' caller.
            numTestFailures += 1
            ret = FAIL
        End If

        If Separator Then
            Log(STR_SEPARATOR)
        End If

        Return ret
    End Function

    Public ReadOnly Property TestPlans As List(Of TestPlan)
        Get
            Return tests
        End Get
    End Property

    ''' <summary>
    ''' TestPlan is a structure, so the filled local is copied into the list. Plans appear in
    ''' TestPlans in the order they were added.
    ''' </summary>
    Protected Sub AddTestPlan(ByVal Name As String, ByVal Func As TestPlanFunc, ByVal MasterConnFlags As UInteger, ByVal SlaveConnFlags As UInteger, ByVal Desc As String)
        Dim plan As TestPlan
        plan.Name = Name
        plan.Func = Func
        plan.Desc = Desc
        plan.Master = MasterConnFlags
        plan.Slave = SlaveConnFlags
        tests.Add(plan)
    End Sub

    Public Property NumFailures As UInteger
        Get
            Return numTestFailures
        End Get
        Set(ByVal value As UInteger)
            numTestFailures = value
        End Set
    End Property

    Public Sub IncrementFailures()
        numTestFailures += 1UI
    End Sub

    ''' <summary>
    ''' Only MASTER and SLAVE are stored; DONGLE and CONN_J3 are ignored.
    ''' </summary>
    Public Sub SetConn(ByVal target As ConnTarget, ByVal conn As TransportConfig)
        If target = ConnTarget.MASTER Then
            masterConn = conn
        ElseIf target = ConnTarget.SLAVE Then
            slaveConn = conn
        End If
    End Sub

    ''' <summary>
    ''' For DONGLE or CONN_J3, a new NONE configuration is returned and nothing is stored.
    ''' </summary>
    Public Function GetConn(ByVal target As ConnTarget) As TransportConfig
        Dim conn As TransportConfig
        If target = ConnTarget.MASTER Then
            conn = masterConn
        ElseIf target = ConnTarget.SLAVE Then
            conn = slaveConn
        Else
            conn = New TransportConfig(ConnType.NONE, Nothing, Nothing)
        End If
        Return conn
    End Function

    ''' <summary>
    ''' Returns PASS or FAIL rather than Boolean so the value can go straight into RunTest or be
    ''' compared against the plan result codes. A missing file raises an exception from the
    ''' FileStream constructor and does not return FAIL.
    ''' </summary>
    Protected Function FilesMatch(ByVal File1 As String, ByVal File2 As String) As Integer
        Dim bytes1() As Byte, bytes2() As Byte
        Dim i As Long
        Dim result As Integer = PASS
        ' Using closes the first file even when the second fails to open or a read throws.
        Using stream1 As New System.IO.FileStream(File1, System.IO.FileMode.Open, System.IO.FileAccess.Read), _
              stream2 As New System.IO.FileStream(File2, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim len1 As Long, len2 As Long
            Dim reader1 As New System.IO.BinaryReader(stream1)
            Dim reader2 As New System.IO.BinaryReader(stream2)

            ' The lengths come from the file paths, not from the open streams.
            len1 = FileLen(File1)
            len2 = FileLen(File2)

            ' Files with different lengths fail without any bytes being read.
            If len1 <> len2 Then
                result = FAIL
            Else
                bytes1 = reader1.ReadBytes(CInt(len1))
                bytes2 = reader2.ReadBytes(CInt(len2))
                ' Every byte is compared even after a mismatch, and any single difference leaves
                ' the result as FAIL.
                For i = 0 To len1 - 1
                    If bytes1(CInt(i)) <> bytes2(CInt(i)) Then
                        result = FAIL
                    End If
                Next
            End If

            reader1.Close()
            reader2.Close()
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Calls the subclass probe into its native library. Only DllNotFoundException is turned into
    ''' False; any other exception from the probe reaches the caller.
    ''' </summary>
    Public Function TargetDllsExist() As Boolean
        Dim exists As Boolean = False
        Try
            DllsExistTestFunc()
            exists = True
        Catch ex As DllNotFoundException
        End Try
        Return exists
    End Function

    Public Overridable ReadOnly Property SupportsSPIUnlocking As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Shared ReadOnly Property SPIUnlockRequired As Boolean
        Get
            Return MainWindow.DefInstance.CheckBoxSPIUnlock.Checked
        End Get
    End Property

    ''' <summary>
    ''' Empty when unlocking is not selected; otherwise the entered key, read on the window's
    ''' thread, with surrounding whitespace removed.
    ''' </summary>
    Protected Shared ReadOnly Property SPIUnlockKey As String
        Get
            ' The key text is read through Invoke so that the text box is accessed on the window's
            ' thread.
            Dim key As String = String.Empty
            If MainWindow.DefInstance.CheckBoxSPIUnlock.Checked Then
                key = CStr(MainWindow.DefInstance.Invoke(New Func(Of String)(Function() MainWindow.DefInstance.TextBoxSPIUnlockKey.Text))).Trim()
            End If
            Return key
        End Get
    End Property

    Public Property TestFilesFolder As String
        Get
            Return mTestFilesFolder
        End Get
        Set(ByVal value As String)
            mTestFilesFolder = value
        End Set
    End Property

    ''' <summary>
    ''' The folder and the name are joined directly with no separator added, so a folder value
    ''' without a trailing separator runs straight into the file name.
    ''' </summary>
    Protected Overridable Function GetTestFilePath(ByRef fileName As String) As String
        Return mTestFilesFolder & fileName
    End Function

    Protected Enum ChipFamilies As Integer
        BlueCore = 0
        UniFi = 1
        uEnergy = 2
    End Enum

    Public Enum ConnTarget As Integer
        MASTER = 0
        SLAVE = 1
        DONGLE = 2
        CONN_J3 = 3
    End Enum

    Public Structure TestPlan
        Public Name As String
        Public Func As TestPlanFunc
        Public Desc As String
        Public Master As UInteger
        Public Slave As UInteger
    End Structure

    ''' <summary>
    ''' Plan functions take no arguments and return an Integer, such as PASS or FAIL.
    ''' </summary>
    Public Delegate Function TestPlanFunc() As Integer

End Class
