Namespace TestControl

    ''' <summary>
    ''' Where tests and the device engine write their messages.
    ''' </summary>
    Public Interface IReporter

        Enum ReportWindows
            General
            Test
            PROGRESS
        End Enum

        Sub Report(window As ReportWindows, text As String)

        ''' <summary>
        ''' format holds one {0} for value, e.g. "PIO Lines: 0x{0:X8}".
        ''' </summary>
        Sub ReportBits(window As ReportWindows, format As String, value As UInt32)

    End Interface

End Namespace
