Imports FormulaParser
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>Formula's public calls, on workbooks read through the Excel stand-in.</summary>
Public Class FormulaTests
    ''' <summary>Sheet "F": A1..A3 hold 1, 2, 3 with A2 black; B1 = A1+A2; "Other": A1 holds 5, B1 = F!A3+A1; D1 the formula.</summary>
    Private Shared Function SheetWith(ByVal text As String) As Excel.Worksheet
        Dim app As New Excel.Application()
        ' The book is saved and reopened through Excel.Application, so Formula reads a workbook
        ' from a file path. A2 is filled black, and the expected results drop black cells from
        ' ranges: SUM(A1:A3) becomes (A1+A3).
        Dim path = New Book().Sheet("F").Cells("A1", 1, "A2", 2, "A3", 3, "B1", "=A1+A2", "D1", text).Fill("A2", Book.Black).
            Sheet("Other").Cells("A1", 5, "B1", "=F!A3+A1").Save()
        Return app.Workbooks.Open(path).Worksheets("F")
    End Function

    ''' <summary>
    ''' Expansion strips $ marks and reduces IF(ISERROR(x),…,x) to x. It inlines a referenced
    ''' formula cell in parentheses and adds the sheet name to references on other sheets, so
    ''' Other!B1 becomes (F!A3+Other!A1). AVERAGE divides by the range's full cell count, 3 for
    ''' A1:A3, even with A2 dropped.
    ''' </summary>
    <Theory>
    <InlineData("=$A$1+A$2", "A1+A2")>
    <InlineData("=IF(ISERROR(A1/A3),""-"",A1/A3)", "A1/A3")>
    <InlineData("=IF(ISERROR(A1/A3),0,A1/A3)", "A1/A3")>
    <InlineData("=SUM(A1:A3)", "(A1+A3)")>
    <InlineData("=AVERAGE(A1:A3)", "((A1+A3)/ 3)")>
    <InlineData("=ABS(A1-A3)", "ABS(A1-A3)")>
    <InlineData("=B1*2", "(A1+A2)*2")>
    <InlineData("=Other!A1+B1", "Other!A1+(A1+A2)")>
    <InlineData("=Other!B1+A1", "(F!A3+Other!A1)+A1")>
    <InlineData("=A1^2", "A1^2")>
    <InlineData("=SUM(A2)+AVERAGE(A2)", "(0)+((0)/ 1)")>
    Public Sub GetFormulaExpandsTheFormula(ByVal text As String, ByVal expected As String)
        Dim wks = SheetWith(text)
        Dim wksFormula As New Excel.Worksheet
        ' A formula that can't be parsed shows a message, which this closes.
        Using New Dialogs(Nothing)
            Assert.Equal(expected, Formula.GetFormula(wks, wks.Range("D1"), wksFormula))
        End Using
    End Sub

    <Fact>
    Public Sub GetComponentsAddsOneRowForEachDistinctInputCell()
        Dim wks = SheetWith("=A1+Other!A1*A1+B1")
        Dim wksFormula As New Excel.Worksheet
        Dim ds As New FormulaCompIdLookup()
        ' Components are read from the expanded text, so B1 arrives as A1+A2.
        Formula.GetComponents(wks, "D1", Formula.GetFormula(wks, wks.Range("D1"), wksFormula), wksFormula, ds)
        Dim found As New List(Of String)
        For Each r As FormulaCompIdLookup.ComponentLookupRow In ds.ComponentLookup
            found.Add(r.SheetName & "!" & r.CellAddress & " uses " & r.ComponentSheetName & "!" & r.ComponentCellAddress)
        Next
        ' Rows follow first appearance: A1, Other!A1, then A2 from the inlined B1. The repeated A1
        ' adds no second row.
        Assert.Equal({"F!D1 uses F!A1", "F!D1 uses Other!A1", "F!D1 uses F!A2"}, found)
    End Sub

    ''' <summary>
    ''' Each cell reference gets a leading @, and a sheet's ! becomes #. Function names and numbers
    ''' stay as they are.
    ''' </summary>
    <Theory>
    <InlineData("A1+B2+C3", "@A1+@B2+@C3")>
    <InlineData("Sheet2!A1+B1", "@Sheet2#A1+@B1")>
    <InlineData("ABS(A1)*2", "ABS(@A1)*2")>
    <InlineData("A1^B1", "@A1^@B1")>
    Public Sub AddAtSymbolsMarksEachReference(ByVal text As String, ByVal expected As String)
        Assert.Equal(expected, Formula.AddAtSymbols(text))
    End Sub
End Class
