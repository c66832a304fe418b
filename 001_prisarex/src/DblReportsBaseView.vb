' Drives a report dialog: it prepares a target-file selector, offers a cedex merge option when the
' data file has both postal-code and city fields, remembers the chosen output path per report
' class, and validates the target before handing off to a subclass. Subclasses plug in through
' DblInitReport and DblBuildReport, which return False here; the sealed DblInitialiserInterne and
' DblAcceptInternal call them as their final step. After an asynchronous run that was not
' canceled, the file in m_outputFile is opened with the shell, and DblSaveSettings persists the
' selector path only when it still equals that file.
Imports trig
Imports trig.windows

Partial Public Class DblReportsBaseView

    ''' <summary>
    ''' Nothing until assigned; DblSaveSettings exits while it is Nothing, and DblRunAfterAsyncExec
    ''' opens nothing while it is Nothing or empty.
    ''' </summary>
    Protected m_outputFile As String ' full path

#Region " Cedex merge "

    ''' <summary>
    ''' True only when the data file has both a postal-code and a city field; it both shows the
    ''' cedex panel and gates DblCedexMerge, so a checked box alone does not enable merging.
    ''' </summary>
    Private m_fcedex As Boolean

#End Region

#Region " Init "

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    Protected NotOverridable Overrides Function DblInitialiserInterne() As Boolean
        fsel.FsFilter = My.Resources.rptTargetFileFilter
        fsel.FsInitialDirectory = m_file.Projet.Ctrl.UserDir
        fsel.FsTitle = My.Resources.rpt_selectTargetFile_title
        ' If either field lookup gives Nothing, the cedex option is hidden and DblCedexMerge stays
        ' False.
        Dim cpcode As DblField = m_file.ChampId(DblFieldId.CodePostal)
        Dim ccommune As DblField = m_file.ChampId(DblFieldId.Ville)
        If cpcode Is Nothing OrElse ccommune Is Nothing Then
            m_fcedex = False
        Else
            ' The merge box starts checked only when the city field's Name is null or empty.
            chkCedexMerge.Checked = String.IsNullOrEmpty(ccommune.Name)
            m_fcedex = True
        End If
        Me.pcedex.Visible = m_fcedex
        ' The subclass hook's result becomes the initialisation result; the base hook returns
        ' False unless overridden.
        Return Me.DblInitReport
    End Function

    Protected Overridable Overloads Function DblInitReport() As Boolean
        Return False
    End Function

#End Region

#Region " Params & options "

    ''' <summary>
    ''' Defaults to the runtime class name, because GetType reports the actual object type even
    ''' through MyClass; it forms the middle part of every settings key.
    ''' </summary>
    Protected Overridable ReadOnly Property DblCurrentReportId() As String
        Get
            Return MyClass.GetType.Name
        End Get
    End Property

    <System.ComponentModel.Browsable(False)> _
    Protected ReadOnly Property DblCedexMerge() As Boolean
        Get
            If Me.m_fcedex AndAlso Me.chkCedexMerge.Checked() Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' {0} in tmpl is replaced by the data file name without extension, and the result is placed in
    ''' the project's user directory. For example tmpl "{0}_stats" with Nom "C:\data\clients.dbf"
    ''' gives "clients_stats" in UserDir, plus an extension chosen by record count: 50000 records
    ''' gives .xls, 50001 gives .csv.
    ''' </summary>
    Protected Function DblFormaterPath(ByVal tmpl As String) As String
        Dim path As String = String.Format( _
                             tmpl, IO.Path.GetFileNameWithoutExtension( _
                             m_file.Nom))
        Dim ext As String
        If Me.m_file.RecordCount <= 50000 Then
            ext = ".xls"
        Else
            ext = ".csv"
        End If
        path = IO.Path.Combine(Me.m_prj.Ctrl.UserDir, path) & ext
        Return path
    End Function

    Protected Sub DblInitialiserPath(ByVal tmpl As String)
        Me.fsel.FsCurrentFile = Me.DblFormaterPath(tmpl)
    End Sub

    ''' <summary>
    ''' IO.File.Create truncates an existing file, so a successful check leaves the target empty or
    ''' newly created; on IOException the error is logged and the user is warned with the file name
    ''' only.
    ''' </summary>
    Protected Function DblCheckTargetFileWritable(ByVal target As String) As Boolean
        Try
            Dim stream As IO.Stream = IO.File.Create(target)
            stream.Close()
        Catch ex As IO.IOException
            ' not writable
            TLog.LogWrite(ex)
            TMsgbox.Warn(My.Resources.fileNotWriteable, IO.Path.GetFileName(target))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Shows the limit notice only in evaluation mode with a positive ExportMaxRecords; every
    ''' branch returns True, so callers never stop on this result.
    ''' </summary>
    Protected Function DblShowExportLimitWarning() As Boolean
        Dim lic As DblLicense = DblLicense.Current
        If Not lic.EvaluationMode() OrElse lic.ExportMaxRecords <= 0 Then
            Return True
        End If
        TMsgbox.Info(My.Resources.evalExportLimitWarning, lic.ExportMaxRecords)
        Return True
    End Function

    ''' <summary>
    ''' Key layout is prefix.reportId.name; for a view class named RptSales, DblSettingsKey("path")
    ''' yields "rpt.RptSales.path".
    ''' </summary>
    Default Protected Overridable Overloads ReadOnly Property DblSettingsKey(ByVal k As String, ByVal pre As String) As String
        Get
            Return String.Format("{0}.{1}.{2}", pre, Me.DblCurrentReportId, k)
        End Get
    End Property

    Default Protected Overridable Overloads ReadOnly Property DblSettingsKey(ByVal k As String) As String
        Get
            Return Me.DblSettingsKey(k, "rpt")
        End Get
    End Property

    ''' <summary>
    ''' The path is persisted only when a file is loaded, the selector holds a path, and that path
    ''' equals m_outputFile by ordinal comparison, which is case-sensitive: "C:\A.xls" and
    ''' "c:\a.xls" count as different, so nothing is saved.
    ''' </summary>
    Public Overrides Sub DblSaveSettings()
        If Me.m_file Is Nothing Then
            Exit Sub
        End If
        Dim out As String = Me.fsel.FsCurrentFile()
        If String.IsNullOrEmpty(out) Then
            Exit Sub
        End If
        If Me.m_outputFile Is Nothing Then
            Exit Sub
        End If
        If 0 <> String.CompareOrdinal(m_outputFile, out) Then
            Exit Sub
        End If
        Me.m_file.Settings.Set(Me.DblSettingsKey("path"), out)
        Me.m_file.Settings.Save(False)
    End Sub

    Public Overrides Sub DblRestoreSettings()
        If Me.m_file Is Nothing Then
            Exit Sub
        End If
        ' A missing or empty stored path leaves the selector's current file untouched; the base
        ' restore runs afterwards in both cases.
        Dim out As String = Me.m_file.Settings.GetString(Me.DblSettingsKey("path"))
        If Not String.IsNullOrEmpty(out) Then
            Me.fsel.FsCurrentFile = out
        End If
        MyBase.DblRestoreSettings()
    End Sub

