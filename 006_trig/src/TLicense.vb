Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO.IsolatedStorage
Imports System.IO
Imports System.Security.Cryptography
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml
Imports System.Net
Imports System.ComponentModel

''' <summary>
''' Abstract license manager. The constructor loads the saved record. Subclasses supply the file
''' name, program version, service URL template and user agent. The record is kept encrypted in
''' isolated storage and can be replaced by an XML license downloaded from a service.
''' </summary>
Public MustInherit Class TLicense

    ''' <summary>
    ''' Marked serializable because the whole record, including the extra-property dictionary, is
    ''' written and read with BinaryFormatter.
    ''' </summary>
    <Serializable()> _
    Private Class TLicenseData

        Public Version As String
        Public IsLicensed As Boolean
        Public EvalStartDate As DateTime
        Public EvalDays As Integer
        Public ExecCount As Integer
        Public LastOpenDate As DateTime
        Public OwnerEmail As String
        Public OwnerName As String
        Public LicenseKey As String

        ''' <summary>
        ''' Returns defaultValue when the dictionary was never created or the key is absent. A key
        ''' explicitly stored as Nothing returns Nothing, not the default.
        ''' </summary>
        Default Public ReadOnly Property Properties(ByVal key As String, ByVal defaultValue As Object) As Object
            Get
                If m_properties Is Nothing Then Return defaultValue
                Dim p As Object = Nothing
                If Not m_properties.TryGetValue(key, p) Then Return defaultValue
                Return p
            End Get
        End Property

        Default Public Property Properties(ByVal key As String) As Object
            Get
                Return Properties(key, Nothing)
            End Get
            Set(ByVal value As Object)
                ' The dictionary is created on first write. Keys compare case-insensitively under
                ' the invariant culture, so "Max" and "max" address the same entry.
                If m_properties Is Nothing Then
                    m_properties = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                End If
                m_properties(key) = value
            End Set
        End Property

        Private m_properties As Dictionary(Of String, Object)

    End Class

    Private m_data As TLicenseData
    Private m_status As TLicenseStatus

    ''' <summary>
    ''' The overridable ReadLicenseData and the MustOverride LFilename and LVersion run here, before
    ''' the derived class's field initializers and constructor body. Overrides must not rely on
    ''' derived state set there.
    ''' </summary>
    Protected Sub New()
        ReadLicenseData()
    End Sub


#Region " license file "

    ''' <summary>
    ''' Назва ізольованого файлу в якому зберігаються дані про ліцензію
    ''' </summary>
    Protected MustOverride ReadOnly Property LFilename() As String

    ''' <summary>
    ''' Поточна версія програми, для якої буде перевірятись ліцензія
    ''' </summary>
    Protected MustOverride ReadOnly Property LVersion() As System.Version


#End Region


#Region " enums "

    Public Enum TLicenseStatus
        Undefined
        Licensed
        Invalid
        EvaluationMode
        EvaluationExpipred
    End Enum

#End Region


