Namespace Util

    Public NotInheritable Class SerialPortUtil

        ''' <summary>
        ''' Adds the names of the machine's serial ports to the combo's items.
        ''' </summary>
        Public Shared Sub AddAvailablePorts(combo As ComboBox)
            combo.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames())
        End Sub

    End Class

End Namespace
