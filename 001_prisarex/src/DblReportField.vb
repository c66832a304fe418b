' Describes the columns of a report and builds them from a data file's fields. Each DblReportField
' pairs a column name with an optional DblField; entries without one report FieldId None and
' DataType Invalid. FusionnerVilleCedex changes both the rows of a DataView and the field list it
' is given, so it has to run after the data is loaded and before the list is used to lay out the
' report.
Imports trig
Imports trig.trig_lib

''' <summary>Champ de report</summary>
Public Class DblReportField
	#Region "Fonctions Shared"
	''' <summary>Retourne la liste des champs d'un projet</summary>
	Public Shared Function GetReportFieldsFromFile([file] As DblDatafile, ByVal s As DblFieldsSelection) As List(Of DblReportField)
		' Example: a file with two fields and s = Source Or Initial gives five entries: "id", then
		' each field's source column followed by its initial column.
		Dim r As New List(Of DblReportField), dr As DblReportField
		r.Add(New DblReportField("id"))
		For Each fld As DblField In [file].Champs
			' s is tested as bit flags; with neither flag set, only "id" is returned.
			If (s And DblFieldsSelection.Source) <> 0 Then
				dr = New DblReportField(fld.ColumnName, fld)
				dr.m_initvalue = False
				r.Add(dr)
			End If
			If (s And DblFieldsSelection.Initial) <> 0 Then
				dr = New DblReportField(fld.InitColumnName, fld)
				dr.m_initvalue = True
				r.Add(dr)
			End If
		Next fld
		Return r
	End Function

	Public Shared Sub FusionnerVilleCedex(ByVal dv As DataView, ByVal flst As List(Of DblReportField))
		Dim villeColumn As DataColumn, cedColumn As DataColumn, rv As DataRowView
		Dim ville As DblReportField = Nothing, cedex As DblReportField = Nothing
		For Each f As DblReportField In flst
			Select Case f.FieldId
				' If several fields share an id, the last one in the list wins.
				Case DblFieldId.Ville			: ville = f
				Case DblFieldId.CP_Cedex		: cedex = f
			End Select
		Next f
		If (ville Is Nothing) Then Exit Sub
		If (cedex Is Nothing) Then Exit Sub
		villeColumn = dv.Table.Columns(ville.ColumnName)
		cedColumn = dv.Table.Columns(cedex.ColumnName)
		' DataColumnCollection returns Nothing for an unknown name, so a missing column leaves
		' both the view and the list unchanged.
		If (villeColumn Is Nothing) Then Exit Sub
		If (cedColumn Is Nothing) Then Exit Sub
		For Each rv In dv
			' Example: a null city with cedex "CEDEX 05" takes "CEDEX 05"; "Lyon" with "CEDEX 07"
			' becomes "Lyon CEDEX 07"; a null cedex leaves the city as it is.
			If (rv.Row.IsNull(villeColumn)) Then
				rv.Row(villeColumn) = rv.Row(cedColumn)
			ElseIf (Not rv.Row.IsNull(cedColumn)) Then
				rv.Row(villeColumn) = NStr(rv.Row(villeColumn)) & " " & NStr(rv.Row(cedColumn))
			End If
		Next rv
		' Only the list entry is removed, so the report no longer shows a separate cedex column;
		' the column itself stays in the table.
		flst.Remove(cedex)
	End Sub

	#End Region

	''' <summary>Initialise une nouvelle instance</summary>
	Public Sub New(ByVal columnName As String, ByVal fld As DblField, ByVal text As String)
		m_columnName = columnName
		m_fld = fld
		m_text = text
	End Sub

	''' <summary>Initialise une nouvelle instance</summary>
	Public Sub New(ByVal columnName As String, ByVal fld As DblField)
		m_columnName = columnName
		m_fld = fld
		If Not m_fld Is Nothing Then
			m_text = fld.Text
		Else
			m_text = m_columnName
		End If
	End Sub

	''' <summary>Initialise une nouvelle instance (avec un nom de colonne donné)</summary>
	Public Sub New(ByVal columnName As String)
		Me.New(columnName, Nothing)
	End Sub

	' propriétés
	Private m_columnName As String
	Private m_fld As DblField
	Private m_text As String
	''' <summary>
	''' Only GetReportFieldsFromFile sets this; the constructors leave it False.
	''' </summary>
	Private m_initvalue As Boolean

	''' <summary>nom de la colonne source</summary>
	Public ReadOnly Property ColumnName As String
		Get
			Return m_columnName
		End Get
	End Property

	''' <summary>Champ associé</summary>
	Public ReadOnly Property Field As DblField
		Get
			Return m_fld
		End Get
	End Property

	''' <summary>type du champ</summary>
	Public ReadOnly Property FieldId As DblFieldId
		Get
			' A column created without a DblField, such as "id", falls here.
			If (m_fld Is Nothing) Then Return DblFieldId.None
			Return m_fld.FieldId
		End Get
	End Property

	''' <summary>type de données</summary>
	Public ReadOnly Property DataType As DblFieldDatatype
		Get
			If (m_fld Is Nothing) Then Return DblFieldDatatype.Invalid
			Return m_fld.Type
		End Get
	End Property

	''' <summary>Titre du champ</summary>
	Public ReadOnly Property Text As String
		Get
			Return m_text
		End Get
	End Property

	' Indique si la colonne associée contient la valeur initiale
	Public ReadOnly Property InitValueColumn As Boolean
		Get
			Return m_initvalue
		End Get
	End Property

End Class