#Region " private methods "

    ''' <summary>
    ''' Зчитати з диску файл ліцензії
    ''' </summary>
    ''' <remarks>При невдачі встановлюється <see cref="Status">Invalid</see></remarks>
    Protected Overridable Sub ReadLicenseData()
        ' Never resets, so a missing file leaves the status Invalid and m_data Nothing.
        ReadLicenseData(False)
    End Sub

    Protected Sub ReadLicenseData(ByVal reset As Boolean)

        Dim store As IsolatedStorageFile = GetStore()
        Dim fname As String = LFilename
        ' No matching file name in the store means no license has been saved yet.
        If 0 = store.GetFileNames(fname).Length Then
            store.Close()
            If Not reset Then
                m_status = TLicenseStatus.Invalid
            Else
                ' With reset, a fresh unlicensed record is built. The evaluation starts at
                ' EvalCheckDate and lasts DefaultEvalDays. The record is saved at once without
                ' counting an execution.
                m_data = New TLicenseData
                With m_data
                    .IsLicensed = False
					.Version = LVersion.ToString()
                    .EvalStartDate = EvalCheckDate
                    .ExecCount = 0
                    .EvalDays = DefaultEvalDays
                    .LastOpenDate = .EvalStartDate
                End With
                m_status = TLicenseStatus.EvaluationMode
                ' Runs before the write so that defaults set by a subclass are persisted with the
                ' new record.
                SetDefaults()
                WriteLicenseData(False)
            End If
            Return
        End If

        Dim bf As New BinaryFormatter
        Dim rd As Byte()
        Try
            'reading
            Dim fs As New IsolatedStorageFileStream(fname, _
              System.IO.FileMode.Open, store)
            Dim br As New BinaryReader(fs)
            rd = br.ReadBytes(CType(fs.Length, System.Int32))

            'decrypting
            rd = ProtectedData.Unprotect(rd, Nothing, DataProtectionScope.CurrentUser)
            m_data = DirectCast(bf.Deserialize(New MemoryStream(rd)), TLicenseData)
            fs.Close()
            store.Close()

            ' A licensed record wins over the evaluation checks. EvaluationExpired reads m_data,
            ' which is already assigned at this point.
            If m_data.IsLicensed Then
                m_status = TLicenseStatus.Licensed
            ElseIf EvaluationExpired Then
                m_status = TLicenseStatus.EvaluationExpipred
            Else
                m_status = TLicenseStatus.EvaluationMode
            End If

        Catch ex As Exception
            TLog.LogWrite(ex)
            m_status = TLicenseStatus.Invalid

        End Try

    End Sub

    ''' <summary>
    ''' Serializes m_data, encrypts it for the current user, and overwrites the file through
    ''' FileMode.Create. The caller must ensure m_data is not Nothing.
    ''' </summary>
    Private Sub WriteLicenseData(ByVal increaseExecCount As Boolean)


        Dim ms As New MemoryStream
        Dim bf As New BinaryFormatter

        If increaseExecCount Then
            m_data.ExecCount += 1
        End If
        bf.Serialize(ms, m_data)

        Dim rd As Byte() = ProtectedData.Protect(ms.ToArray(), Nothing, DataProtectionScope.CurrentUser)

        Dim store As IsolatedStorageFile
        Dim fs As IsolatedStorageFileStream
        store = GetStore()
        fs = New IsolatedStorageFileStream(LFilename, System.IO.FileMode.Create, store)
        fs.Write(rd, 0, rd.Length)
        fs.Close()
        store.Close()

    End Sub

    ''' <summary>
    ''' Hook for subclasses, called only when a fresh evaluation record is created.
    ''' </summary>
    Protected Overridable Sub SetDefaults()
    End Sub

    ''' <summary>
    ''' Обробка XML ліцензії. 
    ''' </summary>
    Private Sub UpdateLicenseData(ByVal dd As XmlDocument, ByVal key As String)
        ' A new record is filled and only assigned to m_data after the whole document parses. Any
        ' exception leaves the previous license in place.
        Dim data As New TLicenseData

        Dim endDate As DateTime = TDateTime.NullDate

        'loading document
        With dd.DocumentElement

            data.OwnerEmail = .GetAttribute("ownerEmail")
            data.OwnerName = .GetAttribute("ownerName")
            data.LicenseKey = key

            ' An endDate makes this a time-limited evaluation. EvalDays counts the end day itself:
            ' an end nine days ahead gives 1 + 9 = 10. An end yesterday gives 1 - 1 = 0. An end
            ' two days ago gives max(0, -1) = 0, which is immediately expired.
            If .HasAttribute("endDate") Then
                endDate = DateTime.Parse(.GetAttribute("endDate"), System.Globalization.DateTimeFormatInfo.InvariantInfo())

                data.IsLicensed = False
                data.EvalStartDate = DateTime.Now
                data.EvalDays = Math.Max(0, 1 + (endDate.Date - data.EvalStartDate.Date).Days)
            Else
                data.IsLicensed = True
            End If


        End With

        Dim prop_key As String
        Dim prop_type As String
        Dim el As XmlElement
        Dim prop_value As String
        ' Property elements are read from a Properties child of the root. An empty key is skipped,
        ' an empty value is stored as Nothing, and an untyped value is stored as a string.
        For Each el In dd.DocumentElement.SelectNodes("Properties/Property")
            prop_key = el.GetAttribute("key")
            If String.IsNullOrEmpty(prop_key) Then Continue For

            prop_value = el.GetAttribute("value")
            If String.IsNullOrEmpty(prop_value) Then
                data.Properties(prop_key) = Nothing
                Continue For
            End If

            prop_type = el.GetAttribute("type")
            If String.IsNullOrEmpty(prop_type) Then
                data.Properties(prop_key) = prop_value
                Continue For
            End If

            ' A type name without a dot is treated as a System type, so "Int32" becomes
            ' "System.Int32".
            If prop_type.IndexOf("."c) < 0 Then
                prop_type = String.Format("System.{0}", prop_type)
            End If

            ' Type.GetType is told to throw and to ignore case. An unknown type name, or a value
            ' its converter rejects, throws out to DownloadLicenseFile, which returns False.
            Dim tc As TypeConverter = TypeDescriptor.GetConverter(Type.GetType(prop_type, True, True))
            data.Properties(prop_key) = tc.ConvertFromInvariantString(prop_value)

        Next

        m_data = data
        If data.IsLicensed Then
            m_status = TLicenseStatus.Licensed
        ElseIf EvaluationExpired Then
            m_status = TLicenseStatus.EvaluationExpipred
        Else
            m_status = TLicenseStatus.EvaluationMode
        End If
        ' The downloaded license replaces the stored file. The record's execution count starts
        ' from zero.
        WriteLicenseData(False)
    End Sub

    ''' <summary>
    ''' Завантажити файл ліцензії по мережі
    ''' </summary>
    Public Function DownloadLicenseFile(ByVal userid As String, ByVal key As String) As Boolean
        Dim wc As New WebClient
        userid = NStr(userid).Trim()
        key = NStr(key).Trim()
        ' The template takes the trimmed user id as {0} and the key as {1}, both URL-escaped.
        Dim url As String = String.Format(LicenseServiceUrlTemplate, _
            Uri.EscapeDataString(userid), Uri.EscapeDataString(key))
        Dim userAgent As String = Me.UserAgent

        Dim s As Stream = Nothing
        Try
            wc.Encoding = Encoding.UTF8
            If Not String.IsNullOrEmpty(userAgent) Then
                wc.Headers.Add("user-agent", userAgent)
            End If

            s = wc.OpenRead(url)
            Dim xd1 As New XmlDocument
            ' With no resolver, the loader does not fetch external DTDs or entities referenced by
            ' the response.
            xd1.XmlResolver = Nothing
            xd1.Load(s)

            UpdateLicenseData(xd1, key)

            Return True
        Catch ex As Exception
            TLog.LogWrite(ex)
            Return False

        Finally
            If s IsNot Nothing Then s.Dispose() : s = Nothing
            If wc IsNot Nothing Then wc.Dispose() : wc = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Створити або відкрити ізольоване сховище Ліцензій
    ''' </summary>
    ''' <remarks>Перевантажте цей метод, якщо потрібно використовувати інше ізольоване сховище</remarks>
    Protected Overridable Function GetStore() As IsolatedStorageFile
        ' The store is per user and scoped to the application domain and assembly identity, so
        ' LFilename is resolved inside that scope.
        Return IsolatedStorageFile.GetUserStoreForDomain()
    End Function

#End Region


#Region " protected methods "

    ''' <summary>
    ''' Додаткові властивості ліцензії
    ''' </summary>
    ''' <param name="key">Ключ властивості</param>
    ''' <returns>Значення властивості в m_data.properties, чи Nothing, якщо його там немає</returns>
	Default Protected Property Properties(ByVal key As String) As Object
		Get
            ' Without a loaded record the write is silently dropped. Writes are not saved until
            ' the record is written again.
            If m_data Is Nothing Then Return Nothing
			Return m_data.Properties(key)
		End Get
		Set(ByVal value As Object)
            If m_data Is Nothing Then
                Return
            End If
			m_data.Properties(key) = value
		End Set
	End Property

    ''' <summary>
    ''' Додаткові властивості ліцензії
    ''' </summary>
    ''' <param name="key">Ключ властивості</param>
    ''' <param name="defaultValue">Значення за замовчуванням</param>
    ''' <returns>Значення властивості в m_data.properties, чи <paramref name="defaultValue"/>, якщо його там немає</returns>
    Default Protected ReadOnly Property Properties(ByVal key As String, ByVal defaultValue As Object) As Object
        Get
            Return If(m_data Is Nothing, _
                defaultValue, _
                m_data.Properties(key, defaultValue))
        End Get
    End Property


    ''' <summary>
    ''' Serves as "today" for days-left and expiry checks and as the start of a reset evaluation.
    ''' Overriding it shifts both.
    ''' </summary>
    Protected Overridable ReadOnly Property EvalCheckDate() As DateTime
        Get
			Return DateTime.Now
        End Get
    End Property

    Protected Overridable ReadOnly Property DefaultEvalDays() As Integer
        Get
            Return 30
        End Get
    End Property

