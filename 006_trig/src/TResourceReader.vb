' Finds embedded resources by matching the start of a dotted resource name against the names of
' loaded assemblies. The shared readers all build on OpenResourceStream and return the resource as
' text, an XmlDocument, a compiled XSLT transform or a file copy. An instance wraps a
' ResourceManager with an optional key prefix and a parent reader to fall back to, and fills %1,
' %2 and so on with arguments.
Imports System.Resources
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Xml.XPath

' Easy access to resources in libraries (DLLs).

Public Class TResourceReader
    
    ' Opens a stream  for the specified resource.
    ' The resource name is a dotted path, where the first path component
    ' is the name of the assembly (without the dll extension).
    Public Shared Function OpenResourceStream(resid As String) As Stream
        Dim al As Assembly
        Dim alName As String
        Dim prevLen As Integer = 0
        Dim bestAl As Assembly = Nothing
        For Each al In  AppDomain.CurrentDomain.GetAssemblies()
            alName = al.GetName().Name.ToLower() & "."
            ' Each assembly name is lowercased, a dot is added, and it is compared
            ' case-insensitively with the start of resid; it must be strictly shorter than resid.
            ' For "foo.bar.data.xml", both "foo." and "foo.bar." match, and the longer one,
            ' "foo.bar.", wins at the next check.
            If alName.Length < resid.Length AndAlso 0 = String.Compare(alName, 0, resid, 0, alName.Length, True) Then
                If alName.Length > prevLen Then
                    bestAl = al
                    prevLen = alName.Length
                End If
            End If
        Next
        ' With no matching assembly the function ends without a Return and yields Nothing, so
        ' every caller has to check for Nothing.
        If Not bestAl Is Nothing Then
            Return bestAl.GetManifestResourceStream(resid)
        End If
    End Function
    
    ' Reads the resource identified by resid as text.
    Public Shared Function ReadResourceText(resid As String, encoding As Encoding) As StringBuilder
        Dim str As Stream = OpenResourceStream(resid)
        If str Is Nothing Then Return Nothing
        Dim sr As StreamReader = New StreamReader(str, encoding)
        ReadResourceText = New StringBuilder
        ReadResourceText.Append(sr.ReadToEnd())
        ' Closing the StreamReader also closes the resource stream.
        sr.Close()
    End Function
    
    Public Shared Function ReadResourceText(resid As String) As StringBuilder
        ' Uses the platform's default encoding, so the resource has to be saved in that encoding.
        Return ReadResourceText(resid, Encoding.Default)
    End Function
    
    Public Shared Function ReadResourceXmlDocument(resid As String, preserveWhitespace As Boolean) As System.Xml.XmlDocument
        Dim str As Stream = OpenResourceStream(resid)
        If str Is Nothing Then Return Nothing
        Try
            ReadResourceXmlDocument = New System.Xml.XmlDocument
            ReadResourceXmlDocument.PreserveWhitespace = preserveWhitespace
            ' Load runs inside the Try, so the stream is closed even when parsing throws.
            ReadResourceXmlDocument.Load(str)
        Finally
            str.Close()
        End Try
    End Function
    
    Public Shared Function ReadResourceXmlDocument(resid As String) As System.Xml.XmlDocument
        Return ReadResourceXmlDocument(resid, False)
    End Function
    
    Public Shared Function ReadResourceXslTransform(resid As String, preserveWhitespace As Boolean) As System.Xml.Xsl.XslCompiledTransform
        Dim doc As System.Xml.XmlDocument = ReadResourceXmlDocument(resid, preserveWhitespace)
        If doc Is Nothing Then Return Nothing
        ReadResourceXslTransform = New System.Xml.Xsl.XslCompiledTransform
        ' Passing Nothing for the settings and the resolver means the default XSLT settings apply
        ' and no external URIs are resolved.
        ReadResourceXslTransform.Load(doc, Nothing, Nothing)
    End Function
    
    Public Shared Function ReadResourceXslTransform(resid As String) As System.Xml.Xsl.XslCompiledTransform
        Return ReadResourceXslTransform(resid, False)
    End Function
    
    Public Shared Sub WriteResourceToFile(resid As String, targetFile As String)
        Dim str As Stream = OpenResourceStream(resid)
        Try
            TStream.WriteStreamToFile(str, targetFile)
        Finally
            ' The stream may be Nothing when no assembly matched, so it is closed only if it was
            ' opened.
            If Not str Is Nothing Then str.Close()
        End Try
    End Sub
    
    Public Shared Function WriteResourceToTempFile(resid As String, [extension] As String) As String
        ' The generated path is the return value and is also where the resource is written.
        WriteResourceToTempFile = trig.TPath.GetTempFileName(Nothing, Nothing, [extension])
        WriteResourceToFile(resid, WriteResourceToTempFile)
    End Function

    Sub New(rm As ResourceManager)
        m_Rm = rm
    End Sub
    
    Sub New(rm As ResourceManager, prefix As String)
        m_Rm = rm
        m_Prefix = prefix
    End Sub
    
    Private Sub New(rm As ResourceManager, prefix As String, parent As TResourceReader)
        m_Rm = rm
        m_Prefix = prefix
        m_Parent = parent
    End Sub
    
    ReadOnly Property Parent As TResourceReader
        Get
            Return m_Parent
        End Get
    End Property
    
    Readonly Property Prefix As String
        Get
            Return m_Prefix
        End Get
    End Property
    
    Private m_Rm As ResourceManager
    Private m_Prefix As String
    Private m_Parent As TResourceReader
    
    Public Function GetString(id As String, args As Object()) As String
        ' Len of Nothing is 0, so a reader without a prefix looks up id as given.
        If Len(m_Prefix) Then
            id = m_Prefix & id
        End If

        Dim str = m_Rm.GetString(id)

        If str Is Nothing Then
            If Not m_Parent Is Nothing Then
                ' The parent gets the id with this reader's prefix already added and adds its own
                ' in front. With prefix "A." and parent prefix "B.", the id "x" is looked up as
                ' "A.x" and then as "B.A.x".
                Return m_Parent.GetString(id, args)
            End If
            ' A key that no reader in the chain has yields an empty string, not Nothing.
            Return String.Empty
        End If

        If Not args Is Nothing Then
            Dim n As Integer = 1
            For Each arg In args
                Dim strArg As String
                If arg Is Nothing Then
                    strArg = String.Empty
                Else
                    strArg = arg.ToString()
                End If
                ' Placeholders are numbered from 1 and replaced in order. "%1 of %2" with {"x", 5}
                ' becomes "x of 5", and a Nothing argument inserts empty text.
                str = str.Replace("%" & n.ToString(), strArg)
                n += 1
            Next
        End If

        Return str
    End Function

    Public Function GetString(id As String, arg As Object) As String
        If arg Is Nothing Then arg = String.Empty
        ' A single argument is wrapped in a one-element array, so it fills %1.
        Return GetString(id, New Object() {arg})
    End Function

    Public Function GetString(id As String) As String
        ' With Nothing for args no substitution happens, so any %n markers stay in the text.
        Return GetString(id, Nothing)
    End Function

End Class
