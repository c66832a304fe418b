' Represents one PrisaRex copy project backed by a database opened through DblDb. It holds the
' connection, the settings table, the project parameters and the data files registered in the
' dbl_files table, each file's rows living in a table named dbl_f{id}. The file list is a
' read-only snapshot that is replaced whole on refresh, import or duplication. After such changes,
' each file's dedup reference is looked up again by id. Events tell listeners whether the whole
' project, its name or a single file changed. The city reference is built on first request and
' cached.
Imports trig
Imports trig.sql

''' <summary>
''' Projet de copie PrisaRex
''' </summary>
''' <remarks></remarks>
Public Class DblProjet
	Implements IDisposable
	'
	Private m_ctrl As DblController
	Private m_db As DblDb
	Private m_cn As TDbConnection
	Private m_path As String
	Private m_nom As String
	Private m_excl As Boolean

	Private m_param As DblProjetParam
	Private m_settings As DblSettings ' Paramètres du projet (table-settings dans la BD)

	' Liste des fichiers fichiers
	Private m_files As IList(Of DblDatafile)
	Private m_cfile As DblDatafile

	' Chargé à la demande...
	Private m_villesref As DblVilleRef

	Private disposedValue As Boolean = False

	Public Event DblProjectChanged(ByVal sender As Object, ByVal e As EventArgs)
	Public Event DblNameChanged(ByVal sender As Object, ByVal e As EventArgs)
	Public Event DblFileChanged(ByVal sender As Object, ByVal e As DblDatafileEventArgs)

	''' <summary>
	''' Creates the project over a freshly opened database. If the constructor throws, the database
	''' is disposed; otherwise the returned project keeps it.
	''' </summary>
	Friend Shared Function Open(ctrl As DblController, ci As DblDbConnectInfo) As DblProjet

		Dim db As DblDb = DblDb.Open(ci)
		Dim success As Boolean
		Try
			success = False
			Dim prj As New DblProjet(ctrl, db, ci.File, ci.ExclusiveMode)
			success = True
			Return prj
		Finally
			If Not success Then db.Dispose()
		End Try

	End Function

	Private Sub New(ByVal ctrl As DblController, db As DblDb, ByVal path As String, excl As Boolean)
		'
		m_ctrl = ctrl
		m_db = db
		m_cn = db.Connection
		m_path = path
		m_settings = New DblSettings(m_cn, 0)
		m_param = New DblProjetParam(Me)
		'
		m_nom = IO.Path.GetFileNameWithoutExtension(path)
		' A stored "prj.name" setting overrides the name derived from the file name.
		m_nom = m_settings.GetString("prj.name", m_nom)
		m_excl = excl
		'
		Me.ActualiserListeFichiers()
		'
	End Sub

	''' <summary>
	''' Closes the connection through Fermer on the first explicit dispose only. Later calls, or
	''' calls with disposing False, just mark the instance disposed.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)

		If Not disposedValue Then
			If disposing Then
				Fermer()
			End If
		End If
		disposedValue = True

	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose

		Dispose(True)
		GC.SuppressFinalize(Me)

	End Sub

	Public ReadOnly Property Ctrl As DblController
		Get
			Return m_ctrl
		End Get
	End Property

	Public ReadOnly Property Db As DblDb
		Get
			Return m_db
		End Get
	End Property

	Public ReadOnly Property Cn As TDbConnection
		Get
			Return m_cn
		End Get
	End Property

	Public ReadOnly Property Settings As DblSettings
		Get
			Return m_settings
		End Get
	End Property

	Public ReadOnly Property Param As DblProjetParam
		Get
			Return m_param
		End Get
	End Property

	Public ReadOnly Property Fichiers As IList(Of DblDatafile)
		Get
			Return m_files
		End Get
	End Property

	''' <summary>
	''' Linear search by id; returns Nothing when absent. ActualiserRéférenceDdp resolves dedup
	''' references through this indexer.
	''' </summary>
	Default Public ReadOnly Property Fichier(ByVal id As Integer) As DblDatafile
		Get
			For Each d As DblDatafile In m_files
				If d.Id = id Then Return d
			Next
			Return Nothing
		End Get
	End Property

	Default Public ReadOnly Property Fichier(ByVal nom As String) As DblDatafile
		Get
			For Each d As DblDatafile In m_files
				' Case-insensitive comparison; with duplicate names the first listed file wins.
				If String.Compare(d.Nom, nom, True) = 0 Then Return d
			Next
			Return Nothing
		End Get
	End Property

	Public Property FichierCourant As DblDatafile
		Get
			Return m_cfile
		End Get
		Set(ByVal value As DblDatafile)
			' Only a file from the current list, or Nothing, may become current.
			If value IsNot Nothing AndAlso Not m_files.Contains(value) Then Throw New ArgumentException()
			m_cfile = value
		End Set
	End Property

	Public ReadOnly Property Nom As String
		Get
			Return m_nom
		End Get
	End Property

	Public ReadOnly Property Path As String
		Get
			Return m_path
		End Get
	End Property

	Public ReadOnly Property Répertoire As String
		Get
			Return IO.Path.GetDirectoryName(m_path)
		End Get
	End Property

	Public ReadOnly Property ExclusiveMode As Boolean
		Get
			Return m_excl
		End Get
	End Property

	Public ReadOnly Property FieldMapper As DblFieldMapper
		Get
			Return m_ctrl.FieldMapper
		End Get
	End Property

	Private ReadOnly Property CurrentUser50 As String
		Get
			Dim u As String = m_ctrl.CurrentUser
			' Truncated to 50 characters to match the width given to created_by in
			' ImporterFichier.
			If u.Length > 50 Then u = u.Substring(0, 50)
			Return u
		End Get
	End Property

#Region "Gestion des ""fichiers"" DBL"

	Friend Sub ActualiserListeFichiers()
		'
		Dim l As List(Of DblDatafile) = DblDatafile.LireListeFichiers(Me)
		' The list is wrapped read-only and replaced as a whole, never changed in place.
		m_files = l.AsReadOnly()
		For Each d As DblDatafile In m_files
			Me.ActualiserRéférenceDdp(d)
		Next
		' The current file is kept if it is still listed; otherwise the first file is used, or
		' Nothing when the list is empty.
		If l.Count = 0 Then
			m_cfile = Nothing
		ElseIf m_cfile Is Nothing OrElse l.IndexOf(m_cfile) < 0 Then
			m_cfile = l(0)
		End If
		'
	End Sub

	Protected Overridable Sub OnDblProjectChanged(e As EventArgs)
		RaiseEvent DblProjectChanged(Me, e)
	End Sub

	Protected Overridable Sub OnDblFileChanged(e As DblDatafileEventArgs)
		RaiseEvent DblFileChanged(Me, e)
	End Sub

	Private Sub AjouterNouveauFichier(df As DblDatafile)
		'
		Dim l As New List(Of DblDatafile)
		If m_files.Contains(df) Then Return ' deja dans la liste !
		Me.ActualiserRéférenceDdp(df)
		l.AddRange(m_files)
		l.Add(df)
		' Keeps the list in the order defined by DblDatafile's own comparison.
		l.Sort()
		m_files = l.AsReadOnly()
		OnDblProjectChanged(EventArgs.Empty)
		'
	End Sub

	Private Sub ActualiserRéférenceDdp(df As DblDatafile)
		'
		Dim rid As Integer = df.DdpIdRéférence
		' An id that is not in the list also resolves to Nothing through the indexer.
		If rid = 0 Then ' pas de fichier de référence supprime du reglage dedup.
			df.DdpDéfinirFichierRéférence(Nothing)
		Else
			df.DdpDéfinirFichierRéférence(Me(rid))
		End If
		'
	End Sub

	''' <summary>
	''' updatePrj re-resolves the file's dedup reference and raises the project-wide event;
	''' otherwise only the single-file event is raised.
	''' </summary>
	Friend Sub NotifierModificationFichier(f As DblDatafile, updatePrj As Boolean)
		'
		If updatePrj Then
			Me.ActualiserRéférenceDdp(f)
			OnDblProjectChanged(EventArgs.Empty)
		Else
			OnDblFileChanged(New DblDatafileEventArgs(f))
		End If
		'
	End Sub

	''' <summary>
	''' Removes the data table, the file's rows in dbl and its dbl_files entry. It then marks the
	''' object deleted and resets the dedup of files that used it as reference. With file Nothing it
	''' only cleans the database, as the failure paths of import and duplication need.
	''' </summary>
	Private Sub SupprimerFichier(id As Integer, file As DblDatafile)
		Dim sql As String
		If file IsNot Nothing Then
			' On vérifie s'il faut remettre à jour la liste des fichiers
			' en fonction des paramètres d'import / export...
		End If
		Dim ts As String = String.Format("dbl_f{0}", id)
		m_db.DropTables(ts, True)
		sql = "delete from {0} where file_id={1}"
		m_cn.ExecuteNonQuery(String.Format(sql, "dbl", id))
		sql = "delete from {0} where id={1}"
		m_cn.ExecuteNonQuery(String.Format(sql, "dbl_files", id))
		If file IsNot Nothing Then
			file.SetDeleted(True)
		End If
		' m_files still holds the deleted file at this point; the public overload refreshes the
		' list afterwards.
		For Each d As DblDatafile In m_files
			If d.Id <> id AndAlso d.DdpIdRéférence = id Then
				d.DedupRéinitialiser(False)
			End If
		Next
	End Sub

	Public Sub SupprimerFichier(ByVal file As DblDatafile)

		Me.SupprimerFichier(file.Id, file)
		Me.ActualiserListeFichiers()
		Me.OnDblProjectChanged(EventArgs.Empty)

	End Sub

	Public Function ImporterFichier(p As DblDatafileLoaderParameters, wh As DblWorkerHelper) As DblDatafile
		'
		Dim r As DblDatafile = Nothing
		Dim d As Integer, l As Integer
		Dim c As SqlUpdateCommand
		Dim n As String, t As String
		Dim f As List(Of DblField)
		Dim s As List(Of DblFieldInfo)
		Dim fl As DblDatafileLoader

		' Both the source file and a non-empty field structure are required before anything is
		' written.
		If Not IO.File.Exists(p.file) Then
			Throw New ArgumentException("file")
		End If
		If p.struct Is Nothing OrElse p.struct.Count = 0 Then
			Throw New ArgumentException("struct")
		End If
		' The structure is copied into a new list and that copy is put back into p, so the loader
		' and CreateStructure work on the same list.
		s = New List(Of DblFieldInfo)(p.struct)
		p.struct = s

		' Déterminer le nom...
		n = p.name
		If String.IsNullOrEmpty(n) Then
			n = IO.Path.GetFileNameWithoutExtension(p.file)
		End If
		' For example, a 120-character name keeps its first 100 characters, minus any trailing
		' spaces or hyphens.
		If n.Length > 100 Then
			' S'assurer de ne pas se retrouver avec des espaces ou des traits d'union en fin de nom.
			n = n.Substring(0, 100).TrimEnd(" "c, "-"c)
		End If
		'
		d = 0
		Try

			' Créer l'entrée dans la table de contrôle
			c = New SqlUpdateCommand()
			c.Target = "dbl_files"
			c("created_on") = DateTime.Now
			c.SetString("created_by", Me.CurrentUser50, 50)
			c.SetString("f_name", n, 100)
			c.SetString("f_source", p.file, 255)
			' "?" is a placeholder until the data table name is known from the new id.
			c("f_table") = "?"
			m_cn.ExecuteInsertCommand(c)
			' The id of the row just inserted; once it is non-zero, the Finally block can undo the
			' import.
			d = m_cn.ExecuteScalarInteger("select @@IDENTITY")
			' - Déterminer les noms d'objets sql.
			t = String.Format("dbl_f{0}", d)
			'
			fl = New DblDatafileLoader(Me, wh)
			' l is the number of records loaded; it is stored in f_records.
			l = fl.ImportFile(p, t)

			' Mise à jour des infos de la table de contrôle.
			f = DblField.CreateStructure(s)
			c.Clear()
			c.Target = "dbl_files"
			c.Where = String.Format("id = {0}", d)
			c("f_table") = t
			c("f_struct") = DblField.ToXmlDocument(f).OuterXml
			c("f_records") = l
			m_cn.ExecuteUpdateCommand(c)

			' Retourner la description du nouveau fichier.
			r = DblDatafile.LireFichier(Me, d)
			Me.AjouterNouveauFichier(r)

			' Enregistrer les associations s'il y a lieu...
			fl.EnregistrerAssociations(f)

		Finally
			' Any failure before r is set removes the dbl_files row and the data table. A failure
			' in EnregistrerAssociations, after r is set, leaves the imported file in place.
			If r Is Nothing AndAlso d <> 0 Then
				Me.SupprimerFichier(d, Nothing) ' En cas d'erreur lors du chargement
			End If
		End Try

		Return r

	End Function

	''' <summary>
	''' Copies the dbl_files row inside a transaction, then copies the data table with select into
	''' and adds its primary key outside it. Leaving nom empty reuses the source name.
	''' </summary>
	Friend Function DupliquerFichier(df As DblDatafile, nom As String) As DblDatafile

		Dim sql As String
		Dim n As Integer, t As String, ok As Boolean

		If String.IsNullOrEmpty(nom) Then nom = df.Nom
		Dim sf As SqlFormatter = m_cn.SqlFormatter
		Dim tx As TDbTransaction = m_cn.BeginTransaction
		Try
			sql = "insert into {0} (created_on, f_name, f_source, f_table, f_records, f_struct)" & _
					" select {1}, {2}, f_source, '?', f_records, f_struct from {0} where id={3}"
			sql = String.Format(sql, "dbl_files", sf.SqlDate(Now, SqlFormatter.DateFormat.DateTime), sf.SqlStr(nom), sf.SqlNum(df.Id))
			tx.ExecuteNonQuery(sql)
			n = m_cn.ExecuteScalarInteger("select @@IDENTITY")
			t = String.Format("dbl_f{0}", n)
			sql = "update {0} set f_table={1} where id={2}"
			sql = String.Format(sql, "dbl_files", sf.SqlStr(t), sf.SqlNum(n))
			tx.ExecuteNonQuery(sql)
			tx.Commit()
			' Clearing tx marks the commit as done so the Finally block does not roll back.
			tx = Nothing

			' select into copies the rows but not the constraints, hence the primary key added
			' next.
			sql = "select * into {0} from {1}"
			sql = String.Format(sql, t, df.Table)
			m_cn.ExecuteNonQuery(sql)
			sql = "alter table {0} add constraint {0}_pk primary key (id)"
			sql = String.Format(sql, t)
			m_cn.ExecuteNonQuery(sql)
			df = DblDatafile.LireFichier(Me, n)
			ok = True
			Me.AjouterNouveauFichier(df)
		Finally
			If tx IsNot Nothing Then
				tx.Rollback()
				tx = Nothing
			End If
			' If the new row exists but the table copy or reading fails, the partial file is
			' deleted.
			If Not ok AndAlso n <> 0 Then Me.SupprimerFichier(n, Nothing)
		End Try

		Return df

	End Function

