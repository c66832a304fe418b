' Supplies the application-specific settings of the base license: storage file name, version,
' activation URL template, user agent, default limits and evaluation check date. Before base
' reading it consumes a one-shot registry flag and passes it on as a Boolean. Limits live in the
' base Properties table, seeded by SetDefaults and read back as typed properties. Current is one
' shared instance, also used by GetEvalText to build the evaluation message.
Imports System.Text.RegularExpressions
Imports trig
Imports Microsoft.Win32
Imports System.Reflection

Public Class DblLicense
    Inherits trig.TLicense

    ''' <summary>
    ''' Matches four groups of four letters or digits joined by hyphens, any case, with optional
    ''' surrounding spaces. It is unanchored, so it also matches inside a longer string.
    ''' </summary>
    Public Shared ReadOnly KeyFormatCheckRegex As New Regex("\s*([0-9A-Z]{4}-){3}[0-9A-Z]{4}\s*", RegexOptions.IgnoreCase)

    Private Const Filename As String = "dbl"
    Private Const RsKey As String = "Software\Trig\Prisarex"
    Private Const RsValueName As String = "rubulon"
    Private Const DefaultUrl As String = "http://product.example/activation/licenses"

    Public Const DefMaxRecords As Integer = 50000
    Private Const DefMaxFiles As Integer = 2
    Private Const DefExportMaxRecords As Integer = 100


    Public Shared ReadOnly Current As New DblLicense()

    Public Shared Function GetEvalText() As String
        If Current.EvaluationMode Then
            ' For example, 0 or fewer days uses appEval0, exactly 1 uses appEval1, and 5 uses
            ' appEval.
            Select Case Current.EvalDaysLeft
                Case Is <= 0
                    Return String.Format(My.Resources.appEval0, Current.EvalDaysLeft)
                Case 1
                    Return String.Format(My.Resources.appEval1, Current.EvalDaysLeft)
                Case Else
                    Return String.Format(My.Resources.appEval, Current.EvalDaysLeft)
            End Select
        End If

        Return String.Empty
    End Function


    Public Sub New()
    End Sub


    Protected Overrides Sub ReadLicenseData()
        Dim key As RegistryKey
        Dim tt As Integer

        ' Opened writable because the value is deleted right after being read.
        key = Registry.CurrentUser.OpenSubKey(RsKey, True)
        If key Is Nothing Then
            tt = 0
        Else
            tt = NInteger(key.GetValue(RsValueName, 0))
            ' Deleting the value makes the flag apply to one read only; missing keys or values
            ' give 0.
            key.DeleteValue(RsValueName, False)
            key.Close()
        End If

        ' True is passed only when the stored value was exactly 1.
        MyBase.ReadLicenseData(tt = 1)
    End Sub


    ''' <summary>
    ''' AllowMultipleProjects gets no default here.
    ''' </summary>
    Protected Overrides Sub SetDefaults()
        Properties("MaxRecords") = DefMaxRecords
        Properties("MaxFiles") = DefMaxFiles
        Properties("ExportMaxRecords") = DefExportMaxRecords
    End Sub

    Protected Overrides ReadOnly Property EvalCheckDate() As Date
        Get
            Dim app1 As DblApp

            app1 = DblApp.Current
            If app1 IsNot Nothing Then
                If app1.DevMode = True Then
                    ' In developer mode a configured test date replaces the check date, but only
                    ' if it is today or later.
                    If My.Settings.licenseTestDate >= Date.Today Then
                        Return My.Settings.licenseTestDate
                    End If
                End If
            End If

            Return MyBase.EvalCheckDate
        End Get
    End Property

    Protected Overrides ReadOnly Property LFilename() As String
        Get
            Return Filename
        End Get
    End Property

    Protected Overrides ReadOnly Property LVersion() As System.Version
        Get
            Return Me.GetType.Assembly.GetName.Version
        End Get
    End Property

    Protected Overrides ReadOnly Property LicenseServiceUrlTemplate() As String
        Get
            Dim vl As String

            vl = My.Settings.activationUrl
            If String.IsNullOrEmpty(vl) Then vl = DefaultUrl
            ' For example, a setting of "base" becomes "base/{0}-{1}", while "base/" gains no
            ' second slash.
            If Not vl.EndsWith("/") Then vl &= "/"
            vl &= "{0}-{1}"

            Return vl
        End Get
    End Property

    Protected Overrides ReadOnly Property UserAgent() As String
        Get
            Return String.Format("{0} version={1}", "Prisarex", Me.GetType().Assembly.GetName().Version.ToString(4))
        End Get
    End Property


    ''' <summary>
    ''' Read from the Properties table, whose entries SetDefaults seeds.
    ''' </summary>
    ReadOnly Property MaxRecords() As Integer
        Get
            Return NInteger(Properties("MaxRecords"))
        End Get
    End Property

    ReadOnly Property MaxFiles() As Integer
        Get
            Return NInteger(Properties("MaxFiles"))
        End Get
    End Property

    ReadOnly Property ExportMaxRecords() As Integer
        Get
            Return NInteger(Properties("ExportMaxRecords"))
        End Get
    End Property

    ReadOnly Property AllowMultipleProjects() As Boolean
        Get
            Return NBool(Properties("AllowMultipleProjects"))
        End Get
    End Property
End Class
