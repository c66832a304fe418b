''' <summary>
''' Tests the trig Windows controls: property cascade from containers, label margins, date and time
''' validation, grid paste, resource loading and a sorted TGrid with its XHTML export. Each test
''' runs under the fr-FR culture, set in SetUp and restored in TearDown, so day-month order and
''' French resources are fixed. Tests that need handles or bound rows show the form and call
''' Application.DoEvents before acting on it.
''' </summary>
<TestFixture>
Public Class TrigWindowsTests

    ''' <summary>
    ''' The thread's culture before SetUp; without restoring it, fr-FR would stay in force for the
    ''' next fixtures on this thread.
    ''' </summary>
    Private m_culture As CultureInfo

    <SetUp>
    Public Sub UseFrenchCulture()
        m_culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("fr-FR")
    End Sub

    <TearDown>
    Public Sub RestoreCulture()
        Thread.CurrentThread.CurrentCulture = m_culture
    End Sub

    ' Project creation (DblProjetCreateCtl): a TTextbox takes its label layout and access mode from
    ' its container unless it has its own, and from TWindowsContext outside any container.
    <Test>
    Public Sub TextboxPropertiesCascadeFromItsForm()
        Using f As New TForm()
            Dim txt As New TTextbox()
            ' Outside any container, the label layout comes from TWindowsContext.Current.
            Assert.That(txt.TProperties.CurrentLabelLayout, [Is].EqualTo(TWindowsContext.Current.LabelLayout))
            Assert.That(txt.TReadOnly, [Is].False)

            f.Controls.Add(txt)
            f.ContainerProperties.LocalLabelLayout = TControlLabelLayout.Top
            f.ContainerProperties.LocalAccessMode = TControlAccessMode.ReadOnlyValue
            Assert.That(txt.TProperties.CurrentLabelLayout, [Is].EqualTo(TControlLabelLayout.Top))
            ' The form's ReadOnlyValue access mode reaches the textbox through the cascade.
            Assert.That(txt.TReadOnlyValue, [Is].True)

            txt.TProperties.LocalLabelLayout = TControlLabelLayout.Left
            ' Values set on the textbox itself take priority over the form's.
            txt.TReadOnly = False
            Assert.That(txt.TProperties.CurrentLabelLayout, [Is].EqualTo(TControlLabelLayout.Left))
            Assert.That(txt.TReadOnly, [Is].False)
        End Using
    End Sub

    ' Label margin: -1 (unset) on a lone control, the context's value once inside a container.
    <Test>
    Public Sub LabelMarginIsUnsetUntilAContainerGivesIt()
        Using p As New TPanel()
            Dim txt As New TTextbox()
            ' -1 means unset while the textbox has no container.
            Assert.That(txt.TProperties.CurrentLabelMargin, [Is].EqualTo(-1))
            p.Controls.Add(txt)
            Assert.That(txt.TProperties.CurrentLabelMargin, [Is].EqualTo(TWindowsContext.Current.LabelMargin))
            ' A local value on the panel overrides the context's margin.
            p.ContainerProperties.LocalLabelMargin = 3
            Assert.That(txt.TProperties.CurrentLabelMargin, [Is].EqualTo(3))
        End Using
    End Sub

    <Test>
    Public Sub DateValidationTakesTypedDigitsAndRejectsATime()
        Dim v As Object = Nothing
        ' Under fr-FR, six digits read as day, month and two-digit year: 15 March 2024.
        Assert.That(TTextValidator.Validate("150324", TTextValidationMode.VmDate, v), [Is].True)
        Assert.That(v, [Is].EqualTo(New Date(2024, 3, 15)))
        ' A date mode rejects text that also carries a time.
        Assert.That(TTextValidator.Validate("15/03/2024 10:30", TTextValidationMode.VmDate, v), [Is].False)
        Assert.That(TTextValidator.Validate("930", TTextValidationMode.VmTime, v), [Is].True)
        ' "930" reads as 9:30, placed on Date's minimum day.
        Assert.That(v, [Is].EqualTo(New Date(1, 1, 1, 9, 30, 0)))
    End Sub

    ' Correction grids (DblCorrectionCommunesView, TAllowPaste): pasted lines of tab-separated text
    ' fill the cells from the current cell, rightwards and downwards, within the existing rows.
    <Test>
    Public Sub GridPastesTabSeparatedTextFromTheCurrentCell()
        Dim t As New DataTable()
        t.Columns.Add("a") : t.Columns.Add("b") : t.Columns.Add("c")
        t.Rows.Add("1", "2", "3") : t.Rows.Add("4", "5", "6")
        Using f As New Form()
            Dim dgv As New TDataGridViewCtl()
            ' Without the new-row line, pasted lines can only land in the two existing rows.
            dgv.AllowUserToAddRows = False
            f.Controls.Add(dgv)
            dgv.DataSource = t
            f.Show()
            ' Pumping messages lets the grid create its rows before CurrentCell is set.
            Application.DoEvents()
            dgv.CurrentCell = dgv.Rows(0).Cells(1)
            ' Starting at row 0, column b: x goes into b and y into c of row 0, and v into b of
            ' row 1; the asserts check only these cells.
            Clipboard.SetText("x" & vbTab & "y" & vbTab & "z" & vbCrLf & "v" & vbCrLf & "w" & vbCrLf)
            ' TAllowPaste is still off here, so nothing changes.
            dgv.TPaste()
            Assert.That(dgv.Rows(0).Cells(1).Value, [Is].EqualTo("2"))

            dgv.TAllowPaste = True
            dgv.TPaste()
            ' Column a keeps "1" because the paste starts at column b.
            Assert.That(New Object() {t.Rows(0)("a"), t.Rows(0)("b"), t.Rows(0)("c"), t.Rows(1)("b")},
                        [Is].EqualTo(New Object() {"1", "x", "y", "v"}))
        End Using
    End Sub

    ' Error report (DblExceptionDlg): the dialog's designer reads its support prompt from the form's
    ' resources.
    <Test>
    Public Sub ExceptionDialogReadsItsSupportPrompt()
        Using d As New TExceptionDlg()
            Assert.That(d.Controls.Find("lbsprompt", True)(0).Text, Does.Contain("assistance"))
        End Using
    End Sub

    ' A TGrid on a shown form: a numeric column sorts on the values (10 before 9 descending), not on
    ' the text, the contents region paints without error, and the XHTML export follows the rows.
    <Test>
    Public Sub GridOnAFormSortsNumbersOnTheirValue()
        ' The "n" field is an Integer, so its values can sort as numbers.
        Dim fields As New trig.TDataRecordFields(New trig.TDataRecordFields.Field() {
            New trig.TDataRecordFields.Field("nom", GetType(String)),
            New trig.TDataRecordFields.Field("n", GetType(Integer))})
        Dim recs As New List(Of trig.TDataRecord)
        ' As text, descending order would give 9, 2, 10; as numbers it gives 10, 9, 2.
        For Each v As Object() In New Object()() {New Object() {"b", 9}, New Object() {"a", 10}, New Object() {"c", 2}}
            Dim r As New trig.TDataRecord(fields)
            r("nom") = v(0) : r("n") = v(1)
            recs.Add(r)
        Next

        Dim errors As New List(Of Exception)
        ' Errors raised while painting on the UI thread go to Application.ThreadException; they
        ' are collected here and must be none at the end.
        Dim h As New ThreadExceptionEventHandler(Sub(s, e) errors.Add(e.Exception))
        AddHandler Application.ThreadException, h
        Try
            Using f As New Form()
                Dim g As New TGrid()
                g.Dock = DockStyle.Fill
                f.Controls.Add(g)
                g.Columns.AddNewColumn("Nom", 0, "nom", TGridColumn.ColumnType.Text, 80)
                ' The column is declared Text, yet its sort follows the Integer field's values.
                Dim cn As TGridColumn = g.Columns.AddNewColumn("N", 0, "n", TGridColumn.ColumnType.Text, 50)
                g.SetRowSource(New TDataGridRowSource(New trig.TDataRecordCollection(fields, recs)))
                f.Show()
                Application.DoEvents()

                ' -1 sorts descending, as the asserts below expect.
                cn.SortOrder = -1
                g.Rows.Sort()
                ' Refresh and DoEvents make the contents region paint, so a painting error reaches
                ' the handler.
                g.Refresh()
                Application.DoEvents()

                Assert.That(g.GetCellText(cn, 0), [Is].EqualTo("10"))
                Assert.That(g.GetCellText(cn, 1), [Is].EqualTo("9"))
                Assert.That(g.GetCellText(cn, 2), [Is].EqualTo("2"))
                Assert.That(tgWindowsForms.resLoadIcon("sort_arrow_down_f.ico"), [Is].Not.Null)

                ' The XHTML export (default embedded template) keeps the sorted order.
                Dim html As String = IO.Path.Combine(IO.Path.GetTempPath(), "trigwin_export.html")
                Call New TGridDataExporter().ExportToXHTML(g, html, False)
                Dim t As String = IO.File.ReadAllText(html)
                IO.File.Delete(html)
                Assert.That(t, Does.Contain("<th>N</th>"))
                ' 10 appears before 9 in the export, as in the sorted rows.
                Assert.That(t.IndexOf(">10<"), [Is].LessThan(t.IndexOf(">9<")))
            End Using
        Finally
            ' Removed in Finally so the handler does not outlive the test when an assert fails.
            RemoveHandler Application.ThreadException, h
        End Try
        Assert.That(errors, [Is].Empty)
    End Sub

End Class
