#Region "Imports"
Imports System.IO
#End Region ' Imports

''' <summary>
''' Stream functions
''' </summary>
Public Class TStream

    ''' <summary>
    ''' Open a file for writing, with the specified encoding.
    ''' </summary>
    ''' <param name="path">File path, absolute or relative</param>
    ''' <param name="mode">Open mode (FileMode.Open, FileMode.Create...)</param>
    ''' <param name="share">Share mode</param>
    ''' <param name="encoding">Encoding, if NULL, use default encoding</param>
    Public Shared Function OpenStreamWriter(path As String, mode As FileMode, _
                                            share As FileShare, _
                                            encoding As Text.Encoding) As StreamWriter
        If encoding Is Nothing Then encoding = System.Text.Encoding.Default
        ' Write access is requested for a writer. Closing the returned writer also closes
        ' the FileStream.
        Return New StreamWriter(New FileStream(path, mode, FileAccess.Write, share), encoding)
    End Function

    ''' <summary>
    ''' Open a file for writing shared, with default encoding.
    ''' </summary>
    ''' <param name="path">File path, absolute or relative</param>
    Public Shared Function OpenStreamWriter(path As String) As StreamWriter
        ' Create truncates the file. Sharing ReadWrite lets other processes read and write it
        ' while it is open.
        Return OpenStreamWriter(path, FileMode.Create, FileShare.ReadWrite, System.Text.Encoding.Default)
    End Function

    ''' <summary>
    ''' Copy a stream to a target stream
    ''' </summary>
    ''' <param name="src">Source stream</param>
    ''' <param name="target">Target stream</param>
    ''' <param name="bCloseTarget">If True, Target stream is closed when return from the function.</param>
    Public Shared Sub WriteStreamToStream(src As Stream, target As Stream, bCloseTarget As Boolean)
        Dim bArray(1023) As Byte
        Dim nb As Integer
        While True
            nb = src.Read(bArray, 0, bArray.Length)
            ' Read returning 0 ends the copy. The source is never closed here.
            If nb <= 0 Then Exit While
            target.Write(bArray, 0, nb)
        End While
        If bCloseTarget Then
            target.Close()
        End If
    End Sub

    ''' <summary>
    ''' Copy a stream to a target file
    ''' </summary>
    ''' <param name="src">Source stream</param>
    ''' <param name="targetFile">Target file path</param>
    Public Shared Sub WriteStreamToFile(src As Stream, targetFile As String)
        ' Create overwrites an existing file.
        Dim fs As FileStream = File.Open(targetFile, FileMode.Create)
        ' Passing True closes the file once the copy completes.
        Try
            TStream.WriteStreamToStream(src, fs, True)
        Finally
            fs.Close()
        End Try
    End Sub

End Class ' TStream
