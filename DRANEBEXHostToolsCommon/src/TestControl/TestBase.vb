Namespace TestControl

    Public Enum CommandType
        TEST_COMMAND
    End Enum

    ''' <summary>
    ''' A test the user picks from the list of a TestControlBase. The control sets mReporter when
    ''' the test is added, and mDeviceControl when it is given its engine.
    ''' </summary>
    Public MustInherit Class TestBase

        ''' <summary>
        ''' The separator entry put between groups of tests; it never runs.
        ''' </summary>
        Public Shared ReadOnly NoTest As TestBase = New NoTestEntry()

        Protected Friend mReporter As IReporter
        Protected Friend Shared mDeviceControl As IDeviceControl

        Public Sub New(command As CommandType, name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Parameters As New List(Of TestParameter)

        ''' <summary>
        ''' The list shows the test by its name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name
        End Function

        Public Overridable Function RunTest(ByRef reportString As String, ByRef errorString As String) As Integer
            reportString = GetReport()
            Return PerformTest()
        End Function

        Public Overridable Function PerformTest() As Integer
            Return 0
        End Function

        ''' <summary>
        ''' Called on each tick of the continuous-test timer; a nonzero result ends the polling.
        ''' </summary>
        Public Overridable Function PerformContinuousTest() As Integer
            Return -1
        End Function

        Public Overridable Function GetExecuteValidity() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Milliseconds between PerformContinuousTest calls; 0 means the test runs once.
        ''' </summary>
        Public Overridable Function GetContinuousTestPeriod() As Integer
            Return 0
        End Function

        Protected Overridable Function GetReport() As String
            Return Name
        End Function

        Private NotInheritable Class NoTestEntry
            Inherits TestBase

            Public Sub New()
                MyBase.New(CommandType.TEST_COMMAND, "--------------------")
            End Sub

            Public Overrides Function GetExecuteValidity() As Boolean
                Return False
            End Function
        End Class

    End Class

End Namespace
