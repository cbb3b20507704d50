''' <summary>
''' Declarations of the HidDfu library (device firmware upgrade over USB HID), as the test
''' subject calls them. Codes: 0 success, negative on error; the text of the last error comes
''' from hidDfuGetLastError.
''' </summary>
Friend Module HidDfu
    Declare Function hidDfuGetVersion Lib "HidDfu.dll" (ByRef major As UShort, ByRef minor As UShort, ByRef release As UShort, ByRef build As UShort) As Integer
    Declare Function hidDfuConnect Lib "HidDfu.dll" (ByVal vid As UShort, ByVal pid As UShort, ByVal usage As UShort, ByVal usagePage As UShort) As Integer
    Declare Function hidDfuDisconnect Lib "HidDfu.dll" () As Integer
    Declare Function hidDfuResetDevice Lib "HidDfu.dll" () As Integer
    Declare Function hidDfuBackup Lib "HidDfu.dll" (ByVal fileName As String) As Integer
    Declare Function hidDfuUpgrade Lib "HidDfu.dll" (ByVal fileName As String) As Integer
    Declare Function hidDfuGetProgress Lib "HidDfu.dll" () As Byte
    Declare Function hidDfuGetResult Lib "HidDfu.dll" () As Integer
    Declare Function hidDfuSendCommand Lib "HidDfu.dll" (ByRef data As Byte, ByVal length As Integer) As Integer
    Declare Function hidDfuGetLastError Lib "HidDfu.dll" () As IntPtr
End Module
