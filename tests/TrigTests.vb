''' <summary>
''' Tests the trig library's non-visual helpers: a date interval turned into Jet SQL, token
''' replacement, record formatting, whitespace splitting, a static data view and a row comparer.
''' Each test builds its own small input, calls one helper and checks the result, so the tests share
''' no state and can run in any order.
''' </summary>
<TestFixture>
Public Class TrigTests

    <Test>
    Public Sub DateIntervalWithoutTimeIncludesTheWholeLastDay()
        Dim f As SqlFormatter = SqlFormatter.Jet
        ' The later date is passed first, yet the SQL is expected to run from March 1 inclusive to
        ' March 11 exclusive, so every time of day on March 10 falls inside.
        Dim sql As String = f.SqlDateInverval("d", New Date(2024, 3, 10), New Date(2024, 3, 1), False)
        Assert.That(sql, Does.Contain(">= " & f.SqlDate(New Date(2024, 3, 1), False)))
        Assert.That(sql, Does.Contain("< " & f.SqlDate(New Date(2024, 3, 11), False)))
        ' Two null dates give no condition at all: an empty string, not a clause.
        Assert.That(f.SqlDateInverval("d", TDateTime.NullDate, TDateTime.NullDate, False), [Is].Empty)
    End Sub

    <Test>
    Public Sub StrReplaceReplacesEveryToken()
        Assert.That(trig_lib.strReplace("a.b.c", ".", "--"), [Is].EqualTo("a--b--c"))
    End Sub

    <Test>
    Public Sub FormatDataRecordDropsAFieldTheRowLacks()
        Dim t As New TDataTable()
        t.Columns.Add("nom")
        Dim r As TDataRow = t.NewRow()
        r("nom") = "Dupont"
        ' The braced block that names the missing column "prenom" is dropped whole, space
        ' included, so only "Dupont" remains.
        Assert.That(TString.FormatDataRecord("{nom}{ [prenom]}", r), [Is].EqualTo("Dupont"))
    End Sub

    <Test>
    Public Sub SplitWhitespaceKeepsQuotedBlocksOnlyWhenAsked()
        Assert.That(TString.SplitWhitespace("a ""b c""", True), [Is].EqualTo({"a", "b c"}))
        ' Without quote handling the quotes stay in the pieces, and the quoted block splits on its
        ' space.
        Assert.That(TString.SplitWhitespace("a ""b c""", False), [Is].EqualTo({"a", """b", "c"""}))
    End Sub

    <Test>
    Public Sub StaticDataViewDropsADeletedRow()
        Dim t As New DataTable()
        t.Columns.Add("VILLE")
        t.Rows.Add("Lyon") : t.Rows.Add("Paris")
        Dim v As New TStaticDataView(t, "", "VILLE")
        ' The view is built before the delete, so its index 0 must now skip "Lyon" and reach
        ' "Paris".
        t.Rows(0).Delete()
        Assert.That(v(0)("VILLE"), [Is].EqualTo("Paris"))
    End Sub

    <Test>
    Public Sub RecordComparerPutsNullsFirst()
        Dim t As New DataTable()
        t.Columns.Add("n", GetType(Integer))
        t.Rows.Add(2) : t.Rows.Add(DBNull.Value) : t.Rows.Add(1)
        Dim rows() As DataRow = t.Select()
        ' With the null in the middle, the sort gives DBNull, 1, 2.
        Array.Sort(rows, New TDataRowComparer(New String() {"n"}))
        Assert.That(rows(0)("n"), [Is].EqualTo(DBNull.Value))
        Assert.That(rows(2)("n"), [Is].EqualTo(2))
    End Sub

End Class
