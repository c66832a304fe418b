Imports System.Net.Mail
Imports trig
Public Structure DblEmailAddr
    Public userName As String
    Public domain As String
    Public displayName As String

    Public Shared Function TokenizeAddr(ByVal v As String) As DblEmailAddr
        Dim dea As DblEmailAddr = New DblEmailAddr
        dea.userName = String.Empty
        dea.domain = String.Empty
        dea.displayName = String.Empty
        v = v.Trim()
        Dim ia As Integer = v.LastIndexOf("@"c)
        If ia <= 0 Then
            '--- no domain soecified => userName was specified
            dea.userName = v
        Else
            dea.domain = v.Substring(ia + 1).Trim(">"c)
            v = v.Substring(0, ia)
            ia = v.LastIndexOf("<"c)
            If ia < 0 Then
                '--- no display name specified
                dea.userName = v
            Else
                '--- Get the userName (after the last "<")
                dea.userName = v.Substring(ia + 1)
                '--- Get end of the displayName
                If ia > 0 Then dea.displayName = v.Substring(0, ia).TrimEnd()
            End If
        End If
        Return dea
    End Function
End Structure
