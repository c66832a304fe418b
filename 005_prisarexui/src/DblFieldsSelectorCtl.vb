''' <summary>
''' Shows a data file's identified fields as check boxes in three labelled groups: name-related,
''' address and city. DblInitialiser disposes every existing child control, then asks the file for
''' each group's fields and skips a group that has none. Otherwise it stacks a label and one
''' checked, top-docked box per field in order, each tagged with its field id and indented by
''' DblIndentWidth under a non-empty label. DblSelectedFields works only on boxes built this way.
''' Reading it returns the checked ids in display order, and setting it checks the listed ids, or
''' every box for Nothing or an empty array.
''' </summary>
Public Class DblFieldsSelectorCtl

    Private Const DefaultIndentWidth As Integer = 20

    ' Champs des trois groupes : nom (avec la civilité, le prénom et l'e-mail), adresse, commune
    Private Const FF_Nom As DblFieldId = DblFieldId.Nom
    Private Const FF_Prénom As DblFieldId = DblFieldId.Prénom
    Private Const FF_Civilité As DblFieldId = DblFieldId.Civilité
    Private Const FF_Email As DblFieldId = DblFieldId.Email
    Private Const FF_Adr1 As DblFieldId = DblFieldId.Adr1
    Private Const FF_Adr2 As DblFieldId = DblFieldId.Adr2
    Private Const FF_Adr3 As DblFieldId = DblFieldId.Adr3
    Private Const FF_Ville As DblFieldId = DblFieldId.Ville
    Private Const FF_Postal As DblFieldId = DblFieldId.CodePostal
    Private Const FF_Pays As DblFieldId = DblFieldId.Pays
    Private m_file As DblDatafile
    Private m_indentWidth As Integer = DefaultIndentWidth
    Private m_fchk As New List(Of CheckBox)

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Public Sub DblInitialiser(ByVal f As DblDatafile, ByVal fields As DblFieldId())
        m_file = f
        m_fchk.Clear()
        Dim old(Me.Controls.Count - 1) As Control
        Me.Controls.CopyTo(old, 0)
        Me.Controls.Clear()
        For Each c As Control In old
            c.Dispose()
        Next
        DblAddFields(My.Resources.FieldsGroupName, FF_Nom, FF_Prénom, FF_Civilité, FF_Email)
        DblAddFields(My.Resources.FieldsGroupAddr, FF_Adr1, FF_Adr2, FF_Adr3)
        DblAddFields(My.Resources.FieldsGroupCity, FF_Ville, FF_Postal, FF_Pays)
        If fields IsNot Nothing AndAlso fields.Length > 0 Then
            DblSelectedFields = fields
        End If
    End Sub

    Private Sub DblAddFields(ByVal text As String, ByVal ParamArray ids As DblFieldId())
        Dim cc As List(Of DblField) = m_file.ChampsIdentifiés(ids)
        If cc IsNot Nothing Then
            If cc.Count = 0 Then Exit Sub
            Dim p As Padding = Me.Padding
            p.Bottom = 0
            If Not String.IsNullOrEmpty(text) Then
                Dim lbl As New Label
                lbl.AutoSize = True
                lbl.Text = text
                lbl.Dock = DockStyle.Top
                lbl.Padding = p
                Me.Controls.Add(lbl)
                lbl.BringToFront()
                p.Left += m_indentWidth
            End If
            For Each dte As DblField In cc
                Dim ck As New CheckBox
                ck.AutoSize = True
                ck.Text = dte.Text
                ck.Dock = DockStyle.Top
                ck.Tag = dte.FieldId
                ck.Padding = p
                ck.Checked = True
                Me.Controls.Add(ck)
                ck.BringToFront()
                m_fchk.Add(ck)
            Next
        End If
    End Sub

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property DblSelectedFields() As DblFieldId()
        Get
            Dim r As New List(Of DblFieldId)
            For Each ck As CheckBox In m_fchk
                If ck.Checked() Then r.Add(CType(CInt(ck.Tag), DblFieldId))
            Next
            Return r.ToArray
        End Get
        Set(ByVal value As DblFieldId())
            Dim e As Boolean = (value Is Nothing OrElse value.Length = 0)
            For Each ck As CheckBox In m_fchk
                ck.Checked = e OrElse Array.IndexOf(value, CType(CInt(ck.Tag), DblFieldId)) >= 0
            Next
        End Set
    End Property

    <System.ComponentModel.DefaultValue(DefaultIndentWidth)> _
    <System.ComponentModel.Category("Prisarex")> _
    Public Property DblIndentWidth() As Integer
        Get
            Return m_indentWidth
        End Get
        Set(ByVal value As Integer)
            m_indentWidth = value
        End Set
    End Property


End Class
