' Wraps Microsoft.Win32 registry access in string read/write helpers that open a subkey, act on it
' and close it again, without closing the caller's key. The shared methods take a parent
' RegistryKey and a relative subkey path. The instance methods hold a parent key and a base path,
' and send every call through MakePath before reaching the shared methods. Missing keys mostly
' come back as Nothing, False or a default value rather than an exception.
Imports Microsoft.Win32
Imports System.Collections.Specialized

Public Class TRegistryKey

  Public Shared Function ReadString(ByVal key As RegistryKey, _
                                   ByVal subkeyPath As String, _
                                   ByVal valueName As String, _
                                   ByVal defaultValue As String) As String
    ' Read a string from "key[\subkeyPath]\<valueName>".
    Dim o As Object
    Try
      Dim subkey As RegistryKey
      ' An empty path means the value lives directly on the given key. That key is used as is and
      ' is never closed here.
      If Len(subkeyPath) = 0 Then
        subkey = key
      Else
        subkey = key.OpenSubKey(subkeyPath, False)
      End If
      ' A missing value name yields defaultValue. If the subkey itself is missing, subkey is
      ' Nothing, and the exception this raises is caught below, so the caller gets defaultValue.
      o = subkey.GetValue(valueName, defaultValue)
      If Not subkey Is key Then subkey.Close()
      If Not o Is Nothing Then
        Return o.ToString
      End If
      ' Reached only when both the value and defaultValue are Nothing.
      Return Nothing
    Catch
      Return defaultValue
    End Try
  End Function


  ''' <summary>
  ''' Passes String.Empty as the default, so a missing value reads as "" rather than Nothing.
  ''' </summary>
  Public Shared Function ReadString(ByVal key As RegistryKey, _
                       ByVal subkeyPath As String, _
                       ByVal valueName As String) As String
    ' Read a string from "key[\subkeyPath]\<valueName>".
    Return ReadString(key, subkeyPath, valueName, String.Empty)
  End Function

  Shared Function GetSubKeyNames(ByVal key As RegistryKey, ByVal subkeypath As String) As String()
    Try
      Dim subkey As RegistryKey
      If Len(subkeypath) = 0 Then
        subkey = key
      Else
        subkey = key.OpenSubKey(subkeypath, False)
      End If
      ' Callers must handle two empty results: Nothing when the subkey does not exist, and an
      ' empty array when reading it throws.
      If subkey Is Nothing Then
        Return Nothing
      End If
      Dim names As String() = subkey.GetSubKeyNames()
      If Not subkey Is key Then subkey.Close()
      Return names
    Catch ex As Exception
      Return New String() {}
    End Try
  End Function

  Public Shared Function WriteString(ByVal key As RegistryKey, _
                                   ByVal subkeyPath As String, _
                                   ByVal valueName As String, _
                                   ByVal value As String, _
                                   ByVal createSubkey As Boolean) As Boolean
    ' Write string "value" to "key[\subkeyPath]\<valueName>".
    ' Disclaimer:
    ' I am not sure this is correct. I am not yet sure of the difference
    ' between dwd.CreateSubKey (which tests first), dwd.OpenSubKey, etc.
    ' Because of this uncertarity I made things complete but
    Dim subkey As RegistryKey
    Try
      ' Opens the subkey writable. If that throws or finds nothing, subkey becomes Nothing and the
      ' create branch below decides what happens.
      If Len(subkeyPath) <> 0 Then
        subkey = key.OpenSubKey(subkeyPath, True)
      Else
        subkey = key.OpenSubKey("", True)
      End If
    Catch
      subkey = Nothing
    End Try
    If subkey Is Nothing Then
      ' Without createSubkey, a missing subkey is reported as False instead of being created.
      If Not createSubkey Then Return False
      Try
        subkey = key.CreateSubKey(subkeyPath)
      Catch
        Return False
      End Try
    End If
    ' If SetValue throws, the empty Catch swallows the exception and the function falls through to
    ' its default result of False. Finally still closes the handle.
    Try
      subkey.SetValue(valueName, value)
      Return True
    Catch
    Finally
      subkey.Close()
    End Try
  End Function

  Public Shared Function WriteString(ByVal key As RegistryKey, _
                                   ByVal subkeyPath As String, _
                                   ByVal valueName As String, _
                                   ByVal value As String) As Boolean
    ' Write string "value" to "key[\subkeyPath]\<valueName>".
    Return WriteString(key, subkeyPath, valueName, value, False)
  End Function

  Public Shared Function ReadKeyValueNames(ByVal key As RegistryKey, ByVal subpath As String) As String()
    ' Return the list of value names in a registry subkey
    Dim subkey As RegistryKey = key.OpenSubKey(subpath)
    If Not subkey Is Nothing Then
      Dim names As String() = subkey.GetValueNames
      subkey.Close()
      Return names
    End If
    Return Nothing
  End Function

  Public Shared Function ReadKeyValuesDictionary(ByVal key As RegistryKey, ByVal subpath As String) _
  As StringDictionary
    ' Return the list of values in a registry subkey
    Dim d As New StringDictionary
    Dim subkey As RegistryKey = key.OpenSubKey(subpath)
    If Not subkey Is Nothing Then
      For Each name As String In subkey.GetValueNames
        ' Each value is passed through NStr before storing. StringDictionary keys are
        ' case-insensitive, so value names that differ only in case share one entry.
        d(name) = NStr(subkey.GetValue(name))
      Next
      subkey.Close()
    End If
    Return d
  End Function

  Private m_Key As RegistryKey
  Private m_BasePath As String

  Public Sub New(ByVal key As RegistryKey, ByVal basePath As String, ByVal bCreate As Boolean)
    m_Key = key
    m_BasePath = basePath
    If m_BasePath Is Nothing Then m_BasePath = String.Empty
    ' Len(basePath) acts as a Boolean here: any non-empty path is True. With bCreate set, the base
    ' key is created up front and its handle is closed at once.
    If bCreate AndAlso Len(basePath) Then
      Dim k As RegistryKey = key.CreateSubKey(basePath)
      If Not (k Is Nothing) Then k.Close()
    End If
  End Sub

  Public Sub New(ByVal key As RegistryKey, ByVal basePath As String)
    Me.New(key, basePath, False)
  End Sub

  Public Sub New(ByVal key As RegistryKey)
    Me.New(key, String.Empty)
  End Sub

  ''' <summary>
  ''' Nothing selects the base key itself. Otherwise sp is appended to the base path, so base
  ''' "Software\App" with sp "Opts" gives "Software\App\Opts", and an empty sp gives the base path
  ''' unchanged.
  ''' </summary>
  Private Function MakePath(ByVal sp As String) As String
    If sp Is Nothing Then Return Me.m_BasePath
    If Me.m_BasePath Is Nothing Then Return String.Empty
    Return IO.Path.Combine(m_BasePath, sp)
  End Function


  Public Function ReadString(ByVal path As String, _
                            ByVal name As String, _
                            ByVal defaultValue As String) As String
    ' Read a string from "<basePath>/<path>/<name>".
    Return ReadString(Me.m_Key, MakePath(path), name, defaultValue)
  End Function


  Public Function ReadString(ByVal path As String, _
                            ByVal name As String) As String
    ' Read a string from "<basePath>/<path>/<name>".
    Return ReadString(Me.m_Key, MakePath(path), name)
  End Function

  Public Function ReadKeyValueNames(ByVal path As String) As String()
    ' Return the list of value names in a registry subkey
    Return ReadKeyValueNames(m_Key, MakePath(path))
  End Function

  Public Function ReadKeyValuesDictionary(ByVal path As String) As StringDictionary
    ' Return the list of values in a registry subkey
    Return ReadKeyValuesDictionary(m_Key, MakePath(path))
  End Function


  Public Function WriteString(ByVal path As String, _
                             ByVal name As String, _
                             ByVal value As String, _
                             ByVal create As Boolean) As Boolean
    ' Write string "value" to "<basePath>/<path>/<name>".
    Return WriteString(Me.m_Key, MakePath(path), name, value, create)
  End Function

  Public Function WriteString(ByVal path As String, _
                             ByVal name As String, _
                             ByVal value As String) As Boolean
    ' Write string "value" to "<basePath>/<path>/<name>".
    Return WriteString(m_Key, MakePath(path), name, value)
  End Function

  ''' <summary>
  ''' Always allows creation and writes straight under the base path, which gives the same target as
  ''' MakePath(Nothing).
  ''' </summary>
  Public Sub WriteString(ByVal name As String, _
                             ByVal value As String)
    ' Write string "value" to "<basePath>/<name>".
    WriteString(m_Key, m_BasePath, name, value, True)
  End Sub

  Public Function GetSubKeyNames() As String()
    Return GetSubKeyNames(m_Key, MakePath(Nothing))
  End Function

  Public Sub DeleteSubKey(ByVal subkey As String)
    ' Opens the base key writable and removes the whole tree of the named subkey. A missing base
    ' key returns silently, but a failed delete propagates after the handle is closed.
    Dim dwd As RegistryKey = m_Key.OpenSubKey(MakePath(Nothing), True)
    If dwd Is Nothing Then Return
    Try
      dwd.DeleteSubKeyTree(subkey)
    Finally
      dwd.Close()
    End Try
  End Sub

  Public Sub DeleteValue(ByVal path As String, ByVal name As String)
    ' Returns silently if the subkey is missing. An exception from DeleteValue propagates after
    ' Finally closes the handle.
    Dim dwd As RegistryKey = m_Key.OpenSubKey(MakePath(path), True)
    If dwd Is Nothing Then Return
    Try
      dwd.DeleteValue(name)
    Finally
      dwd.Close()
    End Try
  End Sub



  Public Function ContainsValues(ByVal path As String, _
                       ByVal recurse As Boolean) As Boolean
    ' Returns true if subkey "<basePath>/<path>" contains at least one value.
    Dim result As Boolean
    Dim subkey As RegistryKey
    subkey = m_Key.OpenSubKey(MakePath(path))
    If subkey Is Nothing Then
      Return False
    End If
    result = False
    ' A key counts as having values when it holds any named value or a non-empty default value,
    ' the one read with String.Empty as its name.
    If subkey.ValueCount <> 0 OrElse _
    Len(NStr(subkey.GetValue(String.Empty))) <> 0 Then
      result = True
    ElseIf recurse Then
      Dim names As String()
      Dim subname As String
      Dim subpath As String
      names = subkey.GetSubKeyNames()
      ' The handle is closed before recursing, so a deep tree does not keep every level's key open
      ' at once.
      subkey.Close()
      subkey = Nothing
      If Not names Is Nothing Then
        For Each subname In names
          ' Child paths stay relative to the base, because each recursive call runs MakePath
          ' again. For example, path "A" with child "B" becomes "A\B", and an empty path with
          ' child "B" becomes just "B".
          If Len(path) Then
            subpath = path & "\" & subname
          Else
            subpath = subname
          End If
          If Me.ContainsValues(subpath, recurse) Then Return True
        Next
      End If
    End If
    ' Only the branches that did not recurse still hold an open handle at this point.
    If Not subkey Is Nothing Then
      subkey.Close()
    End If
    Return result
  End Function

End Class
