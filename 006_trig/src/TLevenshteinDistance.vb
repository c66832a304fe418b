Public Class TLevenshteinDistance

    Public Sub New(ByVal ignoreCase As Boolean, ByVal removeWhitespace As Boolean)
        m_ignoreCase = ignoreCase
        m_removeWhitespace = removeWhitespace
    End Sub

    Public Sub New()
        MyClass.New(True, True)
    End Sub

    Protected m_ignoreCase As Boolean = True
    Protected m_removeWhitespace As Boolean = True

    Protected m_costs()() As Integer

    ''' <param name="dmax">Граничне значення відстані. Пошук припиняється при досягненні дистанції <paramref name="dmax" />. Якщо <paramref name="dmax" /> не дорівнює нулю, а значення дистанції є більшим за <paramref name="dmax" />, то результат буде дорівнювати <paramref name="dmax" />+1</param>
    ''' <returns>Levenshtein Distance between strings</returns>
    Public Overridable Function CalcDistance(ByVal s As String, ByVal t As String, ByVal dmax As Integer) As Integer

        If m_removeWhitespace Then
            s = TString.Whitespace.Replace(s, String.Empty)
            t = TString.Whitespace.Replace(t, String.Empty)
        End If

        If dmax > 0 AndAlso Math.Abs(Len(s) - Len(t)) > dmax Then
            Return dmax + 1
        End If

        If 0 = Len(s) Then
            Return Len(t)
        End If
        If 0 = Len(t) Then
            Return Len(s)
        End If

        If m_ignoreCase Then
            s = s.ToLower()
            t = t.ToLower()
        End If

        Dim cost As Integer()
        Dim ncost As Integer()

        Dim tempCost As Integer
        Dim x As Integer

        Dim cn As Integer = Math.Max(Len(s), Len(t))

		If m_costs Is Nothing OrElse m_costs.Length <= cn Then
			cn = cn * 2
			ReDim m_costs(cn - 1)
			For i As Integer = 0 To cn - 1
				ReDim m_costs(i)(cn - 1)
				m_costs(i)(0) = i
				m_costs(0)(i) = i
			Next
		End If

		For i As Integer = 1 To Len(t)
			Dim tc As Char = t.Chars(i - 1)
			cost = m_costs(i - 1)
			ncost = m_costs(i)
			Dim lowest_cost As Integer = Integer.MaxValue
			For j As Integer = 1 To Len(s)
				tempCost = cost(j - 1)
				If s.Chars(j - 1) <> tc Then
					tempCost = tempCost + 1
				End If
				x = cost(j) + 1
				If x < tempCost Then
					tempCost = x
				End If
				x = ncost(j - 1) + 1
				If x < tempCost Then
					tempCost = x
				End If
				ncost(j) = tempCost
				If tempCost < lowest_cost Then lowest_cost = tempCost
			Next        'next j
			If (dmax > 0) AndAlso i > dmax AndAlso lowest_cost > dmax Then
				Return dmax + 1
			End If
		Next        'next i

        Dim r As Integer = ncost(Len(s))
        If dmax > 0 AndAlso r > dmax Then Return dmax + 1
        Return r
    End Function

    ''' <summary>
    ''' Calculates Levenshtein Distance between strings
    ''' </summary>
    ''' <remarks>Runs <see cref="CalcDistance(String, String, Integer)"/> with dmax = 0</remarks>
    Public Function CalcDistance(ByVal s1 As String, ByVal s2 As String) As Integer
        Return CalcDistance(s1, s2, 0)
    End Function

    ''' <summary>
    ''' Calculates Multiple Token Key Levenshtein Distance between 2 key
    ''' </summary>
    ''' <param name="dmax">Максимальне розумне значення дистанції. Розрахунки зупиняються при досягненні значення <paramref name="dmax"/></param>
    Public Function CalcMtkDistance(ByVal tk1() As String, ByVal tk2() As String, ByVal dmax As Integer) As Integer
        Return CalcMtkDistance1(tk1, tk2, dmax)
    End Function

    ''' <summary>
    ''' Обчислює мінімальну відстань для кожного tk1 від усіх tk2
    ''' </summary>
    ''' <param name="dmax">Максимальне розумне значення дистанції. Розрахунки зупиняються при досягненні значення <paramref name="dmax"/></param>
    Public Function CalcMtkDistance1(ByVal tk1() As String, ByVal tk2() As String, ByVal dmax As Integer) As Integer
        If tk1.Length < tk2.Length Then
            Dim tk3() As String = tk1
            tk1 = tk2
            tk2 = tk3
        End If

        Dim j, k, d, jn, kn, I, n, dm As Integer
        If m_mdist Is Nothing OrElse m_mdist.Length <= tk1.Length Then
            jn = tk1.Length * 2
            ReDim m_mdist(jn - 1)
            For j = 0 To jn - 1
                ReDim m_mdist(j)(jn - 1)
            Next
        End If

        For j = 0 To tk1.Length - 1
            For k = 0 To tk2.Length - 1
                m_mdist(j)(k) = CalcDistance(tk1(j), tk2(k), dmax)
            Next
        Next

        If m_mutk Is Nothing OrElse m_mutk.Length < tk1.Length Then
            ReDim m_mutk(tk1.Length)
        End If
        jn = If(tk2.Length = 0, 0, Integer.MaxValue)
        For I = 0 To tk2.Length - 1
            k = I
            For j = 0 To tk1.Length - 1
                m_mutk(j) = False
            Next
            d = 0

            For n = 0 To tk2.Length - 1
                kn = -1
                For j = 0 To tk1.Length - 1
                    If Not m_mutk(j) Then
                        If kn < 0 OrElse m_mdist(j)(k) < m_mdist(kn)(k) Then
                            kn = j
                        End If
                    End If
                Next
                m_mutk(kn) = True
                d += m_mdist(kn)(k)

                If dmax > 0 AndAlso d > dmax Then Exit For

                k = (k + 1) Mod tk2.Length

            Next
            If jn > d Then
                jn = d
            End If
        Next

        dm = Math.Abs(tk1.Length - tk2.Length)
        jn += dm


        Return jn
    End Function

    Private m_mdist()() As Integer
    Private m_mutk() As Boolean
End Class
