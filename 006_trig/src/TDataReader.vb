Public Class TDataReader
    Inherits TDbDataReader
    Implements System.IDisposable

' ---------------------------------------------------------------------------
' CLASS TDataReader 
'   usato per ritornare il dataReader con un numero di record
'	previsto (fornito in input) 
' ---------------------------------------------------------------------------
Public Sub New(ByVal reader As System.Data.IDataReader, ByVal count As Integer)
	MyBase.New
	m_rd = reader
    m_RecordCount = count
    m_rd = reader
    m_Fields = New TDataRecordFields(Me)
End Sub

Public Sub New(ByVal reader As System.Data.IDataReader)
	' -1 means the record count is not known.
	Me.New(reader, -1)
End Sub

Friend Sub New( _
        ByVal cn As trig.TDbConnection, _
        ByVal sourceCommand As trig.TDbCommand, _
		ByVal reader As System.Data.IDataReader, _
		ByVal count As Integer)
Me.New(reader, count)
	If Not sourceCommand Is Nothing Then
		m_SourceCommandType = sourceCommand.CommandType
		m_SourceCommandText = sourceCommand.CommandText
	End If
	m_Cn = cn
    m_Fields = New TDataRecordFields(Me)
	If Not m_Cn Is Nothing Then
		' Registers this reader on the connection; Close releases it.
		m_Cn.SetCurrentReader(Me)
	End If
End Sub

Friend Sub New(ByVal cn As TDbConnection, ByVal sourceCommand As TDbCommand, ByVal reader As System.Data.IDataReader)
	Me.New(cn, sourceCommand, reader, -1)
End Sub

Public ReadOnly Property Fields() As TDataRecordFields
	Get
		Return m_Fields
	End Get
End Property

Public ReadOnly Property ReadCount() As Integer
	Get
		Return m_ReadCount - m_FilteredCount
	End Get
End Property

Public ReadOnly Property RecordCount() As Integer
	Get
		Return m_RecordCount
	End Get
End Property

