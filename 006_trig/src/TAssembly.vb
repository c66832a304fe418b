' Shared helpers that return an assembly's simple name, folder and file name, and that choose the
' assembly standing for the application.
Imports System.Reflection

Public Class TAssembly

    Public Shared Function GetAssemblyName(ByVal a As Assembly) As String
        Return a.GetName.Name
    End Function

    Public Shared Function GetAssemblyPath(ByVal a As Assembly) As String
        Return pathAddDirSep(pathGetDir(a.Location))
    End Function

    Public Shared Function GetAssemblyFilename(ByVal a As Assembly) As String
        Return pathGetFileName(a.Location, False)
    End Function

    ''' <summary>
    ''' GetEntryAssembly is Nothing when there is no managed entry point, such as in some hosted
    ''' processes. The fallback is then the assembly whose code called this getter.
    ''' </summary>
    Public Shared ReadOnly Property EntryOrCallingAssembly() As Assembly
        Get
            Dim a As Assembly = Assembly.GetEntryAssembly
            If a Is Nothing Then
                a = Assembly.GetCallingAssembly
                If a Is Nothing Then
                    a = Assembly.GetExecutingAssembly
                End If
            End If
            Return a
        End Get
    End Property
End Class
