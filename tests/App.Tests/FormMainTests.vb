Imports FormulaParser

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Formula Parser's jobs through FormMain, with its dialogs answered as a user would.</summary>
Public Class FormMainTests
    ''' <summary>
    ''' Log.txt is expected beside the program's executable; Parse deletes it first, so if it exists
    ''' afterwards, that parse wrote it.
    ''' </summary>
    Private Shared ReadOnly LogFile As String = Path.Combine(Application.StartupPath, "Log.txt")

    ''' <summary>Presses "Parse Excel" and picks the workbook; Messages gets each message shown.</summary>
    Private Shared Function Parse(ByVal workbook As String, ByVal messages As List(Of String)) As FormMain
        File.Delete(LogFile)
        Dim form As New FormMain()
        form.Show()
        ' Dialogs must be running before the click. The click opens modal dialogs, whose message
        ' loop lets the Dialogs timer tick on this thread and answer them, so PerformClick returns
        ' only after they are closed.
        Using d As New Dialogs(form, workbook)
            form.ButtonGo.PerformClick()
            messages.AddRange(d.Messages)
        End Using
        Return form
    End Function

    ''' <summary>
    ''' String.Join turns DBNull and empty strings into nothing, so a value cell's line ends with a
    ''' bare "|".
    ''' </summary>
    Private Shared Function Rows(ByVal table As DataTable) As String()
        Dim lines As New List(Of String)
        For Each r As DataRow In table.Rows
            lines.Add(String.Join("|", r.ItemArray))
        Next
        Return lines.ToArray()
    End Function

    <Fact>
    Public Sub StartShowsTheFormulaParserWindow()
        ' Checks that FormMain declares the assembly's entry point, so it is the window the
        ' program starts with.
        Assert.Equal(GetType(FormMain), GetType(FormMain).Assembly.EntryPoint.DeclaringType)
        Using form As New FormMain()
            Assert.Equal("Formula Parser", form.Text)
            Assert.Equal({"Parse Excel", "Save to File", "Cells", "Formula Components"},
                         {form.ButtonGo.Text, form.ButtonSaveToFiles.Text, form.TabPageCells.Text, form.TabPageFC.Text})
        End Using
    End Sub

    <Fact>
    Public Sub ParseExcelFillsBothGrids()
        Dim messages As New List(Of String)
        Dim form = Parse(Book.Budget().Save(), messages)
        ' Sheet names lose their space, and cells are numbered from 1 across Sheet 1 before Sheet
        ' 2. The grey D6 and black E6 crossings get no row. Formulas are rewritten with each
        ' formula cell they name expanded inline, so E5's =E3+E4 becomes the two AVERAGE forms
        ' ((@C3+@D3)/ 2) and ((@C4+@D4)/ 2) added together.
        Assert.Equal({
            "1|Sheet1|Costs|Jan|Rent|C3|0|", "2|Sheet1|Costs|Feb|Rent|D3|0|",
            "3|Sheet1|Costs|Mean|Rent|E3|1|((@C3+@D3)/ 2)",
            "4|Sheet1|Costs|Jan|Food|C4|0|", "5|Sheet1|Costs|Feb|Food|D4|0|",
            "6|Sheet1|Costs|Mean|Food|E4|1|((@C4+@D4)/ 2)",
            "7|Sheet1|Costs|Jan|Total|C5|1|(@C3+@C4)", "8|Sheet1|Costs|Feb|Total|D5|1|(@D3+@D4)",
            "9|Sheet1|Costs|Mean|Total|E5|1|(((@C3+@D3)/ 2))+(((@C4+@D4)/ 2))",
            "10|Sheet1|Costs|Jan|Tax|C6|1|@Sheet2#C3*((@C3+@C4))",
            "11|Sheet2|Rates|Rate|VAT|C3|0|"}, Rows(form.dsCell.Table1))
        ' Components are the value cells a formula finally reads, so E5 lists C3, D3, C4 and D4
        ' (ids 1, 2, 4 and 5), and C6's component on Sheet 2 gets id 11 even though that sheet is
        ' numbered later.
        Assert.Equal({
            "Sheet1|E3|Sheet1|C3|3|1", "Sheet1|E3|Sheet1|D3|3|2", "Sheet1|E4|Sheet1|C4|6|4", "Sheet1|E4|Sheet1|D4|6|5",
            "Sheet1|C5|Sheet1|C3|7|1", "Sheet1|C5|Sheet1|C4|7|4", "Sheet1|D5|Sheet1|D3|8|2", "Sheet1|D5|Sheet1|D4|8|5",
            "Sheet1|E5|Sheet1|C3|9|1", "Sheet1|E5|Sheet1|D3|9|2", "Sheet1|E5|Sheet1|C4|9|4", "Sheet1|E5|Sheet1|D4|9|5",
            "Sheet1|C6|Sheet2|C3|10|11", "Sheet1|C6|Sheet1|C3|10|1", "Sheet1|C6|Sheet1|C4|10|4"},
            Rows(form.dsFormulaCompIdLookup.ComponentLookup))
        Assert.Empty(messages)
        ' A clean parse shows no message and writes no log.
        Assert.False(File.Exists(LogFile))
    End Sub

    <Fact>
    Public Sub SaveToFileWritesCellsThenComponents()
        Dim form = Parse(New Book().Sheet("S").Cells("A1", "Sec", "C1", "Col", "A3", "R1", "A4", "R2", "C3", 4, "C4", "=C3*2").Save(), New List(Of String))
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' The two paths are used in order: the first save dialog gets Cell.dat and the second gets
        ' FormulaComponent.dat.
        Using d As New Dialogs(form, Path.Combine(folder, "Cell.dat"), Path.Combine(folder, "FormulaComponent.dat"))
            form.ButtonSaveToFiles.PerformClick()
            Assert.Equal({"Formula Parser Data: Data has been successfully saved."}, d.Messages)
        End Using
        ' Cell.dat holds Table1's columns separated by tabs, so a value cell's line ends with a
        ' tab for its empty formula.
        Assert.Equal({"1" & vbTab & "S" & vbTab & "Sec" & vbTab & "Col" & vbTab & "R1" & vbTab & "C3" & vbTab & "0" & vbTab,
                      "2" & vbTab & "S" & vbTab & "Sec" & vbTab & "Col" & vbTab & "R2" & vbTab & "C4" & vbTab & "1" & vbTab & "@C3*2"},
                     File.ReadAllLines(Path.Combine(folder, "Cell.dat")))
        ' FormulaComponent.dat holds just CellId and ComponentCellId: cell 2 (C4) reads cell 1
        ' (C3).
        Assert.Equal({"2" & vbTab & "1"}, File.ReadAllLines(Path.Combine(folder, "FormulaComponent.dat")))
    End Sub

    <Fact>
    Public Sub WalkTakesEachDiagonalSectionAndSkipsSheetsWithoutA1()
        ' Sheet Empty has nothing at A1 and gives no rows. On W, section First starts at A1 and
        ' Second at B2. Second's cell is numbered after all of First's, and First leaves out the
        ' unlabelled column D and row 4.
        Dim form = Parse(New Book().Sheet("Empty").Cells("B2", "x").Sheet("W").Cells(
            "A1", "First", "C1", "x1", "E1", "x2", "B2", "Second", "C2", "y1",
            "A3", "r1", "B4", "s1", "A5", "r2").Save(), New List(Of String))
        Assert.Equal({"1|W|First|x1|r1|C3|0|", "2|W|First|x2|r1|E3|0|", "3|W|First|x1|r2|C5|0|", "4|W|First|x2|r2|E5|0|",
                      "5|W|Second|y1|s1|C4|0|"}, Rows(form.dsCell.Table1))
    End Sub

    <Fact>
    Public Sub DuplicateLabelsAreReportedAndLogged()
        Dim messages As New List(Of String)
        Dim form = Parse(New Book().Sheet("S").Cells("A1", "Sec", "C1", "Col", "A3", "R", "A4", "R", "C3", 4, "C4", "=C3*2").Save(), messages)
        ' The repeated row label R makes C4 a duplicate of C3. The message keeps its double space,
        ' the log names both cells, C4 gets no Table1 row, and its component row keeps ids 0.
        Assert.Equal({"Duplicate grid values error:  1 cell(s) with duplicate grid values were found." & vbCrLf &
                      "You must correct the error(s) before parsing can be completed." & vbCrLf & "View the Log.txt file for more details."}, messages)
        Assert.Equal("S: C4 is a duplicate of S: C3" & vbCrLf, File.ReadAllText(LogFile))
        Assert.Equal({"1|S|Sec|Col|R|C3|0|"}, Rows(form.dsCell.Table1))
        Assert.Equal({"S|C4|S|C3|0|0"}, Rows(form.dsFormulaCompIdLookup.ComponentLookup))
    End Sub

    <Fact>
    Public Sub AFormulaThatCantBeParsedIsReportedAndTheParseGoesOn()
        Dim messages As New List(Of String)
        Dim form = Parse(New Book().Sheet("S").Cells("A1", "Sec", "C1", "Col", "A3", "R1", "A4", "R2", "C3", "=MAX(C4)", "C4", 4).Save(), messages)
        ' A formula the parser can't take (MAX here) gives one message with the absolute address.
        ' The cell's Formula is left empty with its indicator at 1, and the parse still goes on to
        ' add C4.
        Assert.Equal({"Formula Parser Error: Error parsing formula in sheet S, cell $C$3."}, messages)
        Assert.Equal({"1|S|Sec|Col|R1|C3|1|", "2|S|Sec|Col|R2|C4|0|"}, Rows(form.dsCell.Table1))
    End Sub

    <Fact>
    Public Sub AWorkbookThatCantBeOpenedIsReportedAndExcelIsQuit()
        Dim workbook As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xls")
        File.WriteAllText(workbook, "not a workbook")
        Dim messages As New List(Of String)
        Dim form = Parse(workbook, messages)
        Assert.StartsWith("Formula Parser: ", Assert.Single(messages))
        ' Reads the private field objApp by name, so renaming that field breaks this test; Nothing
        ' there shows Excel was quit after the open failed.
        Assert.Null(GetType(FormMain).GetField("objApp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form))
    End Sub

    <Fact>
    Public Sub ComponentsOffTheGridAreReportedAndLogged()
        Dim messages As New List(Of String)
        Dim form = Parse(New Book().Sheet("S").Cells("A1", "Sec", "C1", "Col", "A3", "R", "C3", "=Z9*2").Save(), messages)
        Assert.Equal({"Formula Components Problem: Problem encountered resolving ComponentCellId's used in formulas." & vbCrLf & vbCrLf &
                      "View the Log.txt file for more details."}, messages)
        Assert.Equal("Problem resolving ComponentCellId's. Check the following formula cells:" & vbCrLf &
                     "Formula: SheetName='S' And CellAddress='C3'; Component: SheetName='S' And CellAddress='Z9'", File.ReadAllText(LogFile))
        ' Z9 lies off the grid, so its ComponentCellId stays 0 and the log names both cells in the
        ' form shown.
        Assert.Equal({"S|C3|S|Z9|1|0"}, Rows(form.dsFormulaCompIdLookup.ComponentLookup))
    End Sub
End Class
