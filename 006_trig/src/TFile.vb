#Region "Imports"

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

#End Region ' Imports

''' <summary>
''' File functions
''' </summary>
Public Class TFile

    ''' <summary>
    ''' Open and read a text file, and set it in outText
    ''' </summary>
    ''' <param name="path">Path of the file to be read</param>
    ''' <param name="outText">Output to receive the text read</param>
    ''' <param name="maxSize">Maximum number of character to be read. It can be <= 0, then all file is read</param>
    ''' <returns>True if the file is read</returns>
    Public Shared Function ReadTextFile(path As String, ByRef outText As String, _
                                        maxSize As Integer) As Boolean
        ' The reader is declared outside the Try so that it can be closed after a failure as well
        ' as after a successful read.
        Dim sr As StreamReader = Nothing
        Dim read As Boolean
        Try
            ' Encoding.Default is the system ANSI code page. This StreamReader constructor still
            ' detects a byte order mark and uses it when one is present.
            sr = New StreamReader(path, Encoding.Default)
            ' A maxSize of zero or less reads the whole file.
            If maxSize <= 0 Then
                outText = sr.ReadToEnd
            Else
                Dim aRead(maxSize - 1) As Char
                ' The string is built from the characters actually read, so its length is at most maxSize.
                Dim nRead As Integer = sr.Read(aRead, 0, maxSize)
                outText = New String(aRead, 0, nRead)
            End If
            ' This is set only after a successful read. On failure, outText is left unchanged and
            ' False is returned.
            read = True
        Catch
            TLog.LogWriteLastError()
        End Try
        ' The reader is closed on both the success path and the failure path.
        If sr IsNot Nothing Then
            sr.Close()
        End If
        Return read
    End Function

    ''' <summary>
    ''' Open And read a text file, And set it In outText
    ''' </summary>
    ''' <param name="path">Path of the file to be read</param>
    ''' <param name="outText">Output to receive the text read</param>
    ''' <returns>True if the file is read</returns>
    Public Shared Function ReadTextFile(path As String, ByRef outText As String) As Boolean
        Return ReadTextFile(path, outText, 0)
    End Function

    ''' <summary>
    ''' Write contents of a file. If it already exists, it is overwritten.
    ''' </summary>
    ''' <param name="path">File path</param>
    ''' <param name="text">Text to write</param>
    ''' <param name="encoding">Encoding. If Nothing, use default value</param>
    ''' <returns>True if no errors</returns>
    Public Shared Function WriteTextFile(path As String, text As String, encoding As Encoding) As Boolean
        Dim sw As StreamWriter = Nothing
        Dim written As Boolean
        ' Passing Nothing selects the system ANSI code page.
        If encoding Is Nothing Then encoding = System.Text.Encoding.Default
        Try
            ' Append is False, so an existing file is truncated and then overwritten.
            sw = New StreamWriter(path, False, encoding)
            sw.Write(text)
            ' This is reached only if both creating the file and writing it succeeded. Any
            ' exception is logged and the function returns False.
            written = True
        Catch
            TLog.LogWriteLastError()
        End Try
        If sw IsNot Nothing Then
            sw.Close()
        End If
        Return written
    End Function

    ''' <summary>
    ''' Write contents of a file with default encoding. If it already exists, it is overwritten.
    ''' </summary>
    ''' <param name="path">File path</param>
    ''' <param name="text">Text to write</param>
    ''' <returns>True if no errors</returns>
    Public Shared Function WriteTextFile(path As String, text As String) As Boolean
        Return WriteTextFile(path, text, Encoding.Default)
    End Function

    ''' <summary>
    ''' Copy src to target
    ''' </summary>
    ''' <param name="src">Source file path</param>
    ''' <param name="target">Destination file path or directory</param>
    ''' <param name="bClearReadOnly">Clear file read only flag</param>
    ''' <remarks>This function does not throw exceptions. Caller should verify the result of the copy operation.</remarks>
    Public Shared Function CopyFile(src As String, _
                                    target As String, _
                                    bClearReadOnly As Boolean) As Boolean
        Try
            ' if target is a directory, then copy in this directory
            If Directory.Exists(target) Then
                ' For example, target "C:\out" with src "C:\in\a.txt" becomes "C:\out\a.txt".
                target = Path.Combine(target, Path.GetFileName(src))
            End If
            ' Passing True replaces an existing target file instead of failing.
            File.Copy(src, target, True)
            ' clear read only attribute
            If bClearReadOnly Then
                ' This runs after the copy because the copy carries the source attributes across.
                ' Only ReadOnly is cleared; other attributes are kept.
                File.SetAttributes(target, File.GetAttributes(target) And Not FileAttributes.ReadOnly)
            End If
            Return True
        Catch ex As Exception
            ' Every failure is logged here and reported through the False return.
            TLog.LogWrite(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Copy src to target.
    ''' </summary>
    ''' <param name="src">Source file path</param>
    ''' <param name="target">Destination file path or directory</param>
    Public Shared Function CopyFile(src As String, target As String) As Boolean
        Return CopyFile(src, target, False)
    End Function

    ''' <summary>
    ''' Clear read only attribute of the specified path
    ''' </summary>
    ''' <param name="path">Path of the file</param>
    Public Shared Sub ClearReadOnlyAttribute(path As String)
        Dim attr As FileAttributes = File.GetAttributes(path)
        ' Attributes are written only when the flag is actually set. A missing path throws from
        ' GetAttributes.
        If (attr And FileAttributes.ReadOnly) <> 0 Then
            File.SetAttributes(path, attr And Not FileAttributes.ReadOnly)
        End If
    End Sub

    ''' <summary>
    ''' Delete file
    ''' </summary>
    ''' <param name="path">File to be deleted</param>
    ''' <param name="clearReadOnlyAttr">True to clear ReadOnly file path before deleting it</param>
    ''' <remarks>This function does not throw exceptions.</remarks>
    Public Shared Sub [Delete](path As String, clearReadOnlyAttr As Boolean)
        Try
            ' A missing file is a silent no-op.
            If File.Exists(path) Then
                If clearReadOnlyAttr Then
                    ' File.Delete fails on a read-only file, so the flag must be cleared first.
                    ClearReadOnlyAttribute(path)
                End If
                File.Delete(path)
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Delete file
    ''' </summary>
    ''' <param name="path">File to be deleted</param>
    ''' <remarks>This function does not throw exceptions.</remarks>
    Public Shared Sub [Delete](path As String)
        ' This overload always clears the read-only flag before deleting.
        [Delete](path, True)
    End Sub

    ''' <summary>
    ''' Move file or directory to a directory
    ''' </summary>
    ''' <param name="source">File or directory to be moved</param>
    ''' <param name="targetDir">Target directory</param>
    ''' <remarks>Target directory should exist</remarks>
    Public Shared Sub MoveToDirectory(source As String, targetDir As String)
        ' The source name is kept. Both Move calls fail if something already exists at the target.
        Dim target As String = Path.Combine(targetDir, Path.GetFileName(source))
        If Directory.Exists(source) Then
            Directory.Move(source, target)
        Else
            File.Move(source, target)
        End If
    End Sub

    ''' <summary>
    ''' Calculate and return MD5 hash of the specific file
    ''' </summary>
    ''' <param name="file">File name</param>
    Public Shared Function GetBase64MD5Hash([file] As String) As String
        Dim md5Provider As MD5CryptoServiceProvider
        Dim fstream As Stream = Nothing
        Dim hash As String
        Try
            ' The file is opened read-only. Open and read errors propagate to the caller because
            ' there is no Catch.
            fstream = New FileStream([file], FileMode.Open, FileAccess.Read)
            md5Provider = New MD5CryptoServiceProvider()
            ' A 16-byte MD5 digest gives a 24-character Base64 string.
            hash = Convert.ToBase64String(md5Provider.ComputeHash(fstream))
        Finally
            If fstream IsNot Nothing Then fstream.Close()
        End Try
        Return hash
    End Function

    ''' <summary>
    ''' Copy stream src to a file target
    ''' </summary>
    ''' <param name="src">Source stream</param>
    ''' <param name="target">Destination file</param>
    ''' <remarks>Target file is deleted if the operation failed</remarks>
    Public Shared Sub CopyStreamToFile(src As Stream, target As String)
        Const bSize As Integer = 8192
        Dim b(bSize - 1) As Byte
        Dim readed As Integer
        Dim fs As FileStream = Nothing
        Try
            ' Create truncates an existing target. FileShare.None keeps other openers out while
            ' the copy runs.
            fs = New FileStream(target, FileMode.Create, FileAccess.Write, FileShare.None)
            Do
                ' The copy ends only when Read returns 0.
                readed = src.Read(b, 0, bSize)
                If readed = 0 Then
                    Exit Do
                Else
                    fs.Write(b, 0, readed)
                End If
            Loop
            fs.Close()
            ' Clearing fs marks success. The Finally block sees a non-Nothing fs only when an
            ' exception escaped; it then removes the partial file, and the exception still
            ' propagates.
            fs = Nothing
        Finally
            If fs IsNot Nothing Then
                fs.Close()
                [Delete](target)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copy a file to a folder renaming it with the current date.
    ''' </summary>
    ''' <param name="src">Full path of source file</param>
    ''' <param name="destDir">Destination directory. If NULL, use the source directory</param>
    ''' <param name="includeDate">If True, archived file is suffixed with date, else only appended a number.</param>
    ''' <param name="lockSourceFile">Open and lock source file in read mode until archive is done is stream is not closed.</param>
    ''' <param name="outArchiveFile">Archived file path</param>
    ''' <param name="outReadStream">Stream if lockSourceFile is TRUE)</param>
    Public Shared Sub ArchiveFile(src As String, destDir As String, includeDate As Boolean, _
                                    lockSourceFile As Boolean, _
                                    ByRef outArchiveFile As String, _
                                    ByRef outReadStream As FileStream)
        ' The outputs are reset first, so a thrown exception never leaves stale values in them.
        outArchiveFile = Nothing
        outReadStream = Nothing
        If Not File.Exists(src) Then
            Throw New FileNotFoundException(String.Empty, src)
        End If
        Dim srcDir As String = Path.GetDirectoryName(src)
        Dim noext As String = Path.GetFileNameWithoutExtension(src)
        Dim ext As String = Path.GetExtension(src)
        ' Len treats Nothing as 0, so both Nothing and an empty string mean the source directory.
        If Len(destDir) = 0 Then
            destDir = srcDir
        ElseIf Not Directory.Exists(destDir) Then
            Throw New DirectoryNotFoundException(destDir)
        End If
        Dim archivePath As String
        Dim i As Integer
        ' At most 100 names are tried.
        For i = 1 To 100
            ' The time is read again on every attempt, so a later attempt can carry a newer
            ' second.
            Dim tstamp As DateTime = DateTime.Now
            archivePath = Path.Combine(destDir, noext)
            If includeDate Then
                ' For example, "report.csv" becomes "report-YYYY-MM-DD HH.MM.SS.csv", then
                ' "report-YYYY-MM-DD HH.MM.SS (2).csv".
                archivePath &= "-" & tstamp.Year.ToString("0000") & "-" & _
                    tstamp.Month.ToString("00") & "-" & tstamp.Day.ToString("00") & " " & _
                    tstamp.Hour.ToString("00") & "." & tstamp.Minute.ToString("00") & "." & _
                    tstamp.Second.ToString("00")
            End If
            If i > 1 Then
                ' Without the date, when archiving into the source directory, the first candidate
                ' is the source itself, so the first archive is "name (2).ext".
                archivePath &= " (" & i & ")"
            End If
            archivePath &= ext
            If File.Exists(archivePath) = False Then
                Dim rstream As FileStream
                If lockSourceFile Then
                    ' Both constructors allow other readers only. The difference is that a locked
                    ' stream is handed back open instead of being closed.
                    rstream = New FileStream(src, FileMode.Open, FileAccess.Read, FileShare.Read)
                Else
                    rstream = New FileStream(src, FileMode.Open, FileAccess.Read)
                End If
                Try
                    CopyStreamToFile(rstream, archivePath)
                    ' When locking, the caller owns outReadStream and must close it to release the
                    ' source file.
                    If lockSourceFile = False Then
                        rstream.Close()
                        rstream = Nothing
                    End If
                    outArchiveFile = archivePath
                    outReadStream = rstream
                Catch ex As Exception
                    ' CopyStreamToFile has already deleted any partial archive. Only the source
                    ' stream is released here before the exception is rethrown.
                    If rstream IsNot Nothing Then
                        rstream.Close()
                        rstream = Nothing
                    End If
                    TLog.LogWrite(ex)
                    Throw ex
                End Try
                Exit For
            End If
        Next
        ' When no free name is found, the For loop leaves i at 101. The message reports i - 1,
        ' which is the number of attempts.
        If i > 100 Then
            Throw New Exception("Archivage impossible après [" & i - 1 & "] tentatives")
        End If
    End Sub

    Public Shared Function ArchiveFile(src As String, destDir As String, includeDate As Boolean, lockSourceFile As Boolean) As String
        Dim str As String = Nothing
        Dim readStream As FileStream = Nothing
        ArchiveFile(src, destDir, includeDate, False, str, readStream)
        ' Any stream that is returned is closed, so no handle on the source is left open.
        If readStream IsNot Nothing Then
            readStream.Close()
        End If
        Return str
    End Function

End Class ' TFile
