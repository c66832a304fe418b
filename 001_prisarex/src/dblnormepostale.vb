' Normalises French postal data: it completes short postal codes in the database and rewrites
' address lines, first names and city names in memory. The shared regexes and word tables are
' built once by the shared constructor and read by every instance. An instance is bound to one
' data file and its connection; CorrigerCodesPostaux reads the file's table and the commune
' reference table and updates rows in place. The Normaliser functions take their string ByRef and
' return True only when they changed it. NormaliserVille calls NormaliserChampAdresse first and
' caches the commune names of the last department it looked up.
Imports System.Text.RegularExpressions
Imports trig
Imports trig.sql

Class DblNormePostale

  ''' <summary>
  ''' Length cap for address lines: NormaliserChampAdresseRue expands abbreviations only on lines of
  ''' at most this many characters and drops the whole expansion if the result grows past it.
  ''' </summary>
  Public Const NbCarAdresse As Integer = 38
  ''' <summary>
  ''' Length cap for city names: NormaliserVille keeps its abbreviation and hyphen rewrite only when
  ''' the result fits in this many characters.
  ''' </summary>
  Public Const NbCarVille As Integer = 32

  ''' <summary>
  ''' Takes the first two characters of a postal code, or the first three when they start with 97 or
  ''' 98: "75008" gives "75", "97411" gives "974", and a one-character code is returned unchanged.
  ''' cp must not be Nothing, since its Length is read first.
  ''' </summary>
  Public Shared Function DeptDepuisCP(ByVal cp As String) As String
    If cp.Length < 2 Then Return cp
    Dim dept As String = cp.Substring(0, 2)
    Select Case dept
      Case "97", "98"
        If cp.Length > 2 Then dept = cp.Substring(0, 3)
    End Select
    Return dept
  End Function

#Region " Expressions régulières "

  ''' <summary>
  ''' NormaliserChampAdresse turns each run of whitespace and commas into one space, so "12,, rue
  ''' X" becomes "12 rue X".
  ''' </summary>
  Public Shared WsRegex As New Regex("[\s,]+")
  Private Shared WordRegex As New Regex("\w+")

#Region " Normalisation des noms de ville "

#Region " Suppression des tirets "

  Private Shared ReadOnly TiretsVille1 As New Regex("-+")
  ''' <summary>
  ''' Treats any mix of spaces and hyphens as one separator; city names get a hyphen there and the
  ''' CEDEX suffix gets a space.
  ''' </summary>
  Private Shared ReadOnly TiretsVille2 As New Regex("[\s-]+")

#End Region

#Region " Sous/Sol "

  ''' <summary>
  ''' " S/S " and " SS " (spaces required, any case) and runs of slashes or backslashes all become
  ''' "-SOUS-" in NormaliserVille.
  ''' </summary>
  Private Shared ReadOnly SousVille As New Regex("( S\/S | SS |[\/\\]+)", RegexOptions.IgnoreCase)

#End Region

#Region " préservation de la casse des mots-clés "

  ''' <summary>
  ''' Case-insensitive set of words that MajLettre1 casing leaves exactly as typed; only the keys
  ''' are read.
  ''' </summary>
  Private Shared ReadOnly PreserveCaseKeywords As New Dictionary(Of String, DBNull)(StringComparer.CurrentCultureIgnoreCase)

#End Region

#Region " élimination des apostrophes multiples "

  Private Shared ReadOnly ApostVille As New Regex("'+")

#End Region

#Region " Etablissements CEDEX "

  ''' <summary>
  ''' Captures from the separator run before "cedex" to the end; a separator is required, so a name
  ''' that starts with CEDEX is not split.
  ''' </summary>
  Private Shared ReadOnly CedexVille As New Regex("(?<cedex>[\s-]+cedex.*$)", RegexOptions.IgnoreCase)

#End Region

#Region " Conversion des abréviations "

  ''' <summary>
  ''' Maps a full word to a regex whose group "a" finds its abbreviation as a separate token; the
  ''' patterns are case-sensitive, so NormaliserVille applies them after upper-casing.
  ''' </summary>
  Private Shared ReadOnly AbbrVille As New Dictionary(Of String, Regex)

#End Region

#Region " Détection des articles "

  ''' <summary>
  ''' Words that MajLettre1 casing in NormaliserChampAdresseRue keeps in lower case; the lookup is
  ''' case-sensitive and matches because the line is lower-cased first.
  ''' </summary>
  Private Shared ReadOnly lMotsCle As New List(Of String)

  ''' <summary>
  ''' Splits a leading article (AUX, LA, LE, LES, LOS plus a space or hyphen, or L', D') from the
  ''' rest; the article keeps its own separator and only the rest is hyphenated, so "LA ROCHE SUR
  ''' YON" becomes "LA ROCHE-SUR-YON".
  ''' </summary>
  Private Shared ReadOnly ArticlesVille As New Regex("^(?<art>(AUX|LA|LE|LES|LOS)[ -]|L'|D')[-\s]*(?<com>.+)")

