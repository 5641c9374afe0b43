' Stand-in for the COM class Scripting.FileSystemObject, which this machine lacks.
' CreateObject("Scripting.FileSystemObject") finds it by its ProgId; it holds only the
' members the parts call and does the real file work with System.IO.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject

        Public Sub CopyFile(Source As String, Destination As String)
            File.Copy(Source, Destination, True)
        End Sub

        Public Sub MoveFile(Source As String, Destination As String)
            File.Move(Source, Destination)
        End Sub

        Public Function FolderExists(FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
        End Function

    End Class

End Namespace
