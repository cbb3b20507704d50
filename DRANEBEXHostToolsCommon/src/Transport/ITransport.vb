Namespace Transport

    Public Enum TransportTypes
        Spi
    End Enum

    ''' <summary>
    ''' How the host reaches the device; the connection settings dialog implements it.
    ''' </summary>
    Public Interface ITransport
        ReadOnly Property BaudRate As UInteger
        ReadOnly Property IPAddress As System.Net.IPAddress
        ReadOnly Property Port As String
        ReadOnly Property Trans As String
        ReadOnly Property Type As TransportTypes
    End Interface

End Namespace
