Imports System.Text.RegularExpressions

''' <summary>
''' Transport type flags. A plan's master and slave flags combine these to say which types it
''' accepts: 1 is NONE (no connection) and 16 is a device on an SPI transport.
''' </summary>
<Flags()> _
Public Enum ConnType As Integer
    NONE = 1
    BCSP = 2
    H4 = 4
    USB = 8
    SPIBLE = 16
    H5 = 32
    SPI = 64
    SPIUSB = 128
End Enum

''' <summary>
''' One side's chosen transport: its type, the port's name and, for SPI transports, the option
''' string the subject DLL opens it with (e.g. "SPITRANS=USB SPIPORT=3").
''' </summary>
Friend Class TransportConfig
    Public connType As ConnType
    Public port As String
    Public spiTransOpts As String

    Public Sub New(ByVal connType As ConnType, ByVal port As String, ByVal spiTransOpts As String)
        Me.connType = connType
        Me.port = port
        Me.spiTransOpts = spiTransOpts
    End Sub

    ''' <summary>
    ''' Read off the SPITRANS option: LPT or USB, NONE when there is no SPI transport.
    ''' </summary>
    Public Function SpiType() As Transports.SpiTypes
        Dim m As Match = Regex.Match(If(spiTransOpts, ""), "SPITRANS=(\w+)", RegexOptions.IgnoreCase)
        If Not m.Success Then
            Return Transports.SpiTypes.NONE
        ElseIf m.Groups(1).Value.ToUpper() = "LPT" Then
            Return Transports.SpiTypes.LPT_SPI
        End If
        Return Transports.SpiTypes.USB_SPI
    End Function
End Class

''' <summary>
''' The ports the machine and the selected subject DLL offer, and the names of the types.
''' </summary>
Friend Class Transports
    Public comPorts As New List(Of String)
    Public usbDevs As New List(Of String)
    Public spiPortNames As New List(Of String)
    Public spiTransOpts As New List(Of String)

    Public Enum SpiTypes As Integer
        NONE = 0
        LPT_SPI = 1
        USB_SPI = 2
    End Enum

    Private Shared ReadOnly connTypeNames As New Dictionary(Of ConnType, String) From { _
        {ConnType.NONE, "NONE"}, {ConnType.BCSP, "BCSP"}, {ConnType.H4, "H4"}, {ConnType.USB, "USB"}, _
        {ConnType.SPIBLE, "SPI"}, {ConnType.H5, "H5"}, {ConnType.SPI, "SPI LPT"}, {ConnType.SPIUSB, "SPI USB"}}

    ''' <summary>
    ''' The serial ports come from the machine and the SPI transports from the subject; both comma
    ''' lists hold count entries in the same order.
    ''' </summary>
    Public Sub GetAvailablePorts(ByVal test As Test)
        Dim ports As New System.Text.StringBuilder
        Dim trans As New System.Text.StringBuilder
        Dim count As UShort = 0

        comPorts = New List(Of String)(System.IO.Ports.SerialPort.GetPortNames())
        usbDevs = New List(Of String)
        spiPortNames = New List(Of String)
        spiTransOpts = New List(Of String)
        If test.GetCurrentSpiPorts(ports, trans, count) AndAlso count > 0 Then
            spiPortNames.AddRange(ports.ToString().Split(New Char() {","c}, count))
            spiTransOpts.AddRange(trans.ToString().Split(New Char() {","c}, count))
        End If
    End Sub

    Public Shared Function GetConnTypeString(ByVal type As ConnType) As String
        Return connTypeNames(type)
    End Function

    Public Shared Function GetConnType(ByVal text As String) As ConnType
        For Each entry As KeyValuePair(Of ConnType, String) In connTypeNames
            If entry.Value = text Then Return entry.Key
        Next
        Return ConnType.NONE
    End Function

    ''' <summary>
    ''' The number after SPIPORT= in an SPI option string, 0 when there is none.
    ''' </summary>
    Public Shared Function GetSpiPortNumber(ByVal spiTransOpts As String) As Integer
        Dim m As Match = Regex.Match(If(spiTransOpts, ""), "SPIPORT=(\d+)", RegexOptions.IgnoreCase)
        If m.Success Then Return CInt(m.Groups(1).Value)
        Return 0
    End Function
End Class
