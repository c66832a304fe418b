' Lets the user pick a data file, read the structures it contains, map each source column to a
' project field, and then load the file through a background worker. Choosing a file raises a
' validation event that reads the structures into cbws and builds the column mapping for the first
' one. A change of structure in cbws rebuilds the mapping. On accept, the code checks the licence
' limits and builds loader parameters from the selected columns, then runs DblFileLoaderWorker
' asynchronously; DblRunAfterAsyncExec opens the loaded file afterwards. The import is refused
' until m_cfile, m_cfileStruct and m_flst have all been set by the earlier steps.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Public Class DblFileLoaderView
    Inherits ui.DblView
    Private m_cfile As String
    Private m_cfileSList As List(Of DblDatafileLoaderStruct)
    Private m_cfileStruct As DblDatafileLoaderStruct
    Private m_flst As List(Of DblDatafileLoaderField)

    Private m_loadwrk As DblFileLoaderWorker

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' Sets the icon of the file warning panel that file validation shows or hides.
        Me.pbfilewarn.Image = trig.windows.TSystemIconList.Default_16x16_8.GetSystemIconImage(trig.windows.TSystemIcon.Warning)
        MyBase.OnLoad(e)
    End Sub

    Protected Overrides Function DblInitialiserInterne() As Boolean
        m_cfile = Nothing
        m_cfileStruct = Nothing

        Me.fsel.FsFilter = My.Resources.loaderFileFilter
        Me.fsel.FsInitialDirectory = m_prj.Ctrl.UserDir
        Me.fsel.FsTitle = My.Resources.prj_load_selectFilePrompt
        Me.pfilewarn.Visible = False

        ' Only a first open or a refresh asks for a file. If that selection returns False,
        ' initialisation reports failure. Other open modes only update the view.
        If m_openMode = ui.DblViewOpenMode.FirstTimeOpen OrElse m_openMode = ui.DblViewOpenMode.Refresh Then
            If Not DblSélectionnerFichier() Then
                Return False
            End If
        End If
        DblUpdateView()
        Return True
    End Function

    Private Sub DblUpdateView()
        ' The command bar and mapping panel stay hidden until a file has been accepted.
        If String.IsNullOrEmpty(m_cfile) Then
            Me.cmd.Visible = False
            Me.pmapping.Visible = False
        Else
            Me.cmd.Visible = True
            Me.pmapping.Visible = True
        End If
    End Sub

    Private Function DblSélectionnerFichier() As Boolean
        Return fsel.TSelectFile()
    End Function

    Private Function DblValiderFichierSource(ByVal f As String) As Boolean
        Dim ok As Boolean = False
        DblSetWaitCursor()

        Try
            ' An empty name clears the state and counts as success, so no structure warning is
            ' shown and the mapping panel is hidden.
            If String.IsNullOrEmpty(f) Then
                m_cfile = Nothing
                m_cfileStruct = Nothing
                ok = True
                Exit Try
            End If

            ' A name containing an apostrophe gets its own message. ok is set so that the generic
            ' invalid-structure warning is not added on top.
            If f.Contains("'") Then
                trig.windows.TMsgbox.Warn(My.Resources.prj_load_invalidChars)
                m_cfile = Nothing
                m_cfileStruct = Nothing
                ok = True
                Exit Try
            End If

            ' Lecture de la structure
            Dim lst As List(Of DblDatafileLoaderStruct) = DblDatafileLoader.LireStructure(f)
            ' A null or empty list leaves ok False, so the Finally block clears the state and
            ' shows the invalid-structure warning.
            If lst IsNot Nothing AndAlso lst.Count > 0 Then
                m_cfile = f
                m_cfileSList = lst
                cbws.DataSource = lst
                cbws.SelectedIndex = 0
                Me.pws.Visible = True
                ' The first structure is mapped here directly, so the grid is filled even if
                ' changing the binding did not raise SelectedValueChanged.
                DblInitialiserMapping(lst(0))
                Me.pfilewarn.Visible = False
                ok = True
            End If

        Catch ex As Exception
            ' The Finally block still runs after this Return; with ok False, it resets the state
            ' and shows the warning.
            DblExceptionDlg.DisplayException(ex)
            Return False
        Finally
            If Not ok Then
                m_cfile = Nothing
                m_cfileStruct = Nothing
                Me.lbfilewarnp1.Text = My.Resources.prj_load_structInvalide
                Me.pfilewarn.Visible = True
            Else
                Me.pfilewarn.Visible = False
            End If
            DblUpdateView()
            DblSetDefaultCursor()
        End Try
        Return False
    End Function

    Protected Overrides Function DblAcceptInternal() As Boolean
        Return DblImporterFichier()
    End Function

    Private Sub DblInitialiserMapping(ByVal [struct] As DblDatafileLoaderStruct)
        If [struct] Is Nothing Then
            Return
        End If
        ' The import reads this structure's Name and RecordsCount.
        m_cfileStruct = [struct]
        Dim mapper As DblFieldMapper = m_prj.FieldMapper

        ' Enumération des champs de la structure et mapping de ceux-ci sur
        ' l'association champ-colonne
        Dim flst As New List(Of DblDatafileLoaderField)()
        For Each col As String In m_cfileStruct.Columns
            Dim f As New DblDatafileLoaderField(col)
            flst.Add(f)
            ' Columns the project's mapper already associates with a field start with that field
            ' preset. Others get whatever the mapper returns for an unknown name.
            f.FieldId = mapper.GetAssociatedField(f.ColumnName)
        Next col

        ' On initialise la liste des champs pour la première fois
        If dgcFieldId.DataSource Is Nothing Then
            Dim fl As New List(Of trig.TNamedValue)()
            For Each ff As DblFieldId In [Enum].GetValues(GetType(DblFieldId))
                ' Several names stand for one field: it is listed once.
                If fl.Exists(Function(x) ff.Equals(x.Value)) Then Continue For
                fl.Add(New trig.TNamedValue(ff, DblApp.GetFieldText(ff)))
            Next ff
            Me.dgcFieldId.ValueMember = "Value"
            Me.dgcFieldId.DisplayMember = "Text"
            Me.dgcFieldId.DataSource = fl
        End If

        ' Mise à jour de la data-grid view
        ' (an edit in progress is dropped first: under Mono, the field combo that EditOnEnter opens
        ' cannot commit its empty text, and the rebinding fails on it)
        Me.dg.CancelEdit()
        ' m_flst holds the same list the grid is bound to, so edits in the grid are what the
        ' import and the uniqueness check see.
        Me.bindsrc.DataSource = flst
        m_flst = flst
    End Sub

    Private Function DblImporterFichier() As Boolean
        ' Import du fichier
        If m_cfile Is Nothing Then
            Return False
        End If
        If m_cfileStruct Is Nothing Then
            Return False
        End If
        If m_flst Is Nothing Then
            Return False
        End If

        ' Vérification des paramètres de licence
        If DblLicense.Current.MaxFiles > 0 Then
            If m_prj.Fichiers.Count >= DblLicense.Current.MaxFiles Then
                trig.windows.TMsgbox.Warn(My.Resources.prj_load_maxFiles, DblLicense.Current.MaxFiles)
                Return False
            End If
        End If
        If DblLicense.Current.MaxRecords > 0 Then
            If m_cfileStruct.RecordsCount > DblLicense.Current.MaxRecords Then
                trig.windows.TMsgbox.Warn(My.Resources.prj_load_maxRecords, m_cfileStruct.RecordsCount, DblLicense.Current.MaxRecords)
                Return False
            End If
        End If

        Dim fi As DblFieldInfo
        Dim flst As New List(Of DblFieldInfo)()
        Dim ciSeen As Boolean = False
        Dim ord As Integer = 0
        For Each field As DblDatafileLoaderField In m_flst
            If field.Selected Then
                fi = New DblFieldInfo
                fi.Name = field.ColumnName
                ' ord advances for every column, selected or not, so Ordinal keeps the column's
                ' position in the source. If columns A, B and C have B unselected, A gets 0 and C
                ' gets 2.
                fi.Ordinal = ord
                fi.FieldId = field.FieldId
                fi.Text = field.Text
                If fi.FieldId = DblFieldId.ChampInspect Then
                    ciSeen = True
                End If
                flst.Add(fi)
            End If
            ord += 1
        Next field

        If flst.Count = 0 Then
            trig.windows.TMsgbox.Warn(My.Resources.prj_load_emptyStruct)
            Return False
        End If

        Dim params As DblDatafileLoaderParameters
        params = New DblDatafileLoaderParameters
        params.file = Me.fsel.FsCurrentFile
        params.datasource = m_cfileStruct.Name
        params.struct = flst
        params.name = System.IO.Path.GetFileNameWithoutExtension(params.file)

        ' The structure name is added only when the file has several structures. For example,
        ' sales.xlsx with structure Sheet2 becomes "sales - Sheet2".
        If Me.cbws.Items.Count > 1 Then
            params.name &= " - " & params.datasource
        End If
        ' This comes from the checkbox that only the Ctrl+Shift+A shortcut makes visible.
        params.imex = chkImex.Checked

        Me.m_loadwrk = New DblFileLoaderWorker(m_prj, params)
        DblExécuterTraitementAsync(Me.m_loadwrk)

        ' False is returned even after the worker starts; the result is handled in
        ' DblRunAfterAsyncExec.
        Return False
    End Function

    Private Sub DblUpdateSelectedFields(ByVal changedRowIndex As Integer)
        If m_flst Is Nothing Then
            Return
        End If

        If changedRowIndex < 0 Then
            Return
        End If
        If changedRowIndex >= dg.Rows.Count Then
            Return
        End If
        Dim changedRow As DataGridViewRow = dg.Rows(changedRowIndex)
        Dim ciNewValue As DblFieldId = CType(changedRow.DataBoundItem, DblDatafileLoaderField).FieldId
        ' Several rows may stay at None; only a real field is kept unique.
        If ciNewValue = DblFieldId.None Then
            Return
        End If

        Dim refreshAll As Boolean = False
        For Each fld As DblDatafileLoaderField In m_flst
            ' Rows are compared by reference, so the row just edited keeps its new value.
            If Not fld Is changedRow.DataBoundItem Then
                ' Any other row already using the same field loses it. For example, choosing Date
                ' on row 3 while row 1 holds Date resets row 1 to None.
                If fld.FieldId = ciNewValue Then
                    fld.FieldId = DblFieldId.None
                    refreshAll = True
                End If
            End If
        Next fld

        If refreshAll Then
            ' Repaints the grid so the values cleared on other rows appear.
            Me.dg.Refresh()
        End If
    End Sub

    Protected Overrides Sub DblRunAfterAsyncExec(ByVal canceled As Boolean)
        ' A new view opens only when the run was not cancelled and the worker produced a file.
        If Not canceled Then
            Dim f As DblDatafile = m_loadwrk.LoadedFile
            If Not f Is Nothing Then
                Dim descr As New ui.DblViewDescr(GetType(DblFileView), f)
                DblOpenView(descr, ui.DblViewOpenMode.AfterSave)
                trig.windows.TMsgbox.Info(My.Resources.prj_load_conf)
            End If
        End If

        ' The base handler runs in every case, cancelled or not.
        MyBase.DblRunAfterAsyncExec(canceled)
    End Sub

    Private Sub HandleFileValidation(ByVal sender As Object, ByVal e As trig.windows.TFileSelectionEventArgs) Handles fsel.FileSelectionValidating
        DblValiderFichierSource(e.File)
    End Sub

    Private Sub dg_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dg.CellValueChanged
        ' Only edits in the field column trigger the uniqueness check.
        If e.ColumnIndex = dgcFieldId.Index Then
            DblUpdateSelectedFields(e.RowIndex)
        End If
    End Sub

    Private Sub dg_DataBindingComplete(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewBindingCompleteEventArgs) Handles dg.DataBindingComplete
        Try
            ' After a full rebind, the first row's field cell is made current. A failure here is
            ' logged, not shown.
            If e.ListChangedType = ListChangedType.Reset Then
                ' Il faudrait activer la colonne "FieldId" (si la liste
                ' fait plus d'un élément)
                If Me.dg.RowCount > 0 Then
                    Me.dg.CurrentCell = Me.dg.Rows(0).Cells(Me.dgcFieldId.Index)
                End If
            End If

        Catch ex As Exception
            trig.TLog.LogWrite(ex)
        End Try
    End Sub

    Private Sub cbws_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbws.SelectedValueChanged
        ' A null selection makes the mapping return without changes.
        DblInitialiserMapping(CType(Me.cbws.SelectedValue, DblDatafileLoaderStruct))
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Ctrl and Shift must both be held with A to pass this test, and the key is consumed so
        ' the grid never receives it. The only way to reveal the "import as text" option is here.
        If (keyData And (Keys.Control Or Keys.Shift)) = (Keys.Control Or Keys.Shift) Then
            If (keyData And Keys.KeyCode) = Keys.A Then
                Me.chkImex.Visible = True
                Return True
            End If
        End If
        ' Every other key follows the normal processing.
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function


End Class
