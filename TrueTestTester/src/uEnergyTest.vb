Imports System.Text
Imports System.Runtime.InteropServices

''' <summary>
''' Declarations of the uEnergyTest library, shared by the TrueTest Tester and the uEnergyTest app.
''' </summary>
Public Module uEnergyTest

    ''' <summary>
    ''' Every function declared in this module returns an Integer status, and callers compare it
    ''' with this value to decide whether a call worked.
    ''' </summary>
    Public Const UET_SUCCESS As Integer = 0
    ''' <summary>
    ''' These are the values for the nvmType Byte taken by the cache and NVM calls below, selecting
    ''' EEPROM or serial flash as the target.
    ''' </summary>
    Public Const TUNER_NVM_TYPE_EEPROM As Byte = 1
    Public Const TUNER_NVM_TYPE_SFLASH As Byte = 2

    ''' <summary>
    ''' Declare Ansi marshals every String and StringBuilder parameter as an 8-bit ANSI buffer, so
    ''' the LPStr attributes only restate it and an unmarked one such as ports is handled the same
    ''' way. ByRef outputs like these four bytes pass the library their addresses to write into.
    ''' </summary>
    Public Declare Ansi Function uetGetVersion Lib "uEnergyTest.dll" (ByRef vl As Byte, ByRef vh As Byte, ByRef build As Byte, ByRef flags As Byte) As Integer
    ''' <summary>
    ''' A StringBuilder crosses as a writable buffer no longer than its capacity, so callers size
    ''' ports and trans before the call; maxLen and count are ByRef so the library can write them
    ''' back.
    ''' </summary>
    Public Declare Ansi Function uetGetTransports Lib "uEnergyTest.dll" (ByRef maxLen As UInt16, ByVal ports As StringBuilder, <MarshalAs(UnmanagedType.LPStr)> ByVal trans As StringBuilder, ByRef count As UInt16) As Integer
    ''' <summary>
    ''' h is ByRef so the library can store the session handle in it; every call declared below
    ''' takes that handle by value, and uetClose ends the session.
    ''' </summary>
    Public Declare Ansi Function uetOpen Lib "uEnergyTest.dll" (<MarshalAs(UnmanagedType.LPStr)> ByVal trans As String, <MarshalAs(UnmanagedType.LPStr)> ByVal csdbXml As String, ByRef h As IntPtr) As Integer
    Public Declare Ansi Function uetClose Lib "uEnergyTest.dll" (ByVal h As IntPtr) As Integer
    ''' <summary>
    ''' The message comes back as a raw IntPtr, not a String, so the caller turns it into text
    ''' itself, for example with Marshal.PtrToStringAnsi.
    ''' </summary>
    Public Declare Ansi Function uetGetLastError Lib "uEnergyTest.dll" (ByVal h As IntPtr) As IntPtr
    Public Declare Ansi Function uetGetChipId Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByRef id As UInt16) As Integer

    ''' <summary>
    ''' Read and write take the same nvmType and csOnly bytes, so a caller can move the cache out of
    ''' and back into one memory with identical arguments.
    ''' </summary>
    Public Declare Ansi Function uetCsCacheReadFromChip Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal nvmType As Byte, ByVal csOnly As Byte) As Integer
    Public Declare Ansi Function uetCsCacheWriteToChip Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal nvmType As Byte, ByVal csOnly As Byte) As Integer
    Public Declare Ansi Function uetCsCacheReadFromFile Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal path As String) As Integer
    Public Declare Ansi Function uetCsCacheWriteToFile Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal path As String) As Integer
    ''' <summary>
    ''' The In and Out attributes copy the UInt16 array both ways across the call, so words the
    ''' library writes into data reach the managed array; len is ByRef so the library can write a
    ''' count back.
    ''' </summary>
    Public Declare Ansi Function uetCsCacheReadItem Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal keyName As String, <[In], Out> ByVal data() As UInt16, ByRef len As UInt16) As Integer
    Public Declare Ansi Function uetCsCacheWriteItem Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal keyName As String, <[In], Out> ByVal data() As UInt16, ByRef len As UInt16) As Integer
    Public Declare Ansi Function uetCsCacheGetVersion Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByRef ver As UInt16) As Integer
    Public Declare Ansi Function uetCsCacheFileMerge Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal path As String, ByVal mergeType As Byte) As Integer
    Public Declare Ansi Function uetCsCacheOtauApp Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal otauVer As UInt16, ByVal appOffsetBytes As UInt16) As Integer

    Public Declare Ansi Function uetNvmUnlock Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal nvmType As Byte, ByVal startAddr As UInt32, ByVal endAddr As UInt32) As Integer
    ''' <summary>
    ''' data is one UInt16 passed by reference, so only its address reaches the library; a transfer
    ''' of more than one word therefore needs the first element of an array as long as len.
    ''' </summary>
    Public Declare Ansi Function uetNvmRead Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal nvmType As Byte, ByVal addr As UInt32, ByRef data As UInt16, ByVal len As UInt16) As Integer
    Public Declare Ansi Function uetNvmWrite Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal nvmType As Byte, ByVal addr As UInt32, ByRef data As UInt16, ByVal len As UInt16) As Integer
    Public Declare Ansi Function uetNvmCustomRead Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal nvmType As Byte, ByVal subAddr As UInt16, ByRef data As UInt16, ByVal len As UInt16) As Integer
    Public Declare Ansi Function uetNvmCustomWrite Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal nvmType As Byte, ByVal subAddr As UInt16, ByRef data As UInt16, ByVal len As UInt16) As Integer
    Public Declare Ansi Function uetNvmSetSFlashPios Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal sclk As Byte, ByVal miso As Byte, ByVal pio3 As Byte) As Integer

    ''' <summary>
    ''' As with uetGetTransports, buf's capacity is the space offered, and len is passed by
    ''' reference alongside it.
    ''' </summary>
    Public Declare Ansi Function uetGetPtFwBuildInfo Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal fw As String, ByRef len As UInt16, ByVal buf As StringBuilder) As Integer
    Public Declare Ansi Function uetGetPtFwBuildId Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal fw As String, ByRef id As UInt16) As Integer
    Public Declare Ansi Function uetGetPtFwCsVersion Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal fw As String, ByRef ver As UInt16) As Integer
    Public Declare Ansi Function uetGetPtFwApiVersion Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByRef ver As UInt32) As Integer
    Public Declare Ansi Function uetLoadPtFirmware Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal fw As String, ByVal rtsWakeup As Byte) As Integer

    Public Declare Ansi Function uetRadCwStart Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal ch As Byte, ByVal freqMHz As UInt16) As Integer
    Public Declare Ansi Function uetRadStop Lib "uEnergyTest.dll" (ByVal h As IntPtr) As Integer
    Public Declare Ansi Function uetRadSetXtalTrim Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal trimVal As UInt16) As Integer
    Public Declare Ansi Function uetRadTxSetPowerLevel Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal level As Byte) As Integer
    Public Declare Ansi Function uetRadTxStart Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal ch As Byte, ByVal pktLen As Byte, ByVal payload As Byte, ByVal numPkts As UInt16) As Integer
    Public Declare Ansi Function uetRadTxGetPkts Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByRef left As UInt16) As Integer
    Public Declare Ansi Function uetRadRxStart Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal ch As Byte) As Integer
    Public Declare Ansi Function uetRadRxGetPkts Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByRef pkts As UInt16) As Integer
    ''' <summary>
    ''' All three results come back by reference in one call: a packet count, a signed 16-bit rssi
    ''' and a signed 32-bit vsample.
    ''' </summary>
    Public Declare Ansi Function uetRadRxGetResults Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByRef pkts As UInt16, ByRef rssi As Int16, ByRef vsample As Int32) As Integer

    ''' <summary>
    ''' The PIO calls work on whole 32-bit words: uetPioAssign and uetPioSet take a mask plus a
    ''' value word, and uetPioGet returns the direction and state words by reference.
    ''' </summary>
    Public Declare Ansi Function uetPioAssign Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal mask As UInt32, ByVal dir As UInt32) As Integer
    Public Declare Ansi Function uetPioSet Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal mask As UInt32, ByVal state As UInt32) As Integer
    Public Declare Ansi Function uetPioGet Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByRef dir As UInt32, ByRef state As UInt32) As Integer
    Public Declare Ansi Function uetAioSet Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal aio As Byte, ByVal mV As UInt16) As Integer
    Public Declare Ansi Function uetAioGet Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal aio As Byte, ByRef mV As UInt16) As Integer
    Public Declare Ansi Function uetLedSet Lib "uEnergyTest.dll" (ByVal h As IntPtr, ByVal mask As UInt32, ByVal mode As Byte, ByVal intervalMs As UInt16, ByVal brightness As Byte) As Integer
    Public Declare Ansi Function uetUartLbTest Lib "uEnergyTest.dll" (ByVal h As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal port As String, ByVal baud As UInt32) As Integer

End Module
