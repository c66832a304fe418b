Imports Microsoft.Win32

''' <summary>
''' String settings under Software\&lt;rootPath&gt;\&lt;subpath&gt; in HKCU or HKLM, in shared and
''' per-instance forms.
''' </summary>
Public Class TRegistryConfig

  ' The type defines the root of the configuration being read/saved.
  Public Enum ConfigRoot
    ' Expect to find the configuration in HKEY_CURRENT_USER.  If the
    ' configuration is not found there, try HKEY_LOCAL_MACHINE as
    ' well.  This is the default setting and it is equivalent to a
    ' setting of HKEY_CURRENT_USER when calling WriteCfgString()
    Auto

    ' Expect to find the configuration in HKEY_CURRENT_USER.
    CurrentUser

    ' Expect to find the configuration in HKEY_LOCAL_MACHINE.
    LocalMachine
  End Enum

  Public Shared Function ReadCfgString(ByVal root As ConfigRoot, _
                                ByVal rootPath As String, _
                                ByVal subpath As String, _
                                ByVal name As String, _
                                ByVal [default] As String) As String

    ' Read a string from "HKEY_xxxxxxx/Software/<rootPath>/<subpath>/<name>".
    ' 'root' specifies whether the string is expected to be in
    ' HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE. Note that the algorithm
    ' differs depending on the rootType.
    Dim checklm As Boolean
    Dim rootkey As RegistryKey
    Dim key As RegistryKey
    Dim o As Object
    If root = ConfigRoot.Auto Or root = ConfigRoot.CurrentUser Then
      rootkey = Registry.CurrentUser
      checklm = (root = ConfigRoot.Auto)
    Else
      rootkey = Registry.LocalMachine
      checklm = False
    End If
    Dim FullPath As String = pathAddDirSep("Software\" & rootPath) & subpath
    ' Runs at most twice. The HKLM pass happens only for Auto, and it also happens when the HKCU
    ' key exists but lacks the value.
    Do
      key = rootkey.OpenSubKey(FullPath, False)
      If Not key Is Nothing Then
        o = key.GetValue(name)
        key.Close()
        If Not o Is Nothing Then
          ' Values of any registry type come back through ToString.
          Return o.ToString
        End If
      End If
      If Not checklm Then Exit Do
      checklm = False
      rootkey = Registry.LocalMachine
    Loop
    Return [default]
  End Function

  Public Shared Function ReadCfgString(ByVal root As ConfigRoot, _
                                ByVal rootPath As String, _
                                ByVal subpath As String, _
                                ByVal name As String) As String
    Return ReadCfgString(root, rootPath, subpath, name, Nothing)
  End Function

  Public Shared Function WriteCfgString(ByVal root As ConfigRoot, _
                              ByVal rootPath As String, _
                              ByVal subpath As String, _
                              ByVal name As String, _
                              ByVal value As String) As Boolean
    ' Write string "value" to "HKEY_xxxxxxx/Software/<rootPath>/<subpath>/<name>".
    ' 'root' specifies whether the string is expected to be in
    ' HKEY_CURRENT_USER or in HKEY_LOCAL_MACHINE. Note that the algorithm
    ' differs depending on the rootType.
    Dim checklm As Boolean
    Dim rootkey As RegistryKey
    Dim key As RegistryKey
    If root = ConfigRoot.Auto Or root = ConfigRoot.CurrentUser Then
      rootkey = Registry.CurrentUser
      checklm = (root = ConfigRoot.Auto)
    Else
      rootkey = Registry.LocalMachine
      checklm = False
    End If
    Dim fullpath As String = pathAddDirSep("Software\" & rootPath) & subpath
    Try
      ' CreateSubKey builds the missing path. On failure the error is logged, False is returned,
      ' and HKLM is never touched.
      key = rootkey.CreateSubKey(fullpath)
      key.SetValue(name, value)
      key.Close()
    Catch e As Exception
      TLog.LogWrite(e)
      Return False
    End Try
    If Not checklm Then Return True
    ' In Auto mode HKCU has already been written. HKLM errors here are only logged and do not
    ' change the True result.
    Try
      rootkey = Registry.LocalMachine
      key = rootkey.CreateSubKey(fullpath)
      If Not key Is Nothing Then
        If key.GetValue(name, value) Is Nothing Then
          key.SetValue(name, value)
        End If
        key.Close()
      End If
    Catch e As Exception
      TLog.LogWrite(e)
    End Try
    Return True
  End Function


  Private m_root As ConfigRoot
  Private m_rootPath As String
  ''' <summary>
  ''' Binds root and rootPath for the instance overloads.
  ''' </summary>
  Public Sub New(ByVal root As ConfigRoot, ByVal rootPath As String)
    Me.m_root = root
    Me.m_rootPath = rootPath
  End Sub

  Public Function ReadCfgString(ByVal path As String, ByVal name As String, ByVal [default] As String) As String
    ' Read a string from "HKEY_xxxxxxx/Software/<rootPath>/<path>/<name>".
    Return ReadCfgString(m_root, m_rootPath, path, name, [default])
  End Function

  Public Function ReadCfgString(ByVal path As String, ByVal name As String) As String
    ' Read a string from "HKEY_xxxxxxx/Software/<rootPath>/<path>/<name>".
    Return ReadCfgString(m_root, m_rootPath, path, name)
  End Function

  Public Function WriteCfgString(ByVal path As String, ByVal name As String, ByVal value As String) As Boolean
    ' Write string "value" to "HKEY_xxxxxxx/Software/<rootPath>/<subpath>/<name>".
    Return WriteCfgString(m_root, m_rootPath, path, name, value)
  End Function


End Class
