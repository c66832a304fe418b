''' <summary>
''' Presents deduplication filter choices as two families of radio buttons, each with its own
''' sub-options, and exposes the selection as a DblDedupRecFilter, plus a DblDedupSortOrder and a
''' score threshold taken from a track bar. The filter setter and HandleOptionCheckedChanged share
''' the m_schanging counter. While it is nonzero, cascaded CheckedChanged events only refresh which
''' panels are enabled and raise nothing. DblValueChanged is raised after a programmatic set, after
''' an outermost user click, and on score changes.
''' </summary>
Public Class DblDedupRecFilterCtl
    Public Event DblValueChanged(ByVal sender As Object, ByVal e As EventArgs)
    Private m_cc As Boolean
    Private m_sortv As Boolean = False
    Private m_scoreflt As Boolean = True
    ''' <summary>
    ''' Zero when no change is in progress. The DblValue setter sets it to 1 directly instead of
    ''' incrementing it, and the handler adds and removes its own level around that.
    ''' </summary>
    Private m_schanging As Integer = 0
    Public Sub New()

        ' Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub
    <System.ComponentModel.Browsable(False), _
      System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Property DblValue() As DblDedupRecFilter
        Get
            ' If neither family option is checked, no branch returns and the getter yields the
            ' default value of DblDedupRecFilter.
            If optGrp.Checked Then
                If optTrouvés.Checked Then
                    Return DblDedupRecFilter.Trouvés
                ElseIf optPointés.Checked Then
                    Return DblDedupRecFilter.Pointés
                Else
                    ' Tout is returned whenever neither Trouvés nor Pointés is checked, including
                    ' when no sub-option is checked at all.
                    Return DblDedupRecFilter.Tout
                End If
            ElseIf optLignes.Checked Then
                If optLDdbl.Checked Then
                    Return DblDedupRecFilter.FichierDdbl
                Else
                    Return DblDedupRecFilter.FichierDoublons
                End If
            End If
        End Get
        Set(ByVal Value As DblDedupRecFilter)
            ' With the counter at 1, every CheckedChanged triggered below is treated as nested.
            ' The single event is then raised in Finally, even if an assignment throws.
            m_schanging = 1
            Try
                If Value = DblDedupRecFilter.FichierDdbl OrElse _
                    Value = DblDedupRecFilter.FichierDoublons Then
                    ' Sub-options are assigned before the family option, so the handler run by
                    ' optLignes already sees the final sub-choice.
                    optLDdbl.Checked = Value = DblDedupRecFilter.FichierDdbl
                    optLDoublons.Checked = Value = DblDedupRecFilter.FichierDoublons
                    optLignes.Checked = True
                Else
                    If Value = DblDedupRecFilter.Tout Then
                        optToutes.Checked = True
                    ElseIf Value = DblDedupRecFilter.Pointés Then
                        optPointés.Checked = True
                    Else
                        optTrouvés.Checked = True
                    End If
                    optGrp.Checked = True
                End If
            Finally
                m_schanging = 0
                RaiseEvent DblValueChanged(Me, EventArgs.Empty)
            End Try
        End Set
    End Property
    <System.ComponentModel.Browsable(False), _
      System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Property DblSortOrder() As DblDedupSortOrder
        Get
            If optSortMaxScore.Checked Then
                Return DblDedupSortOrder.MaxScore
            ElseIf optSortMatches.Checked Then
                Return DblDedupSortOrder.Matches
            Else
                Return DblDedupSortOrder.Name
            End If
        End Get
        Set(ByVal value As DblDedupSortOrder)
            ' Each button takes its comparison result. A value matching none of the three unchecks
            ' them all, and the getter then reports Name. Sort changes raise no event.
            optSortMaxScore.Checked = value = DblDedupSortOrder.MaxScore
            optSortMatches.Checked = value = DblDedupSortOrder.Matches
            optSortName.Checked = value = DblDedupSortOrder.Name
        End Set
    End Property
    <System.ComponentModel.Browsable(False), _
      System.ComponentModel.DesignerSerializationVisibility( _
        System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Property DblScoreFilter() As Integer
        Get
            Return tbScoreFlt.Value
        End Get
        Set(ByVal value As Integer)
            ' Clamped to the track bar's range, e.g. Minimum 0, Maximum 100 and a value of 150
            ' stores 100, because TrackBar rejects out-of-range values.
            If value < tbScoreFlt.Minimum Then value = tbScoreFlt.Minimum
            If value > tbScoreFlt.Maximum Then value = tbScoreFlt.Maximum
            tbScoreFlt.Value = value
        End Set
    End Property
    <System.ComponentModel.Category("Prisarex"), _
      System.ComponentModel.DefaultValue(False)> _
    Public Property DblSortOrderVisible() As Boolean
        Get
            Return m_sortv
        End Get
        Set(ByVal value As Boolean)
            m_sortv = value
            ' The getter returns the stored flag rather than pGrpSort.Visible, which reads False
            ' whenever a parent is hidden.
            pGrpSort.Visible = value
        End Set
    End Property
    <System.ComponentModel.Category("Prisarex"), _
      System.ComponentModel.DefaultValue(True)> _
    Public Property DblScoreFilterVisible() As Boolean
        Get
            Return m_scoreflt
        End Get
        Set(ByVal value As Boolean)
            m_scoreflt = value
            pScoreFlt.Visible = m_scoreflt
        End Set
    End Property
    <System.ComponentModel.Category("Prisarex"), _
      System.ComponentModel.DefaultValue(True)> _
    Public Property DblEnableGroups() As Boolean
        Get
            Return optGrp.Enabled
        End Get
        Set(ByVal value As Boolean)
            optGrp.Enabled = value
            pGrp.Enabled = value
            pGrpSort.Enabled = value
            ' Leaving a group filter selected while its controls are disabled would strand it, so
            ' line mode is forced. This runs the handler and raises DblValueChanged.
            If Not value Then
                optLignes.Checked = True
            End If
        End Set
    End Property
    Private Sub HandleOptionCheckedChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles optToutes.CheckedChanged, optTrouvés.CheckedChanged, _
        optPointés.CheckedChanged, optLignes.CheckedChanged, _
        optGrp.CheckedChanged, optLDoublons.CheckedChanged, _
        optLDdbl.CheckedChanged
        Try
            ' c is true only for the outermost call. The increment makes CheckedChanged events
            ' caused by the defaults below see a nonzero counter.
            Dim c As Boolean = (m_schanging = 0)
            m_schanging += 1
            pGrp.Enabled = optGrp.Checked
            pLignes.Enabled = optLignes.Checked
            Dim bv As Boolean
            ' Sort options only apply to group filters, so both line filters disable them.
            Select Case Me.DblValue
                Case DblDedupRecFilter.FichierDoublons, DblDedupRecFilter.FichierDdbl
                    bv = False
                Case Else
                    bv = True
            End Select
            lbsort.Enabled = bv
            optSortName.Enabled = bv
            optSortMaxScore.Enabled = bv
            optSortMatches.Enabled = bv
            ' The score threshold only matters for Trouvés or Pointés in group mode.
            pScoreFlt.Enabled = optGrp.Checked AndAlso (optTrouvés.Checked OrElse optPointés.Checked)
            If c Then
                ' A family option checked with no sub-option gets a default: Trouvés for groups,
                ' LDdbl for lines.
                If optGrp.Checked AndAlso _
                    Not optPointés.Checked AndAlso _
                    Not optTrouvés.Checked AndAlso _
                    Not optToutes.Checked Then
                    optTrouvés.Checked = True
                ElseIf optLignes.Checked AndAlso Not optLDdbl.Checked AndAlso _
                        Not optLDoublons.Checked Then
                    optLDdbl.Checked = True
                End If
                ' Switching families unchecks one button and checks another, and each of those
                ' top-level events reaches this point.
                RaiseEvent DblValueChanged(Me, EventArgs.Empty)
            End If
        Finally
            ' Runs in Finally so the counter returns to its prior level even if an assignment
            ' above throws.
            m_schanging -= 1
        End Try
    End Sub
    Private Sub tbScoreFlt_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tbScoreFlt.ValueChanged
        ' Score moves raise the event only while the score panel is marked visible, even if that
        ' panel is currently disabled.
        If m_scoreflt Then RaiseEvent DblValueChanged(Me, EventArgs.Empty)
    End Sub
End Class
