' Shows a data file's records in an editable grid, writes the user's edits back to the file in one
' transaction, then records the per-field correction counts as manual-correction statistics.
' DblInitialiserInterne must run first: it loads the rows into m_dt, binds the grid and resets the
' view to Unchanged. After that, each row edit raises RowChanged and sets the view to Modified,
' which enables cmd. Accepting calls DblEnregistrer, which saves only the pending changes. Files
' above 50000 records are not loaded, and the view then stays disabled, with grid settings neither
' saved nor restored.
Option Strict On
Option Explicit On

Imports trig
Imports trig.Windows
Imports prisarex.ui
Imports System.ComponentModel
Imports System.Drawing.Printing

''' -----------------------------------------------------------------------------
''' Project	 : prisarex
''' Class	 : DblCorrectionManuelleView
''' -----------------------------------------------------------------------------
Public Class DblCorrectionManuelleView
    Inherits DblView

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Private m_disabled As Boolean
    ''' <summary>
    ''' Counts successful saves since the last initialisation, so DblEnregistrer can tell the first
    ''' save from later ones.
    ''' </summary>
    Private m_ccount As Integer

    Protected Overrides Function DblInitialiserInterne() As Boolean
        m_ccount = 0
        ' The limit is strict: a file of exactly 50000 records is loaded, but one of 50001 is not.
        If m_file.RecordCount > 50000 Then
            Me.pcnt.Visible = False
            Me.m_disabled = True
        Else
            m_dt = m_file.LireEnregistrements(False)
            fgv.DblInitialiserStruct(m_file, False)

            Dim c As DataGridViewColumn

            ' Only read-only columns get the light style, which sets them apart from the editable
            ' ones.
            For Each c In fgv.dgv.Columns
                If c.ReadOnly Then
                    DblDataGridViewStyle.SetColumnStyle(c, fgv.dgv.DblStyle.Light)
                End If
            Next

            fgv.DblSetDataSource(m_file, m_dt)

            Me.pcnt.Visible = True
            Me.m_disabled = False
            ' Resetting to Unchanged here disables cmd until a row is actually changed.
            Me.DblChangeState(DblViewState.Unchanged)
        End If
        Return True
    End Function

    Protected Overrides Sub DblChangeState(ByVal state As DblViewState)
        Me.cmd.Enabled = Not (state = DblViewState.Unchanged)
        MyBase.DblChangeState(state)
    End Sub

    Protected Overrides Function DblAcceptInternal() As Boolean
        Try
            Me.DblSetWaitCursor()
            Me.DblEnregistrer()
            Return True
        Catch ex As Exception
            DblExceptionDlg.DisplayException(ex)
        Finally
            Me.DblChangeState(DblViewState.Unchanged)
            Me.DblSetDefaultCursor()
        End Try
    End Function

    Protected Overrides Function DblCancelInternal() As Boolean
        Return Me.DblConfirmCancel(Me.m_dt, True)
    End Function

    Private Sub DblEnregistrer()
        Dim st As New DblCorrectionStats()
        ' GetChanges returns Nothing when no row is added, modified or deleted, so accepting
        ' without edits writes nothing and records no statistics.
        Dim ch As DataTable = Me.m_dt.GetChanges()
        If ch Is Nothing Then
            Return
        End If
        ' After the first successful save in this view, each later statistics record is saved with
        ' ExecCount set to 0.
        If m_ccount > 0 Then
            st.ExecCount = 0
        End If
        Dim upd As New DblDatafileUpdater(Me.m_file, st.ExecDate)
        Dim cn As TDbConnection = Me.m_file.Cn
        cn.BeginTransaction()
        Try
            upd.UpdateRows(ch.Rows)
            ' AcceptChanges runs only after the commit, so if UpdateRows throws, the rows keep
            ' their pending state and can be saved again.
            cn.CommitCurrentTransaction()
            Me.m_dt.AcceptChanges()
            Me.m_ccount += 1

            Dim f As DblField
            For Each f In Me.m_file.ChampsIdentifiés
                ' st is new for each save, so each field's count is just this save's UpdateCount;
                ' for example, 4 updated names give ChampsCorrigés(Name) = 4.
                st.ChampsCorrigés(f.FieldId) += upd.UpdateCount(f.FieldId)
            Next
            st.CommandId = DblCorrectionStats.IdStatsManuelle
            Me.m_file.EnregistrerStatsTraitement(st, True)
        Finally
            ' The connection is still in a transaction only when the commit was not reached, so
            ' the rollback undoes the partial update while the exception still reaches
            ' DblAcceptInternal.
            If cn.IsInTransaction Then
                cn.RollbackCurrentTransaction()
            End If
        End Try
    End Sub

    Public Overrides Sub DblSaveSettings()
        ' When disabled, the grid was never set up, so there are no column settings to save.
        If Me.m_disabled Then
            Return
        End If
        Me.fgv.DblSaveSettings(Me.m_file.Settings, "cor.man")
        Me.m_file.Settings.Save(False)
    End Sub

    Public Overrides Sub DblRestoreSettings()
        If Me.m_disabled Then
            Return
        End If
        Me.fgv.DblRestoreSettings(Me.m_file.Settings, "cor.man")
    End Sub

    Private WithEvents m_dt As DataTable

#Region " events m_dt "
    Private Sub m_dt_RowChanged(ByVal sender As Object, _
                                ByVal e As System.Data.DataRowChangeEventArgs) _
                                Handles m_dt.RowChanged
        ' Any row change marks the view Modified and so enables cmd.
        Me.DblChangeState(DblViewState.Modified)
    End Sub
#End Region
End Class