#End Region

#Region " Etablissements CEDEX "

  ''' <summary>
  ''' Unlike CedexVille, this also matches CEDEX at the very start, because the leading separator
  ''' run is optional.
  ''' </summary>
  Public Shared ReadOnly CedexRegex As New Regex("(^|[-\s]+)CEDEX.*$", RegexOptions.IgnoreCase)

#End Region

#End Region

#Region " Normalisation des champs d'adresse "

  ''' <summary>
  ''' Except for AdrAbrevPlace (anchored at the start) and AdrAbrevBP (no leading space), these
  ''' patterns need a space on each side, so an abbreviation that opens or closes the line is left
  ''' alone. Patterns without IgnoreCase match only the exact casing written.
  ''' </summary>
  Private Shared ReadOnly AdrAbrevAvenue As New Regex(" (av\.?|ave) ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevAllee As New Regex(" (all|allee) ")
  Private Shared ReadOnly AdrAbrevAppartement As New Regex(" (app|appt)\.? ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevBatiment As New Regex(" (bat\.?) ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevBd As New Regex(" (bd\.?|bld) ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevBP As New Regex("bp ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevCh As New Regex(" (ch\.?) ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevDepartement As New Regex(" dpt ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevFauboug As New Regex(" (fg|fbg) ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevImpasse As New Regex(" imp\.? ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevLotissement As New Regex(" lot\.? ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevPlace As New Regex("^pl\.? ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevPlace2 As New Regex(" pl\.? ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrResidence As New Regex(" r[eé]sid\.? ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevRue As New Regex(" r[u\.]? ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevRoute As New Regex(" rte ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevSquare As New Regex(" sq ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevSte As New Regex(" ste[ -]", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrAbrevSt As New Regex(" st[ -]", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrCommandant As New Regex(" cdt ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrLieutenant As New Regex(" lt ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrGeneral As New Regex(" gl ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrColonel As New Regex(" col ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrDocteur As New Regex(" dr ", RegexOptions.IgnoreCase)
  Private Shared ReadOnly AdrPlace As New Regex("Grand place")
  Private Shared ReadOnly AdrPlace2 As New Regex("Grande place")
  Private Shared ReadOnly AdrRue As New Regex("Grand rue")
  Private Shared ReadOnly AdrRue2 As New Regex("Grande rue")
  Private Shared ReadOnly AdrRue3 As New Regex("Petite rue")
  Private Shared ReadOnly AdrRue4 As New Regex("Vieille rue")
  ''' <summary>
  ''' Title-cased numerals such as " Ii " are what MajLettre1 casing makes of Roman numerals; they
  ''' are turned back to upper case and need a space on both sides.
  ''' </summary>
  Private Shared ReadOnly AdrAbrevII As New Regex(" Ii ")
  Private Shared ReadOnly AdrAbrevIII As New Regex(" Iii ")
  Private Shared ReadOnly AdrAbrevIV As New Regex(" Iv ")
  Private Shared ReadOnly AdrAbrevV As New Regex(" V ")
  Private Shared ReadOnly AdrAbrevVI As New Regex(" Vi ")
  Private Shared ReadOnly AdrAbrevVII As New Regex(" Vii ")
  Private Shared ReadOnly AdrAbrevVIII As New Regex(" Viii ")
  Private Shared ReadOnly AdrAbrevIX As New Regex(" Ix ")
  Private Shared ReadOnly AdrAbrevX As New Regex(" X ")
  Private Shared ReadOnly AdrAbrevXI As New Regex(" Xi ")
  Private Shared ReadOnly AdrAbrevXII As New Regex(" Xii ")
  Private Shared ReadOnly AdrAbrevXIII As New Regex(" Xiii ")
  Private Shared ReadOnly AdrAbrevXIV As New Regex(" Xiv ")
  Private Shared ReadOnly AdrAbrevXV As New Regex(" Xv ")
  Private Shared ReadOnly AdrAbrevXVI As New Regex(" Xvi ")
  Private Shared ReadOnly AdrAbrevXVII As New Regex(" Xvii ")
  Private Shared ReadOnly AdrAbrevXVIII As New Regex(" Xviii ")
  ''' <summary>
  ''' These named forms catch a numeral at the end of the line, where the space-bounded patterns
  ''' fail; \b keeps "Henri Ii" from matching inside "Henri Iii" and "Louis Xi" inside "Louis Xiv".
  ''' </summary>
  Private Shared ReadOnly AdrHenriII As New Regex("Henri Ii\b")
  Private Shared ReadOnly AdrHenriIII As New Regex("Henri Iii")
  Private Shared ReadOnly AdrHenriIV As New Regex("Henri Iv")
  Private Shared ReadOnly AdrLouisXI As New Regex("Louis Xi\b")
  Private Shared ReadOnly AdrLouisXIV As New Regex("Louis Xiv")
  Private Shared ReadOnly AdrLouisXVI As New Regex("Louis Xvi\b")
  Private Shared ReadOnly AdrLouisXVIII As New Regex("Louis Xviii")
  Private Shared ReadOnly AdrNapoleonIII As New Regex("Napoléon Iii")
  Private Shared ReadOnly AdrJeanXXIII As New Regex("Jean Xxiii")

#End Region

#End Region

#Region " méthodes partagées "

  ''' <summary>
  ''' Fills the shared tables once before the class is first used; AbbrVille and
  ''' PreserveCaseKeywords are dictionaries, so adding a key twice would throw.
  ''' </summary>
  Shared Sub New()
    AjouterAbbrev("SAINTE", "STE")
    AjouterAbbrev("SAINT", "ST")
    PreserveCaseKeywords.Add("et", DBNull.Value)
    PreserveCaseKeywords.Add("ou", DBNull.Value)
    lMotsCle.Add("avenue")
    lMotsCle.Add("allée")
    lMotsCle.Add("boulevard")
    lMotsCle.Add("chemin")
    lMotsCle.Add("cité")
    lMotsCle.Add("cour")
    lMotsCle.Add("domaine")
    lMotsCle.Add("esplanade")
    lMotsCle.Add("faubourg")
    lMotsCle.Add("hameau")
    lMotsCle.Add("impasse")
    lMotsCle.Add("lotissement")
    lMotsCle.Add("mail")
    lMotsCle.Add("quai")
    lMotsCle.Add("résidence")
    lMotsCle.Add("place")
    lMotsCle.Add("passage")
    lMotsCle.Add("rue")
    lMotsCle.Add("ruelle")
    lMotsCle.Add("route")
    lMotsCle.Add("sente")
    lMotsCle.Add("square")
    lMotsCle.Add("val")
    lMotsCle.Add("voie")
    lMotsCle.Add("à")
    lMotsCle.Add("et")
    lMotsCle.Add("de")
    lMotsCle.Add("des")
    lMotsCle.Add("du")
    lMotsCle.Add("au")
    lMotsCle.Add("aux")
    lMotsCle.Add("la")
    lMotsCle.Add("le")
    lMotsCle.Add("les")
    lMotsCle.Add("l")
    lMotsCle.Add("bis")
    lMotsCle.Add("ter")
  End Sub

  ''' <summary>
  ''' For a = "ST" the pattern is (^|[ -]+)(?&lt;a&gt;ST)[ -]+|[ -]+(?&lt;a&gt;ST)($|[ -]+): the
  ''' token needs a separator on at least one side and the start, end or another separator on the
  ''' other. A lone "ST" matches neither branch.
  ''' </summary>
  Private Shared Sub AjouterAbbrev(ByVal t As String, ByVal a As String)
    a = "(?<a>" & a & ")"
    Dim p As String = String.Format("(^|{0}){1}{0}|{0}{1}($|{0})", "[ -]+", a)
    AbbrVille.Add(t, New Regex(p))
  End Sub