#End Region


#Region " public methods "

    Public ReadOnly Property Version() As String
        Get
            If m_data Is Nothing Then Return Nothing
            Return m_data.Version
        End Get
    End Property


    Public ReadOnly Property Status() As TLicenseStatus
        Get
            Return m_status
        End Get
    End Property

    ''' <summary>
    ''' Чи ліцензія є діючою
    ''' </summary>
    Public ReadOnly Property IsLicensed() As Boolean
        Get
            Return (m_status = TLicenseStatus.Licensed)
        End Get
    End Property

    Public ReadOnly Property EvalStartDate() As Nullable(Of DateTime)
        Get
            If m_data Is Nothing Then Return Nothing
            Return New Nullable(Of DateTime)(m_data.EvalStartDate)
        End Get
    End Property

    Public ReadOnly Property OwnerName() As String
        Get
            If m_data Is Nothing Then Return Nothing
            Return m_data.OwnerName
        End Get
    End Property

    Public ReadOnly Property OwnerEmail() As String
        Get
            If m_data Is Nothing Then Return Nothing
            Return m_data.OwnerEmail
        End Get
    End Property

    Public ReadOnly Property LicenseKey() As String
        Get
            If m_data Is Nothing Then Return Nothing
            Return m_data.LicenseKey
        End Get
    End Property

    Public ReadOnly Property EvalEndDate() As Nullable(Of DateTime)
        Get
            If m_data Is Nothing Then Return Nothing
            ' A zero or negative evaluation length reports no end date.
            If m_data.EvalDays <= 0 Then Return Nothing
            With m_data
                ' The end is start day + 1 + EvalDays. Starting on day D with 30 days gives D +
                ' 31.
                Return New Nullable(Of DateTime)(.EvalStartDate.Date.AddDays(1 + .EvalDays))
            End With
        End Get
    End Property

    ''' <summary>
    ''' True for any loaded unlicensed record, including one whose evaluation has expired.
    ''' </summary>
    Public ReadOnly Property EvaluationMode() As Boolean
        Get
            If m_data Is Nothing Then Return False
            If m_data.IsLicensed Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property EvalDaysLeft() As Integer
        Get
            If Not EvaluationMode Then Return -1
            If m_data Is Nothing Then Return -1
            ' Elapsed days compare today's date with the start including its time of day, then
            ' truncate. Starting at noon and checking the next day gives 0.5, which truncates to 0
            ' elapsed. With 30 days and 12 elapsed the result is 18. With 40 elapsed it is clamped
            ' to 0. It returns -1 when licensed or when no record exists.
            Return Math.Max(0, m_data.EvalDays - _
                CInt(Math.Truncate((EvalCheckDate.Date - EvalStartDate.Value).TotalDays)))
        End Get
    End Property

    Public ReadOnly Property EvaluationExpired() As Boolean
        Get
            ' Expiry is reported only for an unlicensed record whose clamped days-left has reached
            ' 0.
            If Not EvaluationMode Then Return False
            If 0 <> EvalDaysLeft Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Адреса сервісу з ліцензіями. Містить два параметри: 1=userid ліцензії; 2=сам ключ
    ''' </summary>
    Protected MustOverride ReadOnly Property LicenseServiceUrlTemplate() As String

    ''' <summary>
    ''' UserAgent, що використовується при завантаженні ліцензії
    ''' </summary>
    Protected MustOverride ReadOnly Property UserAgent() As String

#End Region

End Class
