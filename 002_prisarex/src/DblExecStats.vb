' Holds execution statistics for one command, namely a count and a date. It handles them through
' reflection over public writable instance properties, leaving out CommandId and indexers, so
' properties that subclasses add are included as well. ToDictionaryStr turns the values into
' culture-invariant strings, and FromDictionary parses them back with type converters. Clone
' chains these two steps on a new instance of the runtime type and copies CommandId separately.
' Combine merges another instance property by property: dates keep the later value, Int32 and
' Int64 values are added, and other value types are only logged.
Imports trig
Imports System.Reflection
Imports System.Collections.Generic
Imports System.ComponentModel

Public Class DblExecStats
    Implements ICloneable
    ''' <summary>
    ''' With True, a new record counts one execution dated now. With False, the count stays 0 and
    ''' the date stays MinValue, which leave sums and maxima unchanged in Combine.
    ''' </summary>
    Public Sub New(ByVal setDefaults As Boolean)
        If setDefaults Then
            m_execCount = 1
            m_execDate = Date.Now
        End If
    End Sub

    ''' <summary>
    ''' Activator.CreateInstance in Clone calls this constructor, so a clone starts at count 1 dated
    ''' now until FromDictionary overwrites it.
    ''' </summary>
    Public Sub New()
        Me.New(True)
    End Sub

    Protected m_cmdid As String
    Public Property CommandId() As String
        Get
            Return m_cmdid
        End Get
        Set(ByVal value As String)
            m_cmdid = value
        End Set
    End Property

    Protected m_execDate As Date = Date.MinValue
    Public Property ExecDate() As Date
        Get
            Return m_execDate
        End Get
        Set(ByVal value As Date)
            m_execDate = value
        End Set
    End Property

    Protected m_execCount As Integer
    Public Property ExecCount() As Integer
        Get
            Return m_execCount
        End Get
        Set(ByVal value As Integer)
            m_execCount = value
        End Set
    End Property

    ''' <summary>
    ''' The runtime type is reflected, so subclass properties are included. CommandId is skipped by
    ''' a case-insensitive name match, so it takes part in neither the dictionary round trip nor
    ''' Combine.
    ''' </summary>
    Protected Function GetProperties(ByVal includeReadOnlyProperties As Boolean) As List(Of PropertyInfo)
        Dim pis() As PropertyInfo
        Dim pi As PropertyInfo
        Dim rv As New List(Of PropertyInfo)

        pis = Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
        For Each pi In pis
            If pi.CanWrite OrElse includeReadOnlyProperties Then
                If pi.GetIndexParameters.Length = 0 _
                        AndAlso 0 <> String.Compare(pi.Name, "CommandId", True) Then
                    rv.Add(pi)
                End If
            End If
        Next
        Return rv
    End Function

    Public Overridable Function ToDictionary(ByVal includeReadOnlyProperties As Boolean) As Dictionary(Of String, Object)
        Dim d As Dictionary(Of String, Object)
        Dim v As Object
        ' Keys ignore case, so FromDictionary finds ExecCount under any casing. Properties whose
        ' value is Nothing are left out.
        d = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
        For Each pi As PropertyInfo In GetProperties(includeReadOnlyProperties)
            v = pi.GetValue(Me, Nothing)
            If v IsNot Nothing Then
                d(pi.Name) = v
            End If
        Next
        Return d
    End Function

    Public Function ToDictionaryStr(ByVal includeReadOnlyProperties As Boolean) As Dictionary(Of String, String)
        Dim rv As Dictionary(Of String, String)
        Dim v As Object
        Dim ds As Dictionary(Of String, Object) = ToDictionary(includeReadOnlyProperties)
        rv = New Dictionary(Of String, String)(StringComparer.InvariantCultureIgnoreCase)
        For Each k As String In ds.Keys
            v = ds(k)
            ' The converter is chosen from the value's runtime type. Invariant strings let dates
            ' and numbers round-trip whatever the current culture is.
            rv(k) = TypeDescriptor.GetConverter(v).ConvertToInvariantString(v)
        Next
        Return rv
    End Function
    Public Function ToDictionaryStr() As Dictionary(Of String, String)
        Return ToDictionaryStr(False)
    End Function

    Public Overridable Sub FromDictionary(ByVal d As Dictionary(Of String, String))
        Dim pv As Object
        Dim pst As String
        ' Only writable properties are set, and a missing key leaves the property unchanged. A
        ' string the converter cannot parse makes the call throw.
        For Each pi As PropertyInfo In GetProperties(False)
            pv = Nothing
            pst = Nothing
            If d.TryGetValue(pi.Name, pst) Then
                pv = TypeDescriptor.GetConverter(pi.PropertyType).ConvertFromInvariantString(pst)
                pi.SetValue(Me, pv, Nothing)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A subclass needs a parameterless constructor for this to work. CommandId is copied by hand
    ''' because the dictionary never contains it.
    ''' </summary>
    Public Function Clone() As DblExecStats
        Dim rv As DblExecStats = DirectCast(Activator.CreateInstance(Me.GetType()), DblExecStats)
        rv.CommandId = Me.CommandId
        rv.FromDictionary(ToDictionaryStr())
        Return rv
    End Function
    Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' Combine statistics of multiple commands
    ''' </summary>
    ''' <remarks>
    ''' ExecCount => sum
    ''' ExecDate => max
    ''' </remarks>
    Public Overridable Sub Combine(ByVal st As DblExecStats)
        ' Properties come from st's type and are matched on this type by name and property type,
        ' so one that is absent here is ignored. Reference-type properties are skipped. For
        ' example, counts 3 and 2 give 5.
        If st Is Nothing Then Return
        Dim stt As Type
        stt = Me.GetType()
        For Each sptc As PropertyInfo In st.GetProperties(False)
            Dim pi As PropertyInfo = stt.GetProperty(sptc.Name, sptc.PropertyType)
            If ((pi IsNot Nothing) AndAlso (sptc.PropertyType.IsValueType)) Then
                Dim tc As TypeCode
                tc = Type.GetTypeCode(pi.PropertyType)
                Select Case tc
                    Case TypeCode.DateTime
                        Dim d0, d1 As Date
                        d0 = CDate(pi.GetValue(Me, Nothing))
                        d1 = CDate(sptc.GetValue(st, Nothing))
                        ' A positive result means st's date is later, so the later of the two
                        ' dates is kept.
                        If Date.Compare(d1, d0) > 0 Then d0 = d1
                        pi.SetValue(Me, d0, Nothing)
                    Case TypeCode.Int32
                        Dim i As Integer
                        i = CInt(pi.GetValue(Me, Nothing)) + CInt(sptc.GetValue(st, Nothing))
                        pi.SetValue(Me, i, Nothing)
                    Case TypeCode.Int64
                        Dim l As Long
                        l = CLng(pi.GetValue(Me, Nothing)) + CLng(sptc.GetValue(st, Nothing))
                        pi.SetValue(Me, l, Nothing)
                    Case Else
                        ' Value types not handled above, such as Double or Boolean, keep their
                        ' current value and only produce a log line.
                        TLog.LogWrite("DblExecStats.Combine: unsupported type {0} for property {1} of type {2}", tc, pi.Name, stt.Name)
                End Select
            End If
        Next
    End Sub
End Class