#End Region

#Region " variables privées "

  Private m_file As DblDatafile
  Private m_cn As TDbConnection
  ''' <summary>
  ''' Commune names for department m_lcomm_dept; NormaliserVille reloads them only when called with
  ''' a different dept.
  ''' </summary>
  Private m_lcomm() As String
  Private m_lcomm_dept As String

#End Region

#Region " constructeur "

  Public Sub New(ByVal file As DblDatafile)
    m_file = file
    m_cn = file.Cn
  End Sub

#End Region

#Region " propriétés "

#Region " Code Postal "

  ''' <summary>
  ''' Works on the given file f rather than m_file and needs both a postal-code field and a city
  ''' field. Short codes are completed from the departments of communes with the same name.
  ''' </summary>
  Public Sub CorrigerCodesPostaux(ByVal f As DblDatafile, ByVal st As DblCorrectionAutoStats)
    Dim s As New SqlUpdateCommand
    Dim cp_champ_val As String
    Dim cp_fld_val As String
    Dim dep_champ_dep As String = Nothing

    Dim cp_champ_champ As DblField = f.ChampCodePostal
    Dim ville_champ_champ As DblField = f.ChampVille

    If cp_champ_champ Is Nothing Then Exit Sub
    If ville_champ_champ Is Nothing Then Exit Sub

    Dim cn As TDbConnection = f.Cn
    Dim s_formatter As SqlFormatter = cn.SqlFormatter
    Dim s_query As String
    Dim dr_ville_coll, dr_coll_dep_medium As TDataRecordCollection
    Dim dr As TDataRecord

    s.Target = f.Table

    ' Distinct city/code pairs with codes shorter than five characters, skipping rows whose
    ' uc_fields has the code field's bit set: with FieldId 3 the divisor is 8, uc_fields 13 gives
    ' 13 \ 8 = 1, which is odd, so the row is skipped; 5 gives 0, so it is kept.
    s_query = "select {0}, {1} from {2}" & _
      " where (len({1}) < 5)" & _
      " and (({3} is null) or ((({3} \ {4}) mod 2) = 0))" & _
      " group by {0}, {1}"

    s_query = String.Format(s_query, ville_champ_champ.ColumnName, cp_champ_champ.ColumnName, f.Table, "uc_fields", 2 ^ CInt(cp_champ_champ.FieldId))

    dr_ville_coll = cn.ExecuteRecordCollection(s_query)
    If dr_ville_coll.Count = 0 Then Exit Sub
    For Each dr In dr_ville_coll
      ' Departments of communes whose name equals this city exactly; how many rows come back
      ' decides the rule below.
      s_query = "select DEP from dbl_ref_communes_insee" & _
        " where NOM = " & s_formatter.SqlStr(dr.GetString(ville_champ_champ.ColumnName))
      dr_coll_dep_medium = cn.ExecuteRecordCollection(s_query)
      cp_fld_val = dr.GetString(cp_champ_champ.ColumnName)
      cp_champ_val = String.Empty
      If dr_coll_dep_medium IsNot Nothing Then
        If dr_coll_dep_medium.Count = 1 Then
          dep_champ_dep = dr_coll_dep_medium(0).GetString("DEP")
          ' One department: a four-character code has its first character replaced by the
          ' department, so DEP "01" and "1000" give "01000". With no department a zero is prefixed
          ' instead, and an empty code becomes the department alone. One- to three-character codes
          ' stay unchanged.
          If cp_fld_val.Length = 4 And Not String.IsNullOrEmpty(dep_champ_dep) Then
            cp_champ_val = dep_champ_dep + cp_fld_val.Substring(1, 3)
          ElseIf cp_fld_val.Length = 4 And String.IsNullOrEmpty(dep_champ_dep) Then
            cp_champ_val = "0" + cp_fld_val
          ElseIf String.IsNullOrEmpty(cp_fld_val) Then
            cp_champ_val = dep_champ_dep
          End If
        ElseIf dr_coll_dep_medium.Count > 0 Then
          ' Several communes share the name: the first department whose second character equals
          ' the code's first character wins. "1000" against "13" then "01" picks "01" and gives
          ' "01000". If none matches, the code stays unchanged. Each non-empty DEP needs at least
          ' two characters.
          If cp_fld_val.Length = 4 Then
            For Each dr_dep As TDataRecord In dr_coll_dep_medium
              dep_champ_dep = dr_dep.GetString("DEP")
              If Not String.IsNullOrEmpty(dep_champ_dep) Then
                If cp_fld_val.Substring(0, 1) = dep_champ_dep.Substring(1, 1) Then
                  cp_champ_val = dep_champ_dep + cp_fld_val.Substring(1, 3)
                  Exit For
                End If
              End If
            Next
          End If
        ElseIf dr_coll_dep_medium.Count = 0 And cp_fld_val.Length = 4 Then
          ' No commune found: a four-character code only gets a leading zero, so "1000" becomes
          ' "01000".
          cp_champ_val = "0" + cp_fld_val
        End If
      ElseIf cp_fld_val.Length = 4 Then
        cp_champ_val = "0" + cp_fld_val
      End If

      ' One UPDATE per pair changes every row with this old code and this city. The old value goes
      ' to the field's init column, in_fields gets the field's init flags and updated_on gets the
      ' run date. Cp4Caractères counts pairs, not rows.
      If Not String.IsNullOrEmpty(cp_champ_val) Then
        s(cp_champ_champ.ColumnName) = cp_champ_val
        s(cp_champ_champ.InitColumnName) = cp_champ_champ.SqlUserChangeExpr(s_formatter, cp_fld_val)
        s("in_fields") = cp_champ_champ.SqlInitFlagsExpr("in_fields")
        s("updated_on") = st.ExecDate
        s.Where = cp_champ_champ.ColumnName & "=" & s_formatter.SqlStr(cp_fld_val) & " and " & ville_champ_champ.ColumnName & "=" & s_formatter.SqlStr(dr.GetString(ville_champ_champ.ColumnName))
        cn.ExecuteUpdateCommand(s)
        With st
          .Cp4Caractères += 1
        End With
      End If
    Next
  End Sub