'----------------------------------------------------------------------------------
' lettura di un solo record (record singolo)
' N.B.: Il dataReader viene resettato con una successiva chiamata alla read
' se non c'è più nulla da leggere allora lo chiude (richiamando ReadSingleRecord(false)
' che porterà a ieseguire una read che ritornerà false)
'----------------------------------------------------------------------------------
Public Function ReadSingleRecord(ByVal closeReader As Boolean, ByVal filterEmpty As Boolean) As TDataRecord
	Dim ret As TDataRecord
	If Read(filterEmpty) Then
		ret = New TDataRecord(Me, Fields)		
	End If

	' The reader is closed when no record is found, even if closeReader is False.
	If closeReader OrElse ret Is Nothing Then
		Close()
	End If
	Return ret

End Function
Public Function ReadSingleRecord(ByVal closeReader As Boolean) As TDataRecord
	Return ReadSingleRecord(closeReader, False)
End Function

Public Function ReadSingleRecordValues(ByVal closeReader As Boolean) As Object()
	Dim r As TDataRecord
	r = ReadSingleRecord(closeReader)
	If Not r Is Nothing Then
		Return r.GetValues
	Else
		Return Nothing
	End If
End Function

'----------------------------------------------------------------------------------
' lettura di più record (record plurimi)
' count = -1: legge tutto fino alla fine del dataReader stesso
' closeReader: inidica se chiudere direttamente il dataReader dopo avere letto tutto
'----------------------------------------------------------------------------------
Public Function ReadMultipleRecords(ByVal count As Integer, ByVal closeReader As Boolean) As TDataRecordCollection
	Dim start As Integer = Environment.TickCount
	Dim fields As TDataRecordFields
	Dim i As Integer
	Dim l As New ArrayList()
	fields = Me.Fields
	While Read()
		l.Add(New TDataRecord(Me, fields))
        i += 1
		' A count of zero or less reads to the end of the reader.
		If (count > 0) AndAlso (i >= count) Then
			Exit While
		End If
	End While
	If closeReader Then Close()
	start = Environment.TickCount - start
	TDbConnection.Trace.WriteLine("ReadMultipleRecords: " & i & " records read, " & start.ToString("0.00") & " ms")
	Return New TDataRecordCollection(fields, l)
End Function

Public Function ReadDataTable(ByVal count As Integer, ByVal filterEmpty As Boolean) As TDataTable
    Dim ret As New TDataTable
    ret.Fill(Me, count, filterEmpty)
    Return ret
End Function

'----------------------------------------------------------------------------------
' Legge tutti i record fino a quando cambia il valore in uno dei campi specificati in groupFields
' e ritornta la lista dei records trovati uguali nei valori dei campi in groupFields
' al termina lascia il datareader posizionato sul primo record del gruppo successivo a quelli ritornati
' al termine chiadee la reader se e solo se si è arrivati alla fine naturalmente (senza gruppi successivi)
' se non ci sono record ritorna nulla
'----------------------------------------------------------------------------------
Public Function ReadGroupedRecords(ByVal groupFields As String()) As TDataRecordCollection
	Dim ret As ArrayList
	Dim r As TDataRecord
	Dim field As String
	Dim r1 As TDataRecord
	If Me.IsClosed Then Return Nothing

	ret = New ArrayList

	' On the first call this reads the first row; on later calls the reader already sits on the
	' first row of the next group, left there by the previous call, so no Read is done. With no
	' rows it returns Nothing.
	If m_ReadCount = 0 AndAlso Not Me.Read Then Return Nothing
	r = New TDataRecord(Me, Fields)
	ret.Add(r)
	While Me.Read
		For Each field In groupFields
			' The first row whose group field differs ends the group; the reader stays open and
			' positioned on that row for the next call.
			If Not Object.Equals(r(field), Me(field)) Then Return New TDataRecordCollection(Fields, ret)
		Next
		r1 =  New TDataRecord(Me, Fields)
		ret.Add(r1)
	End While
	
	Close()
	Return New TDataRecordCollection(Fields, ret)
End Function

Public Function ReadGroupedRecords(ByVal groupField As String) As TDataRecordCollection
	Return ReadGroupedRecords(New String() {groupField})
End Function

' chiuusra del datareader: serve per liberare la connessione
Public Overrides Sub Close()
	' The guard makes repeated Close calls harmless and releases the connection only once.
	If Not m_rd Is Nothing AndAlso Not m_rd.IsClosed Then
		m_rd.Close()
		If Not m_Cn Is Nothing Then m_Cn.ReleaseCurrentReader()
		TDbConnection.Trace.WriteLine("TDataReader.close: records read=[" & m_ReadCount & "]")
	End If
End Sub

' dispose del datareader: serve per liberare la connessione
Public Sub Dispose() Implements System.IDisposable.Dispose
	' Close runs first so the connection is released before the inner reader is disposed.
	Close()
    If Not m_rd Is Nothing Then
        m_rd.Dispose()
        m_rd = Nothing
    End If
End Sub

''' <summary>
''' A row is skipped as empty only when every field is DBNull; each skipped row still counts in
''' m_ReadCount and also in m_FilteredCount, so ReadCount leaves it out (5 rows read, 2 all-null:
''' ReadCount = 3).
''' </summary>
Shadows Function Read(ByVal filterEmpty As Boolean) As Boolean
    While m_rd.Read()		
		m_ReadCount += 1
		If Not filterEmpty Then Return True
		For i As Integer = 0 To Me.FieldCount - 1
			If Not Me.IsDBNull(i) Then Return True
		Next
		m_FilteredCount += 1
	End While
	Return False
End Function

Overridable Shadows Function Read() As Boolean
	Return Read(False)
End Function
	
Protected m_ReadCount As Integer = 0
Protected m_FilteredCount As Integer = 0
Protected m_RecordCount As Integer
Protected m_Fields As TDataRecordFields
Protected m_Cn As TDbConnection
Protected m_SourceCommandType As CommandType
Protected m_SourceCommandText As String

	
End Class
