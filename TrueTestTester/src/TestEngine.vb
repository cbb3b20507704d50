Imports System.Text

''' <summary>
''' Declaration of the TestEngine library's version call, the only call the test subject makes.
''' </summary>
Friend Module TestEngine
    Declare Function teGetVersion Lib "TestEngine.dll" (ByVal versionStr As StringBuilder) As Integer
End Module
