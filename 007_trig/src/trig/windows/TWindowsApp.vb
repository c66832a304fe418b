' Opens a text file in Notepad, waits for it to close, then optionally deletes the file, even when
' starting Notepad failed; a delete error is logged, not thrown.
Imports System.IO

Namespace trig.windows
Public Class TWindowsApp
    Public Shared Sub ShowTextFileInNotepad(ByVal file As String, ByVal deleteAfterClose As Boolean)
        Try
            ' The System folder's parent is the Windows directory.
            Dim exePath As String = Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.System))
            exePath = Path.Combine(exePath, "notepad.exe")

            Dim proc As Process
            Dim psi As New ProcessStartInfo
            psi.FileName = exePath
            ' Quoted so a path with spaces stays one argument.
            psi.Arguments = """" & file & """"

            proc = Process.Start(psi)
            Using proc
                proc.WaitForExit()
            End Using
        Finally
            Try
                If deleteAfterClose AndAlso Len(file) <> 0 AndAlso System.IO.File.Exists(file) Then
                    System.IO.File.Delete(file)
                End If
            Catch ex As Exception
                TLog.LogWrite(ex)
            End Try
        End Try
    End Sub
End Class
End Namespace
