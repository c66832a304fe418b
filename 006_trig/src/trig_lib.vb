Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.Runtime.InteropServices
Imports System.Globalization
Imports System.IO
Imports System.Drawing

Public Module trig_lib
   
   Public Const ERROR_SUCCESS As Short = 0
   Public Const ERROR_NO_MORE_ITEMS As Short = 259
   Public Const ERROR_MORE_DATA As Short = 234
   Public Const ERROR_BROKEN_PIPE As Short = 109
   
   ' File functions
   ' Constants for twips per centimetre, millimetre and hundredth of millimetre
   Const mcTWIPS_PER_CM As Single = 567
   Const mcTWIPS_PER_MM As Single = 56.7
   Const mcTWIPS_PER_HM As Single = 0.567
   ''' <summary>
   ''' Fixed at 15 twips per pixel, which is 1440 / 96, the 96 DPI screen. The display's real DPI is
   ''' not read.
   ''' </summary>
   Const mcTWIPS_PER_PIXELS_X As Integer = 15
   Const mcTWIPS_PER_PIXELS_Y As Integer = 15

   ' append the directory separator if missing 
   ' (used with sFile = sDir & fileMakeFilename("MyFile")
   '
   Public Function pathAddDirSep(ByVal path As String) As String
      Return TPath.AddDirSep(path, False)
   End Function

   Public Function pathRemoveDirSep(ByVal path As String) As String
      Return TPath.RemoveDirSep(path)
   End Function

   ' get the temp path
   '
   Public Function fileGetTempPath() As String
      Return System.IO.Path.GetTempPath()
   End Function

   ' get the temp FileName
   '
   Public Function fileGetTempFileName(ByVal sDest As String, _
                               ByVal sPref As String, _
                               ByVal sExt As String, _
                               ByRef sRet As String) As Boolean

      sRet = TPath.GetTempFileName(sDest, sPref, sExt)
      Return Len(sRet) <> 0
   End Function

   ' Quote a variable for inclusion as string in a SQL statement
   '
   Public Function sqlJetStrVar(ByRef vStr As Object) As String
      ' Use sqlJetStr( ) because the old sqlStr( ) considers a null string
      ' as Access null, wich is wrong in a boolean AND expression for instance
      Return sqlJetStr(NStr(vStr))
   End Function

   ' convert a variant number into a SQL number
   Public Function sqlNum(ByRef vNum As Object) As String
      Dim sTmp As String

      sTmp = NStr(vNum)
      ' Example: "3,5" gives "3.5", since SQL needs a period as decimal separator.
      sTmp = replace(sTmp, ",", ".")
      sqlNum = sTmp
   End Function


   ' return quoted date for SQL statement ("null" if not a date)
   '
   Public Function sqljetDate(ByVal vDt As Object) As String

      ' quote date
      On Error Resume Next
      ' The month comes first, inside # delimiters, for Jet date literals. A formatting error
      ' gives SQL null.
      sqljetDate = "#" & Format(vDt, "MM'/'dd'/'yyyy HH':'mm':'ss") & "#"
      If Err.Number Then
         sqljetDate = "null"
      End If
   End Function

   Public Function sqlJetNz(ByVal sFld As String, _
                  Optional ByVal bBrackets As Boolean = True) As String
      If bBrackets Then
         sFld = "[" & sFld & "]"
      End If
      ' Example: "Qty" gives iif(isnull([Qty]),0,[Qty]). Pass bBrackets False when sFld is already
      ' bracketed or an expression.
      sqlJetNz = "iif(isnull(" & sFld & "),0," & sFld & ")"
   End Function

   ' return quoted string for SQL statement
   ' WARNING: null strings are considered as actual Access nulls,
   '          so do NOT use for constructing boolean ANDed expressions!
   '
   Public Function sqlStr(ByRef vVal As Object) As String
      Dim sTmp As String
      On Error GoTo L0

      ' quote string
      sTmp = vVal
      ' An empty value gives SQL null. A value that cannot be assigned to a String also ends in
      ' "null" through the handler.
      If len(sTmp) = 0 Then
         sqlStr = "null"
         Exit Function
      End If

      ' Example: O'Neil gives 'O''Neil'.
      sTmp = Replace(sTmp, "'", "''")
      sqlStr = "'" & sTmp & "'"
      Exit Function

