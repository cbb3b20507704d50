Imports DRANEBEX.HostTools.Common.Transport

Namespace TestControl

    ''' <summary>
    ''' The engine that talks to the device; every test shares the one held by TestBase.
    ''' </summary>
    Public Interface IDeviceControl
        ReadOnly Property Connected As Boolean
        Function Connect() As Boolean
        Sub Disconnect()
        Property Transport As ITransport
    End Interface

End Namespace
