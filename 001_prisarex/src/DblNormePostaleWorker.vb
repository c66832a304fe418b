' Runs the automatic postal-norm correction over a data file as a cancellable worker. Records are
' read in postal-code order inside one transaction and passed one by one to NormalizeRecord, then
' postal codes are corrected in bulk. A nested ChangeHelper gathers the changes for one record and
' writes them as a single UPDATE keyed by id. The transaction commits only at the end, and
' cancellation or any exception rolls it back in the Finally block. Statistics are rebuilt on each
' run and saved after the commit.
Imports trig
Imports trig.sql
Imports prisarex.ui


Partial Public Class DblNormePostaleWorker
    Inherits DblWorker

    Private m_file As DblDatafile
    Private m_protectUserChanges As Boolean
    Private m_optPrenom As DblCorrectionOptionsCasse
    Private m_optAdresse As DblCorrectionOptionsCasse
    Private m_cn As TDbConnection
    Private m_fields As List(Of DblField)
    Private m_lfields As List(Of DblField)
    Private m_fcp As DblField
    Private m_fcedex As DblField
    Private m_cedexSourceFileds As List(Of DblField)
    Private m_np As DblNormePostale
    Private m_stats As DblCorrectionAutoStats = New DblCorrectionAutoStats
    Private m_chg As ChangeHelper

    Public Sub New(ByVal dfile As DblDatafile, ByVal protectUserChanges As Boolean, ByVal csPrenom As DblCorrectionOptionsCasse, ByVal csAdresse As DblCorrectionOptionsCasse)
        MyBase.New(True)
        m_file = dfile
        m_protectUserChanges = protectUserChanges
        m_optPrenom = csPrenom
        m_optAdresse = csAdresse
        m_cn = dfile.Cn
        m_fields = m_file.ChampsIdentifiés(New DblFieldId() {DblFieldId.Prenom, DblFieldId.Résidence, DblFieldId.Adresse1, DblFieldId.Adresse2, DblFieldId.Adresse3, DblFieldId.CodePostal, DblFieldId.Ville})
        m_lfields = m_file.ChampsIdentifiés(New DblFieldId() {DblFieldId.Adresse1, DblFieldId.Adresse2, DblFieldId.Adresse3})
        m_fcp = m_file.ChampId(DblFieldId.CodePostal)
        m_fcedex = dfile.ChampId(DblFieldId.Cedex)
        m_cedexSourceFileds = m_file.ChampsIdentifiés(New DblFieldId() {DblFieldId.Ville, DblFieldId.Adresse3, DblFieldId.Adresse2, DblFieldId.Adresse1})
        m_np = New DblNormePostale(dfile)
    End Sub

    ''
    '' PROPRIETES
    ''

    Public ReadOnly Property Stats() As DblCorrectionAutoStats
        Get
            Return m_stats
        End Get
    End Property

    ''
    '' METHODES
    ''

    Public Overrides Sub Execute(ByVal wh As DblWorkerHelper)
        TLog.LogWrite("Début normalisation adresses")

        ' Stats are recreated on every run, so the Stats property reflects only the latest
        ' execution.
        m_stats = New DblCorrectionAutoStats

        Dim tName As String = m_file.Table
        Dim record As TDataRecord
        Dim i, recCount As Integer
        Dim query As String
        Dim reader As trig.TDataReader
        ' The total is read before the transaction starts and is used only for progress reporting.
        Dim totRecords As Integer = m_cn.ExecuteScalarInteger("select count(*) from " + tName)

        m_cn.BeginTransaction()

        reader = Nothing

        Try
            m_chg = New ChangeHelper(m_cn, tName, m_stats.ExecDate)

            ' Process records
            query = "select * from " + tName
            ' Ordering by postal code applies only when that field is identified; otherwise
            ' records come in whatever order the database returns.
            If Not m_fcp Is Nothing Then
                query += " order by " + m_fcp.ColumnName
            End If

            i = 0
            reader = m_cn.ExecuteReader(query)
            Do
                record = reader.ReadSingleRecord(False)
                If record Is Nothing Then
                    Exit Do
                End If

                If Not wh Is Nothing Then
                    If wh.CancellationPending Then
                        ' Returning here leaves the transaction open, so the Finally block rolls
                        ' back the updates made so far and closes the reader.
                        Return
                    End If
                End If

                NormalizeRecord(record)
                i += 1

                ' Progress is reported every 2000 records, for example at 2000 and 4000 out of
                ' totRecords.
                If (i Mod 2000 = 0) AndAlso Not wh Is Nothing Then
                    ' totRecords sert à savoir ce qui reste à faire
                    wh.NotifierAvancement("Normalisation...", i, totRecords)
                End If
            Loop

            If Not wh Is Nothing Then
                If wh.CancellationPending Then
                    Return
                End If
            End If

            If Not wh Is Nothing Then wh.NotifierAvancement("Correction des codes postaux")
            m_np.CorrigerCodesPostaux(m_file, m_stats)

            ' From here on the run cannot be cancelled, so the commit and the stats are not
            ' interrupted; a False result returns early and the Finally block rolls back.
            If Not SetSupportsCancel(False) Then
                Return
            End If

            ' Terminer T.
            If m_cn.IsInTransaction Then
                m_cn.CommitCurrentTransaction()
            End If

            ' RecordsRead is the number of records passed to NormalizeRecord.
            m_stats.RecordsRead = i
            m_stats.CommandId = "correct.auto"

            ' Enregistrer stats...
            m_file.EnregistrerStatsTraitement(m_stats, True)
        Finally
            If m_cn.IsInTransaction Then
                m_cn.RollbackCurrentTransaction()
            End If

            If Not reader Is Nothing Then
                reader.Close()
            End If
        End Try
    End Sub

    ''
    '' CHANGE HELPER
    ''

    Private Class ChangeHelper
        Private m_cn As TDbConnection
        Private m_targetTable As String
        Private m_ndt As DateTime
        Private m_ucmd As New trig.sql.SqlUpdateCommand
        Private m_rec As TDataRecord
        Private m_id As Integer
        Private m_in_fields As Integer
        Private m_cc As Integer

        Public Sub New(ByVal cn As TDbConnection, ByVal targetTable As String, ByVal ndt As DateTime)
            m_cn = cn
            m_targetTable = targetTable
            m_ndt = ndt
        End Sub

        ''' <summary>
        ''' Must be called for each record before its changes are added; it clears the previous
        ''' record's pending columns so they never reach the next id.
        ''' </summary>
        Public Sub Reset(ByVal r As TDataRecord)
            m_rec = r
            m_id = r.GetInteger("id")
            m_in_fields = r.GetInteger("in_fields")
            m_ucmd.Clear()
            m_ucmd.Target = m_targetTable
            m_cc = 0
        End Sub

        Public Function Update() As Boolean
            ' No UPDATE is sent while the change counter is zero, so unchanged records cost no
            ' database call.
            If m_cc = 0 Then
                Return False
            End If

            ' in_fields and updated_on are written together with the pending columns, and the
            ' WHERE clause targets a single record: id 42 gives "id = 42".
            m_ucmd.Item("in_fields") = m_in_fields
            m_ucmd.Item("updated_on") = m_ndt
            m_ucmd.Where = "id = " & m_id
            m_cn.ExecuteNonQuery(m_ucmd.GetUpdateCommand(m_cn.SqlFormatter))
            Return True
        End Function
    End Class
End Class
