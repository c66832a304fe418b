' Creates a new project file from a dialog's path and name fields. A base handler runs the shared
' steps, and two subclasses supply the file extension, an optional extra check and the actual
' creation. Create checks the required fields and calls the Validate hook. It then makes sure the
' folder exists, adds the extension and asks before replacing an existing file. Finally it calls
' CreateInternal under a wait cursor.
Option Strict On
Imports trig.windows

Public MustInherit Class DblProjectCreateHandler

	Protected MustOverride ReadOnly Property ProjectFileExtension() As String

	Protected MustOverride Sub CreateInternal(ByVal app As DblApp, ByVal ctl As DblProjetCreateCtl, ByVal path As String)

	Public Function Create(ByVal app As DblApp, ByVal ctl As DblProjetCreateCtl) As Boolean
		' Both fields are required, so a missing one returns False before anything is checked or
		' written on disk.
		If ctl.txtPath.TValueIsNull OrElse ctl.txtNom.TValueIsNull Then
			TMsgbox.Warn(My.Resources.prj_new_nullFields)
			Return False
		End If
		If Not Validate(app, ctl) Then
			Return False
		End If
		Try
			Dim path As String = ctl.txtPath.Text
			If Not IO.Directory.Exists(path) Then
				If Not TMsgbox.QuestionYesNo1(My.Resources.prj_new_createDirPrompt) Then
					Return False
				End If
				IO.Directory.CreateDirectory(path)
			End If
			path = IO.Path.Combine(path, ctl.txtNom.Text)
			Dim ext As String = ProjectFileExtension
			' The extension is added only when the name lacks it, ignoring case, so "Plan.DBL"
			' stays as it is while "Plan" becomes "Plan.dbl".
			If Not path.EndsWith(ext, StringComparison.CurrentCultureIgnoreCase) Then
				path &= ext
			End If
			If IO.File.Exists(path) AndAlso Not TMsgbox.WarnOkCancel2(My.Resources.prj_new_replacePrompt) Then
				Return False
			End If
			TCurrentCursor.SetWait()
			CreateInternal(app, ctl, path)
			Return True
		Catch x As Exception
			' Failures are shown in a dialog, and Create then continues on to return False.
			DblExceptionDlg.DisplayException(x)
		Finally
			' This runs on every exit, including the early returns before SetWait, so the default
			' cursor is always restored.
			TCurrentCursor.SetDefault()
		End Try
		Return False
	End Function

	Protected Overridable Function Validate(ByVal app As DblApp, ByVal ctl As DblProjetCreateCtl) As Boolean
		Return True
	End Function

End Class

Public Class DblProjectCreateHandlerJet
	Inherits DblProjectCreateHandler

	Protected Overrides ReadOnly Property ProjectFileExtension() As String
		Get
			Return ".dbl"
		End Get
	End Property

	Protected Overrides Sub CreateInternal(ByVal app As DblApp, ByVal ctl As DblProjetCreateCtl, ByVal path As String)
		app.CreateProject(DblDbConnectInfo.CreateFromFile(path), True)
	End Sub

End Class

Public Class DblProjectCreateHandlerSql
	Inherits DblProjectCreateHandler


	Protected Overrides ReadOnly Property ProjectFileExtension() As String
		Get
			Return ".dblcn"
		End Get
	End Property

	Protected Overrides Sub CreateInternal(ByVal app As DblApp, ByVal ctl As DblProjetCreateCtl, ByVal path As String)
		' The connection info is built from the chosen path, then filled from the psql control
		' before the project is created.
		Dim cnxnfo As DblDbConnectInfo = DblDbConnectInfo.CreateNew(path, DblDbType.[MSSQL])
		ctl.psql.DblUpdateConnectInfo(cnxnfo)
		app.CreateProject(cnxnfo, True)
	End Sub

	Protected Overrides Function Validate(ByVal app As DblApp, ByVal ctl As DblProjetCreateCtl) As Boolean
		' Runs before any folder is created, so invalid SQL settings stop Create without touching
		' the disk.
		Return ctl.psql.DblValidate()
	End Function

End Class
