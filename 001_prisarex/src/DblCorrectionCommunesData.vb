' Builds an editable table of the distinct city and postal-code pairs in a data file, with each
' pair's row count, a derived department and flags that check it against a reference list of
' cities. Initialiser is the only way to construct an instance: it loads the reference and then
' calls Actualiser, which queries the file, adds the VILLE_NEW, CP_NEW and VREF_* columns, fills
' the flags and accepts the changes. When editInitValues is set, an edit to VILLE or CP records
' the pre-edit value and recomputes the flags. Any row change raises DblFileDataChanged.
Imports System.Data.Common
Imports System.Data.DataTableReader
Imports System.IO
Imports trig
Imports trig.trig_lib
Imports System.Collections.Generic
Imports sql = trig.sql

Public Class DblCorrectionCommunesData

    ''' <summary>
    ''' Keeps dcInit holding the value the row had before its first edit, and clears it once an edit
    ''' brings back that value. It returns at once unless the row has a Proposed version.
    ''' </summary>
    Public Shared Sub UpdateInitialValue(dr As DataRow, dc As DataColumn, dcInit As DataColumn)
        If Not dr.HasVersion(DataRowVersion.Proposed) Then Return
        Dim value As String = NStr(dr.Item(dc, DataRowVersion.Proposed))
        Dim val2 As String = NStr(dr.Item(dc, DataRowVersion.Current))
        ' If the proposed value equals the current one, the edit changes nothing and the init
        ' column is cleared only if it holds that value.
        If String.CompareOrdinal(value, val2) = 0 Then
            If String.CompareOrdinal(value, NStr(dr.Item(dcInit))) = 0 Then dr.Item(dcInit) = DBNull.Value
            Return
        End If
        Dim vinit As String = NStr(dr.Item(dcInit))
        ' First change: remember the current value. For example, with current "LYON", empty init
        ' and proposed "LION", init becomes "LYON". A later edit from "LION" back to "LYON"
        ' matches init and clears it.
        If String.IsNullOrEmpty(vinit) Then
            dr.Item(dcInit) = val2
        ElseIf String.CompareOrdinal(value, vinit) = 0 Then
            dr.Item(dcInit) = DBNull.Value
        End If
    End Sub

    ''' <summary>
    ''' Looks up both columns by name in the row's own table, then applies the same rules.
    ''' </summary>
    Public Shared Sub UpdateInitialValue(dr As DataRow, dc As String, dcInit As String)
        UpdateInitialValue(dr, dr.Table.Columns(dc), dr.Table.Columns(dcInit))
    End Sub

    Public Event DblFileDataChanged(sender As Object, e As EventArgs)

    Public Shared Function Initialiser(f As DblDatafile, editInitValues As Boolean) As DblCorrectionCommunesData
        Dim d As New DblCorrectionCommunesData(f, editInitValues)
        d.LireDonnéesInitiales()
        Return d
    End Function

    Private m_file As DblDatafile
    Private m_editInitValues As Boolean
    Private m_fcp As DblField
    Private m_fvl As DblField

    ''' <summary>
    ''' The city and postal-code fields are read from the file once, and both Actualiser and its SQL
    ''' depend on them.
    ''' </summary>
    Private Sub New(file As DblDatafile, editInitValues As Boolean)
        m_file = file
        m_editInitValues = editInitValues
        m_fvl = m_file.ChampVille
        m_fcp = m_file.ChampCodePostal
    End Sub

    Private WithEvents m_dt As TDataTable

    Private Sub LireDonnéesInitiales()
        m_ref = m_file.Projet.LireRéférentielVilles()
        Actualiser()
    End Sub

    Private m_dcVILLE As DataColumn
    Private m_dcVILLE_NEW As DataColumn
    Private m_dcCP As DataColumn
    Private m_dcCP_NEW As DataColumn

    Public ReadOnly Property [FileTable] As TDataTable
        Get
            Return m_dt
        End Get
    End Property

    Private m_ref As DblVilleRef

    Public ReadOnly Property [RefVilles] As DblVilleRef
        Get
            Return m_ref
        End Get
    End Property

    Public Sub Actualiser()
        Dim sf As sql.SqlFormatter = m_file.Cn.SqlFormatter
        ' Takes the first two characters of the postal code as a provisional department, e.g.
        ' "69001" gives "69". The loop below replaces it with the value from DblNormePostale.
        Dim ssq As String = sf.SqlSubstr("d.{0}", 1, 2, m_fcp.ColumnName)
        Dim sq As String = _
            "select d.{0} as VILLE, d.{1} as CP, {3} as DEPARTEMENT, count(*) as NB_VILLE" & _
            " from {2} as d" & _
            " where ((d.{0} is not null) and (d.{0} <> '')) or ((d.{1} is not null) and (d.{1} <> ''))" & _
            " group by d.{0}, d.{1}, {3}"
        ' Placeholders: {0} city column, {1} postal-code column, {2} table, {3} the substring
        ' expression. A pair is kept when either the city or the postal code is non-empty.
        sq = String.Format(sq, m_fvl.ColumnName, m_fcp.ColumnName, m_file.Table, ssq)
        Dim dt As TDataTable = m_file.Cn.ExecuteDataTable(sq)
        Dim dr As TDataRow
        For Each dr In dt.Rows
            dr("DEPARTEMENT") = DblNormePostale.DeptDepuisCP(dr.GetString("CP"))
        Next
        ' Accepting here stops the department overwrites from counting as pending edits.
        dt.AcceptChanges()
        m_dt = dt
        Dim dc As DataColumn
        m_dcVILLE = m_dt.Columns("VILLE")
        m_dcCP = m_dt.Columns("CP")
        dc = New DataColumn("VILLE_NEW", GetType(String))
        Dim fi As DblField = m_file.ChampId(DblFieldId.VILLE)
        ' The new columns take the file field's length when it is known, else 50 for the city and
        ' 5 for the postal code. The source columns get the same limit, so an edit in either still
        ' fits the file.
        If fi IsNot Nothing AndAlso fi.Length > 0 Then
            dc.MaxLength = fi.Length
        Else
            dc.MaxLength = 50
        End If
        m_dcVILLE.MaxLength = dc.MaxLength
        m_dt.Columns.Add(dc)
        m_dcVILLE_NEW = dc
        dc = New DataColumn("CP_NEW", GetType(String))
        fi = m_file.ChampId(DblFieldId.CP)
        If fi IsNot Nothing AndAlso fi.Length > 0 Then
            dc.MaxLength = fi.Length
        Else
            dc.MaxLength = 5
        End If
        m_dcCP.MaxLength = dc.MaxLength
        m_dt.Columns.Add(dc)
        m_dcCP_NEW = dc
        dc = New DataColumn("VREF_DEP", GetType(Boolean))
        m_dt.Columns.Add(dc)
        dc = New DataColumn("VREF_AUTRE", GetType(Boolean))
        m_dt.Columns.Add(dc)
        dc = New DataColumn("VREF_DEP_INIT", GetType(Boolean))
        m_dt.Columns.Add(dc)
        dc = New DataColumn("VREF_CP", GetType(Boolean))
        m_dt.Columns.Add(dc)
        ' VREF_DEP_INIT keeps the load-time result of VREF_DEP, so it can be compared with later
        ' recomputations.
        For Each dr In m_dt.Rows
            ActualiserÉtatsValidité(dr)
            dr("VREF_DEP_INIT") = dr("VREF_DEP")
        Next
        m_dt.AcceptChanges()
    End Sub

    ''' <summary>
    ''' VREF_DEP is set when any reference city of that name has the row's department, and
    ''' VREF_AUTRE when any has another department. Both can be true, e.g. a name present in "69"
    ''' and "01" for a row in "69".
    ''' </summary>
    Public Sub ActualiserÉtatsValidité(dr As TDataRow)
        Dim vdep As Boolean = False
        Dim valtres As Boolean = False
        Dim ville As String = dr.GetString("VILLE")
        Dim dep As String = dr.GetString("DEPARTEMENT")
        Dim v As DblVille
        For Each v In m_ref.Select(ville)
            If dep = v.DeptCP Then
                vdep = True
            Else
                valtres = True
            End If
        Next
        dr("VREF_DEP") = vdep
        dr("VREF_AUTRE") = valtres
        dr("VREF_CP") = m_ref.VérifierCodePostal(dr.GetString("CP"))
    End Sub

    ''' <summary>
    ''' Returns True only when a reference city with that name lies in the given department. A
    ''' Nothing list gives False.
    ''' </summary>
    Public Function VérifierVille(ville As String, dep As String) As Boolean
        Dim l As List(Of DblVille) = m_ref.Select(ville)
        If l IsNot Nothing Then
            For Each v As DblVille In l
                If dep = v.DeptCP Then Return True
            Next
        End If
        Return False
    End Function

    Private Sub m_dt_RowChanged(sender As Object, e As DataRowChangeEventArgs) Handles m_dt.RowChanged
        RaiseEvent DblFileDataChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Only VILLE and CP are handled. This also keeps the handler's own writes to the init,
    ''' DEPARTEMENT and VREF columns from re-entering it.
    ''' </summary>
    Private Sub m_dt_ColumnChanged(sender As Object, e As DataColumnChangeEventArgs) Handles m_dt.ColumnChanged
        If Not m_editInitValues Then Return
        Dim dr As TDataRow = DirectCast(e.Row, TDataRow)
        If e.Column Is m_dcVILLE Then
            UpdateInitialValue(dr, m_dcVILLE, m_dcVILLE_NEW)
            ActualiserÉtatsValidité(dr)
        ElseIf e.Column Is m_dcCP Then
            UpdateInitialValue(dr, m_dcCP, m_dcCP_NEW)
            ' The department must be recomputed before the flags, because they compare each
            ' reference city against DEPARTEMENT.
            dr("DEPARTEMENT") = DblNormePostale.DeptDepuisCP(dr.GetString("CP"))
            ActualiserÉtatsValidité(dr)
        End If
    End Sub

End Class