#End Region

	Private Sub Fermer()

		If m_cn IsNot Nothing Then
			m_cn.Close()
			m_cn = Nothing
		End If

	End Sub

	' Utilisé par NormalizedStringTypeConverter...
	Public Sub DropTable(nm As String)

		m_db.DropTables(nm, False)

	End Sub

	Public Function VerifierTableExiste(nm As String) As Boolean

		Dim dt As DataTable = m_cn.GetSchema("Tables")
		Dim dr As DataRow
		For Each dr In dt.Rows
			' Column 2 of the ADO.NET "Tables" schema is TABLE_NAME; the comparison is exact and
			' case-sensitive.
			If dr(2).ToString() = nm Then Return True
		Next
		Return False

	End Function

	Public Sub Renommer(nom As String)

		If String.IsNullOrEmpty(nom) Then Throw New ArgumentNullException()
		m_settings.Set("prj.name", nom)
		m_settings.Save(True)
		m_nom = nom
		RaiseEvent DblNameChanged(Me, EventArgs.Empty)

	End Sub

	Public Function LireRéférentielVilles(actualiser As Boolean) As DblVilleRef

		' The reference is built on first call; actualiser only refreshes an instance that already
		' exists.
		If m_villesref Is Nothing Then
			m_villesref = New DblVilleRef(Me)
		ElseIf actualiser Then
			m_villesref.Actualiser()
		End If
		Return m_villesref

	End Function

	Public Function LireRéférentielVilles() As DblVilleRef

		Return Me.LireRéférentielVilles(False)

	End Function

	' Appelé par DblVilleRef...
	Friend Sub NotifierUpdateRéférentielVilles(ver As Integer)

		' Stores the new version, then drops the cached reference so the next read builds a new
		' one.
		Settings.Set("dbl_ref_communes_insee.version", ver)
		Settings.Save(True)
		m_villesref = Nothing

	End Sub

End Class
