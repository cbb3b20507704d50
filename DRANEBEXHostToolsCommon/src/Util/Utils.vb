Namespace Util

    Public NotInheritable Class Utils

        ''' <summary>
        ''' The path as shown in the control: when too wide, folders after the root give way to an
        ''' ellipsis, one at a time, e.g. "C:\...\tools\ptest.xbv". The file name always stays.
        ''' </summary>
        Public Shared Function FitPathToControl(control As Control, path As String) As String
            Dim separators As Char() = {"\"c, "/"c}
            Dim head As Integer = path.IndexOfAny(separators) + 1
            Dim tail As Integer = head
            Dim fitted As String = path
            While TextRenderer.MeasureText(fitted, control.Font).Width > control.ClientSize.Width
                tail = path.IndexOfAny(separators, tail + 1)
                If tail < 0 Then Exit While
                fitted = path.Substring(0, head) & "..." & path.Substring(tail)
            End While
            Return fitted
        End Function

    End Class

End Namespace
