Imports trig

''' <summary>structure représentant un jeu de données pour un report</summary>
Public Class DblReportData : Implements IEnumerable(Of ITDataRecord), IEnumerator(Of ITDataRecord)

	''' <summary>Initialise une nouvelle instance (sur la base d'une table)</summary>
	''' <param name="file">fichier sous-jacent</param>
	''' <param name="fields">champs qui seront inclus dans le jeu de données</param>
	Public Sub New(ByVal [file] As DblDatafile, ByVal fields As List(Of DblReportField), ByVal includeOrderField As Boolean, ByVal maxrc As Integer, ByVal data As DataView)
		Init([file], fields, includeOrderField, maxrc)
		m_dvw = data
		' The count is taken once here. Rows added to the view later are not enumerated.
		m_rcnt = m_dvw.Count
	End Sub

	''' <summary>Initialise une nouvelle instance (sur la base d'une table)</summary>
	''' <param name="file">fichier sous-jacent</param>
	''' <param name="fields">champs qui seront inclus dans le jeu de données</param>
	Public Sub New(ByVal [file] As DblDatafile, ByVal fields As List(Of DblReportField), ByVal includeOrderField As Boolean, ByVal data As DataView)
		' A zero maximum is stored as is; this class never applies MaxRecords itself.
		Me.New([file], fields, includeOrderField, 0, data)
	End Sub

	''' <summary>Initialise une nouvelle instance (sur la base d'un enregistrement)</summary>
	''' <param name="file">fichier sous-jacent</param>
	''' <param name="fields">champs qui seront inclus dans le jeu de données</param>
	Public Sub New(ByVal [file] As DblDatafile, ByVal fields As List(Of DblReportField), ByVal includeOrderField As Boolean, ByVal maxrc As Integer, ByVal selectcmd As String)
		Init([file], fields, includeOrderField, maxrc)
		m_selectcmd = selectcmd
	End Sub

	''' <summary>Initialise les paramètres communs</summary>
	Private Sub Init(ByVal [file] As DblDatafile, ByVal fields As List(Of DblReportField), ByVal includeOrderField As Boolean, ByVal maxrc As Integer)
		m_file = [file]
		' The list is copied, so later edits to the caller's list leave Fields unchanged.
		m_fields = New List(Of DblReportField)(fields).AsReadOnly
		m_ord = includeOrderField
		m_maxrc = maxrc
	End Sub

	' propriétés
	Private m_file As DblDatafile
	Private m_fields As ObjectModel.ReadOnlyCollection(Of DblReportField)
	Private m_ord As Boolean
	Private m_maxrc As Integer
	Private m_dvw As DataView
	Private m_rcnt As Integer
	Private m_selectcmd As String
	''' <summary>
	''' -1 means before the first row.
	''' </summary>
	Private m_ep As Integer = -1
	Private m_rd As TDataReader, m_crec As TDataRecord

	''' <summary>Le fichier source de données</summary>
	Public ReadOnly Property File As DblDatafile
		Get
			Return m_file
		End Get
	End Property

	''' <summary>Projet</summary>
	Public ReadOnly Property Projet As DblProjet
		Get
			If (m_file Is Nothing) Then Return Nothing
			Return m_file.Projet
		End Get
	End Property

	''' <summary>Liste des champs inclus dans le jeu de données</summary>
	Public ReadOnly Property Fields As ObjectModel.ReadOnlyCollection(Of DblReportField)
		Get
			Return m_fields
		End Get
	End Property

	''' <summary>indique si on inclus un champ d'ordre (id)</summary>
	Public ReadOnly Property IncludeOrderField As Boolean
		Get
			Return m_ord
		End Get
	End Property

	''' <summary>retourne le nombre maximum d'enregistrements pour ce data report</summary>
	Public ReadOnly Property MaxRecords As Integer
		Get
			Return m_maxrc
		End Get
	End Property

	''' <summary>Parcours</summary>
	Private ReadOnly Property Current As ITDataRecord Implements IEnumerator(Of ITDataRecord).Current
		Get
			If (Not m_dvw Is Nothing) Then
				' Outside the row range, Current is Nothing.
				If (m_ep < 0 OrElse m_ep >= m_rcnt) Then Return Nothing
				' Rows in the view must be TDataRow, or the cast throws.
				Return DirectCast(m_dvw(m_ep).Row, TDataRow)
			End If
			Return m_crec
		End Get
	End Property

	Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
		Get
			Return [Current]
		End Get
	End Property

	Private Function MoveNext() As Boolean Implements IEnumerator.MoveNext
		If (Not m_dvw Is Nothing) Then
			' For an empty view m_rcnt is 0 and m_ep is -1, so this returns False at once. After a
			' full pass m_ep stays at the last row until Reset, which GetEnumerator calls.
			If (m_ep = (m_rcnt - 1)) Then Return False
			m_ep += 1
			Return True
		End If
		' The query runs lazily on the first MoveNext, on the file's connection.
		If (m_rd Is Nothing) Then m_rd = m_file.Cn.ExecuteReader(m_selectcmd)
		m_crec = m_rd.ReadSingleRecord(False, False)
		Return Not m_crec Is Nothing
	End Function

	Private Sub Reset() Implements IEnumerator.Reset
		m_ep = -1
		' Dropping the reader makes the next MoveNext run the query again.
		If (Not m_rd Is Nothing) Then m_rd.Dispose() : m_rd = Nothing
	End Sub

	Private Sub Dispose() Implements IDisposable.Dispose
		If (Not m_rd Is Nothing) Then m_rd.Dispose() : m_rd = Nothing
	End Sub

	''' <summary>
	''' The object is its own enumerator, so all enumerations share one position and reader.
	''' </summary>
	Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ITDataRecord) Implements System.Collections.Generic.IEnumerable(Of ITDataRecord).GetEnumerator
		Reset()
		Return Me
	End Function

	Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Reset()
		Return Me
	End Function

End Class
