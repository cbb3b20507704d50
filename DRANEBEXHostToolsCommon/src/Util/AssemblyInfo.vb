Namespace Util

    Public NotInheritable Class AssemblyInfo

        ''' <summary>
        ''' The running program's product name.
        ''' </summary>
        Public Shared Function Product() As String
            Return Application.ProductName
        End Function

    End Class

End Namespace