L0:
      sqlStr = "null"
   End Function

   ' special function for strings containing "|"
   Public Function sqlJetStr(ByVal sStr As String) As String
      Dim	sTmp As String

      sTmp = sStr
      ' An empty string gives SQL null, not "".
      If len(sTmp) = 0 Then
         sqlJetStr = "null"
         Exit Function
      End If

      ' Embedded double quotes are doubled to stay inside the Jet literal. Example: say "hi" gives
      ' "say ""hi""".
      sTmp = Replace(sTmp, Chr(34), Chr(34) & Chr(34))
      sTmp = Chr(34) & sTmp & Chr(34)
      ' A pipe is never left inside the literal. It is spliced in as chr(124). Example: a|b gives
      ' "a" & chr(124) & "b".
      sqlJetStr = Replace(sTmp, "|", Chr(34) & " & chr(124) & " & Chr(34))
   End Function

   ' Replace accented characters in String operand with predefined group of characters
   ' example: replace e-aigu by [eéêèë]
   '
   Public Function sqlPrepareLikeOperand(ByRef sOp As String, _
                                 ByRef sJS As String, _
                                 ByRef bAccents As Boolean) As String
      Dim sBuf As String
      Dim		sC As String
      Dim		i As Integer

      ' replace accented characters
      If bAccents Then

         sBuf = ""
         For i = 1 To len(sOp)

            ' Each character is lowercased, so with bAccents the whole operand becomes lowercase
            ' with accent groups. Example: "Café*" with sJS "%" gives "[cç][aâàä]f[eéêèë]%".
            sC = LCase(Mid(sOp, i, 1))
            If sC Like "[eéêèë]" Then
               sBuf = sBuf & "[eéêèë]"
            ElseIf sC Like "[aâàä]" Then
               sBuf = sBuf & "[aâàä]"
            ElseIf sC Like "[oöô]" Then
               sBuf = sBuf & "[oöô]"
            ElseIf sC Like "[iîï]" Then
               sBuf = sBuf & "[iîï]"
            ElseIf sC Like "[uùûü]" Then
               sBuf = sBuf & "[uùûü]"
            ElseIf sC Like "[cç]" Then
               sBuf = sBuf & "[cç]"
		Else
               sBuf = sBuf & sC
            End If

         Next

      Else
         sBuf = sOp
      End If

      ' replace wildcards
      If len(sJS) Then
         ' Wildcards are replaced after the accent pass, so the brackets it added are untouched. A
         ' "*" in sJS means no change is needed.
         If sJS <> "*" Then
            sBuf = Replace(sBuf, "*", sJS)
         End If
      End If

      sqlPrepareLikeOperand = sBuf
   End Function

   ' generate attribute expression for xml tag
   '
   Public Sub xmlAddAttr(ByRef sXmlText As String, ByVal sName As String, ByVal vValue As Object)

      ' Appends to sXmlText with a leading space. The value goes through xmlVarToString, so
      ' numbers use a period.
      sXmlText = sXmlText & " " & sName & "=" & Chr(34) & xmlEncode(xmlVarToString(vValue)) & Chr(34)
   End Sub

   ' make an open directive like: <doc value="My document"/>
   Public Function xmlMakeSingleValueTag(ByRef sTag As String, _
                                 ByRef sValue As String, _
                                 Optional ByRef sValueAttrName As String = Nothing) As String
      Dim		sXml As String

      sXml = "<" & sTag

      ' An empty value gives a bare "<tag/>" with no attribute. The attribute name defaults to
      ' "value".
      If len(sValue) Then
         sXml = sXml & " " & IIf(Len(sValueAttrName) <> 0, sValueAttrName, "value")
         sXml = sXml & "=" & Chr(34) & xmlEncode(sValue) & Chr(34) & "/>"
      Else
         sXml = sXml & "/>"
      End If

      xmlMakeSingleValueTag = sXml
   End Function

   Public Function xmlVarToString(ByVal vVal As Object) As String
      Dim vType As VariantType

      vType = VarType(vVal)

      ' Numbers are written with a period whatever the culture, and dates in ISO 8601, so the XML
      ' reads the same on any machine.
      If vType = vbString Then
         xmlVarToString = CStr(vVal)
      ElseIf vType = vbDecimal Or _
             vType = vbDecimal Or _
             vType = vbSingle Or _
             vType = vbDouble Then
         ' Replace( ) call is necessary on French versions of Windows:
         ' replace comma decimal separator with period
         xmlVarToString = Replace(NStr(vVal), NumberFormatInfo.CurrentInfo.NumberDecimalSeparator, ".")
      ElseIf vType = VariantType.Short Or _
             vType = vbInteger Or _
             vType = vbByte Then
         xmlVarToString = NStr(vVal)
      ElseIf vType = vbDate Then
         xmlVarToString = TDateTime.ToISO8601String(NDate(vVal))
      ElseIf vType = vbBoolean Then
         ' convert boolean values to 1 or 0
         xmlVarToString = If(CBool(vVal), "1", "0")
	Else
         xmlVarToString = NStr(vVal)
      End If
   End Function

   ' Convert a long number into a hexa string like "0x2ea5"
   Public Function strLongToHexString(ByRef lVal As Integer) As String
      ' A negative value gives the 8-digit two's complement. Example: -1 gives "0xFFFFFFFF".
      strLongToHexString = "0x" & Hex(lVal)
   End Function

   ' make open+close directives around text
   '
   Public Function xmlMakeTag(ByRef sTag As String, _
                      ByRef sInnerText As String, _
                      ByVal ParamArray avAttr() As Object) As String
      Dim		sXml As String
      Dim		i As Integer, im As Integer

      sXml = "<" & sTag

      ' add attributes
      im = UBound(avAttr)
      ' Attributes come as name/value pairs. With an odd count, the last name is written with no
      ' value. An empty ParamArray skips the loop, because UBound is -1.
      For i = 0 To im Step 2

         sXml = sXml & " " & NStr(avAttr(i))
         If i < im Then
            sXml = sXml & "=" & Chr(34) & xmlEncode(avAttr(i + 1)) & Chr(34)
         End If

      Next

      If Len(sInnerText) = 0 Then
         sXml = sXml & "/>"
      Else
         ' sInnerText is written as given, with no encoding. An empty text gives a self-closing
         ' tag.
         sXml = sXml & ">" & sInnerText & "</" & sTag & ">"
      End If

      xmlMakeTag = sXml
   End Function

   ' make an open directive like: <doc name="mydoc">
   '
   Public Function xmlMakeOpenTag(ByRef sTag As String, _
                          ByVal ParamArray avAttr() As Object) As String
      Dim				sXml As String
      Dim				i As Integer, im As Integer

      sXml = "<" & sTag

      im = UBound(avAttr)
      For i = 0 To im Step 2

         sXml = sXml & " " & NStr(avAttr(i))
         If i < im Then
            sXml = sXml & "=" & Chr(34) & xmlEncode(avAttr(i + 1)) & Chr(34)
         End If

      Next

      sXml = sXml & ">"
      xmlMakeOpenTag = sXml
   End Function

   ' make file backup
   Public Function fileBackup(ByVal sSrcPath As String, _
                    ByVal sDestDir As String, _
                    ByVal bIncludeDate As Boolean, _
                    ByRef sRetPath As String) As Boolean
      Dim dtm As DateTime
      Dim lVar As Integer
      Dim sDir As String
      Dim sExt As String
      Dim sBase As String
      Dim sFile As String

      ' ensure src file exists
      sRetPath = ""
      If Not fileCheck(sSrcPath) Then
         Exit Function
      End If

      ' if sDestDir is empty, set to path of file
      pathSplit(sSrcPath, sDir, sFile)
      If len(sDestDir) = 0 Then
         ' Both branches leave sDestDir ending in a separator: pathSplit keeps it on sDir, and
         ' pathCheckDir appends one through its ByRef argument.
         sDestDir = sDir
      Else
         ' ensure dest dir is valid if specified
         If Not pathCheckDir(sDestDir, False) Then
            Exit Function
         End If
      End If

      ' split filename and ext
      sBase = sFile
      pathGetExt(sBase, sFile, sExt)

      On Error Resume Next
      ' loop and try to find unique file
      For lVar = 1 To 100

         ' get current date (date is recalculated in the loop in case of a looong loop)
         dtm = Date.Now

         ' build backup file name
         sRetPath = sDestDir & sFile

         ' if date to be included then
         If bIncludeDate Then

            ' append date/time to file name
            sRetPath = sRetPath & "-" & dtm.Year.ToString("0000") & "-" & dtm.Month.ToString("00") _
                     & "-" & dtm.Day.ToString("00") & " " & dtm.Hour.ToString("00") & "." _
                     & dtm.Minute.ToString("00") & "." & dtm.Second.ToString("00")

         End If

         ' append version
         If lVar > 1 Then
            ' Example: "db.mdb" with bIncludeDate gives "db-YYYY-MM-DD hh.mm.ss.mdb" first, then
            ' "db-YYYY-MM-DD hh.mm.ss-2.mdb" and so on up to "-100".
            sRetPath = sRetPath & "-" & CStr(lVar)
         End If

         ' append ext
         sRetPath = sRetPath & "." & sExt

         ' if file does not exist, copy and exit loop
         If Not fileCheck(sRetPath) Then

            ' Err is cleared before the copy so that an error left by fileCheck is not taken as a
            ' failed copy. A copy that fails just moves on to the next number.
            Err.Clear()
            FileCopy(sSrcPath, sRetPath)
            If Err.Number = 0 Then
               ' set same attributes
               SetAttr(sRetPath, GetAttr(sSrcPath))
               fileBackup = True
               Exit Function
            End If

         End If
      Next

      ' All 100 names were taken or failed, so it returns False with an empty path.
      sRetPath = ""
   End Function

   ' Get last modified date with file ("backup" date is last modified)
   '
   Public Function fileGetDateTime(ByVal sPath As String) As TDateTime
      Try
         ' A missing file does not raise in GetLastWriteTime. Only an exception, such as a bad
         ' path, gives Nothing.
         Return New TDateTime(System.IO.File.GetLastWriteTime(sPath))
      Catch
         Return Nothing
      End Try
   End Function

   ' extract dir part of file path
   '
   Public Function pathGetDir(ByVal sPath As String) As String
      Dim sDir As String
      Dim sFile As String

      pathSplit(sPath, sDir, sFile)
      pathGetDir = sDir
   End Function

   ' return TRUE if path is absolute
   '
   Public Function pathIsAbsolute(ByVal sPath As String) As Boolean

      ' If UNC path then
      If Left(sPath, 2) = "\\" Then

         pathIsAbsolute = True

      ElseIf Mid(sPath, 2, 1) = ":" Then

         ' Only the second character is checked, so "C:foo" also counts as absolute.
         pathIsAbsolute = True
      End If
   End Function

   ' make an absolute path from root path and relative path
   '
   Public Function pathMakeAbsolutePath(ByRef sRoot As String, ByRef sRelPath As String) As String
   Dim		sDest As String
   Dim		lLen As Integer
   Dim		lPos As Integer
   Dim		lNext As Integer

      ' if relative path is null then return root
      lLen = Len(sRelPath)
      If lLen = 0 Then
         pathMakeAbsolutePath = sRoot
      End If

      ' if root is null then return rel path
      If Len(sRoot) = 0 Then
         pathMakeAbsolutePath = sRelPath
         Exit Function
      End If

      ' start with root dir
      sDest = pathAddDirSep(sRoot)

      lPos = 1
      While lPos <= lLen

         ' if pos on .\ then incr 2 and loop again
         If Mid(sRelPath, lPos, 2) = ".\" Then

            lPos = lPos + 2

         ElseIf Mid(sRelPath, lPos, 3) = "..\" Then

            ' Only backslash separators are recognized. Example: root "C:\a\b" with "..\c\d.txt"
            ' gives "C:\a\c\d.txt".
            sDest = pathMoveUp(sDest)
            lPos = lPos + 3

         Else

            ' find next dir (next "\")
            lNext = InStr(lPos, sRelPath, "\", CompareMethod.Binary)

            ' if no more, append rest of path and exit loop
            If lNext = 0 Then
               sDest = sDest & Mid(sRelPath, lPos)
               Exit While
            Else

               sDest = sDest & Mid(sRelPath, lPos, 1 + (lNext - lPos))
               lPos = lNext + 1
            End If

         End If
      End While

      pathMakeAbsolutePath = sDest
   End Function

   ' make path up one level
   '
   Public Function pathMoveUp(ByRef sPath As String) As String
   Dim		sStr As String
   Dim		i As Integer

      ' The trailing separator is dropped first so the search finds the parent. Example: "C:\a\b\"
      ' gives "C:\a\". A path with no separator gives "".
      sStr = pathRemoveDirSep(sPath)
      i = InStrRev(sStr, "\")
      If i > 0 Then
         pathMoveUp = Left(sStr, i)
      Else
         pathMoveUp = ""
      End If
   End Function

   ' search if a file is in the system path
   '
   Public Function pathSearchPath(ByRef sFile As String) As String
      Dim sPath As String
      Dim lVal As Integer

      ' The buffer is preallocated for the API to write into. The answer ends at the first NUL. If
      ' nothing is found, the result is Nothing.
      sPath = New String(Chr(0), 1024)
      lVal = SearchPath(Nothing, sFile, Nothing, 1024, sPath, Nothing)

      If lVal Then
         pathSearchPath = strStripChr0(sPath)
      End If
   End Function

   ' get the registered shell command for a file type
   '
   Public Function vbShellGetCommandFromFileType(ByVal fileExt As String, ByVal cmdName As String) As String

      ' get registered command for file types
      Dim sCmdLine As String = TRegistryKey.ReadString(Microsoft.Win32.Registry.ClassesRoot, "." & fileExt, String.Empty)

      If Len(sCmdLine) Then
         ' Two registry steps: HKCR\.ext holds the class name, and the class's shell\verb\command
         ' holds the command line. No class gives Nothing.
         vbShellGetCommandFromFileType = TRegistryKey.ReadString(Microsoft.Win32.Registry.ClassesRoot, sCmdLine & "\shell\" & cmdName & "\command", "")
      End If
   End Function

   ' Returns the registered command for launching the default browser
   '
   Public Function vbShellGetBrowserPath() As String
      vbShellGetBrowserPath = vbShellGetCommandFromFileType("htm", "open")
   End Function


   ' Why in the world would Microsoft provide RmDir but not DelTree?
   ' also handle readonly files
   '
   Public Function fileDeleteDir(ByVal dir As String, _
                           ByVal bContentsOnly As Boolean, _
                           ByVal bHandleReadonlyFiles As Boolean) As Boolean

      Try

         'Handle the situation of one or more files being readonly.
         If bHandleReadonlyFiles Then

            'Clear off the read-only bit on all files, to allow this to work
            fileSetAttributesRecursive(dir, Not FileAttributes.ReadOnly)
         End If
         If bContentsOnly Then

            Dim subitem As String
            'Delete any files in the directory
            For Each subitem In Directory.GetFiles(dir)
               File.Delete(subitem)
            Next subitem

            'Delete any directories below the directory
            For Each subitem In Directory.GetDirectories(dir)
               Directory.Delete(subitem, True)
            Next subitem

         Else

            'Delete the entire directory
            Directory.Delete(dir, True)
         End If
         ' Any exception is logged and returns False. Items deleted before the failure stay
         ' deleted.
         Return True
      Catch ex As Exception
         TLog.LogWrite(ex)
      End Try

   End Function

   Public Sub fileSetAttributesRecursive(ByVal baseDir As String, _
                                    ByVal attrMask As FileAttributes)
      Dim subdir As String
      For Each subdir In Directory.GetDirectories(baseDir)
         fileSetAttributesRecursive(subdir, attrMask)
      Next subdir

      Dim filename As String
      For Each filename In Directory.GetFiles(baseDir)
         ' The mask is ANDed, so every bit not in attrMask is cleared. Directories themselves are
         ' left unchanged, and only the files below them are changed.
         File.SetAttributes(filename, File.GetAttributes(filename) And attrMask)
      Next filename
   End Sub

   ' make filename for page from title
   '
   Public Function fileMakeFilename(ByRef sSrc As String) As String
      Dim	sDest As String

      ' begin stripping out invalid characters according to
      ' ISO9660 and standard naming conventions for UDF and NTFS
      sDest = Replace(sSrc, "\", "")
      sDest = Replace(sDest, "/", "")
      sDest = Replace(sDest, ":", "")
      sDest = Replace(sDest, "!", "")
      sDest = Replace(sDest, "?", "")
      sDest = Replace(sDest, "<", "")
      sDest = Replace(sDest, ">", "")
      sDest = Replace(sDest, "*", "")
      sDest = Replace(sDest, "|", "")
      sDest = Replace(sDest, Chr(34), "")

      fileMakeFilename = sDest
   End Function

   ' Rename file operation
   '
   Public Function fileRename(ByRef sSrc As String, ByRef sDest As String) As Boolean
      Dim bRet As Boolean = False

      On Error GoTo L0

      ' if source file exists
      If fileCheck(sSrc) Then
         ' delete target file
         TFile.Delete(sDest, True)
         If pathGetVolume(sSrc) = pathGetVolume(sDest) Then
            ' same volume -> copy/delete
            FileCopy(sSrc, sDest)
            TFile.Delete(sSrc, False)
         Else
            ' not same volume -> rename
            Rename(sSrc, sDest)
         End If
         bRet = True
      End If

L0:
      fileRename = bRet
   End Function

   ' check if file exists
   '
   Public Function fileCheck(ByRef sFile As String) As Boolean
      Dim dummy As Integer
      fileCheck = fileCheck_Ex(sFile, dummy)
   End Function

   ' Tell if sDir is a directory - true if it exists
   '
   Public Function pathCheckDir(ByRef sDir As String, ByRef bEmpty As Boolean) As Boolean
      Dim lAttr As Integer
      Dim bRet As Boolean = False

      If Len(sDir) = 0 Then
         Exit Function
      End If
      ' sDir is ByRef, so the caller's variable comes back ending with a separator. fileBackup and
      ' pathCreate both rely on this.
      sDir = pathAddDirSep(sDir)

      If Not fileCheck_Ex(sDir, lAttr) Then
         GoTo L0
      End If
      If 0 <> (lAttr And FileAttributes.Directory) Then

         ' bEmpty is an in/out flag. If True on entry, a non-empty directory makes the result
         ' False and bEmpty False. If False on entry, contents are not checked.
         If bEmpty Then

            ' existing directory mandatory empty: check if empty
            Dim sDum As String = Dir(sDir, _
                      FileAttribute.Normal Or _
                      FileAttribute.Hidden Or _
                      FileAttribute.Directory Or _
                      FileAttribute.ReadOnly Or _
                      FileAttribute.System Or _
                      FileAttribute.Archive)
            Do While Len(sDum)
               ' Dir() lists the "." and ".." entries of a directory, so they do not count as
               ' contents.
               If (sDum <> ".") And (sDum <> "..") Then
                  bEmpty = False
                  GoTo L0
               End If
               sDum = Dir()
            Loop

         End If

         bRet = True
      End If

L0:
      Return bRet
   End Function

   ' create a directory
   '
   Public Function pathCreate(ByVal sPath As String, ByVal bCompletePath As Boolean) As Boolean

      Try
         Dim sDumm As Boolean

         ' exits if path exists
         If pathCheckDir(sPath, sDumm) Then
            pathCreate = True
            Exit Function
         End If

         ' create parent dir if needed
         Dim lLen As Integer = Len(sPath)
         If lLen = 0 Then Exit Function
         Dim lPos As Integer = InStrRev(sPath, "\")

         ' if path ends with '\' then look for the previous one
         If lPos = Len(sPath) Then
            ' Once pathCheckDir has run, sPath always ends in a separator, so the parent is found
            ' by the separator before the last one. Example: "C:\a\b\" gives the parent "C:\a".
            lPos = InStrRev(sPath, "\", lLen - 1)
         End If

         ' no parent dir: quit
         If lPos <= 1 Then Exit Function

         ' create parent dir
         Dim sDir As String = Left(sPath, lPos - 1)
         sDumm = False

         If Not pathCheckDir(sDir, sDumm) Then

            ' exit if we are not asked to create it
            If Not bCompletePath Then Exit Function

            ' The parents are created one level at a time through recursion, and only when
            ' bCompletePath allows it.
            If Not pathCreate(sDir, True) Then Exit Function
         End If

         MkDir(sPath)
         pathCreate = True
      Catch ex As Exception
         TLog.LogWrite(ex)
      End Try
   End Function

   ' get base part of path, such as C: or \\MYPC\MYSHARE
   '
   Public Function pathGetBase(ByVal sPath As String) As String
      Dim i As Integer
      Dim sBase As String = ""

      If sPath Like "[a-zA-Z]:\*" Then

         ' Example: "C:\x\y" gives "C:\", with the separator kept.
         sBase = Left(sPath, 3)
      ElseIf Left(sPath, 2) = "\\" Then

         ' get index of first dir sep from idx = 3
         i = InStr(3, sPath, "\")
         ' i > 3 requires a host name. "\\host\share" with no separator after the share gives "".
         If i > 3 Then

            ' get index of dir sep after share name
            i = InStr(i + 1, sPath, "\")
            If i > 0 Then

               ' share name was "\\MYHOST\ab": append trailing '\'
               sBase = Left(sPath, i)
            End If
         End If
      End If

      pathGetBase = sBase
   End Function

   ' get file ext from path
   '
   Public Sub pathGetExt(ByRef sPath As String, ByRef sFile As String, ByRef sExt As String)
      Dim idx1 As Integer, idx2 As Integer

      idx1 = InStrRev(sPath, ".")
      idx2 = InStrRev(sPath, "\")

      ' A period before the last separator is not an extension. Example: "C:\d\f.tar.gz" gives
      ' "C:\d\f.tar" and "gz". "C:\a.b\file" has none.
      If (idx1 = 0) Or (idx1 < idx2) Then
         ' no period was found after last directory separator
         sFile = sPath
         sExt = ""
      Else
         sFile = Left(sPath, idx1 - 1)
         sExt = Mid(sPath, idx1 + 1)
      End If
   End Sub


   Public Function fileGetExtension(ByRef sPath As String) As String

      ' look for file ext
      Dim iDum As Integer = InStrRev(sPath, ".")
      If iDum > 0 And iDum < Len(sPath) Then
         fileGetExtension = Mid(sPath, iDum + 1)
      Else
         fileGetExtension = ""
      End If
   End Function

   ' Get file name from path
   '
   Public Function pathGetFileName(ByRef sPath As String, Optional ByRef bRemoveExt As Boolean = False) As String
      Dim lPos As Integer
      Dim sDir As String
      Dim sFilePath As String

      pathSplit(sPath, sDir, sFilePath)

      ' exclude ext
      If bRemoveExt Then
         ' This cuts at the first period, unlike pathGetExt. Example: "f.tar.gz" gives "f".
         lPos = InStr(1, sFilePath, ".", CompareMethod.Binary)
         If lPos > 0 Then
            sFilePath = Left(sFilePath, lPos - 1)
         End If
      End If

      ' extract file name
      pathGetFileName = sFilePath
   End Function

   ' get relative path
   '
   Public Function pathGetRelativePath(ByVal sRootPath As String, ByVal sFilePath As String, ByRef sRelDestPath As String) As Boolean
      Dim bDummy As Boolean = False
      pathGetRelativePath = pathGetRelativePath_Ex(sRootPath, sFilePath, bDummy, sRelDestPath)
   End Function

   ' get relative path
   '
   Public Function pathGetRelativePath_Ex(ByVal sRootPath As String, _
                                    ByVal sFilePath As String, _
                                    ByRef bDownOnly As Boolean, _
                                    ByRef sRelDestPath As String) As Boolean

      ' Example: root "C:\a\b\x.txt" and file "C:\a\c\f.txt" give "..\c\f.txt". Same folder gives
      ' just "f.txt".
      Dim sBaseFile As String
      Dim sBaseRoot As String
      Dim bRet As Boolean = False
      Dim sFile As String
      Dim sDir As String
      Dim sExt As String

      On Error Resume Next

      ' remove file part if any
      pathSplit(sRootPath, sDir, sExt)
      ' Only the folders are compared. The file name of sRootPath is discarded, and the one of
      ' sFilePath is appended at the very end.
      sRootPath = sDir
      pathSplit(sFilePath, sDir, sFile)
      sFilePath = sDir

      ' get base path ("C:" or "\\MYHOST\MYSHARE")
      sBaseRoot = pathGetBase(sRootPath)
      sBaseFile = pathGetBase(sFilePath)

      ' if base paths differ then get absolute path
      ' (base paths are compared case-insensitively)
      If StrComp(sBaseRoot, sBaseFile, CompareMethod.Text) Then

         ' (destination path MUST be absolute by default if source
         ' root is on different volume)
         GoTo L0
      End If

      ' strip drive or share name
      sRootPath = Mid(sRootPath, 1 + Len(sBaseRoot))
      sFilePath = Mid(sFilePath, 1 + Len(sBaseFile))

      ' change to array
      Dim asSrc() As String, asDest() As String

      Dim i As Integer, ix As Integer, iy As Integer
      Dim j As Integer

      ' get array (note that first dir is always null, since first char is "\")
      If Len(sRootPath) = 0 Then
         ix = 0
      Else
         asDest = Split(sRootPath, "\")
         ix = UBound(asDest)
      End If

      If Len(sFilePath) = 0 Then
         iy = 0
      Else
         asSrc = Split(sFilePath, "\")
         iy = UBound(asSrc)
      End If

      ' Look for common dirs
      For i = 0 To ix
         If i > iy Then Exit For
         If StrComp(asDest(i), asSrc(i), CompareMethod.Text) <> 0 Then Exit For
      Next

      ' In case of down to up dir, if only down is allowed, then return an absolute path
      ' up to down is relative
      sRelDestPath = vbNullString
      ' i is the count of leading folders both paths share. Each root folder past it costs one
      ' "..\". Example: "\a\b\" against "\a\c\" stops at i = 2 with ix = 3, so one "..\".
      If i < ix Then

         ' we are asking for an '..\..' path but we temp forbid it: return abs path
         If bDownOnly Then
            ' When leaving the root folder is not allowed, this returns False with sRelDestPath
            ' empty. On a different drive or share it returns False before sRelDestPath is
            ' touched.
            GoTo L0
         End If

         ' Prepend for each missing step in source dir
         For j = 1 To ix - i

            sRelDestPath = sRelDestPath & "..\"
         Next
      End If

      ' Append missing steps in target dir
      Do While i <= iy

         ' prepend dir sep
         If Len(sRelDestPath) Then
            sRelDestPath = pathAddDirSep(sRelDestPath)
         End If

         ' append a step in source dir
         sRelDestPath = sRelDestPath & asSrc(i)
         i = i + 1
      Loop

      ' append filename if any
      If Len(sRelDestPath) Then
         sRelDestPath = pathAddDirSep(sRelDestPath)
      End If
      sRelDestPath = sRelDestPath & sFile

      bRet = True

L0:
      pathGetRelativePath_Ex = bRet
   End Function


   ' Get volume name with path (ie C:\, I:\)
   '
   Public Function pathGetVolume(ByRef sPath As String) As String
      Dim	sRet As String

      sRet = ""
      If (Len(sPath) >= 2) Then
         If sPath Like "[a-zA-Z]:*" Then
            sRet = Left(sPath, 2) & "\"
         End If
      End If
      pathGetVolume = sRet
   End Function

   Public Function pathIsUNC(ByRef sPath As String) As Boolean
      pathIsUNC = (StrComp(Left(sPath, 2), "\\", CompareMethod.Binary) = 0)
   End Function

   ' split path at last '\' (whole path as dir and empty file if no dir sep)
   '
   Public Sub pathSplit(ByRef sPath As String, ByRef sDir As String, ByRef sFile As String)
      Dim idx As Integer

      On Error Resume Next

      ' look for dir sep
      idx = Len(sPath)
      ' Example: "C:\a\b.txt" gives "C:\a\" and "b.txt". The directory keeps its trailing
      ' separator.
      While idx
         If Mid(sPath, idx, 1) = "\" Then Exit While
         idx = idx - 1
      End While

      ' if dir sep found then
      If idx = 0 Then

         ' no dir path
         sDir = sPath
         sFile = ""

      Else
         ' split on dir sep
         sDir = Left(sPath, idx)
         sFile = Mid(sPath, idx + 1)
      End If

   End Sub

   ' check if file exists
   '
   Public Function fileCheck_Ex(ByRef sFile As String, ByRef lAttr As Integer) As Boolean
      On Error Resume Next

      Err.Clear()
      ' GetAttr also succeeds on directories, which pathCheckDir relies on. lAttr is not
      ' meaningful when False is returned.
      lAttr = GetAttr(sFile)
      If 0 = Err.Number Then
         fileCheck_Ex = True
      Else
         fileCheck_Ex = False
      End If

   End Function

   ' add the items of a collection to another
   '
   Public Sub coObj_AddCo(ByRef coDest As Collection, ByRef coFrom As Collection, ByVal lAddAfter As Integer)
      ' Add errors are ignored, so an out-of-range lAddAfter drops items without notice.
      On Error Resume Next

      If coFrom Is Nothing Then Exit Sub
      If coDest Is Nothing Then
         coDest = New Collection
      End If

      ' append objects
      Dim obj As Object

      If lAddAfter = 0 Then
         ' With lAddAfter = 0 and a non-empty target, coFrom is inserted at the front, keeping its
         ' order. Each item goes before index 1, 2, 3 and so on.
         If coDest.Count > 0 Then
            For Each obj In coFrom
               lAddAfter = lAddAfter + 1
               coDest.Add(obj, , lAddAfter)
            Next
         Else
            For Each obj In coFrom
               coDest.Add(obj)
            Next
         End If
      Else
         For Each obj In coFrom
            ' Each item goes after the previous one, so the block keeps its order. Example:
            ' lAddAfter = 2 places the items at 3, 4, 5 and so on.
            coDest.Add(obj, , , lAddAfter)
            lAddAfter = lAddAfter + 1
         Next
      End If
   End Sub

   ' get a copy of a collection of objects
   '
   Public Function coObjGetCopy(ByRef coObj As Collection) As Collection

      If coObj Is Nothing Then
         Exit Function
      End If
      Dim coTmp As Collection = New Collection
      Dim obj As Object
      For Each obj In coObj
         ' The copy holds the same object references. It is not a deep copy.
         coTmp.Add(obj)
      Next
      coObjGetCopy = coTmp
   End Function

   ' get a copy of a collection of variants
   '
   Public Function coVarGetCopy(ByRef coObj As Collection) As Collection
      If coObj Is Nothing Then
         Exit Function
      End If

      Dim coTmp As Collection = New Collection
      Dim vVal As Object
      For Each vVal In coObj
         coTmp.Add(vVal)
      Next
      coVarGetCopy = coTmp
   End Function

   ' Create a collection of unique strings contained in the collection
   '
   Public Function coStr_MakeUnique(ByRef coIn As Collection, ByRef lCmp As CompareMethod) As Collection
      Dim bAddIt As Boolean
      Dim i As Integer, j As Integer
      Dim ci As Integer, cj As Integer
      Dim coStr As New Collection
      Dim sStr As String

      coStr_MakeUnique = coStr

      If coIn Is Nothing Then
         Exit Function
      End If

      ' for all strings of coIn
      cj = 0
      ci = coIn.Count
      For i = 1 To ci

         ' if sStr is not in output collection then
         bAddIt = True
         sStr = coIn(i)
         ' Comparison is O(n²) against items already kept, so the first occurrence and the input
         ' order are kept. A Nothing input gives an empty collection, not Nothing.
         For j = 1 To cj
            If StrComp(coStr(j), sStr, lCmp) = 0 Then

               ' already added
               bAddIt = False
               Exit For
            End If
         Next

         ' add it
         If bAddIt Then
            coStr.Add(sStr)
            cj = cj + 1
         End If

      Next

      coStr_MakeUnique = coStr
   End Function

   Public Sub coStr_Sort(ByRef coStr As Collection, ByRef bDesc As Boolean)

      ' if collection is void then quit
      If coStr Is Nothing Then Exit Sub

      ' buuble sort algorythm ( no options )
      Dim bSwap As Boolean
      Dim i As Integer, j As Integer
      Dim sI As String, sJ As String
      Dim lCount As Integer
      lCount = coStr.Count

      ' loop through collection
      For i = 1 To (lCount - 1)
         For j = i + 1 To lCount

            sI = NStr(coStr(i))
            sJ = NStr(coStr(j))
            ' Comparison is case-insensitive. Values go through NStr, so Nothing and DBNull sort
            ' as "". This is a selection-style exchange of every pair (i, j), with i < j.
            bSwap = StrComp(sI, sJ, CompareMethod.Text) > 0
            If bDesc Then bSwap = Not bSwap

            ' if not in right order
            If bSwap Then

               ' swap items in collection
               coVar_Swap(coStr, i, j)
            End If
         Next
      Next
   End Sub

   ' get a string containing all strings in a string collection
   ' separated by sSep
   '
   Public Function coStr_ToString(ByRef coStr As Collection, ByRef sSep As String) As String
      Dim sTmp As String
      Dim i As Integer
      Dim vVal As Object

      If coStr Is Nothing Then
         Exit Function
      End If

      i = 1
      For Each vVal In coStr
         If i > 1 Then
            sTmp = sTmp & sSep
         End If
         sTmp = sTmp & NStr(vVal)
         i = i + 1
      Next

      ' Both a Nothing and an empty collection give Nothing.
      coStr_ToString = sTmp
   End Function

   ' capitalize string
   '
   Public Function strCapitalize(ByRef sStrIn As String, ByRef bAllWords As Boolean, ByRef bLowercaseWords As Boolean) As String
      Dim i As Integer
      Dim ic As Short
      Dim l As Integer
      Dim sRet As String
      Dim bSp As Boolean

      l = Len(sStrIn)
      i = 1
      sRet = ""
      bSp = False
      Do While i <= l

         ic = Asc(Mid(sStrIn, i, 1))
         ' Characters with code 32 or below separate words. bSp is True while inside a word that
         ' already got its capital. Example: "  hello WORLD" with all words and lowercase gives "
         ' Hello World".
         If (ic > 32) And Not (bSp) Then

            sRet = sRet & UCase(Chr(ic))

            If Not (bAllWords) Then

               If bLowercaseWords Then
                  ' With only the first word, the rest is copied in one go and the loop ends.
                  sRet = sRet & LCase(Mid(sStrIn, i + 1))
               Else
                  sRet = sRet & Mid(sStrIn, i + 1)
               End If

               Exit Do
            Else
               bSp = True
            End If
         Else
            If bLowercaseWords Then
               sRet = sRet & LCase(Chr(ic))
            Else
               sRet = sRet & Chr(ic)
            End If

            If bSp And ic <= 32 Then
               bSp = False
            End If
         End If
         i = i + 1
      Loop

      strCapitalize = sRet
   End Function

   ' get an object in a collection by key
   '
   Public Function coObj_GetByKey(ByRef coObj As Collection, ByRef sKey As String, ByRef bRemove As Boolean) As Object
      On Error GoTo L0

      ' A missing key or a Nothing collection gives Nothing. The entry is removed only after it
      ' was read.
      coObj_GetByKey = coObj.Item(sKey)
      If bRemove Then

         ' remove from source collection
         coObj.Remove(sKey)
      End If

      Exit Function

L0:
      coObj_GetByKey = Nothing
   End Function

   ' remove an object from the collection
   '
   Public Sub coObj_Remove(ByVal coObj As Collection, ByVal oRem As Object)
      Dim i As Integer, iCount As Integer

      If coObj Is Nothing Then
         Exit Sub
      End If

      ' loop through items
      iCount = coObj.Count
      i = 1
      While i <= iCount

         If coObj(i) Is oRem Then

            ' i is not advanced after a removal, because the next item shifts into place. Every
            ' occurrence of the same reference is removed.
            coObj.Remove(i)
            iCount = iCount - 1

         Else
            i = i + 1
         End If
      End While

   End Sub

   ' add or replace an object in the collection
   '
   Public Function coObj_Set(ByVal coObj As Collection, ByVal sKey As String, ByVal objSet As Object) As Boolean

      ' Try to remove previous object (no error if does not exist)
      On Error Resume Next
      coObj.Remove(sKey)

      ' Add new object (trap error)
      On Error GoTo L0
      ' A replaced entry moves to the end of the collection. It does not keep its position. A
      ' Nothing collection gives False.
      coObj.Add(objSet, sKey)
      coObj_Set = True

      Exit Function

L0:
      coObj_Set = False
   End Function

   ' tell if object is in collection
   '
   Public Function coObj_Test(ByRef coObj As Collection, ByRef objTest As Object) As Boolean
      coObj_Test = coObj_FindObj(coObj, objTest) > 0
   End Function

   ' get object index in collection
   '
   Public Function coObj_FindObj(ByVal coObj As Collection, ByVal objTest As Object) As Integer
      Dim i As Integer

      coObj_FindObj = 0

      ' if null variant object
      If coObj Is Nothing Or objTest Is Nothing Then
         Exit Function
      End If

      ' loop thru collection
      For i = 1 To coObj.Count
         ' Matching is by reference identity, counted from 1, and 0 means not found.
         If coObj.Item(i) Is objTest Then

            ' get index of found item
            coObj_FindObj = i
            Exit For
         End If
      Next

   End Function

   ' move item to another (index) location in the collection
   '
   Public Sub coObj_Move(ByRef coObj As Collection, ByRef objMoved As Object, ByRef objDest As Object)

      ' remove object
      coObj_Remove(coObj, objMoved)

      ' find dest object
      Dim lPos As Integer
      ' The moved object is removed first, so lPos is counted without it. It is inserted before
      ' objDest. If objDest is missing or is the moved object, it is appended.
      lPos = coObj_FindObj(coObj, objDest)

      ' if dest found then
      If lPos > 0 Then

         ' add moved object at index pos
         coObj.Add(objMoved, , lPos)

      Else

         ' add object at the end
         coObj.Add(objMoved)

      End If
   End Sub

   ' get size in pixels of picture file
   '
   Public Function picGetPictureSize(ByRef sPath As String, ByRef sngWidth As Single, ByRef sngHeight As Single) As Boolean

		On Error Resume Next

      ' use .NET class System.Drawing.Image to read image file
      Dim img As System.Drawing.Image = Image.FromFile(sPath)
      ' If FromFile raises, img stays Nothing under Resume Next, and the sizes are zero.
      If img Is Nothing Then
         sngWidth = 0
         sngHeight = 0
         Return False
      End If

      sngWidth = img.Width
      sngHeight = img.Height
      img.Dispose()
      Return True
   End Function

   ' extract last line
   '
   Public Function strGetLastLine(ByRef sStr As String) As String
      Dim	i As Integer
      Dim	lPos As Integer

      i = 1
      Do
         lPos = InStr(i, sStr, vbLf)
         If lPos = 0 Then
            Exit Do
         End If
         i = lPos + 1
      Loop

      ' This is the text after the last LF. A trailing LF gives "".
      strGetLastLine = Mid(sStr, i)
   End Function

   ' get first line of text from path
   '
   Public Function strGetFirstLine(ByRef sStr As String) As String
      Dim lPos As Integer

      lPos = InStr(1, sStr, vbLf)
      ' Both LF and CRLF end a line. A lone CR does not.
      If lPos = 0 Then
         strGetFirstLine = sStr
      ElseIf lPos = 1 Then
         strGetFirstLine = ""
      ElseIf ("" & vbCr) = Mid(sStr, lPos - 1, 1) Then
         If lPos = 2 Then
            strGetFirstLine = ""
         Else
            strGetFirstLine = Left(sStr, lPos - 2)
         End If
      Else
         strGetFirstLine = Left(sStr, lPos - 1)
      End If
   End Function

   ' get numeric part from string
   '
   Public Function strGetNumPart(ByRef sStrIn As String) As String
      Dim l As Integer

      l = Len(sStrIn)
      While l > 0
         ' This is the longest prefix IsNumeric accepts, so the result follows the current
         ' culture. Example: "12.5kg" gives "12.5" when the separator is a period.
         If IsNumeric(Mid(sStrIn, 1, l)) Then Exit While
         l = l - 1
      End While

      strGetNumPart = Mid(sStrIn, 1, l)
   End Function

   ' get numeric part from string
   '
   Public Function strGetNumPart2(ByVal sStr As String, ByRef lStart As Integer) As String
      Dim bPnt As Boolean
      Dim s As Short
      Dim sPnt As Integer
      Dim l As Integer, i As Integer

      l = Len(sStr)
      sPnt = Asc(NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
      bPnt = False

      ' if forward then
      If lStart > 0 Then

         ' find first numeric char
         i = lStart
         While i <= l
            s = Asc(Mid(sStr, i, 1))
            ' Leading blanks are skipped, meaning codes 13 and below and the space. lStart is
            ' ByRef and comes back at the first non-blank character.
            If s > 13 And s <> 32 Then Exit While
            i = i + 1
         End While
         lStart = i

         ' Find last numeric char
         While i <= l
            s = Asc(Mid(sStr, i, 1))
            ' Only digits and one decimal separator of the current culture are accepted. Signs and
            ' thousands separators end the number. Example: "  42.5 m" from 1 gives "42.5".
            If s < 48 Or s > 57 Then

               ' if not first period found exit loop
               If bPnt Or Not (s = sPnt) Then Exit While
               bPnt = True
            End If
            i = i + 1
         End While

         ' return num part
         If i > lStart Then
            strGetNumPart2 = Mid(sStr, lStart, i - lStart)
         End If

      Else
         ' find last numeric char
         i = l
         ' With lStart <= 0 the scan runs backward from the end. Example: "Item 12" gives "12". No
         ' digits gives Nothing.
         While i > 0
            s = Asc(Mid(sStr, i, 1))
            If s > 13 And s <> 32 Then Exit While
            i = i - 1
         End While
         l = i

         ' Find first numeric char
         While i > 0
            s = Asc(Mid(sStr, i, 1))
            If s < 48 Or s > 57 Then

               ' if not first period found exit loop
               If bPnt Or Not (s = sPnt) Then Exit While
               bPnt = True
            End If
            i = i - 1
         End While

         ' return num part
         If i < l Then
            strGetNumPart2 = Mid(sStr, i + 1, l - i)
         End If
      End If
   End Function
   ' Extract subset from collection
   '
   Public Function coObjGetSubset(ByRef coObj As Collection, ByVal lFirst As Integer, ByRef lLast As Integer) As Collection
      Dim coTmp As Collection = Nothing
      Dim vVal As Object

      ' if null collection then quit
      If coObj Is Nothing Then
      Else
         coTmp = New Collection
         Dim iCount As Integer
         ' The range is inclusive and clamped to the count. Example: 5 items with 4..10 gives
         ' items 4 and 5. A start past the end gives an empty collection, and Nothing comes back
         ' only for a Nothing input.
         iCount = coObj.Count

         ' inconsistent bounds then quit
         If (iCount >= 1) And (lFirst <= iCount) Then

            ' insert last+1 items
            While (lFirst <= lLast) And (lFirst <= iCount)
               vVal = coObj.Item(lFirst)
               coTmp.Add(vVal)
               lFirst = lFirst + 1
            End While
         End If
      End If

      coObjGetSubset = coTmp
   End Function

   ' convert hexa string to long
   '
   Public Function strHexToLong(ByRef sHex As String) As Integer
      Dim i As Integer, lRet As Integer, iStart As Integer
      Dim s As Short

      On Error GoTo L0

      lRet = 0
      iStart = 1
      If StrComp(Left(sHex, 2), "0x", CompareMethod.Text) = 0 Then iStart = 3
      For i = iStart To Len(sHex)
         ' Example: "2ea5" gives 2*4096 + 14*256 + 10*16 + 5 = 11941. Letters are matched without
         ' regard to case.
         s = Asc(UCase(Mid(sHex, i, 1)))
         If s >= Asc("0") And s <= Asc("9") Then
            lRet = lRet * 16 + (s - Asc("0"))
         ElseIf s >= Asc("A") And s <= Asc("F") Then
            lRet = lRet * 16 + (10 + s - Asc("A"))
         Else
            Exit For
         End If
      Next

L0:
      strHexToLong = lRet
   End Function

   '
   ' coObj_Swap
   '
   ' swap 2 items in a collection
   '
   Public Sub coObj_Swap(ByRef coVal As Collection, ByRef lItem1 As Integer, ByRef lItem2 As Integer)
      Dim lTmp As Integer
      Dim avObj As Object

      ' if numbers are out of bounds or equal then quit
      Dim l As Integer
      l = coVal.Count
      If (lItem1 < 1 Or lItem2 < 1 Or lItem1 > l Or _
         lItem2 > l Or lItem1 = lItem2) Then
         Exit Sub
      End If

      ' ensure num1 < num2
      If (lItem1 > lItem2) Then
         ' Both indexes are ByRef, so when a caller passes variables in descending order, its own
         ' variables come back exchanged.
         lTmp = lItem1
         lItem1 = lItem2
         lItem2 = lTmp
      End If

      ' re-order items
      avObj = coVal.Item(lItem2)
      ' Swaps by remove-and-reinsert: with [A,B,C,D] and items 1 and 3, C is moved after A giving
      ' [A,C,B,D], then A is moved after position 2 giving [C,B,A,D]. The second insert uses
      ' lItem2 - 1 because removing lItem1 shifts everything after it down by one.
      coVal.Remove(lItem2)
      coVal.Add(avObj, , , lItem1)

      avObj = coVal.Item(lItem1)
      coVal.Remove(lItem1)
      coVal.Add(avObj, , , lItem2 - 1)
   End Sub

   ' swap 2 items in a variant collection
   '
   Public Sub coVar_Swap(ByRef coVal As Collection, ByRef lItem1 As Integer, ByRef lItem2 As Integer)
      Dim lTmp As Integer
      Dim avObj As Object

      ' if numbers are out of bounds or equal then quit
      Dim l As Integer
      l = coVal.Count
      If (lItem1 < 1 Or lItem2 < 1 Or lItem1 > l Or _
         lItem2 > l Or lItem1 = lItem2) Then
         Exit Sub
      End If

      ' ensure num1 < num2
      If (lItem1 > lItem2) Then
         lTmp = lItem1
         lItem1 = lItem2
         lItem2 = lTmp
      End If

      ' re-order items
      avObj = coVal.Item(lItem2)
      ' Items are re-added without a key, so key lookups no longer find the two swapped items.
      coVal.Remove(lItem2)
      coVal.Add(avObj, , , lItem1)

      avObj = coVal.Item(lItem1)
      coVal.Remove(lItem1)
      coVal.Add(avObj, , , lItem2 - 1)
   End Sub

   ' tell how many characters have been passed before the two strings differ
   '
   Public Function strCountMatchingChars(ByRef sStr1 As String, ByRef sStr2 As String, ByRef bStrict As Boolean) As Integer
      Dim lIdx As Integer

      Dim l1 As Integer, l2 As Integer
      Dim lMode As Integer
      Dim i As Integer
      Dim iRet As Integer

      lIdx = 0

      l1 = Len(sStr1)
      l2 = Len(sStr2)
      ' An empty string gives 0. Example: "Abcd" and "abXd" without bStrict give 2.
      If l1 = 0 Or l2 = 0 Then
         Exit Function
      End If
      lMode = IIf(bStrict, CompareMethod.Binary, CompareMethod.Text)

      i = 1
      Do While i <= l1

         ' If end of comp string then exit loop
         If i > l2 Then
            Exit Do
         End If

         ' If current chars do not match then exit loop
         If StrComp(Mid(sStr1, i, 1), Mid(sStr2, i, 1), lMode) Then
            Exit Do
         End If

         ' incr
         i = i + 1
      Loop

      ' Return index where string differ
      strCountMatchingChars = i - 1
   End Function

   ' Clean up a string to make an internal name
   '
   Public Function strMakeInternalName(ByRef sName As String, Optional ByRef bUpperCaseWords As Boolean = False, Optional ByRef bAllowNumeric As Boolean = False) As String
      Dim iWrd As Integer
      Dim sDum As String
      Dim i As Integer
      Dim sWrd As String
      Dim sTmp As String
      Dim as1() As String

      Dim bNum As Boolean
      Dim bUndrln As Boolean

      Dim sCur As String

      ' lowercase and remove trailing spaces, and replace
      ' single and double quotes by spaces
      sTmp = RTrim(LCase(sName))
      sTmp = Replace(sTmp, Chr(39), " ")
      sTmp = Replace(sTmp, Chr(34), " ")

      ' split words at spaces and hyphens
      If bUpperCaseWords Then

         as1 = Split(sTmp)
         iWrd = UBound(as1)
         sTmp = vbNullString

         ' create camel string
         Dim iSWrd As Integer
         For iSWrd = 0 To iWrd
            sWrd = Trim(as1(iSWrd))
            If Len(sWrd) Then
               ' Example: "Café au lait" in camel mode gives "CafeAuLait". Otherwise it gives
               ' "cafe_au_lait".
               sTmp = sTmp & UCase(Left(sWrd, 1)) & Mid(sWrd, 2)
            End If
         Next

      Else

         ' replace spaces with underscores
         sTmp = Replace(sTmp, " ", "_")
      End If

      ' replace hyphens with underscores
      sTmp = Replace(sTmp, "-", "_")

      sCur = vbNullString
      ' Digits and underscores are accepted only after the first letter has been kept, unless
      ' bAllowNumeric is set. Example: "2nd item" gives "nd_item".
      bNum = bAllowNumeric
      bUndrln = False

      ' for all chars in string
      For i = 1 To Len(sTmp)

         ' get char
         sDum = Mid(sTmp, i, 1)

         ' if char is not a basic letter then
         If Not strIsAlphaNum(sDum, bNum, bUndrln) Then

            ' special characters
            If sDum Like "[éèê]" Then
               sDum = "e"
            ElseIf sDum Like "[ÉÈÊËÆ]" Then
               ' The input was lowercased earlier, so upper-case accented letters only reach this
               ' point through camel-case capitalization. Example: "été" in camel mode gives
               ' "Ete".
               sDum = "E"
            ElseIf sDum Like "[àâ]" Then
               sDum = "a"
            ElseIf sDum Like "[ÀÁÂÃÄÅ]" Then
               sDum = "A"
            ElseIf sDum Like "[ôõ]" Then
               sDum = "o"
            ElseIf sDum Like "[ïî]" Then
               sDum = "i"
            ElseIf sDum Like "[ÌÍÎÏ]" Then
               sDum = "I"
            ElseIf sDum = "ç" Then
               sDum = "c"
            ElseIf sDum = "Ç" Then
               sDum = "C"
            ElseIf sDum = "°" Then
               sDum = "o"
            Else
               ' replace all others by null string
               sDum = vbNullString
            End If
         End If

         If Len(sDum) Then
            bNum = True
            bUndrln = True
            sCur = sCur & sDum
         End If

      Next

      ' return cleanup string
      strMakeInternalName = sCur
   End Function

   ' Enumerate values in a string array
   '
   Public Function strEnumStringsArray(ByRef sBuf As String, ByRef lP As Integer, ByRef sRet As String, Optional ByVal sSep As String = "") As Boolean
      Dim lAt As Integer
      Dim bRet As Boolean

      bRet = False

      On Error GoTo L0
      If sSep = "" Then sSep = Chr(0)

      If lP = 0 Then lP = 1
      lAt = InStr(lP, sBuf, sSep)
      ' An item is returned only when a separator follows it, so the last item needs a trailing
      ' separator.
      If lAt > 0 Then
         ' An empty item ends the enumeration, which matches a list ending with a double
         ' separator. Example: "a|b|" gives "a", then "b", then False. "a||b" stops after "a".
         If lAt - lP > 0 Then

            sRet = Mid(sBuf, lP, lAt - lP)
            lP = lAt + 1
            bRet = True
         End If
      End If

L0:
      strEnumStringsArray = bRet
   End Function

   ' Check if value is NULL (DBNull, Nothing or empty string)
   '
   Public Function IsValueNull(ByRef vVal As Object) As Boolean
      Dim bRet As Boolean

      bRet = False
      If Not IsDBNull(vVal) AndAlso Not IsNothing(vVal) Then
         ' Only Nothing, DBNull and "" count as null. A whitespace string or any non-string value
         ' such as 0 does not.
         If VarType(vVal) <> vbString Then Exit Function
         If vVal <> "" Then Exit Function
      End If
      bRet = True

      IsValueNull = bRet
   End Function

   ' Get mediaplayer position as string
   '
   Public Function vbGetElTimeString(ByVal sngTime As Single, ByVal bMS As Boolean) As String
      Dim lMin As Integer, lSec As Integer

      If bMS Then sngTime = CLng(sngTime) \ 1000

      lMin = CLng(sngTime) \ 60
      lSec = sngTime Mod 60
      ' lSec is rounded from a fractional Mod, so 59.6 s becomes 60. Example: 119.6 gives minute 2
      ' and second 60, shown as "2' 00''".
      If lSec >= 60 Then lSec = 0
      ' Example: 125 s gives "2' 05''". When bMS is set, the input is milliseconds and whole
      ' seconds are kept.
      vbGetElTimeString = lMin & "' " & lSec.ToString("00") & "''"
   End Function

   ' Tell if a string contains only alphanum chars and
   ' optionnaly digits and '_'
   Public Function strIsAlphaNum(ByRef sStr As String, ByRef bAllowNum As Boolean, ByRef bAllowUnderscore As Boolean) As Boolean
      Dim i As Integer
      Dim sC As String
      Dim bRet As Boolean

      bRet = False
      For i = 1 To Len(sStr)

         sC = Mid(sStr, i, 1)
         If (sC >= "0" And sC <= "9") Then
            If bAllowNum = False Then Exit Function
         ElseIf (sC = "_") Then
            If bAllowUnderscore = False Then Exit Function
         Else
            sC = LCase(sC)
            If (sC < "a") Or (sC > "z") Then
               Exit Function
            End If
         End If

      Next
      ' Only ASCII letters pass, with digits and "_" on request. An empty string gives True.
      bRet = True
      strIsAlphaNum = bRet
   End Function

   ' add simple quotes to a string if missing
   '
   Public Function strQuote(ByRef sSrc As String, Optional ByVal sQt As String = "") As String
      If sQt = "" Then
         sQt = "'"
      End If
      strQuote = sQt & sSrc & sQt
   End Function

   ' Replace a string by another
   '
   Public Function strReplace(ByRef sSrc As String, ByRef sToken As String, ByRef sRepl As String) As String
      Dim idx As Integer
      Dim iBeg As Integer
      Dim l As Integer
      Dim sDest As String

      ' An empty token would match at every position, so the source is returned unchanged.
      If sToken = "" Then
         strReplace = sSrc
         Exit Function
      End If

      iBeg = 1
      l = Len(sToken)
      sDest = ""
      Do
         idx = InStr(iBeg, sSrc, sToken)
         If idx = 0 Then
            sDest = sDest & Mid(sSrc, iBeg)
            strReplace = sDest
            Exit Do
         Else
            sDest = sDest & Mid(sSrc, iBeg, idx - iBeg) & sRepl
            iBeg = idx + l
         End If
      Loop
   End Function

   ' strip all chars after the first zero
   '
   Public Function strStripChr0(ByRef sSrc As String) As String
      Dim lPos As Integer

      ' search first zero start pos
      lPos = InStr(1, sSrc, Chr(0))
      If lPos >= 1 Then

         ' return left string
         strStripChr0 = Left(sSrc, lPos - 1)
      Else

         ' no zero char in string
         strStripChr0 = sSrc
      End If
   End Function

   ' Pad a string
   '
   Public Function strPad(ByRef sStr As String, ByRef lCount As Integer, ByRef sChar As String, ByRef bLeft As Boolean) As String
      Dim lLen As Integer
      Dim sNewChars As String
      Dim sPad As String

      ' if pad only one char then get number of chars
      lLen = Len(sStr)
      If lLen < lCount Then

         ' get string of chars to pad with
         sNewChars = Left(sChar, 1)
         ' Only the first character of sChar is used. Longer strings are returned whole, not
         ' truncated. Example: "7" to 3 with "0" on the left gives "007".
         sPad = New String(sNewChars, lCount - lLen)

         ' pad
         If bLeft Then
            strPad = sPad & sStr
         Else
            strPad = sStr & sPad
         End If
      Else
         strPad = sStr
      End If
   End Function

   ' Pad a string to the left
   '
   Public Function strPadLeft(ByRef sStr As String, ByRef lCount As Integer, ByRef sChar As String) As String
      strPadLeft = strPad(sStr, lCount, sChar, True)
   End Function

   ' Nz for variant
   '
   Public Function Nvl(ByVal vVal As Object, ByVal vValIfNull As Object) As Object
      If IsValueNull(vVal) Then
         Nvl = vValIfNull
      Else
         Nvl = vVal
      End If
   End Function

   ' convert variant to double if possible
   '
   Public Function varCoerceToDouble(ByRef vVal As Object) As Boolean
      On Error Resume Next

      ' CDbl raises before the assignment, so vVal stays unchanged when False is returned.
      vVal = CDbl(vVal)
      varCoerceToDouble = (Err.Number = 0)
   End Function

   ' convert a variant to boolean
   '
   Public Function varCoerceToBool(ByRef vVal As Object) As Boolean
      On Error Resume Next

      vVal = CBool(vVal)
      varCoerceToBool = (Err.Number = 0)
   End Function

   ' convert a variant to date
   '
   Public Function varCoerceToDate(ByRef val As Object) As Boolean
      Try

         ' if we can convert to date
         If IsDate(val) Then
            val = CDate(val)
            Return True
         End If

         ' try from string
         If TypeOf val Is String Then
            Dim d As TDateTime = TDateTime.Parse(val.ToString())
            If d IsNot Nothing Then
               val = d.Date
               Return True
            End If
         End If

      Catch
      End Try
   End Function
   ' Convert a variant to long if possible ; if not then to double
   '
   Public Function varCoerceToLong(ByRef vVal As Object) As Boolean
      Dim lVal As Integer
      Dim dbVal As Double

      On Error Resume Next

      ' try to convert to long
      lVal = CInt(vVal)
      dbVal = CDbl(vVal)

      ' if err or different values then
      If Err.Number = 0 Then
         ' CInt rounds, so equality with the Double proves the value is whole. Example: 2.5 gives
         ' False and vVal is left unchanged, while "7" becomes 7.
         If lVal = dbVal Then
            vVal = lVal
            Return True
         End If
      End If

      Return False
   End Function

   ' convert variant to bool
   '
   Public Function NBool(ByVal v As Object) As Boolean
      If v Is Nothing OrElse v Is DBNull.Value Then Return False
      If TypeOf v Is String AndAlso String.IsNullOrEmpty(CStr(v)) Then Return False
      Try
         Return CBool(v)
      Catch ex As Exception
         Return False
      End Try
   End Function

   ' convert variant to integer
   '
   Public Function NInteger(ByVal v As Object, ByVal [default] As Integer) As Integer
      If v Is Nothing Or v Is DBNull.Value Then Return [default]
      If TypeOf v Is String AndAlso String.IsNullOrEmpty(CStr(v)) Then Return [default]
      Try
         ' CInt rounds, so "3.7" gives 4. An overflow or a bad string gives the default.
         Return CInt(v)
      Catch
         Return [default]
      End Try
   End Function

   Public Function NInteger(ByVal v As Object) As Integer
      Return NInteger(v, 0)
   End Function

   ' convert variant to string
   '
   Public Function NStr(ByVal v As Object) As String
      Try
         If v Is Nothing Or v Is DBNull.Value Then Return String.Empty
         If TypeOf v Is Decimal Then Return TString.FormatDecimalType(CDec(v))
         Return CStr(v)
      Catch
         Return String.Empty
      End Try
   End Function

   Public Function NDouble(ByVal v As Object) As Double
      Try
         If v Is Nothing Or v Is DBNull.Value Then Return 0.0#
         Return CDbl(v)
      Catch
         Return 0.0#
      End Try
   End Function

   Public Function NSingle(ByVal v As Object) As Single
      Try
         If v Is Nothing Or v Is DBNull.Value Then Return 0.0F
         Return CSng(v)
      Catch
         Return 0.0F
      End Try
   End Function

   Public Function NDate(ByVal d As Object) As System.DateTime
      Try
         If d Is Nothing OrElse d Is DBNull.Value OrElse Not IsDate(d) Then
            ' Anything that is not a date gives TDateTime.NullDate, never an exception.
            Return TDateTime.NullDate
         End If
         Return CType(d, DateTime)
      Catch
         Return TDateTime.NullDate
      End Try
   End Function

   Public Function NDec(ByVal v As Object) As Decimal
      Try
         If v Is Nothing Or v Is DBNull.Value Then Return 0
         Return CDec(v)
      Catch
         Return 0
      End Try
   End Function

   ' return a string variant or DBNull if string is null
   '
   Public Function strNull(ByVal strIn As String) As Object
      ' A whitespace-only string or Nothing gives DBNull. Other strings are returned untrimmed.
      If Len(Trim(strIn)) = 0 Then
         strNull = DBNull.Value
      Else
         strNull = strIn
      End If
   End Function

   ' Pad a string to the right
   '
   Public Function strPadRight(ByRef sStr As String, ByRef lCount As Integer, ByRef sChar As String) As String
      strPadRight = strPad(sStr, lCount, sChar, False)
   End Function

   ' Get a variant value in a variant collection
   '
   Public Function coVarGetValue(ByVal coValues As Collection, ByVal vIdx As Object, ByRef vVal As Object) As Boolean
      On Error Resume Next

      ' vVal is left unchanged on failure. vIdx may be a position or a key.
      vVal = coValues.Item(vIdx)
      Return (Err.Number = 0)
   End Function

   ' Modify variant value in collection ( add when null )
   '
   Public Function coVarSetValue(ByRef coVar As Collection, ByRef sKey As String, ByRef vVal As Object) As Boolean
      On Error Resume Next

      coVar.Remove(sKey)
      On Error GoTo L0

      ' As with coObj_Set, the new value moves to the end.
      coVar.Add(vVal, sKey)
      coVarSetValue = True
      Exit Function

L0:
      coVarSetValue = False
   End Function


   Private Declare Function SearchPath Lib "kernel32" Alias "SearchPathA" (ByVal lpPath As String, ByVal lpFileName As String, ByVal lpExtension As String, ByVal nBufferLength As Integer, ByVal lpBuffer As String, ByVal lpFilePart As String) As Integer

   ' return pseudo random as in Excel formulas
   '
   Public Function vbRandom() As Double
      Static bRand As Boolean

      ' Randomize runs once per process through the Static flag. Rnd(1) returns the next value in
      ' [0, 1).
      If Not (bRand) Then
         Randomize()
         bRand = True
      End If
      vbRandom = VBMath.Rnd(1)
   End Function

   ' Get the number px * 1/15 * inch * 25.4 mm/inch * mcTWIPS_PER_MM
   '
   Public Function vbPixelsFromMM(ByRef sngMM As Single, ByRef bX As Boolean) As Integer
      ' Example: 10 mm * 56.7 = 567 twips, / 15 = 37.8, rounded to 38 pixels.
      vbPixelsFromMM = vbTwipsToPixels(vbTwipsFromMM(sngMM), bX)
   End Function

   ' Get the pixel value from a himetric value
   '
   Public Function vbPixelsFromHimetric(ByRef siHM As Single, ByRef bX As Boolean) As Integer
      If bX Then
         ' Example: 1000 himetric * 0.567 = 567 twips, giving 37.8 and then 38 pixels on
         ' conversion to Integer.
         vbPixelsFromHimetric = siHM * mcTWIPS_PER_HM / mcTWIPS_PER_PIXELS_X
      Else
         vbPixelsFromHimetric = siHM * mcTWIPS_PER_HM / mcTWIPS_PER_PIXELS_Y
      End If
   End Function

   ' convert a delimited string back to a collection
   '
   Public Function strToCollection(ByRef sStr As String, _
                         Optional ByRef sSep As String = ",", _
                         Optional ByRef bTrim As Boolean = True) As Collection
      Dim coStr As New Collection
      ' Split keeps empty items, and an empty input gives a single "" item.
      Dim asStr() As String = Split(sStr, sSep)
      Dim i As Integer
      Dim s As String

      For i = LBound(asStr) To UBound(asStr)
         s = asStr(i)
         If bTrim Then s = Trim(s)
         coStr.Add(s)
      Next

      strToCollection = coStr
   End Function

   ' Strip chars 13 (CR), 10 (LF), 9(tab), 0, and 32 (space) from end of database strings.
   '
   Public Function strStripWhitespace(ByRef sStr As String) As String
      Dim i As Integer
      Dim l As Integer
      Dim s As Short

      l = Len(sStr)
      While l > 0
         s = Asc(Mid(sStr, l))
         If (s <> 13) And (s <> 10) And (s <> 9) And (s <> 0) And (s <> 32) Then Exit While
         l = l - 1
      End While

      strStripWhitespace = Left(sStr, l)
   End Function

   ' convert millimeters into twips
   Public Function vbTwipsFromMM(ByRef sngMM As Single) As Single
      vbTwipsFromMM = sngMM * mcTWIPS_PER_MM
   End Function

   ' convert twips into cm
   '
   Public Function vbTwipsToCM(ByRef sngTwp As Single) As Single
      vbTwipsToCM = sngTwp / mcTWIPS_PER_CM
   End Function
   ' convert twips into mm
   Public Function vbTwipsToMM(ByRef sngTwp As Single, Optional ByRef iDP As Short = -1) As Single
      If iDP < 0 Then
         vbTwipsToMM = sngTwp / mcTWIPS_PER_MM
      Else
         ' A negative iDP means no rounding. Otherwise the result is rounded to iDP decimals.
         ' Example: 1134 twips gives 20 mm.
         vbTwipsToMM = Math.Round(sngTwp / mcTWIPS_PER_MM, iDP)
      End If
   End Function
   ' convert twips into pixels in horizontal or vertical dimension
   '
   Public Function vbTwipsToPixels(ByVal siTwp As Single, ByVal bX As Boolean) As Integer
      If bX Then
         ' Math.Round rounds halves to even. Example: 337.5 twips / 15 = 22.5 gives 22.
         vbTwipsToPixels = CInt(Math.Round(siTwp / mcTWIPS_PER_PIXELS_X, 0))
      Else
         vbTwipsToPixels = CInt(Math.Round(siTwp / mcTWIPS_PER_PIXELS_Y, 0))
      End If
   End Function

   ' convert pixels into twips
   '
   Public Function vbTwipsFromPixels(ByVal iPx As Integer, ByVal bX As Boolean) As Single
      If bX Then
         vbTwipsFromPixels = iPx * mcTWIPS_PER_PIXELS_X
      Else
         vbTwipsFromPixels = iPx * mcTWIPS_PER_PIXELS_Y
      End If
   End Function

   ' encode an URL
   '
   Public Function urlEncode(ByRef sURL As String) As String

      ' replace quotes by entities
      urlEncode = strUrlEncode(sURL, " <>""':")

   End Function

   ' Extract anchor from hyperlink
   '
   Public Function urlGetAnchor(ByRef sURL As String) As String
      Dim lPos As Integer

      ' search for anchor
      lPos = InStrRev(sURL, "#")
      ' The anchor is returned with its "#".
      If lPos > 0 Then

         ' get anchor
         urlGetAnchor = Mid(sURL, lPos)
      Else
         urlGetAnchor = ""
      End If
   End Function

   ' Return an URL path to local file accessible by IE
   '
   Public Function urlMakeFileUrl(ByRef sPath As String) As String
      Dim sTmp As String
      sTmp = sPath

      ' replace backslash by slash chars
      sTmp = Replace(sTmp, "\", "/")

      ' replace spaces by %20
      sTmp = Replace(sTmp, " ", "%20")
      If Mid(sTmp, 2, 1) = ":" Then Mid(sTmp, 2, 1) = "|"

      ' append protocol
      Return "file:///" & sTmp
   End Function

   ' Remove optiona anchor ("#...") at end of URL
   '
   Public Function urlRemoveAnchor(ByRef sURL As String) As String
      Dim lPos As Integer

      ' get last anchor char pos
      lPos = InStrRev(sURL, "#")
      If lPos > 0 Then

         ' string before anchor
         urlRemoveAnchor = Left(sURL, lPos - 1)
      Else
         ' no anchor
         urlRemoveAnchor = sURL
      End If

   End Function

   ' Add a string to a target string
   '
   Public Sub strAppend(ByRef sTo As String, ByVal sAppend As String,
            Optional ByVal sSep As String = vbCrLf)

      ' if string is null then quit
      If Len(sAppend) = 0 Then Exit Sub

      ' if target is already set then append a separator
      If Len(sTo) Then
         sTo = sTo & sSep
         sTo = sTo & sAppend
      Else
         sTo = sAppend
      End If
   End Sub

   ' Get a string representing a string (used for JScript code)
   '
   Public Function strQS(ByVal vSrc As Object, _
                  Optional ByVal sQt As String = Nothing,
                  Optional ByVal bEscape As Boolean = True) As String

      If Len(sQt) = 0 Then sQt = """"
      If bEscape Then
         ' Example: a"b gives "a""b". With bEscape False the quotes inside are not doubled.
         strQS = sQt & Replace(NStr(vSrc), sQt, sQt & sQt) & sQt
      Else
         strQS = sQt & NStr(vSrc) & sQt
      End If

   End Function


   ' encode a string with XML escapes
   '   1 -escape XML reserved chars ("<", ">", '"', "=", "'")
   '   2 - escape others chars with their ASCII code
   '
   Public Function strXmlEncode(ByVal str As String, ByVal escChars As String) As String
      Return TString.XmlEncode(str, escChars)
   End Function

   ' decode XML string
   '
   Public Function strXmlDecode(ByVal str As String) As String
      Return TString.XmlDecode(str)
   End Function

   ' URL encode a string
   '
   Public Function strUrlEncode(ByVal str As String,
                     ByVal escChars As String,
                     ByVal escTag As String) As String
      Return TString.UrlEncode(str, escChars, escTag)
   End Function
   '
   ' URL encode a string - same as strXmlEncode except for
   ' escape character ('%' instead of '&')
   '
   Public Function strUrlEncode(ByVal str As String,
                      ByVal escChars As String) As String
      Return strUrlEncode(str, escChars, "%")
   End Function

   Public Function strUrlDecode(ByVal str As String, ByVal bHandleXmlEncoding As Boolean) As String
      Return TString.UrlDecode(str, bHandleXmlEncoding)
   End Function

   ' same as UrlDecode( ) but handles entities as well (&lt;)
   '
   Public Function strUnescape(ByVal sEsc As String) As String
      strUnescape = strUrlDecode(sEsc, True)
   End Function

   Public Function strUrlDecode(ByVal sEsc As String) As String
      strUrlDecode = strUrlDecode(sEsc, True)
   End Function

   ' escape string as XML element attribute value
   '
   Public Function xmlEscape(ByVal str As Object) As String

      ' This escapes % " = with "%"-style escapes, while xmlEncode below uses XML escapes for " =
      ' < > '.
      xmlEscape = strUrlEncode(NStr(str), "%""=")
   End Function

   Public Function xmlEncode(ByVal vStr As Object) As String
      xmlEncode = strXmlEncode(NStr(vStr), """=<>'")
   End Function
End Module