#End Region

#Region " prénom "

  Public Function NormaliserChampAdresse(ByRef s As String) As Boolean
    Return NormaliserChampAdresse(s, DblCorrectionOptionsCasse.Majuscules)
  End Function

  ''' <summary>
  ''' Nothing or empty returns False. Otherwise separators are collapsed and the text trimmed before
  ''' casing; any casing other than the two handled gets only that cleanup. s is written back only
  ''' when the result differs ordinally.
  ''' </summary>
  Public Function NormaliserChampAdresse(ByRef s As String, ByVal casing As DblCorrectionOptionsCasse) As Boolean
    If String.IsNullOrEmpty(s) Then Return False
    Dim s_norm As String = WsRegex.Replace(s, " ").Trim()
    Dim m As Match
    If casing = DblCorrectionOptionsCasse.Majuscules Then
      s_norm = s_norm.ToUpper()
    ElseIf casing = DblCorrectionOptionsCasse.MajLettre1 Then
      If s_norm.Length = 1 Then
        s_norm = s_norm.ToUpper()
      Else
        ' Each word is rewritten in place at the same length, so match indexes taken from s_norm
        ' stay valid in sb. "jean-PIERRE et marie" gives "Jean-Pierre et Marie", and "ET" would
        ' stay "ET" because kept words are not re-cased.
        Dim sb As New Text.StringBuilder(s_norm)
        m = WordRegex.Match(s_norm)
        While m.Success
          If m.Length = 1 Then
            sb(m.Index) = Char.ToUpper(sb(m.Index))
          Else
            If Not (PreserveCaseKeywords.ContainsKey(m.Value)) Then
              sb.Remove(m.Index, m.Length)
              sb.Insert(m.Index, m.Value.Substring(0, 1).ToUpper)
              sb.Insert(m.Index + 1, m.Value.Substring(1).ToLower)
            End If
          End If
          m = m.NextMatch
        End While
        s_norm = sb.ToString
      End If
    End If
    If 0 <> String.CompareOrdinal(s, s_norm) Then
      s = s_norm
      Return True
    End If
    Return False
  End Function

  Public Function NormaliserPrenom(ByRef s As String, ByVal cs As DblCorrectionOptionsCasse) As Boolean
    Return NormaliserChampAdresse(s, cs)
  End Function

#End Region

#Region " nom/prénom "

  ''' <summary>
  ''' Expands abbreviations, applies casing, then repairs phrases and Roman numerals; s must not be
  ''' Nothing, since it is trimmed first.
  ''' </summary>
  Public Function NormaliserChampAdresseRue(ByRef s As String, ByVal cs As DblCorrectionOptionsCasse) As Boolean
    Dim bModifN As Boolean = False
    Dim sMotN As String
    Dim sAdr As String = s.Trim
    ' "12 av de la gare" becomes "12 avenue de la gare". " pl " is tried before the start-anchored
    ' "pl", and " st[ -]" cannot match " ste", so Saint and Sainte do not collide.
    If sAdr.Length <= NbCarAdresse Then
      sAdr = AdrAbrevAvenue.Replace(sAdr, " avenue ").Trim
      sAdr = AdrAbrevAllee.Replace(sAdr, " allée ").Trim
      sAdr = AdrAbrevAppartement.Replace(sAdr, " appartement ").Trim
      sAdr = AdrAbrevBatiment.Replace(sAdr, " batiment ").Trim
      sAdr = AdrAbrevBd.Replace(sAdr, " boulevard ").Trim
      sAdr = AdrAbrevCh.Replace(sAdr, " chemin ").Trim
      sAdr = AdrAbrevDepartement.Replace(sAdr, " Département ").Trim
      sAdr = AdrAbrevFauboug.Replace(sAdr, " faubourg ").Trim
      sAdr = AdrAbrevImpasse.Replace(sAdr, " impasse ").Trim
      sAdr = AdrAbrevLotissement.Replace(sAdr, " lotissement ").Trim
      sAdr = AdrAbrevPlace2.Replace(sAdr, " Place ").Trim
      sAdr = AdrAbrevPlace.Replace(sAdr, " place ").Trim
      sAdr = AdrResidence.Replace(sAdr, " Résidence ").Trim
      sAdr = AdrAbrevRoute.Replace(sAdr, " route ").Trim
      sAdr = AdrAbrevRue.Replace(sAdr, " rue ").Trim
      sAdr = AdrAbrevSquare.Replace(sAdr, " square ").Trim
      sAdr = AdrAbrevSt.Replace(sAdr, " Saint ").Trim
      sAdr = AdrAbrevSte.Replace(sAdr, " Sainte ").Trim
      sAdr = AdrCommandant.Replace(sAdr, " Commandant ")
      sAdr = AdrLieutenant.Replace(sAdr, " Lieutenant ")
      sAdr = AdrGeneral.Replace(sAdr, " Général ")
      sAdr = AdrColonel.Replace(sAdr, " Colonel ")
      sAdr = AdrDocteur.Replace(sAdr, " Docteur ")
    End If
    ' If the expanded line outgrows the cap, or the input already did, every expansion is dropped
    ' and the trimmed original is used.
    If sAdr.Length > NbCarAdresse Then
      sAdr = s.Trim
    End If

    If cs = DblCorrectionOptionsCasse.Majuscules Then
      sAdr = sAdr.ToUpper
    ElseIf cs = DblCorrectionOptionsCasse.MajLettre1 Then
      ' The lower-cased line goes through three passes, split on spaces, then hyphens, then
      ' apostrophes. In this first pass lMotsCle words stay lower case, one-letter words are
      ' upper-cased, words with an apostrophe as second character such as "d'anne" are kept, and
      ' other words are capitalised. Empty pieces from double spaces are dropped.
      sAdr = sAdr.ToLower
      If sAdr.Contains(" ") Then
        sMotN = ""
        Dim si() As String = sAdr.Split(CChar(" "))
        For Each sm As String In si
          If lMotsCle.Contains(sm) Then
            sMotN = sMotN + sm + " "
          Else
            If sm.Length = 1 Then
              sMotN = sMotN + sm.ToUpper + " "
            End If
            If sm.Length > 1 Then
              If sm.Substring(1, 1) = "'" Then
                sMotN = sMotN + sm + " "
              Else
                sMotN = sMotN + sm.Substring(0, 1).ToUpper + sm.Substring(1).ToLower + " "
              End If
            End If
          End If
        Next
        sAdr = sMotN.Trim
        bModifN = True
      End If

      ' Pieces between hyphens can contain spaces. After an earlier pass only their first
      ' character is raised, so "12 rue Jean-baptiste" becomes "12 rue Jean-Baptiste".
      If sAdr.Contains("-") Then
        sMotN = ""
        Dim si() As String = sAdr.Split(CChar("-"))
        For Each sm As String In si
          If lMotsCle.Contains(sm) Then
            sMotN = sMotN + sm + "-"
          Else
            If sm.Length = 1 Then
              sMotN = sMotN + sm.ToUpper + "-"
            End If
            If sm.Length > 1 Then
              If bModifN = True Then
                sMotN = sMotN + sm.Substring(0, 1).ToUpper + sm.Substring(1) + "-"
              Else
                sMotN = sMotN + sm.Substring(0, 1).ToUpper + sm.Substring(1).ToLower + "-"
              End If
            End If
          End If
        Next
        If sMotN <> "" Then
          sAdr = sMotN.Substring(0, sMotN.Length - 1)
        End If
        bModifN = True
      End If

      'Gestion de l'apostrophe -> Prénom : D'Anne L'Aimée 
      If sAdr.Contains("'") Then
        sMotN = ""
        ' Splitting "rue d'anne" gives pieces "rue d" and "anne", which become "Rue d'Anne";
        ' one-character pieces are kept as they are.
        Dim si() As String = sAdr.Split(CChar("'"))
        For Each sm As String In si
          If sm.Length = 1 Then
            sMotN = sMotN + sm + "'"
          End If
          If sm.Length > 1 Then
            If bModifN = True Then
              sMotN = sMotN + sm.Substring(0, 1).ToUpper + sm.Substring(1) + "'"
            Else
              sMotN = sMotN + sm.Substring(0, 1).ToUpper + sm.Substring(1).ToLower + "'"
            End If
          End If
        Next
        If sMotN <> "" Then
          sAdr = sMotN.Substring(0, sMotN.Length - 1)
        End If
        bModifN = True
      End If
    End If
    ' These repairs run in every casing mode. Apart from the BP rule the patterns are
    ' case-sensitive, so upper-case output from Majuscules passes through unchanged, while "Grand
    ' place" and " Xiv " from title casing become "Grand Place" and " XIV ".
    sAdr = AdrAbrevBP.Replace(sAdr, "BP ").Trim
    sAdr = AdrPlace.Replace(sAdr, "Grand Place")
    sAdr = AdrPlace2.Replace(sAdr, "Grande Place")
    sAdr = AdrRue.Replace(sAdr, "Grand Rue")
    sAdr = AdrRue2.Replace(sAdr, "Grande Rue")
    sAdr = AdrRue3.Replace(sAdr, "Petite Rue")
    sAdr = AdrRue4.Replace(sAdr, "Vieille Rue")
    sAdr = AdrAbrevII.Replace(sAdr, " II ")
    sAdr = AdrAbrevIII.Replace(sAdr, " III ")
    sAdr = AdrAbrevIV.Replace(sAdr, " IV ")
    sAdr = AdrAbrevV.Replace(sAdr, " V ")
    sAdr = AdrAbrevVI.Replace(sAdr, " VI ")
    sAdr = AdrAbrevVII.Replace(sAdr, " VII ")
    sAdr = AdrAbrevVIII.Replace(sAdr, " VIII ")

    sAdr = AdrAbrevIV.Replace(sAdr, " IV ")
    sAdr = AdrAbrevV.Replace(sAdr, " V ")
    sAdr = AdrAbrevVI.Replace(sAdr, " VI ")
    sAdr = AdrAbrevVII.Replace(sAdr, " VII ")
    sAdr = AdrAbrevVIII.Replace(sAdr, " VIII ")
    sAdr = AdrAbrevIX.Replace(sAdr, " IX ")
    sAdr = AdrAbrevX.Replace(sAdr, " X ")
    sAdr = AdrAbrevXI.Replace(sAdr, " XI ")
    sAdr = AdrAbrevXII.Replace(sAdr, " XII ")
    sAdr = AdrAbrevXIII.Replace(sAdr, " XIII ")
    sAdr = AdrAbrevXIV.Replace(sAdr, " XIV ")
    sAdr = AdrAbrevXV.Replace(sAdr, " XV ")
    sAdr = AdrAbrevXVI.Replace(sAdr, " XVI ")
    sAdr = AdrAbrevXVII.Replace(sAdr, " XVII ")
    sAdr = AdrAbrevXVIII.Replace(sAdr, " XVIII ")

    sAdr = AdrHenriII.Replace(sAdr, "Henri II")
    sAdr = AdrHenriIII.Replace(sAdr, "Henri III")
    sAdr = AdrHenriIV.Replace(sAdr, "Henri IV")
    sAdr = AdrLouisXI.Replace(sAdr, "Louis XI")
    sAdr = AdrLouisXIV.Replace(sAdr, "Louis XIV")
    sAdr = AdrLouisXVI.Replace(sAdr, "Louis XVI")
    sAdr = AdrLouisXVIII.Replace(sAdr, "Louis XVIII")
    sAdr = AdrNapoleonIII.Replace(sAdr, "Napoléon III")
    sAdr = AdrJeanXXIII.Replace(sAdr, "Jean XXIII")

    ' Capitalises the first character, so a leading keyword such as "rue" becomes "Rue"; a
    ' one-character result is left as is.
    If Not String.IsNullOrEmpty(sAdr) AndAlso sAdr.Length > 1 Then
      sAdr = sAdr.Substring(0, 1).ToUpper + sAdr.Substring(1)
    End If

    If 0 <> String.CompareOrdinal(s, sAdr) Then
      s = sAdr
      Return True
    End If
    Return False
  End Function

#End Region

#End Region

#Region " Normalisation des noms de ville "

  ''' <summary>
  ''' Separates any CEDEX suffix, normalises the name, then re-attaches the suffix. "paris, cedex
  ''' 08" becomes "PARIS CEDEX 08".
  ''' </summary>
  Public Function NormaliserVille(ByRef s As String, ByVal dept As String) As Boolean
    Dim sv As String = s
    ' nec records whether upper-casing and separator cleanup alone changed s. For Nothing input
    ' this returns False and the next Regex.Replace throws ArgumentNullException.
    Dim nec As Boolean = NormaliserChampAdresse(sv)
    sv = TiretsVille1.Replace(sv, "-")

    ' "PARIS CEDEX 08" leaves "PARIS" in sv and " CEDEX 08" in cedex.
    Dim m As Match = CedexVille.Match(sv)
    Dim g As Group
    Dim cedex As String
    If m.Success Then
      g = m.Groups("cedex")
      cedex = g.Value
      sv = sv.Substring(0, g.Index)
    Else
      cedex = Nothing
    End If
    m = Nothing
    g = Nothing

    sv = SousVille.Replace(sv, "-SOUS-")
    sv = ApostVille.Replace(sv, "'")
    ' Accents are removed and the text upper-cased before the case-sensitive abbreviation patterns
    ' run.
    sv = trig.TText.RemoveAccents_fr(sv).ToUpper()

    Dim t As String = sv

    'traitement des abréviations
    Dim abr As String
    Dim r As Regex
    Dim pos As Integer
    Dim g_abr As Group
    ' Each match has only group "a" replaced by the full word, and the scan resumes right after
    ' it. The following separator can therefore open the next match, so "STE FOY ST X" becomes
    ' "SAINTE FOY SAINT X". The scan stops when nothing matches or pos reaches the end.
    For Each abr In AbbrVille.Keys
      r = AbbrVille.Item(abr)
      pos = 0
      Do
        m = r.Match(t, pos)
        If m.Success Then
          g_abr = m.Groups("a")
          If g_abr.Success Then
            t = t.Remove(g_abr.Index, g_abr.Length).Insert(g_abr.Index, abr)
            pos = g_abr.Index + abr.Length
          Else
            pos = m.Index + m.Length
          End If
        Else
          Exit Do
        End If
      Loop While pos < t.Length
    Next

    'transfert des articles en début de chaîne
    m = ArticlesVille.Match(t)
    ' Without an article, every separator becomes a hyphen, so "L ISLE ADAM" becomes "L-ISLE-ADAM"
    ' here and "L'ISLE-ADAM" on the next line.
    If m.Success Then
      t = m.Groups("art").Value & TiretsVille2.Replace(m.Groups("com").Value, "-")
    Else
      t = TiretsVille2.Replace(t, "-")
    End If

    If t.StartsWith("L-") Then t = t.Remove(0, 2).Insert(0, "L'")
    ' Over the cap, sv keeps only the earlier steps (upper case, SOUS, accents) without the
    ' abbreviation and hyphen rewrite.
    If t.Length <= DblNormePostale.NbCarVille Then
      'la longueur ne doit pas dépasser NbCarVille caractères
      If 0 = String.CompareOrdinal(sv, t) Then
        'la ville normalisée correspond au résultat de la normalisation
      Else
        'la ville normalisée est différente du résultat de la normalisation
        If (m_lcomm Is Nothing) OrElse (0 <> String.CompareOrdinal(m_lcomm_dept, dept)) Then
          Dim rcoll_comm As TDataRecordCollection
          Dim s_sql As String
          ' Loads the distinct upper-cased names of communes whose DEP starts with dept into
          ' m_lcomm.
          s_sql = "select distinct ucase([NOM]) as [NOM] from [dbl_ref_communes_insee] where left(DEP,2) = {0}"
          s_sql = String.Format(s_sql, m_cn.SqlFormatter.SqlObj(dept))
          rcoll_comm = m_cn.ExecuteRecordCollection(s_sql)
          m_lcomm = rcoll_comm.GetAllFieldStringValues("NOM")
          m_lcomm_dept = dept
        End If

        sv = t
      End If
    End If

    ' The suffix is re-attached with single spaces: "PARIS-CEDEX-08" splits into "PARIS" and
    ' "-CEDEX-08" and ends as "PARIS CEDEX 08".
    If cedex IsNot Nothing Then
      cedex = TiretsVille2.Replace(cedex, " ")
      sv &= " " & cedex.Trim.ToUpper
    End If

    ' True if the first pass changed s or if the final text differs from it.
    nec = (nec Or (0 <> String.CompareOrdinal(s, sv)))
    If nec Then
      s = sv
    End If

    Return nec
  End Function

#End Region

End Class
