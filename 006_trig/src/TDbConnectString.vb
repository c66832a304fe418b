' Parses a semicolon-separated list of key=value pairs into an ordered name/value collection.
' Common keys are exposed as properties and through an indexer, and ToString writes the pairs back
' out. Clone copies each pair into a new instance, so the copy can be edited without touching the
' source.
Imports trig
Imports System.Collections.Specialized
Imports trig.trig_lib

Namespace Global.trig
Public Class TDbConnectString
    Implements ICloneable

    ''' <summary>
    ''' Keeps keys in insertion order for ToString. A default NameValueCollection compares keys
    ''' case-insensitively, so server and Server are the same entry.
    ''' </summary>
    Private m_SItems As New NameValueCollection

    Public Sub New(ByVal baseConnectString As String)
        Dim li() As String
        Dim cs As String
        Dim key As String
        Dim p As Integer
        Dim val As String
        ' Semicolons always split, so no value can contain one. Each segment is trimmed, and empty
        ' segments are skipped.
        li = baseConnectString.Split(New Char() {";"})
        For Each cs In li
            cs = cs.Trim
            If Len(cs) <> 0 Then
                ' Only the first = splits the segment: Password=a=b gives key Password and value
                ' a=b. A segment with no = (p = -1) or one starting with = (p = 0) becomes a whole
                ' key with an empty value. Name= with a trailing = gives key Name and an empty
                ' value.
                p = cs.IndexOf("="c)
                If p < 1 Then
                    key = cs
                    val = String.Empty
                Else
                    If p = cs.Length - 1 Then
                        key = cs.Substring(0, p)
                        val = String.Empty
                    Else
                        key = cs.Substring(0, p)
                        val = cs.Substring(p + 1)
                    End If

                End If
                key = key.Trim
                val = val.Trim
                ' Assigning through the indexer replaces any earlier value, so for a duplicate key
                ' the last one parsed wins.
                Me.m_SItems(key) = val
            End If
        Next
    End Sub

    Public Overrides Function ToString() As String
        Dim str As New Text.StringBuilder
        Dim j As Integer
        Dim key As String
        ' Pairs are joined by ; with no trailing separator. A key parsed without a value comes
        ' back out as key= with nothing after it.
        For j = 0 To Me.m_SItems.Keys.Count - 1
            key = Me.m_SItems.GetKey(j)
            If str.Length > 0 Then str.Append(";"c)
            str.Append(key)
            str.Append("="c)
            str.Append(Me.m_SItems(key))
        Next
        Return str.ToString
    End Function

    ''' <summary>
    ''' The named properties read and write fixed keys. A getter returns Nothing when its key was
    ''' never set or was removed.
    ''' </summary>
    Public Property Provider() As String
        Get
            Return Me.m_SItems("Provider")
        End Get
        Set(ByVal Value As String)
            Me.m_SItems("Provider") = Value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return m_SItems("Server")
        End Get
        Set(ByVal Value As String)
            m_SItems("Server") = Value
        End Set
    End Property

    Public Property Database() As String
        Get
            Return m_SItems("Database")
        End Get
        Set(ByVal Value As String)
            m_SItems("Database") = Value
        End Set
    End Property

    Public Property DataSource() As String
        Get
            Return m_SItems("Data Source")
        End Get
        Set(ByVal Value As String)
            m_SItems("Data Source") = Value
        End Set
    End Property

    Public Property UserID() As String
        Get
            Return m_SItems("User ID")
        End Get
        Set(ByVal Value As String)
            m_SItems("User ID") = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_SItems("Password")
        End Get
        Set(ByVal Value As String)
            m_SItems("Password") = Value
        End Set
    End Property

    Public Sub Remove(ByVal keyword As String)
        m_SItems.Remove(keyword)
    End Sub

    Public Default Property Item(ByVal name As String) As String
        Get
            Return Me.m_SItems(name)
        End Get
        Set(ByVal Value As String)
            Me.m_SItems(name) = value
        End Set
    End Property

    ''' <summary>
    ''' Starts from an empty string, which parses to no pairs, and then copies each pair across by
    ''' key.
    ''' </summary>
    Private Function CloneObj() As Object Implements System.ICloneable.Clone
        Dim k As String
        Dim ret As New TDbConnectString(String.Empty)
        For Each k In Me.m_SItems.Keys
            ret.m_SItems(k) = Me.m_SItems(k)
        Next
        Return ret
    End Function

    Public Function Clone() As TDbConnectString
        Return CType(CloneObj(), TDbConnectString)
    End Function
End Class
End Namespace