#End Region

#Region " Execute "

    ''' <summary>
    ''' The output is opened with the shell only after a run that was not canceled and produced an
    ''' existing file; the base handler runs in every case.
    ''' </summary>
    Protected Overrides Sub DblRunAfterAsyncExec(ByVal canceled As Boolean)
        If Not canceled AndAlso Not String.IsNullOrEmpty(Me.m_outputFile) AndAlso _
            IO.File.Exists(Me.m_outputFile) Then
            tgWindowsForms.shlOpenFile(Me.m_outputFile)
        End If
        MyBase.DblRunAfterAsyncExec(canceled)
    End Sub

    ''' <summary>
    ''' Validation order: obtain a path (prompting if the selector is empty and stopping if the
    ''' dialog returns False), require an existing directory, confirm replacement of an existing
    ''' file, then check the format before DblBuildReport writes it.
    ''' </summary>
    Protected NotOverridable Overrides Function DblAcceptInternal() As Boolean
        Dim target As String = Me.fsel.FsCurrentFile()
        If String.IsNullOrEmpty(target) Then
            If Not Me.fsel.TSelectFile() Then
                Return False
            End If
            target = Me.fsel.FsCurrentFile()
        End If
        Dim dir As String = IO.Path.GetDirectoryName(target)
        If Not IO.Directory.Exists(dir) Then
            TMsgbox.Warn(My.Resources.dirNotFound, dir)
            Return False
        End If
        If IO.File.Exists(target) Then
            ' replace?
            If Not TMsgbox.QuestionYesNo1(My.Resources.fileReplacePrompt) Then
                Return False
            End If
        End If
        ' CheckIfExcelIsInstalled returns 0 when no Excel registration is found and -1 when its
        ' version cannot be parsed. With -1, .xls passes because only 0 is rejected, while .xlsx
        ' fails since -1 < 12.
        Dim excelVer As Integer = DblReportsWriter.CheckIfExcelIsInstalled()
        ' Lowercasing makes "REPORT.XLSX" match the .xlsx case; any extension outside both lists
        ' is refused with a warning.
        Dim ext As String = IO.Path.GetExtension(target).ToLower()
        Select Case ext
            Case ".txt", ".csv", ".html", ".htm", ".xml"
                ' *** no check

            Case ".xls", ".xlsx"
                If excelVer = 0 Then
                    TMsgbox.Warn(My.Resources.rpt_ExcelNotInstalled)
                    Return False
                End If
                If ext = ".xlsx" AndAlso excelVer < 12 Then
                    TMsgbox.Warn(My.Resources.rpt_Excel12NotInstalled)
                    Return False
                End If
            Case Else
                TMsgbox.Warn(My.Resources.rpt_UnknownFormat, ext)
                Return False
        End Select
        If Not Me.DblBuildReport(target) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Receives a path already validated by DblAcceptInternal; the base returns False, so a view
    ''' that does not override it never completes acceptance.
    ''' </summary>
    Protected Overridable Overloads Function DblBuildReport(ByVal targetFile As String) As Boolean
        Return False
    End Function

#End Region

End Class
