Imports System.Text

''' <summary>
''' Test subject for the TestEngine library. Only its version function is tested.
''' </summary>
Friend Class Test_TestEngine
    Inherits Test

    Public Overrides ReadOnly Property SubjectDllName() As String
        Get
            Return "TestEngine"
        End Get
    End Property

    Public Overrides Sub Close()
        'Nothing to do: no session is opened by the version test
    End Sub

    Public Overrides Sub DllsExistTestFunc()
        Dim versionNo As New StringBuilder(256)
        ' The version string is discarded; the call only has to complete.
        teGetVersion(versionNo)
    End Sub

    Public Sub New()
        AddTestPlan("TestVersion", AddressOf TestVersion, ConnType.NONE, ConnType.NONE, "This tests the version function of the TestEngine library.")
    End Sub

    'override because SPI ports are not used for this interface
    Public Overrides Function GetCurrentSpiPorts(ByRef ports As StringBuilder, ByRef trans As StringBuilder, ByRef count As UShort) As Boolean
        'display that there are no ports/trans available for this interface
        count = 0
        Return True
    End Function

    Public Function TestVersion() As Integer
        Dim result As Integer = 0

        Dim versionNo As New StringBuilder(200)
        teGetVersion(versionNo)

        If versionNo.Length = 0 Then
            Log("ERROR: teGetVersion() returned zero length string")
        Else
            Log("Version = " & versionNo.ToString())
            result = 1
        End If

        Return result
    End Function

End Class
