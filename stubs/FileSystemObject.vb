''' <summary>
''' Stand-in for the Windows Scripting.FileSystemObject COM class, which Mono does not have.
''' CreateObject("Scripting.FileSystemObject") finds this class by its ProgId. Only the members
''' MainWindow calls are here: FileExists and CreateTextFile, whose stream offers WriteLine,
''' Write and Close. They do the real file work.
''' </summary>
<System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    Public Function FileExists(ByVal fileSpec As String) As Boolean
        Return System.IO.File.Exists(fileSpec)
    End Function

    Public Function CreateTextFile(ByVal fileName As String, Optional ByVal overwrite As Boolean = True) As TextStream
        If Not overwrite AndAlso System.IO.File.Exists(fileName) Then
            Throw New System.IO.IOException("File already exists: " & fileName)
        End If
        Return New TextStream(New System.IO.StreamWriter(fileName, False))
    End Function

    Public Class TextStream
        Private ReadOnly writer As System.IO.StreamWriter

        Friend Sub New(ByVal writer As System.IO.StreamWriter)
            Me.writer = writer
            Me.writer.AutoFlush = True
        End Sub

        Public Sub WriteLine(ByVal text As String)
            writer.WriteLine(text)
        End Sub

        Public Sub Write(ByVal text As String)
            writer.Write(text)
        End Sub

        Public Sub Close()
            writer.Close()
        End Sub
    End Class

End Class
