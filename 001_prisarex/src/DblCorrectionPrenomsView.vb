' Lets the user correct first-name values in bulk. The distinct values of the file's first-name
' column are loaded into a grid, and the user edits them there. Applying writes one UPDATE per
' changed value, all inside a single transaction. Initialisation builds the grid columns once and
' loads the data; edits to the table raise row and column events that mark the view dirty, which
' enables the commands. Accepting applies the corrections, reloads the distinct values and returns
' the view to Unchanged. Files above 50,000 records hide the panels and make settings save and
' restore do nothing.
Imports trig.sql
Imports prisarex.ui
Imports trig

Public Class DblCorrectionPrenomsView
    Inherits prisarex.ui.DblView

    Private m_disabled As Boolean
    Private m_field As DblField
    Private m_ufname As String
    Private m_dcField, m_dcInitField As DataColumn

    ''' <summary>
    ''' Counts successful applies in this view instance; it is reset to zero on each full
    ''' initialisation, and once it is above zero later applies set ExecCount to zero on their
    ''' stats.
    ''' </summary>
    Private m_ccount As Integer

    ''' <summary>
    ''' Declared WithEvents, so replacing the table in DblActualiserDonnées moves the RowChanged and
    ''' ColumnChanged handlers to the new table.
    ''' </summary>
    Private WithEvents m_dt As DataTable
    Private m_fltqr As String

    ''
    '' CONSTRUCTION
    ''

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''
    '' PROPRIETES
    ''

    Protected Overridable ReadOnly Property DblFielId() As DblFieldId
        Get
            ' Derived views can override these properties to reuse the same grid and apply logic
            ' for another field; the base values target the first-name field, its resource texts,
            ' stats id and settings key.
            Return DblFieldId.Prenom
        End Get
    End Property


    Protected Overridable ReadOnly Property DblInitFieldText() As String
        Get
            Return My.Resources.cor_prenom
        End Get
    End Property

    Protected Overridable ReadOnly Property DblUpdatedFieldText() As String
        Get
            Return My.Resources.cor_prenom_init
        End Get
    End Property

    Protected Overridable ReadOnly Property DblMessageConfirmation() As String
        Get
            Return My.Resources.cor_prenom_conf
        End Get
    End Property

    Protected Overridable ReadOnly Property DblIdStats() As String
        Get
            Return "correct.prénoms"
        End Get
    End Property

    Protected Overridable ReadOnly Property DblSettingsKey() As String
        Get
            Return "cor.prenom"
        End Get
    End Property

    ''
    '' INTERFACE IMPLEMENTAION
    ''

    Protected Overrides Function DblInitialiserInterne() As Boolean

        ' Above 50,000 records the grid is never built or loaded. m_disabled stays True until a
        ' later initialisation sees fewer records, and the method still reports success.
        If m_file.RecordCount > 50000 Then
            Me.pcnt.Visible = False
            Me.spacer.Visible = False
            Me.sidebar.Visible = False
            m_disabled = True
            Return True
        End If

        m_ccount = 0
        DblRéinitialiserGrid()

        pcnt.Visible = True
        spacer.Visible = True
        sidebar.Visible = True

        m_disabled = False
        DblChangeState(DblViewState.Unchanged)
        Return True
    End Function

    Private Sub DblRéinitialiserGrid()
        m_field = m_file.ChampId(DblFielId)

        Dim col As DataGridViewTextBoxColumn

        ' A field length of zero or less falls back to 50 characters as the input limit for both
        ' the editable column and the result column.
        Dim maxlen As Integer = m_field.Length
        If maxlen <= 0 Then
            maxlen = 50
        End If

        If Not m_field Is Nothing Then
            ' The result column is named after the field plus "_u": a column PRENOM gives
            ' PRENOM_u. The same name is passed to LireValeursDistinctes, so the grid column binds
            ' to the table column of that name.
            m_ufname = m_field.ColumnName + "_u"
        Else
            m_ufname = Nothing
        End If

        With dgv.dgv
            ' Columns are created only on the first call; later reinitialisations reuse them and
            ' only reset the filter and reload the data.
            If .Columns.Count = 0 Then
                col = New DataGridViewTextBoxColumn
                col.Name = m_field.ColumnName
                col.DataPropertyName = col.Name
                col.HeaderText = DblInitFieldText
                col.Width = 200
                col.ReadOnly = False
                col.MaxInputLength = maxlen
                .Columns.Add(col)

                col = New DataGridViewTextBoxColumn
                col.Name = "NB"
                col.DataPropertyName = col.Name
                col.HeaderText = My.Resources.cor_nb
                col.Width = 100
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                col.ReadOnly = True
                .Columns.Add(col)
                DblDataGridViewStyle.SetColumnStyle(col, dgv.dgv.DblStyle.Light)

                col = New DataGridViewTextBoxColumn
                col.Name = m_ufname
                col.DataPropertyName = col.Name
                col.HeaderText = DblUpdatedFieldText
                col.ReadOnly = True
                col.MaxInputLength = maxlen
                col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                .Columns.Add(col)
                DblDataGridViewStyle.SetColumnStyle(col, dgv.dgv.DblStyle.Light)

                dgv.DblFixedColumns = New DataGridViewColumn() {.Columns.Item(m_field.ColumnName), .Columns.Item(m_ufname)}
            End If
        End With

        dgv.DblFilterFields = New String() {m_field.ColumnName}
        DblActualiserDonnées()
    End Sub

    Private Sub DblActualiserDonnées()
        ' Replaces m_dt with a fresh table, which drops any unapplied edits in the old one. Both
        ' DataColumn references are refreshed to match the new table, because the ColumnChanged
        ' handler compares columns by reference.
        m_dt = m_file.LireValeursDistinctes(m_field.ColumnName, m_ufname)
        m_dcField = m_dt.Columns(m_field.ColumnName)
        m_dcInitField = m_dt.Columns(m_ufname)

        dgv.DblSetDataSource(m_file, m_dt, True)
    End Sub

    Protected Overrides Sub DblChangeState(ByVal state As DblViewState)
        ' Apply and cancel are enabled only while state is not Unchanged, i.e. once a row has changed.
        cmd.Enabled = (state <> DblViewState.Unchanged)
        MyBase.DblChangeState(state)
    End Sub

    Private Sub DblAppliquerCorrections()
        Dim cn As TDbConnection
        Dim qx As SqlUpdateCommand = New SqlUpdateCommand
        Dim r As DataRow
        Dim newValue, oldValue As String
        Dim sqlf As SqlFormatter
        Dim fname, initName As String
        Dim cs As DblCorrectionStats
        Dim tx As TDbTransaction

        cs = New DblCorrectionStats
        ' ExecCount is forced to zero only when an apply has already succeeded in this view
        ' instance.
        If m_ccount > 0 Then
            cs.ExecCount = 0
        End If

        fname = m_field.ColumnName
        ' initName equals fname, so the loop compares two versions of the same column: the
        ' Original version holds the value read from the file, and the current version holds the
        ' user's edit.
        initName = fname

        qx.Target = m_file.Table
        cn = m_file.Cn

        sqlf = cn.SqlFormatter
        tx = cn.BeginTransaction()
        Try
            For Each r In m_dt.Rows
                ' Only rows the user edited are considered; unchanged rows produce no SQL.
                If r.RowState = DataRowState.Modified Then
                    oldValue = trig.NStr(r.Item(fname, DataRowVersion.Original))
                    newValue = trig.NStr(r.Item(initName))

                    ' Clearing a value skips the row, and so does retyping it identically. An
                    ' original "jean" edited to "Jean" differs under ordinal comparison, so it is
                    ' written.
                    If Not String.IsNullOrEmpty(newValue) AndAlso (0 <> String.CompareOrdinal(oldValue, newValue)) Then
                        ' Correction
                        qx.Item(fname) = newValue
                        qx.Item(m_field.InitColumnName) = m_field.SqlUserChangeExpr(sqlf, oldValue)
                        qx.Item("updated_on") = cs.ExecDate
                        qx.Item("in_fields") = m_field.SqlInitFlagsExpr("in_fields")
                        qx.Item("uc_fields") = m_field.SqlInitFlagsExpr("uc_fields")
                        qx.Item("uc_date") = cs.ExecDate
                        ' An empty or null original value matches rows where the column is null.
                        ' Otherwise the formatter quotes the old value, so one UPDATE corrects
                        ' every record that shares that value.
                        If String.IsNullOrEmpty(oldValue) Then
                            qx.Where = fname + " is null"
                        Else
                            qx.Where = fname + " = " + sqlf.SqlStr(oldValue)
                        End If

                        ' The same command object is reused for each row; every item and the Where
                        ' clause are set again before each execution.
                        tx.ExecuteUpdateCommand(qx)
                        cs(m_field.FieldId) += 1
                        cs.RecordsUpdated += 1
                    End If
                End If

            Next

            ' Clearing tx after Commit keeps the Finally block from rolling back, and any
            ' exception before this point undoes every update from the loop. The apply counter and
            ' the stats are recorded only after the commit.
            tx.Commit() : tx = Nothing
            m_ccount += 1
            cs.CommandId = DblIdStats
            m_file.EnregistrerStatsTraitement(cs, True)
        Finally
            If Not tx Is Nothing Then
                tx.Rollback()
                tx = Nothing
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Reloads after applying so the grid shows the new groups. On error the dialog is shown and
    ''' False is returned. The state is reset to clean after a successful apply.
    ''' </summary>
    Protected Overrides Function DblAcceptInternal() As Boolean
        Try
            DblSetWaitCursor()
            DblAppliquerCorrections()
            DblActualiserDonnées()
            DblChangeState(DblViewState.Unchanged)
            Return True
        Catch ex As Exception
            DblExceptionDlg.DisplayException(ex)
        Finally
            DblSetDefaultCursor()
        End Try
    End Function

    Protected Overrides Function DblCancelInternal() As Boolean
        Return DblConfirmCancel(m_dt, True)
    End Function

    Public Overrides Sub DblSaveSettings()
        ' Skipped while disabled, because the grid was never set up for large files.
        If m_disabled Then
            Return
        End If

        dgv.DblSaveSettings(m_file.Settings, DblSettingsKey)
        m_file.Settings.Save(False)
    End Sub

    Public Overrides Sub DblRestoreSettings()
        If m_disabled Then
            Return
        End If

        dgv.DblRestoreSettings(m_file.Settings, DblSettingsKey)
    End Sub

    ''
    '' EVENTS
    ''

    Private Sub m_dt_RowChanged( _
        ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) _
        Handles m_dt.RowChanged

        ' Any row change, including edits made through the grid, marks the view dirty and so
        ' enables the commands.
        DblChangeState(DblViewState.dirty)
    End Sub

    Private Sub m_dt_ColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) Handles m_dt.ColumnChanged
        ' Only edits to the field column are forwarded, with both column references, to
        ' UpdateInitialValue; changes to other columns are ignored.
        If e.Column Is m_dcField Then
            DblCorrectionCommunesData.UpdateInitialValue(e.Row, m_dcField, m_dcInitField)
        End If
    End Sub
End Class
