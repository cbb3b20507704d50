Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Declarations of the TestE2 library (EEPROM access through SPI, single devices and multi-spi
''' gang programmers), as the test subject calls them. Codes: 0 success, nonzero on error; the
''' text of the last error comes from te2GetLastError.
''' </summary>
Friend Module TestE2
    Declare Function te2GetVersion Lib "TestE2.dll" (ByVal versionStr As StringBuilder) As Integer
    Declare Function te2GetAvailableSpiPorts Lib "TestE2.dll" (ByRef maxLen As UShort, ByVal ports As StringBuilder, ByVal trans As StringBuilder, ByRef count As UShort) As Integer
    Declare Function te2Open Lib "TestE2.dll" (ByVal spiIface As Integer, ByVal port As Integer, ByVal devPos As Short) As Integer
    ' LPStr passes a Nothing key as NULL (TestE2SpiUnlock does); a Declare's default string
    ' marshalling fails on Nothing under Mono.
    Declare Function te2OpenSpiUnlock Lib "TestE2.dll" (ByVal spiIface As Integer, ByVal port As Integer, ByVal devPos As Short, <MarshalAs(UnmanagedType.LPStr)> ByVal unlockKey As String) As Integer
    Declare Function te2OpenTrans Lib "TestE2.dll" (ByVal trans As String) As Integer
    Declare Function te2OpenSpiUnlockTrans Lib "TestE2.dll" (ByVal trans As String, ByVal unlockKey As String) As Integer
    Declare Function te2Close Lib "TestE2.dll" () As Integer
    Declare Function te2GetSize Lib "TestE2.dll" (ByRef sizeKbits As UShort) As Integer
    Declare Function te2GetInfo Lib "TestE2.dll" (ByRef devSel As UShort, ByRef addrBytes As UShort) As Integer
    Declare Function te2Fill Lib "TestE2.dll" (ByVal value As UShort, ByVal blocking As Integer) As Integer
    Declare Function te2FillBroad Lib "TestE2.dll" (ByVal value As UShort, ByVal mask As UShort, ByVal blocking As Integer) As Integer
    Declare Function te2Program Lib "TestE2.dll" (ByVal fileName As String, ByVal blocking As Integer) As Integer
    Declare Function te2ProgramBroad Lib "TestE2.dll" (ByVal fileName As String, ByVal mask As UShort, ByVal blocking As Integer) As Integer
    Declare Function te2Verify Lib "TestE2.dll" (ByVal fileName As String, ByVal blocking As Integer) As Integer
    Declare Function te2Dump Lib "TestE2.dll" (ByVal fileName As String, ByVal blocking As Integer) As Integer
    Declare Function te2WriteBcHeader Lib "TestE2.dll" () As Integer
    Declare Function te2IsBusy Lib "TestE2.dll" () As Boolean
    Declare Function te2GetResult Lib "TestE2.dll" () As Integer
    Declare Function te2GetDetectedDevices Lib "TestE2.dll" (ByRef mask As UShort) As Integer
    Declare Function te2GetFailedDevices Lib "TestE2.dll" (ByRef mask As UShort) As Integer
    Declare Function te2SetI2cPios Lib "TestE2.dll" (ByVal sda As Byte, ByVal scl As Byte, ByVal wp As Byte) As Integer
    Declare Function te2GetLastError Lib "TestE2.dll" () As IntPtr
End Module
