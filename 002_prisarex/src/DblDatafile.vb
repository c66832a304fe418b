' Loads and updates one imported data file described by a row of the dbl_files table, and exposes
' that file's structure, its data table and its processing results. The shared readers build one
' object per row; the constructor parses the field structure, indexes the identified fields and
' builds a display format string from the name, first-name or e-mail column. The update methods
' first write to dbl_files or to the file's settings, then copy the same values into the cached
' row so that the getters match the database, and finally notify the owning project. Processing
' statistics are read from the settings under a per-command prefix, cached in memory and returned
' as clones.
Imports trig
Imports trig.sql

Public Class DblDatafile
  Implements IComparable(Of DblDatafile)

  ''' <summary>
  ''' Owning project; it supplies the connection and the Db, drops tables and receives every change
  ''' notification.
  ''' </summary>
  Private m_prj As DblProjet ' référence au projet
  ''' <summary>
  ''' Taken from the project once, in the constructor; every later query of this object goes through
  ''' this connection.
  ''' </summary>
  Private m_cn As TDbConnection ' connexion à la base au moment du chargement
  ''' <summary>
  ''' Cached dbl_files row; the update methods edit it after each database write so that the getters
  ''' stay current without a reload.
  ''' </summary>
  Private m_rec As TDataRecord ' objet record pour lire les infos du fichier
  ''' <summary>
  ''' Created lazily by Record and then reused.
  ''' </summary>
  Private m_recRead As TDataReadonlyRecord
  Private m_id As Integer ' id du fichier dans la base
  Private m_table As String ' Table name associé au fichier
  ''' <summary>
  ''' Read-only list, in structure order, parsed from the f_struct column.
  ''' </summary>
  Private m_struct As IList(Of DblField) ' structure du fichier
  ''' <summary>
  ''' Holds only the first field for each FieldId; a later field with the same id is ignored here
  ''' but still appears in m_struct.
  ''' </summary>
  Private m_idf As Dictionary(Of DblFieldId, DblField) ' dictionnaire des champs identifiés
  Private m_settings As DblSettings ' settings du fichier
  ''' <summary>
  ''' Changed only through SetDeleted; nothing in this class reads it except the Deleted getter.
  ''' </summary>
  Private m_deleted As Boolean ' indique si l'objet a été effacé ou non de la base
  Private m_nameFormatString As String ' string de formattage du nom du record
  ''' <summary>
  ''' Keyed by CommandId, ignoring case under the current culture; EnregistrerStatsTraitement
  ''' empties an entry so the next read goes back to the settings.
  ''' </summary>
  Private m_stats As New Dictionary(Of String, DblExecStats)(StringComparer.CurrentCultureIgnoreCase) ' statistiques de traitement

  '--------------------------------------------------------------------
  ' Constructeur d'objet
  '--------------------------------------------------------------------
  Public Shared Function LireListeFichiers(ByVal prj As DblProjet) As List(Of DblDatafile)
    ' Builds one object per dbl_files row, then sorts the list by ascending Id through CompareTo.
    Dim list As New List(Of DblDatafile)
    Dim sql As String = String.Format("select * from {0}", "dbl_files")
    Dim rec As TDataRecord
    For Each rec In prj.Cn.ExecuteRecordCollection(sql)
      list.Add(New DblDatafile(prj, rec))
    Next
    list.Sort()
    Return list
  End Function

  Public Shared Function LireFichier(ByVal prj As DblProjet, ByVal id As Integer) As DblDatafile
    Dim sql As String = String.Format("select * from {0} where id={1}", "dbl_files", id)
    ' Returns Nothing when no row has this id, so callers must test for it.
    Dim rec As TDataRecord = prj.Cn.ExecuteRecord(sql)
    If rec Is Nothing Then Return Nothing
    Return New DblDatafile(prj, rec)
  End Function

  '--------------------------------------------------------------------
  ' Constructeur d'objet
  '--------------------------------------------------------------------
  Private Sub New(ByVal prj As DblProjet, ByVal r As TDataRecord)
    m_prj = prj
    m_rec = r
    m_id = r.GetInteger("id")
    m_cn = prj.Cn
    m_table = r.GetString("f_table")
    m_struct = DblField.CreateStructure(r.GetString("f_struct")).AsReadOnly
    m_idf = New Dictionary(Of DblFieldId, DblField)
    For Each fld As DblField In m_struct
      ' Fields with an Undefined id are skipped, and when two fields share an id only the first is
      ' indexed, so the indexer returns the earliest one.
      If fld.FieldId <> DblFieldId.Undefined AndAlso Not m_idf.ContainsKey(fld.FieldId) Then m_idf.Add(fld.FieldId, fld)
    Next
    ' Settings are loaded for this file's id over the captured connection.
    m_settings = New DblSettings(m_cn, Id)

    ' ChampNom reads m_idf, so the format string can only be built after the dictionary is filled.
    Dim fldNom As DblField = ChampNom
    If fldNom IsNot Nothing Then
      m_nameFormatString = "{" & fldNom.ColumnName & "}"
      Dim fldPre As DblField = Me(DblFieldId.Prénom)
      If fldPre IsNot Nothing Then
        ' With a name column NOM and a first-name column PRENOM the result is "{NOM}{ [PRENOM]}";
        ' without a first name it is just "{NOM}".
        m_nameFormatString = m_nameFormatString & "{ [" & fldPre.ColumnName & "]}"
      End If
    Else
      ' E-mail is used only when there is no name field; when there is neither, the format falls
      ' back to the row id.
      Dim fldMail As DblField = Me(DblFieldId.Email)
      If fldMail IsNot Nothing Then
        m_nameFormatString = "{" & fldMail.ColumnName & "}"
      Else
        m_nameFormatString = "{id}"
      End If
    End If
  End Sub

  '--------------------------------------------------------------------
  ' Propriétés
  '--------------------------------------------------------------------

  Public ReadOnly Property Db() As DblDb
    Get
      Return m_prj.Db
    End Get
  End Property

  Public ReadOnly Property SqlFormatter() As SqlFormatter
    Get
      Return m_cn.SqlFormatter
    End Get
  End Property

  Public ReadOnly Property Cn() As TDbConnection
    Get
      Return m_cn
    End Get
  End Property

  Public ReadOnly Property Record() As TDataReadonlyRecord
    Get
      ' Wraps the mutable row once and returns the same wrapper on each later call.
      If m_recRead Is Nothing Then m_recRead = New TDataReadonlyRecord(m_rec)
      Return m_recRead
    End Get
  End Property

  Public ReadOnly Property Projet() As DblProjet
    Get
      Return m_prj
    End Get
  End Property

  Public ReadOnly Property Id() As Integer
    Get
      Return m_id
    End Get
  End Property

  Public ReadOnly Property Deleted() As Boolean
    Get
      Return m_deleted
    End Get
  End Property

  Friend Sub SetDeleted(ByVal deleted As Boolean)
    m_deleted = deleted
  End Sub

  ' Nom du fichier
  Public ReadOnly Property Nom() As String
    Get
      Return m_rec.GetString("f_name")
    End Get
  End Property

  ' Nom de la table associée à ce fichier
  Public ReadOnly Property Table() As String
    Get
      Return m_table
    End Get
  End Property
  ''' <summary>
  ''' The six derived table names are all computed by DblDb from the file's own table name, so
  ''' renaming m_table changes every one of them.
  ''' </summary>
  Public ReadOnly Property TableDdbl() As String
    Get
      Return DblDb.TableDdbl(m_table)
    End Get
  End Property
  Public ReadOnly Property TableDdblC0() As String
    Get
      Return DblDb.TableDdblC0(m_table)
    End Get
  End Property
  Public ReadOnly Property TableDdblC1() As String
    Get
      Return DblDb.TableDdblC1(m_table)
    End Get
  End Property
  Public ReadOnly Property TableDedup() As String
    Get
      Return DblDb.TableDedup(m_table)
    End Get
  End Property
  Public ReadOnly Property TableDedupC0() As String
    Get
      Return DblDb.TableDedupC0(m_table)
    End Get
  End Property
  Public ReadOnly Property TableDedupC1() As String
    Get
      Return DblDb.TableDedupC1(m_table)
    End Get
  End Property

  Public ReadOnly Property Settings() As DblSettings
    Get
      Return m_settings
    End Get
  End Property

  '--------------------------------------------------------------------
  ' Méta-información
  '--------------------------------------------------------------------

  ' date de chargement
  Public ReadOnly Property DateChargement() As Date
    Get
      Return m_rec.GetDateTime("created_on")
    End Get
  End Property

  ' utilisateur qui a chargé le fichier
  Public ReadOnly Property UtilChargement() As String
    Get
      Return m_rec.GetString("created_by")
    End Get
  End Property

  ' nom du fichier source
  Public ReadOnly Property FichierSource() As String
    Get
      Return m_rec.GetString("f_source")
    End Get
  End Property

  ' nombre d'enrgistrements
  Public ReadOnly Property RecordCount() As Integer
    Get
      Return m_rec.GetInteger("f_records")
    End Get
  End Property

  '--------------------------------------------------------------------
  ' Traitement DDBL
  '--------------------------------------------------------------------

  ' date de la dernière exécution
  Public ReadOnly Property DdblDate() As Date
    Get
      Return m_rec.GetDateTime("f_ddbl_date")
    End Get
  End Property

  ' Statistiques de la dernière exécution (score 1)
  Public ReadOnly Property DdblScore1() As Integer
    Get
      Return m_rec.GetInteger("f_ddbl_sc1")
    End Get
  End Property

  ' Statistiques de la dernière exécution (score 2)
  Public ReadOnly Property DdblScore2() As Integer
    Get
      Return m_rec.GetInteger("f_ddbl_sc2")
    End Get
  End Property

  Public ReadOnly Property DdblPerfIndex() As Integer
    Get
      ' Returns -1 when the setting was never saved.
      Return m_settings.GetInteger("ddbl.trt.perfindex", -1)
    End Get
  End Property

  Public ReadOnly Property DdblConfigId() As String
    Get
      Return m_settings.GetString("ddbl.trt.cfgid")
    End Get
  End Property

  ' tableaux des champs reconnus lors du dernier lancement
  Public ReadOnly Property DdblFields() As DblFieldId()
    Get
      ' Decodes the list that DdblEnregistrer stored with FieldsIdArrayToString.
      Return DblField.FieldsIdArrayFromString(m_settings.GetString("ddbl.trt.fields"))
    End Get
  End Property

  '--------------------------------------------------------------------
  ' Dédoublonnage
  '--------------------------------------------------------------------

  ' date de la dernière exécution
  Public ReadOnly Property DedupDate() As Date
    Get
      Return m_rec.GetDateTime("f_dedup_date")
    End Get
  End Property

  ' Statistiques de la dernière exécution (score 1)
  Public ReadOnly Property DedupScore1() As Integer
    Get
      Return m_rec.GetInteger("f_dedup_sc1")
    End Get
  End Property

  ' Statistiques de la dernière exécution (score 2)
  Public ReadOnly Property DedupScore2() As Integer
    Get
      Return m_rec.GetInteger("f_dedup_sc2")
    End Get
  End Property

  ' tableaux des champs reconnus lors du dernier lancement
  Public ReadOnly Property DedupFields() As DblFieldId()
    Get
      ' Decodes the list that DedupEnregistrer stored.
      Return DblField.FieldsIdArrayFromString(m_settings.GetString("dedup.trt.fields"))
    End Get
  End Property


  '--------------------------------------------------------------------
  ' Accès à la structure
  '--------------------------------------------------------------------

  ' Renvoie le nom du fichier
  Public Overrides Function ToString() As String
    Return Nom
  End Function

  ' Accès à la structure du fichier
  Public ReadOnly Property Champs() As IList(Of DblField)
    Get
      Return m_struct
    End Get
  End Property

  ' Renvoi le champ de clé (nom ou email ?)
  Public ReadOnly Property KeyField() As DblField
    Get
      ' Name comes first and e-mail second, the same order the constructor uses for the format
      ' string; the result is Nothing when neither field exists.
      Dim fld As DblField = ChampNom
      If fld Is Nothing Then fld = ChampEmail
      Return fld
    End Get
  End Property

  Public ReadOnly Property KeyColumnName() As String
    Get
      Dim fld As DblField = KeyField
      ' Falls back to the row id column, so the result is never Nothing.
      If fld Is Nothing Then Return "id"
      Return fld.ColumnName
    End Get
  End Property

  ' accès par identificateur de champ
  Default Public ReadOnly Property ChampId(ByVal id As DblFieldId) As DblField
    Get
      Dim fld As DblField = Nothing
      ' Unknown ids give Nothing rather than an exception.
      If m_idf.TryGetValue(id, fld) Then Return fld
      Return Nothing
    End Get
  End Property

  Public ReadOnly Property ChampParColumnName(ByVal columnName As String) As DblField
    Get
      For Each fld As DblField In m_struct
        ' A case-insensitive linear scan that returns the first field whose column name matches,
        ' or Nothing.
        If 0 = String.Compare(fld.ColumnName, columnName, True) Then Return fld
      Next
      Return Nothing
    End Get
  End Property

  ' Accès aux 4 champs principaux
  Public ReadOnly Property ChampNom() As DblField
    Get
      Return Me(DblFieldId.Nom)
    End Get
  End Property
  Public ReadOnly Property ChampEmail() As DblField
    Get
      Return Me(DblFieldId.Email)
    End Get
  End Property
  Public ReadOnly Property ChampCodePostal() As DblField
    Get
      Return Me(DblFieldId.CodePostal)
    End Get
  End Property
  Public ReadOnly Property ChampVille() As DblField
    Get
      Return Me(DblFieldId.Ville)
    End Get
  End Property

  ' Renvoie la liste des champs dot on fournit la liste des ids de champs
  Public ReadOnly Property ChampsIdentifiés(ByVal ids() As DblFieldId) As List(Of DblField)
    Get
      Dim fld As DblField
      Dim lst As New List(Of DblField)
      ' The result follows the order of ids and skips ids with no field; a repeated id adds the
      ' same field twice.
      For Each id As DblFieldId In ids
        fld = Nothing
        If m_idf.TryGetValue(id, fld) Then
          lst.Add(fld)
        End If
      Next id
      Return lst
    End Get
  End Property
  ' Renvoie la liste des champs qui ont un Id
  Public ReadOnly Property ChampsIdentifiés() As List(Of DblField)
    Get
      Dim fld As DblField
      Dim lst As New List(Of DblField)
      ' Unlike m_idf, this includes every field with an id, duplicates among them, in structure
      ' order.
      For Each fld In m_struct
        If fld.FieldId <> DblFieldId.Undefined Then lst.Add(fld)
      Next
      Return lst
    End Get
  End Property

  Public ReadOnly Property Columns(ByVal s As DblFieldsSelection, ByVal includeId As Boolean) As List(Of String)
    Get
      Dim fld As DblField
      Dim lst As New List(Of String)
      ' The names are interleaved per field: with both flags and fields A and B, the list is id,
      ' A, A's initial column, B, B's initial column.
      If includeId Then lst.Add("id")
      For Each fld In m_struct
        If (s And DblFieldsSelection.Corrigés) <> 0 Then lst.Add(fld.ColumnName)
        If (s And DblFieldsSelection.Initiaux) <> 0 Then lst.Add(fld.InitColumnName)
      Next
      Return lst
    End Get
  End Property

  ' renvoie la liste des champs à utiliser comme clé de dédoublonnage par défaut
  Public ReadOnly Property DefaultDedupFields() As DblFieldId()
    Get
      ' A new array is built on each call, so a caller can change it without touching the
      ' defaults.
      Return New DblFieldId() {DblFieldId.Nom, DblFieldId.Ville, DblFieldId.CodePostal, _
DblFieldId.Prénom, DblFieldId.Email, DblFieldId.Civilité, DblFieldId.Adr1, DblFieldId.Adr2, DblFieldId.Adr3}
    End Get
  End Property

  '--------------------------------------------------------------------
  ' Chaine de formattage du record
  '--------------------------------------------------------------------

  Public ReadOnly Property FormatString() As String
    Get
      Return m_nameFormatString
    End Get
  End Property

  Public ReadOnly Property ValeurChamp(ByVal rec As ITDataRecord, ByVal fid As DblFieldId) As Object
    Get
      Dim fld As DblField = Nothing
      If Not m_idf.TryGetValue(fid, fld) Then Return Nothing
      ' Returns Nothing when this file has no field for fid; otherwise reads the mapped column
      ' from the given record.
      Return rec(fld.ColumnName)
    End Get
  End Property

  '--------------------------------------------------------------------
  ' Dédoublonnage
  '--------------------------------------------------------------------

  ' renvoie le fichier de référence utilisé pour dédoublonner ce fichier
  ' si renvoie Nothing alors le fichier n'a pas été utilisé pour dédoublonner un autre
  Private m_ddpRefFile As DblDatafile = Nothing
  ''' <summary>
  ''' The in-memory reference is set only through DdpDéfinirFichierRéférence and cleared by both
  ''' reset methods; DdpIdRéférence reads the stored id, which DedupEnregistrer writes.
  ''' </summary>
  Public ReadOnly Property DdpFichierRéférence() As DblDatafile
    Get
      Return m_ddpRefFile
    End Get
  End Property
  Public ReadOnly Property DdpIdRéférence() As Integer
    Get
      Return m_rec.GetInteger("f_dedup_ref")
    End Get
  End Property
  Friend Sub DdpDéfinirFichierRéférence(ByVal ref As DblDatafile)
    m_ddpRefFile = ref
  End Sub

  '--------------------------------------------------------------------
  ' Comparaison
  '--------------------------------------------------------------------
  ' Tri par identifiant
  Public Function CompareTo(ByVal other As DblDatafile) As Integer Implements IComparable(Of DblDatafile).CompareTo
    ' Orders files by ascending Id; only the sign of the difference matters to List.Sort.
    Return Id - other.Id
  End Function

  '--------------------------------------------------------------------
  ' Renvoie la liste des champs texte pour fabriquer une expression SELECT
  '--------------------------------------------------------------------
  Public Function RenvoyerListeChampsSql(ByVal fields As DblFieldsSelection, ByVal format As String, ByVal includeId As Boolean) As String
    Dim sql As New System.Text.StringBuilder
    Dim fld As DblField
    Dim fmt As SqlFormatter = m_cn.SqlFormatter
    If includeId Then
      ' Each name is passed through format, so a format of "t.{0}" gives "t.id, t.NOM, ...".
      sql.AppendFormat(format, "id")
    End If
    For Each fld In m_struct
      If (fields And DblFieldsSelection.Corrigés) <> 0 Then
        ' A separator is added only when something was already written, so there is no leading
        ' comma when includeId is False.
        If sql.Length > 0 Then sql.Append(", ")
        sql.AppendFormat(format, fld.ColumnName)
      End If
      If (fields And DblFieldsSelection.Initiaux) <> 0 Then
        If sql.Length > 0 Then sql.Append(", ")
        sql.AppendFormat(format, fld.InitColumnName)
      End If
    Next
    Return sql.ToString
  End Function
  Public Function RenvoyerListeChampsSql(ByVal fields As DblFieldsSelection) As String
    ' The plain form uses bare column names and always puts id first.
    Return RenvoyerListeChampsSql(fields, "{0}", True)
  End Function

  '--------------------------------------------------------------------
  ' renvoie la liste des valeurs distincts et de leur nombre d'occurence
  '--------------------------------------------------------------------
  Public Function LireValeursDistinctes(ByVal champ As String, ByVal champModifié As String) As TDataTable
    Dim sql As String
    Dim fmt As SqlFormatter = m_cn.SqlFormatter
    ' With champModifié, a constant empty-string column aliased to that name is added next to each
    ' distinct value and its count NB.
    If Not String.IsNullOrEmpty(champModifié) Then
      sql = "select {0}, {1}, {2} from {3} group by {0}"
      ' Identifiers are quoted through the connection's formatter so that names match its dialect.
      sql = String.Format(sql, fmt.MakeID(champ), fmt.AliasExpr("count(*)", "NB"), fmt.AliasExpr("''", champModifié), fmt.MakeID(m_table))
    Else
      sql = "select {0}, {1} from {2} group by {0}"
      sql = String.Format(sql, fmt.MakeID(champ), fmt.AliasExpr("count(*)", "NB"), fmt.MakeID(m_table))
    End If
    Return m_cn.ExecuteDataTable(sql)
  End Function

  Public Function LireEnregistrements(ByVal orderByName As Boolean, ByVal fields As DblFieldsSelection) As TDataTable
    Dim sql As New SqlSelectCommand
    sql.From = m_table
    ' sélection des champs
    If fields <> DblFieldsSelection.Undefined Then
      ' With Undefined, Fields is left unassigned and the command's default column list is used.
      sql.Fields = RenvoyerListeChampsSql(fields)
    End If
    ' tri par nom ?
    If orderByName Then
      ' Ordering is applied only when the file has a name field; otherwise rows come back in the
      ' database's order.
      Dim fld As DblField = ChampId(DblFieldId.Nom)
      If fld IsNot Nothing Then
        sql.OrderBy = fld.ColumnName
      End If
    End If
    Return m_cn.ExecuteDataTable(sql.GetSelectCommand)
  End Function
  Public Function LireEnregistrements(ByVal orderByName As Boolean) As TDataTable
    ' Fields stay Undefined, so the command's default column list is used.
    Return LireEnregistrements(orderByName, DblFieldsSelection.Undefined)
  End Function

  '--------------------------------------------------------------------
  ' enregistrement des résultats de DDBL
  Public Sub DdblEnregistrer(ByVal fields() As DblFieldId,
                             ByVal sc1 As Integer,
                             ByVal sc2 As Integer,
                             ByVal perfindex As Integer,
                             ByVal cfgid As String)
    ' Captured once so that the database and the cached row hold the same timestamp.
    Dim dt As DateTime = DateTime.Now
    Dim sql As New SqlUpdateCommand
    sql.Target = "dbl_files"
    sql("f_ddbl_sc1") = sc1
    sql("f_ddbl_sc2") = sc2
    sql("f_ddbl_date") = dt
    sql.Where = String.Format("id = {0}", Id)
    ' The database is written first, and then the same assignments are copied into the cached row
    ' so that DdblDate and the score getters change at once.
    m_cn.ExecuteUpdateCommand(sql)
    m_rec.UpdateFromCommand(sql)
    m_settings.Set("ddbl.trt.perfindex", perfindex)
    m_settings.Set("ddbl.trt.cfgid", cfgid)
    m_settings.Set("ddbl.trt.fields", DblField.FieldsIdArrayToString(fields))
    ' Scores live in dbl_files, while the perf index, config id and field list live in the file's
    ' settings; both are saved before the project is notified.
    m_settings.Save(True)
    m_prj.NotifierModificationFichier(Me, True)
  End Sub

  Friend Sub DdblRéinitialiser(ByVal notifier As Boolean)
    With m_prj
      ' The secondary tables C1 and C0 are dropped before the main DDBL table.
      .DropTable(TableDdblC1)
      .DropTable(TableDdblC0)
      .DropTable(TableDdbl)
    End With
    Dim sql As New SqlUpdateCommand
    sql.Target = "dbl_files"
    ' Assigning Nothing clears the stored scores and date.
    sql("f_ddbl_sc1") = Nothing
    sql("f_ddbl_sc2") = Nothing
    sql("f_ddbl_date") = Nothing
    sql.Where = String.Format("ID = {0}", Id)
    m_cn.ExecuteUpdateCommand(sql)
    m_rec.UpdateFromCommand(sql)
    ' Also clears the dedup reference held in memory.
    m_ddpRefFile = Nothing
    ' Réinitialiser passes False so that it can send a single notification after both resets.
    If notifier Then
      m_prj.NotifierModificationFichier(Me, True)
    End If
  End Sub

  Public Sub DedupEnregistrer(ByVal ref As DblDatafile,
                             ByVal fields() As DblFieldId,
                             ByVal sc1 As Integer,
                             ByVal sc2 As Integer)
    Dim dt As DateTime = DateTime.Now
    Dim sql As New SqlUpdateCommand
    sql.Target = "dbl_files"
    ' ref must not be Nothing; only its id is stored here, and the in-memory reference is set
    ' separately through DdpDéfinirFichierRéférence.
    sql("f_dedup_ref") = ref.Id
    sql("f_dedup_sc1") = sc1
    sql("f_dedup_sc2") = sc2
    sql("f_dedup_date") = dt
    sql.Where = String.Format("ID = {0}", Id)
    m_cn.ExecuteUpdateCommand(sql)
    m_rec.UpdateFromCommand(sql)
    ' Only the field list goes to the settings; the reference, scores and date go to dbl_files.
    m_settings.Set("dedup.trt.fields", DblField.FieldsIdArrayToString(fields))
    m_settings.Save(True)
    m_prj.NotifierModificationFichier(Me, True)
  End Sub

  Friend Sub DedupRéinitialiser(ByVal notifier As Boolean)
    With m_prj
      ' Same drop order as the DDBL reset: C1, then C0, then the main table.
      .DropTable(TableDedupC1)
      .DropTable(TableDedupC0)
      .DropTable(TableDedup)
    End With
    Dim sql As New SqlUpdateCommand
    sql.Target = "dbl_files"
    sql("f_dedup_ref") = Nothing
    sql("f_dedup_sc1") = Nothing
    sql("f_dedup_sc2") = Nothing
    sql("f_dedup_date") = Nothing
    sql.Where = String.Format("ID = {0}", Id)
    m_cn.ExecuteUpdateCommand(sql)
    m_rec.UpdateFromCommand(sql)
    ' Clears the in-memory reference together with the stored f_dedup_ref.
    m_ddpRefFile = Nothing
    If notifier Then
      m_prj.NotifierModificationFichier(Me, True)
    End If
  End Sub


  '--------------------------------------------------------------------
  ' Prépare une clause WHERE pour filtrer ce fichier selon une condition
  '--------------------------------------------------------------------
  Public Function PrepareFilterExpression(ByVal f As String, ByVal fmt As SqlFormatter, ByVal nameFormat As String) As String
    ' An empty filter gives an empty string, which callers can read as "no condition".
    If String.IsNullOrEmpty(f) Then Return String.Empty
    ' nameFormat wraps each column name, for a table prefix or quoting; by default the name is
    ' used as it is.
    If String.IsNullOrEmpty(nameFormat) Then nameFormat = "{0}"
    Dim colName As String, fld As DblField
    ' Each added clause is joined with " or ", so a row matches when any one column matches.
    Dim w As New SqlWhereStringBuilder(fmt, " or ")
    ' est-ce que la chaine contient un entier ?
    If TString.IsInteger(f) Then
      Dim t As Integer = CInt(f)
      ' identifiant
      colName = String.Format(nameFormat, "id")
      w.AppendClause(colName, t)
      ' code postal
      fld = ChampCodePostal
      If fld IsNot Nothing Then
        colName = String.Format(nameFormat, fld.ColumnName)
        ' An integer postal code column is compared with the number, a text one with the original
        ' string, so "01000" keeps its leading zero.
        If fld.Type = DblFieldDatatype.Integer Then
          w.AppendClause(colName, t)
        Else
          w.AppendClause(colName, f)
        End If
      End If
      ' tous les champs entiers
      For Each fld In m_struct
        If fld.Type = DblFieldDatatype.Integer Then
          colName = String.Format(nameFormat, fld.ColumnName)
          w.AppendClause(colName, t)
        End If
      Next
    Else
      ' The pattern c is built once from the input and reused for every text column.
      Dim c As String = TDataHelper.PrepareViewFilterInClause(f, True)
      For Each fld In m_struct
        ' Only text fields that have an identified FieldId are searched.
        If fld.FieldId <> DblFieldId.Undefined AndAlso fld.Type = DblFieldDatatype.Text Then
          colName = String.Format(nameFormat, fld.ColumnName)
          w.Append("(" & colName & " like " & c & ")")
        End If
      Next
    End If
    Return w.ToString
  End Function

  '--------------------------------------------------------------------
  ' suppression du fichier
  '--------------------------------------------------------------------
  Public Sub Supprimer()
    ' The project does the deletion.
    m_prj.SupprimerFichier(Me)
  End Sub

  '--------------------------------------------------------------------
  ' réinitialisation de toutes les validations du fichier
  '--------------------------------------------------------------------
  Public Sub Réinitialiser()
    ' création de l'update command
    Dim sql As New SqlUpdateCommand
    ' création de l'expression d'affectation
    Dim f As SqlFormatter = m_cn.SqlFormatter
    ' affectation des colonnes
    sql.Target = Table
    ' Only rows whose in_fields is neither null nor 0 are touched; each bit in that mask stands
    ' for one FieldId.
    sql.Where = String.Format("({0} is not null) and ({0} <> 0)", "in_fields")
    sql("in_fields") = Nothing
    sql("uc_date") = Nothing
    sql("uc_fields") = Nothing
    sql("updated_on") = Nothing
    Dim fieldId As DblFieldId, fld As DblField
    For Each fieldId In [Enum].GetValues(GetType(DblFieldId))
      ' Ids of 31 and above are skipped, which keeps 2^fieldId within 2^30 and inside a positive
      ' Int32.
      If fieldId <> DblFieldId.Undefined AndAlso fieldId < 31 Then
        fld = ChampId(fieldId)
        If fld IsNot Nothing Then
          Dim expr As String
          If f.DbType = SqlFormatter.DatabaseType.VistaDb Then
            ' The condition tests whether bit 2^fieldId of in_fields is clear and picks either the
            ' corrected or the initial column from the result; VistaDb uses bitwise AND, while the
            ' other databases use integer division and mod 2.
            expr = f.SqlIIf("(({0} & {1}) = 0)", fld.ColumnName, fld.InitColumnName, "in_fields", Math.Pow(2, fieldId))
          Else
            ' With fieldId 3 and in_fields 10: 10 \ 8 = 1 and 1 mod 2 = 1, so the bit is set, just
            ' as 10 & 8 = 8 is not 0.
            expr = f.SqlIIf("(({0} \ {1}) mod 2) = 0", fld.ColumnName, fld.InitColumnName, "in_fields", Math.Pow(2, fieldId))
          End If
          ' SqlLiteral makes the expression go into the SET clause as SQL text rather than as a
          ' quoted value.
          sql(fld.ColumnName) = New SqlLiteral(expr)
        End If
      End If
    Next fieldId
    ' exécution de la commande
    m_cn.ExecuteUpdateCommand(sql)
    ' suppression des tables de DDBL
    DdblRéinitialiser(False)
    ' Both resets are called with notifier False, so only the notification below is sent.
    DedupRéinitialiser(False)
    ' notification
    m_prj.NotifierModificationFichier(Me, True)
  End Sub

  '--------------------------------------------------------------------
  ' Renommage du fichier
  '--------------------------------------------------------------------
  Public Sub Renommer(ByVal nom As String)
    ' A null or empty name is rejected before any database access.
    If String.IsNullOrEmpty(nom) Then
      Throw New ArgumentNullException()
    End If
    Dim sql As New SqlUpdateCommand()
    sql.Target = "dbl_files"
    sql.Where = String.Format("id = {0}", Id)
    sql("f_name") = nom
    ' The cached name and the notification change only when exactly one row was updated; this
    ' notification passes False, unlike the other update methods.
    If m_cn.ExecuteUpdateCommand(sql) = 1 Then
      m_rec("f_name") = nom
      m_prj.NotifierModificationFichier(Me, False)
    End If
  End Sub

  '--------------------------------------------------------------------
  ' Duplication du fichier
  '--------------------------------------------------------------------
  Public Function Dupliquer(ByVal nom As String) As DblDatafile
    ' The project builds the copy and returns the new file object.
    Return m_prj.DupliquerFichier(Me, nom)
  End Function

  '--------------------------------------------------------------------
  ' enregistrer les stats dans le paramétrage du fichier
  '--------------------------------------------------------------------
  Public Sub EnregistrerStatsTraitement(ByVal stats As DblExecStats, ByVal cumul As Boolean)
    If cumul Then
      ' With cumul, the new values are combined into the stored stats of the same type and
      ' command; when nothing is stored, the new stats are saved as they are.
      Dim baseStats As DblExecStats = LireStatsTraitement(stats.GetType(), stats.CommandId)
      If baseStats IsNot Nothing Then
        baseStats.Combine(stats)
        stats = baseStats
      End If
    End If
    Dim dico As Dictionary(Of String, String) = stats.ToDictionaryStr()
    Dim key As String
    Dim value As String
    For Each key In dico.Keys
      value = dico(key)
      ' Each key is stored under the command prefix: CommandId "ddbl" and key "count" give
      ' "stats.ddbl:count".
      key = String.Format("stats.{0}:{1}", stats.CommandId, key)
      Settings.Set(key, value)
    Next
    Settings.Save(True)
    ' Dropping the cache entry, which the cumulative read above may have filled, makes the next
    ' StatsTraitement reread the saved values.
    m_stats.Remove(stats.CommandId)
  End Sub

  Private Function LireStatsTraitement(ByVal stats As DblExecStats) As Boolean
    ' Loads every setting under "stats.<CommandId>:"; an empty subset means nothing was saved for
    ' this command.
    Dim dico As Dictionary(Of String, String) = Settings.GetSubset("stats." & stats.CommandId & ":")
    If dico.Count = 0 Then Return False
    stats.FromDictionary(dico)
    Return True
  End Function

  Public Function LireStatsTraitement(ByVal stype As Type, ByVal cmdid As String) As DblExecStats
    ' stype must be a DblExecStats type that Activator can create without arguments, or the cast
    ' or the creation fails.
    Dim stats As DblExecStats = CType(Activator.CreateInstance(stype), DblExecStats)
    stats.CommandId = cmdid
    If LireStatsTraitement(stats) Then
      ' Only stats found in the settings are cached; when none are found, Nothing is returned and
      ' nothing is cached.
      m_stats(cmdid) = stats
    Else
      stats = Nothing
    End If
    Return stats
  End Function

  Public ReadOnly Property StatsTraitement(ByVal stype As Type, ByVal cmdid As String) As DblExecStats
    Get
      Dim stats As DblExecStats = Nothing
      ' The cache is keyed by command id only, so on a hit stype is not checked.
      If Not m_stats.TryGetValue(cmdid, stats) Then
        stats = LireStatsTraitement(stype, cmdid)
        If stats Is Nothing Then Return Nothing
      End If
      ' A clone is returned so that callers cannot change the cached instance.
      Return stats.Clone()
    End Get
  End Property

End Class

'--------------------------------------------------------------------

Public Class DblDatafileEventArgs
  Inherits EventArgs

  ''' <summary>
  ''' Event data that carries only the file concerned; it is set in the constructor and read through
  ''' File.
  ''' </summary>
  Private m_file As DblDatafile
  Public Sub New(ByVal file As DblDatafile)
    m_file = file
  End Sub

  Public ReadOnly Property File() As DblDatafile
    Get
      Return m_file
    End Get
  End Property
End Class
