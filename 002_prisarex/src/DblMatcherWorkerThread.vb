''' <summary>
''' Runs one slice of a record comparison by passing the shared record list, position, offset and
''' progress flag to DblMatcherWorker.CompareRecords, either on the caller's thread (Run) or on a
''' new thread (RunAsync). RunAsync throws while a thread is held, until WaitForEnd joins and clears
''' it. Run drops its references afterwards.
''' </summary>
Public Class DblMatcherWorkerThread

	Private m_wrk As DblMatcherWorker
	Private m_records As List(Of DblMatcherRecord)
	Private m_position As Integer, m_offset As Integer
	Private m_notif As Boolean
	Private m_thread As Threading.Thread

	Sub New(w As DblMatcherWorker, records As List(Of DblMatcherRecord), position As Integer, offset As Integer, notifyprog As Boolean)

		m_wrk = w
		m_records = records
		m_position = position
		m_offset = offset
		m_notif = notifyprog

	End Sub

	Public Sub Run()

		m_wrk.CompareRecords(m_records, m_position, m_offset, m_notif)
		m_wrk = Nothing
		m_records = Nothing

	End Sub

	Public Sub RunAsync()

		If m_thread IsNot Nothing Then Throw New InvalidOperationException()
		m_thread = New Threading.Thread(AddressOf Run)
		m_thread.Start()

	End Sub

	Public Sub WaitForEnd()

		If m_thread Is Nothing Then Return
		m_thread.Join()
		m_thread = Nothing

	End Sub

End Class
