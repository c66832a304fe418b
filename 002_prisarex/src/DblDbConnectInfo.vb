' Describes how to reach a database: either a Jet or ACE file recognised by its extension, or an
' XML connection file naming a Jet or ACE path or a SQL Server connection string and user.
' Instances come only from the shared Create methods, because the constructor is private, and they
' start with an empty connection string and exclusive mode on. GetConnectionString adds or strips
' login keys on a copy, and WriteConnectionFile saves the SQL Server form as XML without the
' password. DblDbFieldDef describes one column for table creation.
Imports System.Collections.Generic
Imports System.Xml
Imports Microsoft.VisualBasic
Imports trig
Imports trig.trig_lib

Public Class DblDbConnectInfo
	Private m_file As String
	Private m_dbtype As DblDbType
	Private m_cn As TDbConnectString
	Private m_user As String
	Private m_password As String
	Private m_exclusive As Boolean

	''' <summary>
	''' Sets only the path and type; exclusive mode stays at the constructor's True.
	''' </summary>
	Public Shared Function CreateNew(path As String, dbtype As DblDbType) As DblDbConnectInfo
		Dim x As New DblDbConnectInfo
		x.m_file = path
		x.m_dbtype = dbtype
           Return x
	End Function

	Public Shared Function CreateFromFile(path As String) As DblDbConnectInfo
		Dim x As DblDbConnectInfo
		' The extension is compared in lower case: .dbl and .mdb open as Jet, .dbla and .accdb as
		' ACE. Anything else, including no extension, is parsed as an XML connection file.
		Dim ext = System.IO.Path.GetExtension(path).ToLower()

		Select Case ext
			Case ".dbl", ".mdb"
				x = New DblDbConnectInfo()
				x.m_file = path
				x.m_dbtype = DblDbType.Jet
			Case ".dbla", ".accdb"
				x = New DblDbConnectInfo()
				x.m_file = path
				x.m_dbtype = DblDbType.Ace
			Case Else
				x = DblDbConnectInfo.CreateFromConnectionFile(path)
		End Select
           Return x
	End Function

	Public Shared Function CreateFromConnectionFile(path As String) As DblDbConnectInfo
		Dim xdoc As New XmlDocument()
		Dim ct As String
           ' With no resolver, external DTDs and entities referenced by the file are not fetched.
           xdoc.XmlResolver = Nothing
           xdoc.Load(path)
		' Reads the Connect element directly under the root; if it is absent, x is Nothing and the
		' next line throws.
		Dim x As XmlElement = CType(xdoc.DocumentElement.SelectSingleNode("Connect"), XmlElement)
		' GetAttribute returns an empty string for a missing attribute, which ends in the
		' unsupported-type exception.
		Dim type As String = x.GetAttribute("type").ToLower()

           Select Case type
               Case "jet"
                   Return CreateFromJetConnectionFile(x, False)
               Case "ace"
                   Return CreateFromJetConnectionFile(x, True)
               Case Else
                   ct = x.GetAttribute("connect")
           End Select

		Select Case type
			Case "sql"
				Dim n = New DblDbConnectInfo()
				' File is set to the connection file itself, so WriteConnectionFile() without
				' arguments rewrites that file; no password is read from it.
				n.m_file = path
				n.m_dbtype = DblDbType.SqlServer
				n.ConnectionString = ct
				n.User = x.GetAttribute("user")
				Return n
			Case Else
				Throw New Exception(String.Format("Unsupported database type: {0}", type))
		End Select
	End Function

	Private Shared Function CreateFromJetConnectionFile(cne As XmlElement, ace As Boolean) As DblDbConnectInfo
		Dim path As String = cne.GetAttribute("path")
           Dim sem As String = cne.GetAttribute("exclusive")
           Dim omx As Boolean

		' An absent or empty exclusive attribute means exclusive; otherwise the text is converted
		' by NBool.
		If Not String.IsNullOrEmpty(sem) Then
			omx = NBool(sem)
		Else
			omx = True
		End If

		Dim n = New DblDbConnectInfo()
		n.m_file = path
           If ace Then
               n.m_dbtype = DblDbType.Ace
           Else
               n.m_dbtype = DblDbType.Jet
           End If
           n.m_exclusive = omx
		Return n
	End Function

	Private Sub New()
		m_cn = New TDbConnectString(String.Empty)
		m_exclusive = True
	End Sub

	Public ReadOnly Property File() As String
		Get
			Return m_file
		End Get
	End Property

	Public ReadOnly Property DatabaseType() As DblDbType
		Get
			Return m_dbtype
		End Get
	End Property

	''' <summary>
	''' Works on a clone, so the stored string never gains login keys. With a user, User and
	''' Password are set and Trusted_Connection is removed. Without one, User and Password are
	''' removed and Trusted_Connection=yes is set. With includeLogin False the stored keys are
	''' returned unchanged.
	''' </summary>
	Public Function GetConnectionString(includeLogin As Boolean) As String
		Dim n = m_cn.Clone()
		If includeLogin Then
               If (Not String.IsNullOrEmpty(m_user)) Then
                   n("User") = m_user
                   n("Password") = m_password
                   n.Remove("Trusted_Connection")
               Else
                   n.Remove("User")
                   n.Remove("Password")
                   n("Trusted_Connection") = "yes"
               End If
           End If
		Return n.ToString()
	End Function

       Public Property ConnectionString() As String
           Get
               Return m_cn.ToString()
           End Get
           Set(value As String)
               ' Replaces the whole parsed string, so any Server or Database set earlier is lost.
               m_cn = New TDbConnectString(value)
           End Set
       End Property

	''' <summary>
	''' Server and Database read and write keys of the current connection string object.
	''' </summary>
	Public Property Server() As String
		Get
			Return m_cn.Server
		End Get
		Set(value As String)
			m_cn.Server = value
		End Set
	End Property

	Public Property Database() As String
		Get
			Return m_cn.Database
		End Get
		Set(value As String)
			m_cn.Database = value
		End Set
	End Property

	Public Property User() As String
		Get
			Return m_user
		End Get
		Set(value As String)
			m_user = value
		End Set
	End Property

	Public ReadOnly Property HasUser() As Boolean
		Get
			Return Not String.IsNullOrEmpty(m_user)
		End Get
	End Property

	Public Property Password() As String
		Get
			Return m_password
		End Get
		Set(value As String)
			m_password = value
		End Set
	End Property

	Public Property ExclusiveMode() As Boolean
		Get
			Return m_exclusive
		End Get
		Set(value As Boolean)
			m_exclusive = value
		End Set
	End Property


       ''' <summary>
       ''' True for every type except Jet and ACE, which among the types handled here leaves
       ''' SqlServer.
       ''' </summary>
       Public ReadOnly Property RequiresLogin() As Boolean
           Get
               Return Not ((Me.DatabaseType = DblDbType.Jet) OrElse (Me.DatabaseType = DblDbType.Ace))
           End Get
       End Property

       ''' <summary>
       ''' True when a login is needed but no user is set, which is the case where
       ''' GetConnectionString uses Trusted_Connection.
       ''' </summary>
       Public ReadOnly Property AutoLogin() As Boolean
           Get
               Return RequiresLogin AndAlso (Not HasUser)
           End Get
       End Property

       ''' <summary>
       ''' Overwrites file with UTF-8 XML of type sql, holding the connection string without login
       ''' keys and the user if one is set. Values are escaped for XML attributes. The password is
       ''' never written, so it must be supplied again after the file is read back.
       ''' </summary>
       Public Sub WriteConnectionFile(file As String)
           Dim sw As New System.IO.StreamWriter(file, False, System.Text.Encoding.UTF8)

           sw.WriteLine("<?xml version=""1.0"" encoding=""utf-8"" ?>")
           sw.WriteLine()
           sw.WriteLine("<Prisarex>")
           sw.WriteLine()
           sw.WriteLine("    <Connect")
           sw.WriteLine("        type=""sql""")
           sw.WriteLine("        connect=""{0}""", System.Security.SecurityElement.Escape(GetConnectionString(False)))
           If HasUser Then
               sw.WriteLine("        user=""{0}""", System.Security.SecurityElement.Escape([User]))
           End If
           sw.WriteLine("    />")
           sw.WriteLine()
           sw.WriteLine("</Prisarex>")

           sw.Close()
       End Sub


       Public Sub WriteConnectionFile()
           WriteConnectionFile(Me.File)
       End Sub

   End Class

''' <summary>
''' Column description consumed by CreateTable. Null True allows nulls, and Length 0 means no
''' length, which Jet maps to memo for strings.
''' </summary>
Public Class DblDbFieldDef
       Public ReadOnly Name As String
       Public ReadOnly Type As TypeCode
       Public ReadOnly Null As Boolean
       Public ReadOnly Length As Integer

       Public Sub New(name As String, type As TypeCode, null As Boolean, length As Integer)
           Me.Name = name
           Me.Type = type
           Me.Null = null
           Me.Length = length
       End Sub
	Public Sub New(name As String, type As TypeCode, null As Boolean)
           Me.New(name, type, null, 0)
       End Sub
	''' <summary>
	''' The shorter constructors default to nullable and length 0; the ones taking an integer length
	''' fix the type to String.
	''' </summary>
	Public Sub New(name As String, type As TypeCode)
           Me.New(name, type, True, 0)
       End Sub

       Public Sub New(name As String, length As Integer, null As Boolean)
           Me.New(name, TypeCode.String, null, length)
	End Sub
       Public Sub New(name As String, length As Integer)
           Me.New(name, TypeCode.String, True, length)
       End Sub
   End Class
