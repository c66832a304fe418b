''' <summary>
''' Maps source column names to DblFieldId values. Explicit associations come first: they are read
''' from an XML file whose root holds elements with id and field attributes, and are looked up by
''' name ignoring case. Otherwise the name is tried against a fixed list of anchored,
''' case-insensitive patterns, in list order. AssociateFields adds or replaces explicit entries, and
''' Save writes only those entries back to the same file.
''' </summary>
Public Class DblFieldMapper
    Private Structure AssocRegex
        Public ReadOnly id As DblFieldId
        Public ReadOnly re As Text.RegularExpressions.Regex

        Public Sub New(id As DblFieldId, re As Text.RegularExpressions.Regex)
            Me.id = id
            Me.re = re
        End Sub

        ''' <summary>
        ''' The whole alternation is wrapped in ^( )$ so every alternative must match the complete
        ''' name; without the group, ^ would bind only to the first alternative and $ only to the
        ''' last.
        ''' </summary>
        Public Sub New(id As DblFieldId, re As String)
            Me.id = id
            Me.re = New Text.RegularExpressions.Regex( _
                String.Format("^({0})$", re), _
                Text.RegularExpressions.RegexOptions.IgnoreCase _
            )
        End Sub
    End Structure

    Private Const DocElementName As String = "Associations"
    Private Const FieldElementName As String = "Field"

    ''' <summary>
    ''' Order matters because the first match wins: 'adr' or 'Adresse' alone fits the Adr1, Adr2 and
    ''' Adr3 patterns but resolves to Adr1, while 'Adresse 2' fails Adr1's pattern and lands on
    ''' Adr2.
    ''' </summary>
    Private Shared ReadOnly DefaultAssociations As New List(Of AssocRegex)

    Shared Sub New()
        With DefaultAssociations
            .Add(New AssocRegex(DblFieldId.Nom, "nom|nm_paroi"))
            .Add(New AssocRegex(DblFieldId.Prénom, "pr[eé]nom|lb_paroi_pre"))
            .Add(New AssocRegex(DblFieldId.Civilité, "civilit[ée]|titre|lb_titre"))
            .Add(New AssocRegex(DblFieldId.Email, "(adresse\s+)?(e|e-)?mail|email_paroi"))
            .Add(New AssocRegex(DblFieldId.CodePostal, "code\s+postal|c\.?p\.?|lb_paroi_cp"))
            .Add(New AssocRegex(DblFieldId.Ville, "ville|commune|lb_paroi_ville"))
            .Add(New AssocRegex(DblFieldId.Adr1, "adr(\.|esse)?(\s*1)?|lb_paroi_adr1"))
            .Add(New AssocRegex(DblFieldId.Adr2, "adr(\.|esse)?\s*2?|lb_paroi_adr2"))
            .Add(New AssocRegex(DblFieldId.Adr3, "adr(\.|esse)?\s*3?|lb_paroi_adr3"))
            .Add(New AssocRegex(DblFieldId.Décédé, "d[ée]c[ée]d[ée]|d\.?c\.?d\.?"))
            .Add(New AssocRegex(DblFieldId.Pays, "pays|lb_paroi_pays"))
            .Add(New AssocRegex(DblFieldId.Cedex, "cedex"))
        End With
    End Sub

    ''' <summary>
    ''' A missing file is not an error: the mapper starts with no explicit associations, and Save
    ''' later creates the file and its folder.
    ''' </summary>
    Friend Sub New(file As String)
        m_file = file
        If (IO.File.Exists(file)) Then
            [Load](file)
        End If
    End Sub

    Private Sub [Load](file As String)
        ' Keys are compared ignoring case, so a field attribute of 'nom' still resolves to Nom.
        Dim m As New Dictionary(Of String, DblFieldId)(StringComparer.CurrentCultureIgnoreCase)

        Dim xd As New Xml.XmlDocument
        xd.XmlResolver = Nothing
        ' Every name of the enum is taken, the other names of a field included (values repeat).
        For Each name As String In [Enum].GetNames(GetType(DblFieldId))
            m.Add(name, CType([Enum].Parse(GetType(DblFieldId), name), DblFieldId))
        Next
        xd.Load(file)

        ' Any child of the root is read, whatever its element name; entries with an empty id, an
        ' empty field or an unknown field are skipped, and a repeated id keeps its last value.
        For Each xe As Xml.XmlElement In xd.DocumentElement.SelectNodes("*")
            Dim name As String = xe.GetAttribute("id")
            Dim field As String = xe.GetAttribute("field")
            If (Not String.IsNullOrEmpty(name) AndAlso Not String.IsNullOrEmpty(field) AndAlso m.ContainsKey(field)) Then
                AssociateFields(name, m.Item(field))
            End If
        Next
    End Sub

    Public Sub Save()
        ' The folder is created only when the file is absent; the writer then overwrites any
        ' existing file.
        If (Not IO.File.Exists(m_file)) Then
            Dim dir As String = IO.Path.GetDirectoryName(m_file)
            If (Not IO.Directory.Exists(dir)) Then
                IO.Directory.CreateDirectory(dir)
            End If
        End If

        Dim writer As New Xml.XmlTextWriter(m_file, Text.Encoding.UTF8)
        writer.Formatting = Xml.Formatting.Indented
        writer.WriteStartDocument()
        writer.WriteStartElement(DocElementName)

        For Each name As String In m_fields.Keys
            writer.WriteStartElement(FieldElementName)
            writer.WriteAttributeString("id", name)
            writer.WriteAttributeString("field", m_fields.Item(name).ToString)
            writer.WriteEndElement()
        Next

        writer.WriteEndElement()
        writer.WriteEndDocument()
        writer.Close()
    End Sub

    Private m_file As String
    Private m_fields As New Dictionary(Of String, DblFieldId)(StringComparer.CurrentCultureIgnoreCase)

    Public Function GetAssociatedField(field As String) As DblFieldId
        Dim id As DblFieldId = DblFieldId.Undefined
        ' An explicit association beats the default patterns, even for a name such as 'nom' that a
        ' pattern would catch.
        If (m_fields.TryGetValue(field, id)) Then
            Return id
        End If

        For Each ar As AssocRegex In DefaultAssociations
            If (ar.re.Match(field).Success) Then
                Return ar.id
            End If
        Next

        Return DblFieldId.Undefined
    End Function

    ''' <summary>
    ''' Indexer assignment adds or replaces, so associating a name twice keeps the latest field.
    ''' </summary>
    Private Sub AssociateFields(field As String, id As DblFieldId)
        Me.m_fields(field) = id
    End Sub

    Public Sub AssociateFields(fields As Dictionary(Of String, DblFieldId))
        For Each field As String In fields.Keys
            AssociateFields(field, fields.Item(field))
        Next
    End Sub
End Class
