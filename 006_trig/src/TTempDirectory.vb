Imports System.IO

''' <summary>
''' This object holds a given directory, to which you can add unique (random) files
''' </summary>
''' <remarks>
''' It is NOT thread safe.
''' </remarks>
Public Class TTempDirectory
    Implements IDisposable

    ''' <summary>
    ''' Construct temporary directory
    ''' </summary>
    ''' <param name="dir">Target directory</param>
    Public Sub New(ByVal dir As String)
        ' A trailing separator is kept on the stored directory.
        m_Dir = TPath.AddDirSep(dir)
        ' The generator is seeded from the tick count, so instances created within the same tick
        ' generate the same names.
        m_Rnd = New Random(Environment.TickCount)
        m_TempFiles = New System.Collections.Specialized.StringCollection
    End Sub

    Public Sub New()
        Me.New(Path.GetTempPath())
    End Sub

    Private m_Dir As String
    Private m_Rnd As Random

    ' files created by GetTempFile
    Private m_TempFiles As System.Collections.Specialized.StringCollection

    ''' <summary>
    ''' Delete all files created by GetTempFile(...).bRegister then release them
    ''' </summary>
    ''' <remarks>
    ''' It DOES NOT throw exceptions
    ''' </remarks>
    Public Sub DeleteTempFiles()
        For Each f As String In m_TempFiles
            Try
                ' Delete errors are swallowed. A registered name whose file was never created is
                ' skipped quietly.
                File.Delete(f)
            Catch
            End Try
        Next
        ' The list is cleared even when some deletes failed, so those files are not retried.
        m_TempFiles.Clear()
    End Sub

    ''' <summary>
    ''' Get or set working directory. Setting directory only verifies that it exists.
    ''' </summary>
    ''' <value>Path of the directory with valid directory separator</value>
    Public Property Directory As String
        Get
            Return m_Dir
        End Get
        Set(ByVal value As String)
            ' A missing folder throws ArgumentException, and the current directory is left
            ' unchanged.
            If Not System.IO.Directory.Exists(value) Then
                Throw New ArgumentException
            End If
            m_Dir = TPath.AddDirSep(value)
        End Set
    End Property

    ''' <summary>
    ''' Generate a file in the current directory
    ''' </summary>
    ''' <param name="prefix">The prefix must be at most 3 characters. If NULL or empty, no prefix is added. If more than 3 characters are specified, only the first 3 characters are used</param>
    ''' <param name="extension">File name extension. "TMP" if NULL</param>
    ''' <param name="bRegister">If True, File is stored as temp file and removed when this object is released,
    ''' If False, file is not released</param>
    ''' <returns>Full file path</returns>
    ''' <remarks>File is not opened (and created)</remarks>
    Public Function GetTempFile(prefix As String, [extension] As String, _
                                bRegister As Boolean) As String
        ' Len treats Nothing as 0. For example, "report" becomes "rep".
        If Len(prefix) > 3 Then prefix = prefix.Substring(0, 3)
        ' The extension is given without a dot. Nothing or empty becomes "tmp".
        If Len([extension]) = 0 Then [extension] = "tmp"
        For i As Integer = 0 To 100
            ' A resulting name looks like "repFF.tmp".
            Dim f As String = Hex(m_Rnd.Next(0, 65535))
            f = Path.Combine(m_Dir, prefix & f & "." & [extension])
            ' Only existence is checked. The file is not created, so another caller can pick the
            ' same name before it is used.
            If Not File.Exists(f) Then
                If bRegister Then
                    ' Registered names are deleted later by DeleteTempFiles or Dispose.
                    m_TempFiles.Add(f)
                End If
                Return f
            End If
        Next
        ' Nothing means 101 candidate names all existed.
        Return Nothing
    End Function

#Region "IDisposable Support"


    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Only registered files are deleted. The directory itself is left in place.
        Me.DeleteTempFiles()
    End Sub

#End Region ' IDisposable Support
End Class ' TTempDirectory
