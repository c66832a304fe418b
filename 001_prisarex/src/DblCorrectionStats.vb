' Holds the statistics of one correction run on a data file: record counts plus a count of
' corrected values per field, kept in a dictionary keyed by DblFieldId. Callers add to per-field
' counts through the default indexer, which reads absent fields as 0, and FieldsUpdated is the sum
' over all fields. ToDictionary and FromDictionary carry the per-field counts alongside the base
' statistics under keys built by SGetKeyName, and Combine merges another run's counts field by
' field. The Id constants tell apart the kinds of correction a statistics record comes from.
Option Strict On
Option Explicit On

Imports System.Globalization

''' -----------------------------------------------------------------------------
''' Project	 : prisarex
''' Class	 : DblCorrectionStats
'''
''' -----------------------------------------------------------------------------
''' <summary>
''' DblCorrectionStats correspond à l'ensemble des statistiques traitement
''' d'un fichier correspondant à une correction manuelle dans les tables Data.
''' </summary>
''' -----------------------------------------------------------------------------
Public Class DblCorrectionStats
    Inherits DblExecStats

    ''' <summary>
    ''' Every Id below starts with this prefix; for example, IdStatsAuto is "correct.auto".
    ''' </summary>
    Private Const PréfixeId As String = "correct."

    ''' <summary>
    ''' Id des stats de correction automatique
    ''' </summary>
    Public Const IdStatsAuto As String = PréfixeId & "auto"
    ''' <summary>
    ''' Id des stats de correction interactive
    ''' </summary>
    Public Const IdStatsManuelle As String = PréfixeId & "util"
    ''' <summary>
    ''' Id des stats de correction cp/Ville interactive
    ''' </summary>
    Public Const IdStatsCommunes As String = PréfixeId & "villes"
    ''' <summary>
    ''' Id des stats de correction nom/prénom interactive
    ''' </summary>
    Public Const IdStatsPrénoms As String = PréfixeId & "prénoms"
    ''' <summary>
    ''' Id des stats de correction civilité interactive
    ''' </summary>
    Public Const IdStatsCivlités As String = PréfixeId & "civilités"

    'NB: ces member ont les mêmes noms que les colonnes du la table
    'data StatsCor

    Protected m_recordsRead As Integer
    Protected m_fieldsRead As Integer
    Protected m_recordsUpdated As Integer

    ''' <summary>
    ''' Only fields that have been set or merged have an entry, and a missing entry means 0
    ''' corrections.
    ''' </summary>
    Private m_ccchamps As New Dictionary(Of DblFieldId, Integer)

    Public Sub New(ByVal setDefaults As Boolean)
        MyBase.New(setDefaults)
    End Sub

    Public Sub New()
    End Sub

    Public Property RecordsRead() As Integer
        Get
            Return m_recordsRead
        End Get
        Set(ByVal Value As Integer)
            m_recordsRead = Value
        End Set
    End Property

    Public Property FieldsRead() As Integer
        Get
            Return m_fieldsRead
        End Get
        Set(ByVal Value As Integer)
            m_fieldsRead = Value
        End Set
    End Property

    Public Property RecordsUpdated() As Integer
        Get
            Return m_recordsUpdated
        End Get
        Set(ByVal Value As Integer)
            m_recordsUpdated = Value
        End Set
    End Property

    Public ReadOnly Property FieldsUpdated() As Integer
        Get
            Dim c As Integer
            Dim res As Integer = 0
            ' Sums every stored count; for example, Name 2 and City 3 give 5, and an empty
            ' dictionary gives 0.
            For Each c In Me.m_ccchamps.Values
                res += c
            Next
            Return res
        End Get
    End Property

    Default Public Property ChampsCorrigés(ByVal id As DblFieldId) As Integer
        Get
            Dim c As Integer
            ' Reading an unknown field returns 0 without adding an entry, so "st(f) += n" on a new
            ' object stores n.
            If Not Me.m_ccchamps.TryGetValue(id, c) Then
                Return 0
            End If
            Return c
        End Get
        Set(ByVal value As Integer)
            ' Setting adds the field when it is absent and otherwise overwrites its count.
            Me.m_ccchamps(id) = value
        End Set
    End Property

    Public ReadOnly Property NomsCorrigés() As Integer
        Get
            ' These named properties read single fields through the indexer, so each returns 0 for
            ' a field never counted.
            Return Me.ChampsCorrigés(DblFieldId.Name)
        End Get
    End Property

    Public ReadOnly Property PrénomsCorrigés() As Integer
        Get
            Return Me.ChampsCorrigés(DblFieldId.FirstName)
        End Get
    End Property

    Public ReadOnly Property CivilitésCorrigées() As Integer
        Get
            Return Me.ChampsCorrigés(DblFieldId.Civility)
        End Get
    End Property

    Public ReadOnly Property Adr1Corrigées() As Integer
        Get
            Return Me.ChampsCorrigés(DblFieldId.Adr1)
        End Get
    End Property

    Public ReadOnly Property Adr2Corrigées() As Integer
        Get
            Return Me.ChampsCorrigés(DblFieldId.Adr2)
        End Get
    End Property

    Public ReadOnly Property Adr3Corrigées() As Integer
        Get
            Return Me.ChampsCorrigés(DblFieldId.Adr3)
        End Get
    End Property

    Public ReadOnly Property VillesCorrigées() As Integer
        Get
            Return Me.ChampsCorrigés(DblFieldId.City)
        End Get
    End Property

    Public ReadOnly Property CpCorrigés() As Integer
        Get
            Return Me.ChampsCorrigés(DblFieldId.Cp)
        End Get
    End Property


    Public Overrides Function ToDictionary(ByVal includeReadonlyProperties As Boolean) As System.Collections.Generic.Dictionary(Of String, Object)

        Dim dct As Dictionary(Of String, Object) = MyBase.ToDictionary(includeReadonlyProperties)


        Dim fldId As DblFieldId
        Dim sKey As String
        ' Only fields present in the dictionary are written, and a key equal to one from the base
        ' replaces that value.
        For Each fldId In Me.m_ccchamps.Keys
            sKey = SGetKeyName(fldId)
            dct(sKey) = Me.m_ccchamps(fldId)
        Next

        Return dct

    End Function

    Public Overrides Sub FromDictionary(ByVal d As System.Collections.Generic.Dictionary(Of String, String))
        MyBase.FromDictionary(d)

        Dim fldId As DblFieldId
        Dim sKey As String
        Dim val As String
        ' Every DblFieldId value is tried, so the enum decides which keys are read, and fields
        ' whose key is missing keep whatever count they already had.
        For Each o As Object In System.Enum.GetValues(GetType(DblFieldId))
            fldId = CType(o, DblFieldId)
            sKey = SGetKeyName(fldId)
            val = Nothing
            If d.TryGetValue(sKey, val) Then
                ' Values are parsed with the invariant culture, and a value that is not a plain
                ' integer or does not fit in Int32 makes Int32.Parse throw, which stops the
                ' loading.
                Me.m_ccchamps(fldId) = Int32.Parse(val, CultureInfo.InvariantCulture)
            End If
        Next
    End Sub

    Private Function SGetKeyName(ByVal fldid As DblFieldId) As String
        ' The key uses the enum's numeric value formatted invariantly; for example, a field with
        ' value 3 becomes "ChampsCorrigés.3", so renumbering the enum changes which stored key a
        ' field maps to.
        Return "ChampsCorrigés." & CInt(fldid).ToString(NumberFormatInfo.InvariantInfo)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cette méthode combine un autre groupe de statistiques dans l'objet courant s'ils
    ''' correspondent au même fichier, à la même exec et au même command id.
    ''' </summary>
    ''' <param name="st"></param>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub Combine(ByVal st As DblExecStats)

        ' A null argument leaves this object unchanged, base statistics included.
        If st Is Nothing Then
            Return
        End If

        MyBase.Combine(st)

        ' Per-field counts are merged only when the other object is a DblCorrectionStats or
        ' derives from it; otherwise only the base part is combined.
        If TypeOf st Is DblCorrectionStats Then
            Dim stv As DblCorrectionStats = CType(st, DblCorrectionStats)
            Dim cl As Integer
            Dim clm As Integer
            Dim fldid As DblFieldId
            For Each fldid In stv.m_ccchamps.Keys
                cl = stv.m_ccchamps(fldid)
                clm = 0
                ' Counts add up per field; for example, this object's Name 2 combined with the
                ' other's Name 3 and City 1 gives Name 5 and City 1.
                If Me.m_ccchamps.TryGetValue(fldid, clm) Then
                    Me.m_ccchamps(fldid) = clm + cl
                Else
                    Me.m_ccchamps(fldid) = cl
                End If
            Next
        End If
    End Sub
End Class
