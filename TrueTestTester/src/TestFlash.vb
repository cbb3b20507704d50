Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Declarations of the TestFlash library (flash programming over SPI, singly, per device,
''' on a gang programmer, and persistent store access). An unlock key may be Nothing, so it is
''' marshalled as a plain string: Mono's default for a Declare string cannot pass Nothing.
''' </summary>
Module TestFlash

    ''' <summary>
    ''' The success value as this module defines it. Callers compare the Integer results of the
    ''' declarations below against it, not against a bare literal.
    ''' </summary>
    Public Const FTSUCCESS As Integer = 0

    ''' <summary>
    ''' A StringBuilder is marshalled as a writable buffer and its text is copied back. Its capacity
    ''' must be set before the call, because the library cannot grow it.
    ''' </summary>
    Declare Function flGetVersion Lib "TestFlash.dll" (ByVal version As StringBuilder) As Integer
    ''' <summary>
    ''' maxLen is ByRef, so the library can write a new length back into it. The ports and trans
    ''' buffers should each hold at least the maxLen passed in.
    ''' </summary>
    Declare Function flGetAvailableSpiPorts Lib "TestFlash.dll" (ByRef maxLen As UShort, ByVal ports As StringBuilder, ByVal trans As StringBuilder, ByRef count As UShort) As Integer
    ''' <summary>
    ''' The single-device calls take no handle. So flClose, flErase, flVerify and the others up to
    ''' flGangProgramSpawn act on whatever state this call or a flInitTrans variant set up inside
    ''' the library.
    ''' </summary>
    Declare Function flInit Lib "TestFlash.dll" (ByVal port As Integer, ByVal xtal As Integer, ByVal delay As Integer, ByVal spiType As Integer) As Integer
    Declare Function flInitSpiUnlock Lib "TestFlash.dll" (ByVal port As Integer, ByVal xtal As Integer, ByVal delay As Integer, ByVal spiType As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Integer
    ''' <summary>
    ''' Selects the port by a transport option string instead of a port number. There is no spiType
    ''' argument in this form.
    ''' </summary>
    Declare Function flInitTrans Lib "TestFlash.dll" (ByVal trans As String, ByVal xtal As Integer, ByVal delay As Integer) As Integer
    Declare Function flInitSpiUnlockTrans Lib "TestFlash.dll" (ByVal trans As String, ByVal xtal As Integer, ByVal delay As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Integer
    ''' <summary>
    ''' Declared with an empty argument list, so it cannot name which session to close.
    ''' </summary>
    Declare Function flClose Lib "TestFlash.dll" () As Integer
    Declare Function flStopProcessor Lib "TestFlash.dll" () As Integer
    Declare Function flResetAndStart Lib "TestFlash.dll" () As Integer
    Declare Function flErase Lib "TestFlash.dll" () As Integer
    Declare Function flProgramBlock Lib "TestFlash.dll" () As Integer
    Declare Function flProgramSpawn Lib "TestFlash.dll" () As Integer
    Declare Function flGetProgress Lib "TestFlash.dll" () As Integer
    Declare Function flGetLastError Lib "TestFlash.dll" () As Integer
    Declare Function flVerify Lib "TestFlash.dll" () As Integer
    Declare Function flReadProgramFiles Lib "TestFlash.dll" (ByVal file As String) As Integer
    ''' <summary>
    ''' Returns the value directly as an unsigned 32-bit field rather than through an error code.
    ''' </summary>
    Declare Function flGetBitErrorField Lib "TestFlash.dll" () As UInteger
    Declare Function flGetDownloadTime Lib "TestFlash.dll" () As UInteger
    ''' <summary>
    ''' The result is a UShort, the same 16-bit width as the gang masks below.
    ''' </summary>
    Declare Function flGetDetectedDevices Lib "TestFlash.dll" () As UShort
    ''' <summary>
    ''' One maxNameLen covers both loaderName and stackName, so both StringBuilders need at least
    ''' that capacity.
    ''' </summary>
    Declare Function flGetFirmwareIds Lib "TestFlash.dll" (ByVal source As Byte, ByRef loaderId As UInteger, ByVal loaderName As StringBuilder, ByRef stackId As UInteger, ByVal stackName As StringBuilder, ByVal maxNameLen As UShort) As Integer
    Declare Function flGetFlashInfo Lib "TestFlash.dll" (ByRef sectors As UShort, ByRef sizeMbits As UShort, ByRef manId As UInteger, ByRef devId As UInteger) As Integer
    Declare Function flSetFlashType Lib "TestFlash.dll" (ByVal flashType As Byte) As Integer
    Declare Function flSetPios Lib "TestFlash.dll" (ByVal sclk As Byte, ByVal miso As Byte, ByVal other As Byte) As Integer
    ''' <summary>
    ''' The gang forms take a 16-bit UShort mask, while the flm calls below take a 32-bit UInteger
    ''' mask. A value built for one family must be converted before it is passed to the other.
    ''' </summary>
    Declare Function flGangProgramBlock Lib "TestFlash.dll" (ByVal mask As UShort, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Integer
    Declare Function flGangProgramSpawn Lib "TestFlash.dll" (ByVal mask As UShort, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Integer

    ''' <summary>
    ''' Each flm call that acts on devices takes the mask first. The Trans forms put the transport
    ''' string second and drop spiType.
    ''' </summary>
    Declare Function flmOpen Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal xtal As Integer, ByVal spiType As Integer) As Integer
    Declare Function flmOpenSpiUnlock Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal xtal As Integer, ByVal spiType As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Integer
    Declare Function flmOpenTrans Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal trans As String, ByVal xtal As Integer) As Integer
    Declare Function flmOpenSpiUnlockTrans Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal trans As String, ByVal xtal As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal key As String) As Integer
    Declare Function flmClose Lib "TestFlash.dll" (ByVal mask As UInteger) As Integer
    Declare Function flmStopProcessor Lib "TestFlash.dll" (ByVal mask As UInteger) As Integer
    Declare Function flmResetAndStart Lib "TestFlash.dll" (ByVal mask As UInteger) As Integer
    Declare Function flmEraseBlock Lib "TestFlash.dll" (ByVal mask As UInteger) As Integer
    Declare Function flmSetFlashType Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal flashType As Byte) As Integer
    Declare Function flmSetPios Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal sclk As Byte, ByVal miso As Byte, ByVal other As Byte) As Integer
    ''' <summary>
    ''' Takes no mask, unlike flmProgramBlock and flmProgramSpawn, which name the target devices.
    ''' </summary>
    Declare Function flmReadProgramFiles Lib "TestFlash.dll" (ByVal file As String) As Integer
    Declare Function flmProgramBlock Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Integer
    Declare Function flmProgramSpawn Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Integer
    Declare Function flmVerifyBlock Lib "TestFlash.dll" (ByVal mask As UInteger, ByVal a As Integer) As Integer
    ''' <summary>
    ''' flmGetBitErrorField and flmGetLastError take no mask or device. Per-device results come from
    ''' the flmGetDevice calls, which take an Integer device index rather than a mask.
    ''' </summary>
    Declare Function flmGetBitErrorField Lib "TestFlash.dll" () As UInteger
    Declare Function flmGetLastError Lib "TestFlash.dll" () As Integer
    Declare Function flmGetDeviceError Lib "TestFlash.dll" (ByVal device As Integer) As Integer
    Declare Function flmGetDeviceProgress Lib "TestFlash.dll" (ByVal device As Integer) As Integer
    Declare Function flmGetDeviceDownloadTime Lib "TestFlash.dll" (ByVal device As Integer) As UInteger
    ''' <summary>
    ''' As with flGetFirmwareIds, maxNameLen must not exceed either StringBuilder's capacity.
    ''' </summary>
    Declare Function flmGetDeviceFirmwareIds Lib "TestFlash.dll" (ByVal device As Integer, ByRef loaderId As UInteger, ByVal loaderName As StringBuilder, ByRef stackId As UInteger, ByVal stackName As StringBuilder, ByVal maxNameLen As UShort) As Integer
    Declare Function flmGetFileFirmwareIds Lib "TestFlash.dll" (ByRef loaderId As UInteger, ByVal loaderName As StringBuilder, ByRef stackId As UInteger, ByVal stackName As StringBuilder, ByVal maxNameLen As UShort) As Integer
    Declare Function flmGetDeviceFlashInfo Lib "TestFlash.dll" (ByVal device As Integer, ByRef sectors As UShort, ByRef sizeMbits As UShort, ByRef manId As UInteger, ByRef devId As UInteger) As Integer
    ''' <summary>
    ''' Writes a port name into the StringBuilder and returns the device value through the ByRef
    ''' UInteger.
    ''' </summary>
    Declare Function flmConvertSpiPort Lib "TestFlash.dll" (ByVal trans As String, ByVal portName As StringBuilder, ByRef device As UInteger) As Integer

    ''' <summary>
    ''' These snake_case declarations are the persistent store calls. They use Integer and UShort
    ''' arguments and none of the transport strings above.
    ''' </summary>
    Declare Function open_ps Lib "TestFlash.dll" (ByVal port As Integer, ByVal options As Integer) As Integer
    Declare Function close_ps Lib "TestFlash.dll" () As Integer
    ''' <summary>
    ''' id and buffer are ByRef, so the library writes into the variables the caller passes.
    ''' </summary>
    Declare Function get_firmware_id Lib "TestFlash.dll" (ByRef id As Integer, ByRef buffer As UShort, ByVal version As UInteger) As Integer
    Declare Function set_stores Lib "TestFlash.dll" (ByVal stores As UShort) As Integer
    Declare Function clear_ps Lib "TestFlash.dll" (ByVal key As UShort) As Integer
    ''' <summary>
    ''' data is one ByRef UShort, so the library receives its address. To pass several words, the
    ''' caller passes the first element of a word array.
    ''' </summary>
    Declare Function read_ps Lib "TestFlash.dll" (ByVal key As UShort, ByRef data As UShort, ByVal maxWords As UShort, ByRef length As UShort) As Integer
    ''' <summary>
    ''' Same argument layout as write_ps_verify below, which differs only in name.
    ''' </summary>
    Declare Function write_ps Lib "TestFlash.dll" (ByVal key As UShort, ByRef data As UShort, ByVal length As UShort) As Integer
    Declare Function write_ps_verify Lib "TestFlash.dll" (ByVal key As UShort, ByRef data As UShort, ByVal length As UShort) As Integer

End Module
