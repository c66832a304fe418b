' Turns values, identifiers and expressions into SQL text whose syntax depends on a DatabaseType
' fixed when the instance is built. The constructor sets the alias keyword and identifier quote
' characters, and each builder method then branches on the stored type, with types lacking a
' branch falling into a default. SqlObj is the hub for values: it dispatches by runtime type to
' SqlBool, SqlDate, SqlNum or SqlStr. The IN-list, concatenation and procedure-call builders feed
' their elements through it. No method changes the fields after construction, so the shared
' ready-made instances can serve any number of callers.
Imports System.Text

Namespace sql
    ''' <summary>
    ''' Class providing SQL-formatting methods specific to each supported database system.
    ''' </summary>
    ''' <remarks>
    ''' Generally, in order to support a given descendant: copy template; rename; paste stuff. Override
    '''   as necessary.
    ''' </remarks>
    Public Class SqlFormatter

        ''' <summary>
        ''' Selects the branch each method takes; Undefined and VistaDb have no branch of their own
        ''' and get the default syntax (square brackets, " as " aliases), while SqlIIf and SqlEquals
        ''' group Internal with sdbtJet4 and CrystalReports8.
        ''' </summary>
        Public Enum DatabaseType
            'Describes the various formats possible
            Undefined = 0
            Internal = &HFFFFFFFF
            'Access/Jet 4
            sdbtJet4 = 1
            'SQL Server 7
            sdbtSql7 = 2
            'Oracle 8
            sdbtOrcl8 = 3
            'Crystal Reports 8
            CrystalReports8 = 4
            'VistaDB
            VistaDb = 5
        End Enum 'DatabaseType

        'Date formats
        Public Enum DateFormat
            ''' <summary>
            ''' Date emits only the calendar part and DateTime adds hours, minutes and seconds; only
            ''' the sdbtOrcl8 branch of SqlDate renders the milliseconds of DateTimeMS, while the
            ''' sdbtJet4, sdbtSql7 and CrystalReports8 branches treat it like DateTime.
            ''' </summary>
            [Date] = 0
            DateTime = 1
            DateTimeMS = 2
        End Enum 'DateFormat

        ''' <summary>
        ''' The values are spaced out (1, 10, 11, 20) and turned into names by GetColumnTypeName_jet
        ''' and GetColumnTypeName_sql; any other value maps to Nothing.
        ''' </summary>
        Public Enum ColumnType As Integer
            'generic types so we're not tied to a certain
            ' database or platform
            tInt32 = 1
            tText = 10
            tLongtext = 11
            tDateTime = 20
        End Enum 'ColumnType

        ''' <summary>
        ''' Set once in the constructor and read by every dialect branch below.
        ''' </summary>
        Private m_dbt As DatabaseType  'db type helper
        'Various formatting strings (internal use)
        Private msAliasKeyword As String
        ''' <summary>
        ''' Quote pair that MakeID wraps around each dot-separated identifier part; MakeID also
        ''' tests msIdOpen to recognise input that is already quoted.
        ''' </summary>
        Private msIdOpen, msIdClose As String
        Private m_concatop As String

        ''' <summary>
        ''' Each of these four instances is built once when the class initializes.
        ''' </summary>
        Public Shared ReadOnly Jet As New SqlFormatter(DatabaseType.sdbtJet4)
        Public Shared ReadOnly Oracle As New SqlFormatter(DatabaseType.sdbtOrcl8)
        Public Shared ReadOnly SqlServer As New SqlFormatter(DatabaseType.sdbtSql7)
        Public Shared ReadOnly CrystalReports As New SqlFormatter(DatabaseType.CrystalReports8)

        ''' <summary>
        ''' Only the alias keyword and quotes depend on dbt: sdbtOrcl8 gets a space alias and double
        ''' quotes, CrystalReports8 a space alias and braces, and every other type, Undefined
        ''' included, " as " with square brackets.
        ''' </summary>
        Public Sub New(ByVal dbt As DatabaseType)
            'Crée une nouvelle instance spécifique du formatteur

            m_dbt = dbt
            'setting up formatting variables

            If (m_dbt = DatabaseType.sdbtOrcl8) Then
                msAliasKeyword = " "
                msIdOpen = """"
                msIdClose = """"
            ElseIf (m_dbt = DatabaseType.CrystalReports8) Then
                msAliasKeyword = " "
                msIdOpen = "{"
                msIdClose = "}"
            Else
                msAliasKeyword = " as "
                msIdOpen = "["
                msIdClose = "]"
            End If
        End Sub

        'SQL commands building

        'General Utility Builders and Properties

        Public Overloads Function AddToList(ByVal list As String, ByVal item As String) As String
            'adds a string element in a (,) delimited list

            If Len(item) = 0 Then AddToList = list : Exit Function
            ' Len gives 0 for Nothing, so a Nothing or empty list yields just the item; otherwise
            ' a comma and line break come first, so list "a" plus item "b" gives "a," & vbCrLf &
            ' "b".
            If Len(list) Then list &= "," & vbCrLf
            AddToList = list & item
        End Function

        ''' <summary>
        ''' Same rule as the string overload but appends in place; the separator depends on the
        ''' builder's whole length, so any text already in cmd counts as a previous item.
        ''' </summary>
        Public Overloads Sub AddToList(ByVal cmd As StringBuilder, ByVal item As String)
            'adds a string element in a (,) delimited list

            If Len(item) = 0 Then Exit Sub
            If (cmd.Length) Then cmd.Append("," & vbCrLf)
            cmd.Append(item)
        End Sub
        'Does:
        ' <expr> AS <Alias>
        ' <expr> alias
        Public Function AliasExpr(ByVal sExpr As String, ByVal sAlias As String) As String
            'adds alias to expression

            If Len(sExpr) = 0 Then Return Nothing
            ' An empty alias returns the expression unchanged; otherwise the dialect keyword joins
            ' them, so "a+b" and "tot" give "a+b as tot" by default and "a+b tot" for sdbtOrcl8
            ' and CrystalReports8. Unlike MakeID, the alias is not quoted.
            If Len(sAlias) = 0 Then Return sExpr
            Return sExpr & msAliasKeyword & sAlias
        End Function

        'Properties
        ReadOnly Property DbType() As DatabaseType
            Get
                Return m_dbt
            End Get
        End Property

        ReadOnly Property OptForceBooleanExpr() As Boolean
            'Documents whether Boolean expressions with (1) value refer
            ' to "1", "0" or "TRUE", "FALSE"
            Get
                ' True only for sdbtSql7, the same type for which SqlBool writes 1 and 0.
                Return m_dbt = DatabaseType.sdbtSql7
            End Get
        End Property

        'Documents whether references to already defined expressions
        ' should be by alias or by replication of the expression
        ReadOnly Property OptReplaceNamedExpressions() As Boolean
            Get
                ' True for every type except sdbtJet4.
                Return m_dbt <> DatabaseType.sdbtJet4
            End Get
        End Property

        'Documents whether table joins are supported
        ReadOnly Property OptSupportsJoins() As Boolean
            Get
                ' Only sdbtJet4 and sdbtSql7 report join support; Or evaluates both comparisons,
                ' which gives the same result as OrElse here.
                Return m_dbt = DatabaseType.sdbtJet4 Or m_dbt = DatabaseType.sdbtSql7
            End Get
        End Property

        ' OPERATOR SYNTAX
        Public Function TranslateOperatorText(ByVal op As String) As String
            ' Only the concatenation operator is mapped: "&" becomes "||" for sdbtOrcl8 and "+"
            ' for sdbtSql7; any other operator, and "&" for other types, passes through unchanged.
            If op = "&" Then
                If Me.m_dbt = DatabaseType.sdbtOrcl8 Then
                    Return "||"
                ElseIf Me.m_dbt = DatabaseType.sdbtSql7 Then
                    Return "+"
                Else
                    Return op
                End If
            Else
                Return op
            End If
        End Function

        'Unified format strings
        Overloads Function MakeID(ByVal id As String, ByVal [alias] As String) As String
            'Generates a proper SQL identifier
            If id = "*" Then
                ' A bare "*" stays unquoted so it still means all columns.
                MakeID = id
            ElseIf (id.StartsWith(msIdOpen)) Then
                ' Text that already starts with the open quote is returned as is, so feeding
                ' MakeID its own output (without alias) does not quote it twice.
                MakeID = id
            Else
                ' Each dot-separated part is quoted separately: "dbo.Orders" gives [dbo].[Orders]
                ' by default, "DBO"."ORDERS" for sdbtOrcl8 (parts upper-cased) and {dbo}.{Orders}
                ' for CrystalReports8.
                Dim names As String() = id.Split(New Char() {"."c})
                MakeID = ""
                Dim Name As String
                For Each Name In names
                    ' Len(MakeID) reads the function's own return variable, so a dot precedes
                    ' every part but the first.
                    If Len(MakeID) Then MakeID = MakeID & "."
                    If Me.m_dbt = DatabaseType.sdbtOrcl8 Then
                        Name = Name.ToUpper
                    End If
                    MakeID = MakeID & msIdOpen & Name & msIdClose
                Next
            End If
            'add the alias if specified
            If Len([alias]) Then
                ' The recursive call quotes the alias as well, so for sdbtJet4 "t.id" with alias
                ' "k" gives [t].[id] as [k].
                MakeID = MakeID & msAliasKeyword & MakeID([alias], "")
            End If
        End Function

        Overloads Function MakeID(ByVal id As String) As String
            Return MakeID(id, "")
        End Function

        Function SqlNz(ByVal fld As String) As String
            ' sdbtJet4 delegates to trig_lib.sqlJetNz; sdbtOrcl8 wraps fld in NVL and every other
            ' type in ISNULL.
            If m_dbt = DatabaseType.sdbtJet4 Then Return trig_lib.sqlJetNz(fld, True)
            If m_dbt = DatabaseType.sdbtOrcl8 Then Return "NVL(" & fld & ")"
            Return "ISNULL(" & fld & ")"
        End Function

        Function SqlStr(ByVal str As String) As String
            ' sdbtJet4 quoting is handed entirely to trig_lib.sqlJetStr, so the empty-string and
            ' escaping rules below apply only to other types.
            If m_dbt = DatabaseType.sdbtJet4 Then Return trig_lib.sqlJetStr(str)
            ' Nothing and "" both become the unquoted keyword NULL, so an empty string is written
            ' as SQL NULL rather than ''.
            If Len(str) = 0 Then Return "NULL"
            ' Doubling single quotes keeps the value inside one literal: O'Neil becomes 'O''Neil'.
            str = str.Replace("'", "''")

            If (m_dbt = DatabaseType.sdbtOrcl8) Then
                ' Each CR-LF pair is rebuilt by concatenation, so "a" CRLF "b" gives 'a' ||
                ' CHR(13) || CHR(10) || 'b'; this runs after quote doubling so the inserted quotes
                ' stay single.
                str = str.Replace(vbCrLf, "' || CHR(13) || CHR(10) || '")
            End If
            Return "'" & str & "'"
        End Function

        'Utility Formatting functions

        Function SqlNum(ByVal n As Integer) As String
            ' Invariant formatting keeps "." as the decimal separator whatever the current
            ' culture, so 1234.5 gives "1234.5" even where the culture uses commas.
            Return n.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
        End Function
        Function SqlNum(ByVal n As Single) As String
            Return n.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
        End Function
        Function SqlNum(ByVal n As Double) As String
            Return n.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
        End Function
        Function SqlNum(ByVal d As Decimal) As String
            Return d.ToString(System.Globalization.NumberFormatInfo.InvariantInfo)
        End Function

        Function SqlBool(ByVal b As Boolean) As String
            'returns portable boolean format (1/0, -1/0 or TRUE/FALSE)
            If m_dbt = DatabaseType.sdbtSql7 Then
                ' sdbtSql7 gives 1/0, sdbtOrcl8 -1/0 and every other type the keywords TRUE/FALSE;
                ' IIf evaluates both branches and returns an Object that is converted to String on
                ' return.
                Return IIf(b, "1", "0")
            ElseIf m_dbt = DatabaseType.sdbtOrcl8 Then
                Return IIf(b, "-1", "0")
            End If
            Return IIf(b, "TRUE", "FALSE")
        End Function

        'Converts Visual Basic date type to SQL date
        Overloads Function SqlDate(ByVal d As DateTime, ByVal format As DateFormat) As String
            'returns properly formatted date clause

            If d = TDateTime.NullDate Then Return "NULL"
            ' The preceding check makes TDateTime.NullDate the null sentinel for every type; s
            ' collects the date text of whichever branch applies.
            Dim s As String
            If m_dbt = DatabaseType.sdbtJet4 Then
                ' Jet text is MM/dd/yyyy, plus HH:mm:ss on a 24-hour clock when time is wanted,
                ' all inside # delimiters.
                s = d.Month.ToString("00") & "/" _
                  & d.Day.ToString("00") & "/" _
                  & d.Year.ToString("0000")
                If format = DateFormat.DateTime Or format = DateFormat.DateTimeMS Then
                    s &= " " & d.Hour.ToString("00") & ":" _
                           & d.Minute.ToString("00") & ":" _
                           & d.Second.ToString("00")
                End If
                'Access SQL uses the '#' to identify date expr.
                Return "#" & s & "#"
            ElseIf m_dbt = DatabaseType.sdbtSql7 Then
                ' Built as yyyy-MM-dd[ HH:mm:ss] to match CONVERT style 120, the ODBC canonical
                ' form, so the result does not depend on the server's date-order settings.
                s = d.Year.ToString("0000") & "-" _
                  & d.Month.ToString("00") & "-" _
                  & d.Day.ToString("00")
                If format = DateFormat.DateTime Or format = DateFormat.DateTimeMS Then
                    s &= " " & d.Hour.ToString("00") & ":" _
                           & d.Minute.ToString("00") & ":" _
                           & d.Second.ToString("00")
                End If
                'SQL Server 7 peculiar datetime conversion
                Return "CONVERT(DATETIME, '" & s & "', 120)"
            ElseIf m_dbt = DatabaseType.sdbtOrcl8 Then
                ' Built as yyyy/MM/dd with optional time and, for DateTimeMS, a three-digit
                ' millisecond suffix; each TO_DATE or TO_TIMESTAMP mask below matches exactly the
                ' text built for its format.
                s = d.Year.ToString("0000") & "/" _
                  & d.Month.ToString("00") & "/" _
                  & d.Day.ToString("00")
                If format = DateFormat.DateTime Or format = DateFormat.DateTimeMS Then
                    s &= " " & d.Hour.ToString("00") & ":" _
                           & d.Minute.ToString("00") & ":" _
                           & d.Second.ToString("00")
                    If format = DateFormat.DateTimeMS Then
                        s &= "." & d.Millisecond.ToString("000")
                    End If
                End If
                'Oracle 8
                If format = DateFormat.Date Then
                    Return "TO_DATE('" & s & "', 'YYYY/MM/DD')"
                ElseIf format = DateFormat.DateTime Then
                    Return "TO_DATE('" & s & "', 'YYYY/MM/DD HH24:MI:SS')"
                ElseIf format = DateFormat.DateTimeMS Then
                    Return "TO_TIMESTAMP('" & s & "', 'YYYY/MM/DD HH24:MI:SS.FF')"
                End If

            ElseIf m_dbt = DatabaseType.CrystalReports8 Then
                ' Crystal formulas take unpadded numeric parts rather than a string, as in
                ' DateTime(year,month,day,hour,minute,second); milliseconds are dropped.
                If format = DateFormat.DateTime Or format = DateFormat.DateTimeMS Then
                    Return "DateTime(" & d.Year & "," & d.Month & "," & d.Day _
                    & "," & d.Hour & "," & d.Minute & "," & d.Second & ")"
                Else
                    Return "Date(" & d.Year & "," & d.Month & "," & d.Day & ")"
                End If
            End If

            ' Reached by types without a branch (Undefined, Internal, VistaDb), and by sdbtOrcl8
            ' when format is none of the three defined values, since that branch returns only
            ' inside its If chain.
            Return "#" & TDateTime.ToISO8601String(d) & "#"
        End Function
        Overloads Function SqlDate(ByVal d As TDateTime, ByVal format As DateFormat) As String
            ' A Nothing TDateTime becomes NULL here; otherwise its Date goes to the DateTime
            ' overload, where the NullDate check still applies.
            If d Is Nothing Then
                Return "NULL"
            Else
                Return SqlDate(d.Date, format)
            End If
        End Function
        Overloads Function SqlDate(ByVal d As TDateTime) As String
            ' Without a format argument both of these overloads include the time.
            Return SqlDate(d, DateFormat.DateTime)
        End Function
        Overloads Function SqlDate(ByVal d As Date) As String
            Return SqlDate(d, DateFormat.DateTime)
        End Function
        Overloads Function SqlDate(ByVal d As Date, ByVal includeTime As Boolean) As String

            ' includeTime only chooses between DateTime and Date; SqlObj and SqlDateInverval call
            ' these overloads.
            If includeTime Then : Return SqlDate(d, DateFormat.DateTime)
            Else : Return SqlDate(d, DateFormat.Date)
            End If
        End Function
        Overloads Function SqlDate(ByVal d As TDateTime, ByVal includeTime As Boolean) As String

            If includeTime Then : Return SqlDate(d, DateFormat.DateTime)
            Else : Return SqlDate(d, DateFormat.Date)
            End If
        End Function

        'Uses included datelib object
        Function SqlDateInverval(ByVal fld As String, ByVal d1 As Date, ByVal d2 As Date, ByVal includeTime As Boolean) As String
            ' d1 and d2 go to TDateTime.PrepareInterval before any test, so the checks below see
            ' them as they are after that call.
            TDateTime.PrepareInterval(d1, d2)
            ' Without time the upper bound moves one day forward and is compared with <, so all of
            ' d2's day is included: an interval ending on day 10 gives fld < day 11.
            If Not includeTime AndAlso d2 <> TDateTime.NullDate Then d2 = d2.AddDays(1)
            ' NullDate marks an open end: no d1 gives only an upper bound, neither date gives an
            ' empty string, and otherwise the lower bound fld >= d1 is ANDed with the upper bound
            ' when d2 is set.
            If d1 = TDateTime.NullDate Then
                ' up to d2
                If d2 = TDateTime.NullDate Then Return String.Empty
                SqlDateInverval = "(" & fld & " < " & SqlDate(d2, includeTime) & ")"
            Else
                ' from d1 on
                SqlDateInverval = "(" & fld & " >= " & SqlDate(d1, includeTime) & ")"
                If d2 <> TDateTime.NullDate Then
                    ' from d1 to d2
                    SqlDateInverval = "(" & SqlDateInverval & " AND (" & fld & " < " & SqlDate(d2, includeTime) & "))"
                End If
            End If
        End Function

        'Main entry point for value-to-expression conversion
        Function SqlObj(ByVal v As Object) As String
            'Extracts and formats atom values into SQL values
            If v Is Nothing Then Return "null"
            ' Nothing and DBNull both give lowercase null.
            If TypeOf v Is DBNull Then Return "null"
            ' SqlLiteral text is emitted verbatim and unquoted, which lets it carry expressions
            ' such as GETDATE().
            If TypeOf v Is SqlLiteral Then Return v.ToString()
            ' TDateTime is tested before the TypeCode switch and always keeps the time.
            If TypeOf v Is TDateTime Then Return SqlDate(DirectCast(v, TDateTime).Date, True)

            ' Remaining values are routed by TypeCode; strings, chars and every other type reach
            ' Case Else, go through CType to String and are quoted by SqlStr.
            Select Case Type.GetTypeCode(v.GetType())
                Case TypeCode.Boolean : Return SqlBool(CType(v, Boolean))
                Case TypeCode.DateTime : Return SqlDate(CType(v, Date), True)
                Case TypeCode.Single : Return SqlNum(CType(v, Single))
                Case TypeCode.Double : Return SqlNum(CType(v, Double))
                ' 64-bit, unsigned 32-bit and decimal values go through Decimal, which holds their full range.
                Case TypeCode.Int64, TypeCode.UInt64, TypeCode.UInt32, TypeCode.Decimal : Return SqlNum(CType(v, Decimal))
                ' These smaller integer types widen to Integer without loss.
                Case TypeCode.Int32 _
                   , TypeCode.Int16, TypeCode.UInt16 _
                   , TypeCode.Byte, TypeCode.SByte : Return SqlNum(CType(v, Integer))

                Case Else : Return SqlStr(CType(v, String))
            End Select
        End Function

        'Utility function to assemble the "in (xxx)" clauses
        Private Function SqlInClause_int(ByVal sb As StringBuilder) As String
            ' CrystalReports8 writes lists as [a,b] arrays and other types as (a,b); the builder
            ' is changed in place, and an empty collection gives "[]" or "()".
            If m_dbt = DatabaseType.CrystalReports8 Then
                sb.Insert(0, "[")
                sb.Append("]")
            Else
                sb.Insert(0, "(")
                sb.Append(")")
            End If
            Return sb.ToString
        End Function
        'Creates the "in (xx, xx, xx)" expr. from a simple list
        Public Overloads Function SqlInClause(ByVal lst As System.Collections.ICollection) As String
            ' Elements are joined by a bare comma, without AddToList's line break, and each goes
            ' through SqlObj, so for SqlServer {1, "x", Nothing} gives (1,'x',null).
            Dim sb As New StringBuilder()
            Dim o As Object
            For Each o In lst
                If sb.Length > 0 Then sb.Append(","c)
                sb.Append(SqlObj(o))
            Next
            Return SqlInClause_int(sb)
        End Function
        Overloads Function SqlInClause(ByVal records As System.Collections.ICollection, ByVal field As String) As String
            Dim sb As New StringBuilder()
            Dim rec As IDataRecord
            ' For Each casts every element to IDataRecord, and the named field's value is
            ' formatted, so a DBNull field becomes null.
            For Each rec In records
                If sb.Length > 0 Then sb.Append(","c)
                sb.Append(SqlObj(rec(field)))
            Next
            Return SqlInClause_int(sb)
        End Function
        Public Function SqlInClauseVarArgs(ByVal ParamArray args As Object()) As String
            ' The ParamArray array is an ICollection, so inline arguments reach the list overload.
            Return SqlInClause(args)
        End Function


        ''' <summary>Creates a safe LIKE expression</summary>
        Overloads Function SqlLike(ByVal s As String, ByVal inclurePréfixe As Boolean) As String
            Dim bFoundUnderscores As Boolean
            'Avoids '_' causing problems
            If Not s Is Nothing Then
                ' Literal underscores are escaped before wildcard translation, so the later ?-to-_
                ' mapping makes the only unescaped underscores; the flag adds the matching escape
                ' clause.
                If s.IndexOf("_"c) >= 0 Then
                    s = s.Replace("_", "\_")
                    bFoundUnderscores = True
                End If
                ' Wildcards written as * and ? become the SQL % and _.
                s = s.Replace("*"c, "%"c)
                s = s.Replace("?"c, "_"c)
                ' Only a pattern with no % at all gets implicit wildcards: "abc" becomes abc%, or
                ' %abc% with inclurePréfixe, while "a*c" stays a%c.
                If s.IndexOf("%"c) < 0 Then
                    If inclurePréfixe Then
                        s = "%" & s & "%"
                    Else
                        s = s & "%"
                    End If
                End If
                ' Quoting goes through SqlStr, so quotes are doubled for most types and Jet
                ' quoting applies for sdbtJet4.
                s = SqlStr(s)
                ' The escape clause follows the closing quote: "a_b" gives 'a\_b%' escape '\'.
                If bFoundUnderscores Then s &= " escape '\'"
            Else
                s = "NULL"
            End If
            Return s
        End Function
        Overloads Function SqlLike(ByVal s As String) As String
            Return SqlLike(s, False)
        End Function


        Function SqlProcedureCall(ByVal proc As String, ByVal ParamArray args As Object()) As String
            'Creates a procedure call with supplied arguments
            Dim res As String = SqlInClause(args)
            ' Arguments are formatted like an IN list, so "p" with 1 and "x" gives p(1,'x'), with
            ' square brackets for CrystalReports8; with no arguments the result is p().
            If Len(res) = 0 Then Return proc
            Return proc & res
        End Function

        Public Function NewLiteral(ByVal fmt As String, ByVal ParamArray args As Object()) As SqlLiteral
            ' fmt's placeholders are filled with args as given, not through SqlObj, and the
            ' literal's Type is TypeCode.Empty.
            Return New SqlLiteral(String.Format(fmt, args))
        End Function
        Public Function NewLiteral(ByVal type As System.TypeCode, ByVal fmt As String, ByVal ParamArray args As Object()) As SqlLiteral
            ' Same as above but records type on the literal.
            Return New SqlLiteral(String.Format(fmt, args), type)
        End Function

        ''' <summary>
        ''' Formatting runs twice: test and branches go into an iif or CASE WHEN template, then that
        ''' text is formatted again with args, so {n} placeholders inside them are filled from args
        ''' and any literal braces must be doubled.
        ''' </summary>
        Public Function SqlIIf(ByVal test As String, ByVal [true] As String, ByVal [false] As String, ByVal ParamArray args As Object()) As String
            Dim fmt As String
            Select Case m_dbt
                Case DatabaseType.CrystalReports8, DatabaseType.sdbtJet4, DatabaseType.Internal
                    fmt = String.Format("iif({0}, {1}, {2})", test, [true], [false])
                Case Else
                    fmt = String.Format("case when {0} then {1} else {2} end", test, [true], [false])
            End Select
            Return String.Format(fmt, args)
        End Function
        ''' <summary>
        ''' Same two-pass formatting as SqlIIf; types outside CrystalReports8, sdbtJet4 and Internal
        ''' get a CASE yielding -1 when equal and 0 otherwise instead of a bare comparison.
        ''' </summary>
        Public Function SqlEquals(ByVal left As String, ByVal right As String, ByVal ParamArray args As String()) As String
            Dim fmt As String
            Select Case m_dbt
                Case DatabaseType.CrystalReports8, DatabaseType.sdbtJet4, DatabaseType.Internal
                    fmt = String.Format("({0} = {1})", left, right)
                Case Else
                    fmt = String.Format("case when {0} = {1} then -1 else 0 end", left, right)
            End Select
            Return String.Format(fmt, args)
        End Function


        Public Function SqlConcat(ByVal args As Object()) As String
            Dim arg As Object, op As String, fmt As String
            Dim s As New StringBuilder()
            ' op is each type's concatenation operator and fmt wraps SqlLiteral arguments:
            ' convert(varchar, x) for sdbtSql7, to_char(x) for sdbtOrcl8, unchanged otherwise.
            Select Case m_dbt
                Case DatabaseType.sdbtSql7
                    op = " + "
                    fmt = "convert(varchar, {0})"
                Case DatabaseType.sdbtOrcl8
                    op = " || "
                    fmt = "to_char({0})"
                Case Else
                    op = " & "
                    fmt = "{0}"
            End Select
            For Each arg In args
                ' Nothing elements are skipped completely and add neither a value nor an operator.
                If Not arg Is Nothing Then
                    If s.Length > 0 Then s.Append(op)
                    ' Literals are wrapped by fmt and other values rendered as constants by
                    ' SqlObj, so for sdbtSql7 a literal col followed by "x" gives convert(varchar,
                    ' col) + 'x'.
                    If TypeOf arg Is SqlLiteral Then
                        s.AppendFormat(fmt, arg.ToString)
                    Else
                        s.Append(SqlObj(arg))
                    End If
                End If
            Next
            Return s.ToString
        End Function
        Public Function SqlConcatArgs(ByVal ParamArray args As Object()) As String
            Return SqlConcat(args)
        End Function

        Public Function SqlSubstr(ByVal arg As String, ByVal start As Integer, ByVal length As Integer, ByVal ParamArray args As Object()) As String
            Dim fct As String
            Select Case m_dbt
                Case DatabaseType.CrystalReports8, DatabaseType.sdbtJet4
                    fct = "mid"
                Case DatabaseType.sdbtOrcl8
                    fct = "substr"
                Case Else
                    fct = "substring"
            End Select
            ' arg is itself a format string filled from args before wrapping: for sdbtOrcl8,
            ' SqlSubstr("{0}", 2, 3, "name") gives substr(name, 2, 3).
            Return String.Format("{0}({1}, {2}, {3})", fct, String.Format(arg, args), start, length)
        End Function

        Public Function GetColumnTypeName(ByVal t As ColumnType) As String
            'Converts the generic column type to the SQL column type name
            If m_dbt = DatabaseType.sdbtJet4 Then
                Return GetColumnTypeName_jet(t)
            Else
                Return GetColumnTypeName_sql(t)
            End If
        End Function
        Public Function GetColumnTypeName_jet(ByVal t As ColumnType) As String
            'Converts the generic column type to the Jet SQL column type name
            Select Case t
                Case ColumnType.tInt32 : Return "INT"
                Case ColumnType.tDateTime : Return "DATETIME"
                Case ColumnType.tText : Return "TEXT"
                Case ColumnType.tLongtext : Return "LONGTEXT"
                    'Other cases return Nothing
            End Select
        End Function
        Public Function GetColumnTypeName_sql(ByVal t As ColumnType) As String
            'Converts the generic column type to the SQL column type name
            Select Case t
                Case ColumnType.tInt32 : Return "INT"
                Case ColumnType.tDateTime : Return "DATETIME"
                Case ColumnType.tText : Return "VARCHAR"
                Case ColumnType.tLongtext : Return "TEXT"
                    'Other cases return Nothing
            End Select
        End Function
        Function GetColumnDefinition(ByVal colName As String, ByVal colType As ColumnType, ByVal bNull As Boolean, ByVal colLength As Integer) As String
            'Utility to construct column definition
            Dim res As String
            ' The type name comes first, a length is appended only when positive, and MakeID
            ' quotes the column name, so for SqlServer ("Name", tText, False, 50) gives [Name]
            ' VARCHAR(50) NOT NULL.
            Dim strColType As String = GetColumnTypeName(colType)
            ' An empty colName exits with the return variable unset, so the result is Nothing.
            If Len(colName) = 0 Or Len(colType) = 0 Then Exit Function
            'length?
            If colLength > 0 Then
                strColType = strColType & "(" & colLength & ")"
            End If
            res = MakeID(colName) & " " & strColType
            If bNull Then
                'can be null
                res = res & " NULL"
            Else
                'cannot be null
                res = res & " NOT NULL"
            End If
            Return res
        End Function
    End Class 'SqlFormatter
End Namespace
