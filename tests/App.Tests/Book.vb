Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

''' <summary>Writes a small .xls for a test: text, numbers, formulas ("=...") and black or grey fills.</summary>
Friend Class Book
    Public Const Black As Short = 8
    Public Const Grey As Short = 22

    Private ReadOnly _book As New HSSFWorkbook
    Private _sheet As ISheet
    ''' <summary>Formulas are set on Save, once every sheet they name exists.</summary>
    Private ReadOnly _formulas As New List(Of KeyValuePair(Of ICell, String))

    Public Function Sheet(ByVal name As String) As Book
        _sheet = _book.CreateSheet(name)
        Return Me
    End Function

    ''' <summary>Sets each address to the value after it: "A1", "Label", "B2", 5, "C3", "=B2*2".</summary>
    Public Function Cells(ByVal ParamArray pairs() As Object) As Book
        For i As Integer = 0 To pairs.Length - 1 Step 2
            Dim value As Object = pairs(i + 1)
            Dim c As ICell = Target(CStr(pairs(i)))
            If TypeOf value Is String AndAlso CStr(value).StartsWith("=") Then
                _formulas.Add(New KeyValuePair(Of ICell, String)(c, CStr(value).Substring(1)))
            ElseIf TypeOf value Is String Then
                c.SetCellValue(CStr(value))
            Else
                c.SetCellValue(CDbl(value))
            End If
        Next
        Return Me
    End Function

    ''' <summary>Fills a cell with a solid palette colour, such as Black or Grey.</summary>
    Public Function Fill(ByVal address As String, ByVal colour As Short) As Book
        Dim style As ICellStyle = _book.CreateCellStyle()
        style.FillForegroundColor = colour
        style.FillPattern = FillPattern.SolidForeground
        Target(address).CellStyle = style
        Return Me
    End Function

    Private Function Target(ByVal address As String) As ICell
        Dim ref As New NPOI.SS.Util.CellReference(address)
        Dim row As IRow = If(_sheet.GetRow(ref.Row), _sheet.CreateRow(ref.Row))
        Return If(row.GetCell(ref.Col), row.CreateCell(ref.Col))
    End Function

    Public Function Save() As String
        For Each f In _formulas
            f.Key.SetCellFormula(f.Value)
        Next
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xls")
        Using f As New FileStream(path, FileMode.Create)
            _book.Write(f)
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Two sheets whose names lose their space on parsing: "Sheet 1" with a section "Costs" holding
    ''' AVERAGEs, SUMs, a formula over formula cells, a cross-sheet reference, a grey and a black
    ''' crossing; "Sheet 2" with a section "Rates".
    ''' </summary>
    Public Shared Function Budget() As Book
        Return New Book().Sheet("Sheet 1").Cells(
            "A1", "Costs", "C1", "Jan", "D1", "Feb", "E1", "Mean",
            "A3", "Rent", "C3", 100, "D3", 200, "E3", "=AVERAGE(C3:D3)",
            "A4", "Food", "C4", 50, "D4", 70, "E4", "=AVERAGE(C4:D4)",
            "A5", "Total", "C5", "=SUM(C3:C4)", "D5", "=SUM($D$3:D4)", "E5", "=E3+E4",
            "A6", "Tax", "C6", "='Sheet 2'!C3*C5").Fill("D6", Grey).Fill("E6", Black).
            Sheet("Sheet 2").Cells("A1", "Rates", "C1", "Rate", "A3", "VAT", "C3", 0.2)
    End Function
End Class
