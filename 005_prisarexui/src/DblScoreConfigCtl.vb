' Provides the settings panel for a similarity comparison: two score thresholds on track bars, a
' performance index, and an optional chooser for named configurations. The two track-bar handlers
' keep the first score no higher than the second by moving the other bar whenever one crosses it.
' DblInitConfig must run before DblConfig means anything: it creates the comparer configuration
' once and shows the chooser only when more than one id exists. It records that choice in m_cfgi.
' Both initialisation and a new selection go through DblUpdateConfig.
Imports trig
Imports trig.trig_lib
Partial Public Class DblScoreConfigCtl
    ''' <summary>
    ''' True only while the configuration chooser is shown, meaning more than one id exists;
    ''' DblConfig returns Nothing whenever it is False.
    ''' </summary>
    Private m_cfgi As Boolean = False
    ''' <summary>
    ''' Created on the first DblInitConfig call and reused by later calls, so the controller passed
    ''' after that is ignored.
    ''' </summary>
    Private m_cfg As DblComparerConfig

    ''' <summary>
    ''' Récupère ou spécifie le premier score minimum de similarité
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <ComponentModel.Browsable(False)> _
    Public Property DblValue1() As Integer
        Get
            Return tb1.Value
        End Get
        Set(ByVal value As Integer)
            ' Assigning here raises tb1_ValueChanged, which can push tb2 up.
            tb1.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Récupère ou spécifie le 2ème score minimum de similarité
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <ComponentModel.Browsable(False)> _
    Public Property DblValue2() As Integer
        Get
            Return tb2.Value
        End Get
        Set(ByVal value As Integer)
            ' Assigning here raises tb2_ValueChanged, which can pull tb1 down.
            tb2.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Récupère ou spécifie l'indice minimum de perf
    ''' </summary>
    ''' <remarks></remarks>
    <ComponentModel.Browsable(False)> _
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property DblPerfIndex() As Integer
        Get
            Return perfidx.DblValue
        End Get
        Set(ByVal value As Integer)
            perfidx.DblValue = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns this stored flag rather than psdbl1.Visible, because a WinForms Visible
    ''' getter reads False while any parent is hidden.
    ''' </summary>
    Private m_sv1 As Boolean = True
    <ComponentModel.DefaultValue(True)> _
    <ComponentModel.Category("Prisarex")> _
    Public Property DblValue1Visible() As Boolean
        Get
            Return m_sv1
        End Get
        Set(ByVal value As Boolean)
            m_sv1 = value
            psdbl1.Visible = value
        End Set
    End Property

    <ComponentModel.Category("Prisarex")> _
    <ComponentModel.DefaultValue(True)> _
    Public Property DblAfficherParamExec() As Boolean
        Get
            Return pexec.Visible
        End Get
        Set(ByVal value As Boolean)
            pexec.Visible = value
        End Set
    End Property

    Public Sub DblInitConfig(ByVal ctrl As DblController, ByVal cfgid As String)
        If m_cfg Is Nothing Then
            m_cfg = New DblComparerConfig(ctrl)
        End If
        Dim lst = m_cfg.ConfigIds
        ' With zero or one id there is nothing to choose, so the chooser stays hidden and
        ' DblConfig returns Nothing.
        If lst.Count <= 1 Then
            pconfig.Visible = False
            m_cfgi = False
        Else
            cbconfig.DataSource = New BindingSource(lst, "")
            cbconfig.SelectedItem = cfgid
            pconfig.Visible = True
            m_cfgi = True
        End If
        ' Called directly because the hidden branch never changes the selection, so
        ' SelectedIndexChanged would not fire.
        DblUpdateConfig()
    End Sub

    Private Sub DblUpdateConfig()
        Dim code = NStr(cbconfig.SelectedValue)

        Dim cfg As DblComparerConfig.SecRecord
        ' An empty or null code skips the lookup and leaves cfg as Nothing.
        If Not String.IsNullOrEmpty(code) Then
            cfg = m_cfg.Configuration(code)
        Else
            cfg = Nothing
        End If
    End Sub



    Public ReadOnly Property DblConfig() As String
        Get
            ' Returns the chosen id only when a real choice was offered.
            If Not m_cfgi Then Return Nothing
            Return cbconfig.SelectedItem
        End Get
    End Property

    Private Sub tb1_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb1.ValueChanged
        Dim v1 As Integer = tb1.Value, v2 As Integer = tb2.Value
        ' Example: tb1 moves to 60 while tb2 is 50, so tb2 becomes Min(65, Maximum). The handler
        ' that fires in turn finds v2 >= v1 and does nothing, so the two handlers do not loop.
        If v1 > v2 Then
            ' Ajustement de la valeur 2
            v2 = Math.Min(v1 + 5, tb2.Maximum)
            tb2.Value = v2
        End If
    End Sub

    Private Sub tb2_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb2.ValueChanged
        Dim v1 As Integer = tb1.Value, v2 As Integer = tb2.Value
        ' Example: tb2 drops to 30 while tb1 is 40, so tb1 becomes Max(25, Minimum).
        If v2 < v1 Then
            ' Ajustement de la valeur 1
            v1 = Math.Max(v2 - 5, tb1.Minimum)
            tb1.Value = v1
        End If
    End Sub

    Private Sub cbconfig_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbconfig.SelectedIndexChanged
        DblUpdateConfig()
    End Sub
End Class
