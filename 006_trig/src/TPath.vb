Imports System.IO

''' <summary>
''' Path functions
''' </summary>
Public Class TPath

    ''' <summary>
    ''' Remove directory separators at the end of path
    ''' </summary>
    ''' <param name="path">Input Path. It is not modified</param>
    ''' <returns>Path without directory separator</returns>
    Public Shared Function RemoveDirSep(path As String) As String
        ' Nothing and empty strings are returned unchanged.
        If Len(path) = 0 Then Return path
        ' All trailing primary separators are removed, then all alternate ones. For example,
        ' "C:\dir\\" becomes "C:\dir" and "a\/" becomes "a\". A root such as "C:\" becomes "C:".
        Return path.TrimEnd(System.IO.Path.DirectorySeparatorChar).TrimEnd(System.IO.Path.AltDirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Add directory separator at the end of path, if missing
    ''' </summary>
    ''' <param name="path">Input Path. It is not modified</param>
    ''' <returns>Path with directory separator at the end</returns>
    ''' <param name="bAlternate">True if alternate directory separator must be added</param>
    Public Shared Function AddDirSep(path As String, bAlternate As Boolean) As String
        Dim sDirSep As String
        If bAlternate Then
            sDirSep = System.IO.Path.AltDirectorySeparatorChar
        Else
            sDirSep = System.IO.Path.DirectorySeparatorChar
        End If
        ' An empty path gives the separator alone.
        If Len(path) = 0 Then Return sDirSep
        Dim endChar As Char = path.Chars(path.Length - 1)
        ' Either separator counts as present, so bAlternate only matters when a separator is
        ' added.
        If endChar <> System.IO.Path.DirectorySeparatorChar AndAlso _
            endChar <> System.IO.Path.AltDirectorySeparatorChar Then
            Return path & sDirSep
        End If
        Return path
    End Function

    ''' <summary>
    ''' Add directory separator at the end of path, if missing
    ''' </summary>
    ''' <param name="path">Input Path. It is not modified</param>
    ''' <returns>Path with directory separator at the end</returns>
    Public Shared Function AddDirSep(path As String) As String
        Return AddDirSep(path, False)
    End Function

    ''' <summary>
    ''' Build a temp file in specified directory, of given extension, and if needed in given directory.
    ''' The file is not created.
    ''' </summary>
    ''' <param name="path">Target directory.</param>
    ''' <param name="prefix">File prefix</param>
    ''' <param name="extension">File extension</param>
    ''' <remarks>The file is not created</remarks>
    Public Shared Function GetTempFileName(path As String, prefix As String, [extension] As String) As String
        If Len(path) = 0 Then
            path = System.IO.Path.GetTempPath()
            If Not Directory.Exists(path) Then
                ' If the temp path is missing, the fallback is a "temp" folder under the parent of
                ' the system folder.
                path = System.IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.System))
                path = System.IO.Path.Combine(path, "temp")
            End If
        End If
        Dim td As New TTempDirectory()
        ' The Directory setter throws ArgumentException if this folder does not exist, and that
        ' includes the fallback folder.
        td.Directory = path
        ' The name is not registered, so it is never deleted by TTempDirectory. The result is
        ' Nothing after 101 collisions.
        Return td.GetTempFile(prefix, [extension], False)
    End Function

    ''' <summary>
    ''' Build a temp file in the system temp directory.
    ''' The file is not created.
    ''' </summary>
    ''' <remarks>The file is not created</remarks>
    Public Shared Function GetTempFileName() As String
        Return GetTempFileName(Nothing, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Create directory if does not exist
    ''' </summary>
    Public Shared Sub CreateDirectory(path As String)
        If Not Directory.Exists(path) Then
            ' CreateDirectory also creates any missing parent directories.
            Directory.CreateDirectory(path)
        End If
    End Sub

    ''' <summary>
    ''' Create directory if does not exist.
    ''' </summary>
    ''' <param name="relroot">relative folder if path is relative</param>
    ''' <param name="path">Directory path to be created. It can be absolute or relative</param>
    ''' <returns>Full path of creted directory</returns>
    ''' <remarks>If parent directories do not exist, they are created.
    ''' </remarks>
    Public Shared Function CreateDirectory(relroot As String, path As String) As String
        Dim fullFolderPath As String
        If Not System.IO.Path.IsPathRooted(path) Then
            ' For example, relroot "C:\data" with path "..\out" gives "C:\out". GetFullPath
            ' resolves the "..".
            fullFolderPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(relroot, path))
        Else
            fullFolderPath = System.IO.Path.GetFullPath(path)
        End If
        CreateDirectory(fullFolderPath)
        Return fullFolderPath
    End Function

    ''' <summary>
    ''' Get free disk space in bytes
    ''' </summary>
    ''' <param name="path">Directory path to test, if NULL, not empty or invalid, current directory is used</param>
    ''' <returns>Available free disk space, or -1 if error.
    ''' It returns 0 if file path is not found or if disk space is 0 bytes...
    '''</returns>
    ''' <remarks>NETWORK: If you are using impersonation and connected to a network share, the lpFreeBytesAvailableToCaller value returned
    ''' will reflect any quota associated with the disk or the UNC name by the user account associated with the impersonation.
    ''' The total number of free bytes on a disk that are available to the user who is associated with the calling thread.
    ''' To perform this operation, the calling process requires either FILE_LIST_DIRECTORY or FILE_ADD_FILE access to the target directory.
    ''' </remarks>
    Public Shared Function GetFreeDiskSpace(path As String) As Long
        Const cERROR As Long = -1
        Dim freeBytesAvailable As Long
        Try
            ' Only the volume root, with a trailing separator, is queried, so any folder on the
            ' same volume gives the same result.
            path = trig_lib.pathAddDirSep(System.IO.Path.GetPathRoot(path))
            Dim totalBytes As Long = 0
            Dim totalFree As Long = 0
            ' GetDiskFreeSpaceEx returns zero on failure.
            If GetDiskFreeSpaceEx(path, freeBytesAvailable, totalBytes, totalFree) = 0 Then
                Return cERROR
            End If
            Return freeBytesAvailable
        Catch ex As Exception
            TLog.LogWrite(ex)
            Return cERROR
        End Try
    End Function

    ''' <summary>
    ''' Get free disk space in megabyte
    ''' </summary>
    ''' <param name="path">Directory path to test, if NULL, not empty or invalid, current directory is used</param>
    Public Shared Function GetFreeDiskSpaceMB(path As String) As Long
        Dim fds As Long = GetFreeDiskSpace(path)
        ' 0 and -1 are passed through unchanged.
        If fds <= 0 Then Return fds
        ' Integer division truncates. For example, 1,572,864 bytes gives 1.
        Return fds \ (1024 * 1024)
    End Function

    Private Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" ( _
       ByRef lpDirectoryName As String, _
       ByRef outlpFreeBytesAvailable As Long, _
       ByRef outlpTotalNumberOfBytes As Long, _
       ByRef outlpTotalNumberOfFreeBytes As Long) As Int32

    Public Shared Function MakeUniqueFileName2(dir As String, file As String, extension As String, _
                                        in_prefix As String, in_suffix As String, in_first As Integer) As String
        Dim retFile As String
        Dim i As Integer = 0
        Do
            ' The first candidate carries no index. The loop has no attempt limit and runs until a
            ' free name is found.
            retFile = Path.Combine(dir, file)
            If i > 0 Then
                retFile = retFile & in_prefix & i & in_suffix
            End If
            If Len(extension) <> 0 Then
                ' The extension must be given without a leading dot, because a dot is added here.
                ' For example, "a.txt", then "a (2).txt", then "a (3).txt".
                retFile = retFile & "." & extension
            End If
            If System.IO.File.Exists(retFile) = False Then
                Return retFile
            End If
            If i = 0 Then
                i = in_first
                ' An in_first value of zero or less starts the index at 1.
                If i <= 0 Then i = 1
            Else
                i = i + 1
            End If
        Loop
    End Function

    Public Shared Function MakeUniqueFileName2(dir As String, file As String, extension As String) As String
        Return MakeUniqueFileName2(dir, file, extension, " (", ")", 2)
    End Function

    ''' <summary>
    ''' Add (or increment) an index before extension if file already exists
    ''' </summary>
    ''' <param name="dir">Directory path</param>
    ''' <param name="file">File name, with or without extension</param>
    ''' <param name="extension">File extension, with or without leading point (if NULL, read from file)</param>
    Public Shared Function MakeUniqueFileName(dir As String, file As String, extension As String) As String
        ' For example, "a.txt", then "a_1.txt", then "a_2.txt".
        Return MakeUniqueFileName2(dir, file, extension, "_", "", 1)
    End Function


    Public Shared Function MakeUniqueFileName(file As String) As String
        Dim dir As String = Path.GetDirectoryName(file)
        Dim ext As String = Path.GetExtension(file)
        ' GetExtension includes the leading dot. It is stripped here because the dot is added
        ' again later.
        If Len(ext) > 0 AndAlso ext.StartsWith(".") Then
            ext = ext.Substring(1)
        End If
        file = Path.GetFileNameWithoutExtension(file)
        Return MakeUniqueFileName(dir, file, ext)
    End Function

    Public Shared Function CreateTempDirectory(path As String, prefix As String) As String
        If Not Directory.Exists(path) Then
            CreateDirectory(path)
        End If
        Dim newDirStr As String
        ' The generator is seeded from the tick count, so two calls within the same tick try the
        ' same sequence of names.
        Dim rnd As New Random(Environment.TickCount)
        For i As Integer = 0 To 100
            ' Values 0 to 65534 give 1 to 4 hex digits. For example, 255 gives "FF".
            newDirStr = Hex(rnd.Next(0, 65535))
            newDirStr = System.IO.Path.Combine(path, prefix & newDirStr)
            If Directory.Exists(newDirStr) = False Then
                ' A failed create is ignored and the next random name is tried, up to 101 attempts
                ' in total.
                Try
                    CreateDirectory(newDirStr)
                    Return newDirStr
                Catch ex As Exception

                End Try
            End If
        Next
        ' Nothing means every attempt collided or failed.
        Return Nothing
    End Function

    Public Shared Function CreateTempDirectory(prefix As String) As String
        Return CreateTempDirectory(Path.GetTempPath(), prefix)
    End Function

    Public Shared Function CreateTempDirectory() As String
        Return CreateTempDirectory("~tmp")
    End Function

End Class ' TPath
