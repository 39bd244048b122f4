' Stand-in for the Windows scripting runtime's file object (ProgId "Scripting.FileSystemObject"),
' which Mono lacks. Only OpenTextFile for writing or appending, giving a stream with WriteLine and Close.
Imports System.IO

Namespace Scripting
    <System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        ''' <summary>
        ''' IOMode 2 writes, 8 appends; Create makes a file that isn't there.
        ''' </summary>
        Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As Integer = 1, Optional ByVal Create As Boolean = False) As TextStream
            If IOMode <> 2 And IOMode <> 8 Then Throw New NotSupportedException("IOMode " & IOMode)
            If Not Create And Not File.Exists(FileName) Then Throw New FileNotFoundException("File not found", FileName)
            Return New TextStream(New StreamWriter(FileName, IOMode = 8))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly Writer As StreamWriter

        Friend Sub New(ByVal Writer As StreamWriter)
            Me.Writer = Writer
        End Sub

        Public Sub WriteLine(Optional ByVal Text As String = "")
            Writer.Write(Text & vbCrLf)
        End Sub

        Public Sub Close()
            Writer.Close()
        End Sub
    End Class
End Namespace
