Imports System.IO

Namespace FormulaParser

Partial Public Class FormMain

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Dim objApp As Microsoft.Office.Interop.Excel.Application
    Dim objBook As Microsoft.Office.Interop.Excel.Workbook
    Dim objActiveSheet As Microsoft.Office.Interop.Excel.Worksheet
    Dim nextCellId As Integer

    ''' <summary>
    ''' Interior.ColorIndex returns a palette index, so these match by index. A cell filled through
    ''' a changed palette entry is compared by its index, not by the colour shown.
    ''' </summary>
    Const BLACK As Int32 = 1
    Const GRAY As Int32 = 15

    Private Sub ButtonGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonGo.Click
        Dim openFileDialog1 As New OpenFileDialog
        openFileDialog1.InitialDirectory = "c:\"
        openFileDialog1.Filter = "Excel Files(*.xls;*.xlt)|*.xls;*.xlt"
        openFileDialog1.FilterIndex = 2
        openFileDialog1.RestoreDirectory = True
        If openFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Me.Cursor = Cursors.WaitCursor
            ' Both datasets are cleared before a parse because the duplicate check searches
            ' Table1. Rows left from an earlier file would be reported as duplicates.
            Me.dsFormulaCompIdLookup.Clear()
            Me.dsCell.Clear()
            ' CellIds start at 1 on each parse and follow the walk order: sheet, then section,
            ' then row, then column.
            nextCellId = 0
            Try
                ParseWorkbookData(openFileDialog1.FileName)
            Finally
                Me.Cursor = Cursors.Default
            End Try

        End If
    End Sub

    Private Function ParseWorkbookData(ByVal RobWorkbookPath As String) As Boolean
        Dim objWs As Microsoft.Office.Interop.Excel.Worksheet
        Dim objRw As Microsoft.Office.Interop.Excel.Range

        Dim c As Integer
        Dim FirstEmptyRow As Integer
        Dim rowIdx() As Integer
        Dim colIdx() As Integer
        Dim rwCnt As Integer
        Dim colCnt As Integer
        Dim colorIdx As Integer
        Dim sectionName As String
        Dim SheetName As String
        Dim row_idx As Integer
        Dim col_idx As Integer

        Dim table1Row As Cell.Table1Row

        Dim tbl1 As Cell.Table1DataTable
        Dim datarows() As Cell.Table1Row

        Dim fullformula As String
        Dim AppException As Exception

        Dim dupcells As ArrayList
        Dim dupcell As Duplicate
        Dim dupmsg As String
        Dim logmsg As String

        Dim crow, ccol, frow, fcol As Integer
        Dim i, j As Integer
        Dim ctr As Integer

        Dim wksFormula As New Microsoft.Office.Interop.Excel.Worksheet

        tbl1 = Me.dsCell.Table1

        dupcells = New ArrayList

        'Create Excel objects
        objApp = CreateObject("Excel.Application")
        ' The instance stays hidden and silent. DisplayAlerts off keeps Open and Close from
        ' stopping on prompts.
        objApp.Visible = False
        objApp.ScreenUpdating = False
        objApp.DisplayAlerts = False

        ' The cleanup after this block closes the workbook without saving, so the sheet renames
        ' below never reach the file.
        Try
            'Open Workbook
            objBook = objApp.Workbooks.Open(RobWorkbookPath, 0)

            'Walk Workbook
            For Each objWs In objBook.Worksheets
                'Removes any blank spaces that caused multiple sheets to cause "Cells collection is read only" in SetConfiguration
                objWs.Name = objWs.Name.Replace(" ", "")
            Next

            For Each objWs In objBook.Worksheets
                'Set Active Sheet to the current worksheet for object referencing
                objActiveSheet = objWs

                'this is the sheet name
                SheetName = objWs.Name

                'if first cell is empty, go to next sheet
                If objActiveSheet.Cells(1, 1).Text = "" Then Continue For

                'reset initial values
                frow = 0
                ' Each sheet restarts the diagonal count from A1. A1 was just checked to have
                ' text, so a sheet reaching here has at least one section.
                c = 0
                FirstEmptyRow = 0

                'Walk diagonal top-to-bottom/left-to-right and Break when the current cell is empty
                'use the break to set row and col variable which are the frist empty row/col diagnoal break
                'FirstEmptyRow is the diagonal or count of sections
                While True
                    ' Steps along A1, B2, C3 until a diagonal cell is blank. If D4 is the first
                    ' blank one, c is 4 and FirstEmptyRow is 3, meaning three sections.
                    c = c + 1
                    If objActiveSheet.Cells(c, c).Text = "" Then
                        FirstEmptyRow = c - 1
                        Exit While
                    End If
                End While

                'the total row/col from the used range (has data cells)
                rwCnt = objActiveSheet.UsedRange.Rows.Count
                ' A1 is known to be used, so UsedRange starts at row 1 and column 1. Its counts
                ' then equal the last used row and column numbers, which lets them be compared
                ' with frow and fcol directly.
                colCnt = objActiveSheet.UsedRange.Columns.Count

                'Number each section
                For c = 1 To FirstEmptyRow

                    'Get row and col indexes for this section
                    ReDim rowIdx(rwCnt - 1)
                    ' Sized for the most labels a section could have, then trimmed once the scan
                    ' below is done.
                    ReDim colIdx(colCnt - 1)

                    'While the cells contain text keep moving down
                    objRw = objActiveSheet.Cells(c, c).End(Microsoft.Office.Interop.Excel.XlDirection.xlDown)
                    'assign the last used row index
                    frow = objRw.Row
                    ' The first row taken is where End(xlDown) lands from the header. That is the
                    ' next filled cell when the one beneath is blank, or the bottom of the filled
                    ' block when it is not.
                    i = 0
                    ' A blank cell makes End(xlDown) jump to the next filled cell. With nothing
                    ' below, it returns the sheet's last row, which is past rwCnt and ends the
                    ' loop.
                    While frow <= rwCnt
                        'End while the cell does not have text
                        'or move to the last used row index
                        If objActiveSheet.Cells(frow, c).Text <> "" Then
                            'set the current row in the row array
                            rowIdx(i) = frow
                            'Move to the next row
                            frow = frow + 1
                            'increase index to fill next row in array
                            i = i + 1
                        Else
                            'move to the row index
                            objRw = objActiveSheet.Cells(frow, c).End(Microsoft.Office.Interop.Excel.XlDirection.xlDown)
                            'assign the last used row index
                            frow = objRw.Row
                            'the next cell does not have text
                        End If
                    End While
                    'make the row array the number of populated cells
                    ReDim Preserve rowIdx(i - 1)

                    'While the cells contain text keep moving right
                    objRw = objActiveSheet.Cells(c, c).End(Microsoft.Office.Interop.Excel.XlDirection.xlToRight)
                    'assign the last used col index
                    fcol = objRw.Column
                    ' Works like the row scan, reading column labels along row c to the right of
                    ' the header.
                    j = 0
                    While fcol <= colCnt
                        'move to the last used col index
                        If objActiveSheet.Cells(c, fcol).Text <> "" Then
                            colIdx(j) = fcol
                            'move to the next col
                            fcol = fcol + 1
                            'increase index to fill next column in array
                            j = j + 1
                        Else
                            'move to the col index
                            objRw = objActiveSheet.Cells(c, fcol).End(Microsoft.Office.Interop.Excel.XlDirection.xlToRight)
                            'assign the last used col index
                            fcol = objRw.Column
                        End If
                    End While

                    'make the column array the number of populated cells
                    ReDim Preserve colIdx(j - 1)


                    'the section name at the current diagonal, c
                    sectionName = objActiveSheet.Cells(c, c).Text

                    'Iterate through each cell that has been diagonally diagnoal checked
                    For crow = 0 To rowIdx.Length - 1

                        'get the current row that is checked
                        row_idx = rowIdx(crow)

                        ' Each data cell is where a row label in column c crosses a column label
                        ' in row c.
                        For ccol = 0 To colIdx.Length - 1

                            'get the column index this is current
                            col_idx = colIdx(ccol)

                            'get the ColorIndex 
                            colorIdx = objActiveSheet.Cells(row_idx, col_idx).Interior.ColorIndex

                            'If not black, not gray
                            If Not (colorIdx = BLACK) And Not (colorIdx = GRAY) Then


                                'Create new table1row
                                table1Row = tbl1.NewTable1Row()

                                table1Row.SheetName = SheetName.Trim()
                                table1Row.SectionName = sectionName.Trim()
                                'the ColName is the name from the current column
                                table1Row.ColName = objActiveSheet.Cells(c, col_idx).Text.Trim()
                                'the RowName is the name from the current row
                                table1Row.RowName = objActiveSheet.Cells(row_idx, c).Text.Trim()
                                ' The relative form, for example "C5", is the key that
                                ' UpdateFormulaComponentIDs matches against ComponentLookup
                                ' addresses.
                                table1Row.CellAddress = objActiveSheet.Cells(row_idx, col_idx).Address(RowAbsolute:=False, ColumnAbsolute:=False)

                                'Determine if formula
                                If (objActiveSheet.Cells(row_idx, col_idx).Formula Like "=*") Then
                                    table1Row.OnSheetCalcInd = 1

                                    'the Formula
                                    fullformula = Formula.GetFormula(objActiveSheet, objActiveSheet.Cells(row_idx, col_idx), wksFormula)

                                    ' Pull the formula apart into its constituent parts
                                    Formula.GetComponents(objActiveSheet, table1Row.CellAddress, fullformula, wksFormula, Me.dsFormulaCompIdLookup)

                                    'Set ".Formula" to the returned formula text where ranges (e.g. "A142:A143") have been changed 
                                    'to use individual cells (e.g. "A142,A143")
                                    table1Row.Formula = Formula.AddAtSymbols(fullformula)
                                Else
                                    table1Row.OnSheetCalcInd = 0
                                    table1Row.Formula = ""
                                End If
                                ' The id is taken before the duplicate check, so a dropped
                                ' duplicate still uses a number. Saved CellIds can then have gaps.
                                nextCellId = nextCellId + 1
                                table1Row.CellId = nextCellId

                                'Next, check to see if the row already exists within the datatable
                                datarows = tbl1.Select("SheetName = '" & table1Row.SheetName.Replace("'", "''") & "' AND SectionName = '" & table1Row.SectionName.Replace("'", "''") & "' AND ColName = '" & table1Row.ColName.Replace("'", "''") & "' AND RowName = '" & table1Row.RowName.Replace("'", "''") & "'")

                                ' A duplicate is four equal labels: sheet, section, column and
                                ' row. Only the first stored match is reported, and the later cell
                                ' is not added, so the first one keeps its CellId.
                                If datarows.Length > 0 Then
                                    dupcell = New Duplicate
                                    dupcell.SheetName = datarows(0).SheetName
                                    dupcell.CellAddress = datarows(0).CellAddress
                                    dupcell.DuplicateSheetName = table1Row.SheetName
                                    dupcell.DuplicateCellAddress = table1Row.CellAddress
                                    dupcells.Add(dupcell)
                                Else
                                    tbl1.AddTable1Row(table1Row)
                                End If
                            End If
                        Next
                    Next
                Next c

            Next objWs


            ' Component ids are resolved only when no duplicates were found. Otherwise the lookup
            ' rows are left unresolved.
            If dupcells.Count = 0 Then
                UpdateFormulaComponentIDs(dsFormulaCompIdLookup.ComponentLookup)
            Else
                For ctr = 0 To dupcells.Count - 1
                    dupcell = CType(dupcells.Item(ctr), Duplicate)
                    logmsg = logmsg & dupcell.SheetName & ": " & dupcell.DuplicateCellAddress & " is a duplicate of " & _
                             dupcell.SheetName & ": " & dupcell.CellAddress & vbCrLf
                Next

                ' Str puts a leading space before a positive number, for example " 2 cell(s)...".
                dupmsg = Str(dupcells.Count) & " cell(s) with duplicate grid values were found."
                File.WriteAllText(Path.Combine(Application.StartupPath, "Log.txt"), logmsg)
                MsgBox(dupmsg & vbCrLf + "You must correct the error(s) before parsing can be completed." & vbCrLf + _
                       "View the Log.txt file for more details.", MsgBoxStyle.Exclamation, "Duplicate grid values error")
            End If

        Catch AppException
            MessageBox.Show(AppException.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Runs after both success and a caught error, which is shown first. Quit ends the hidden Excel
        ' instance started above.
        objActiveSheet = Nothing
        If Not objBook Is Nothing Then
            objBook.Close(SaveChanges:=False)
            objBook = Nothing
        End If
        If Not objApp Is Nothing Then
            objApp.Quit()
            objApp = Nothing
        End If

        ' The result depends only on whether duplicates were found. Unresolved components do not
        ' change it.
        If dupcells.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' For each ComponentLookup row, CellId comes from the formula cell and ComponentCellId from
    ''' the cell it uses, both matched on sheet name plus relative address against Table1. The first
    ''' match wins.
    ''' </summary>
    Private Sub UpdateFormulaComponentIDs(ByRef dt As FormulaCompIdLookup.ComponentLookupDataTable)
        Dim strLog As String
        Dim blnPrv As Boolean = False
        Dim drow As FormulaCompIdLookup.ComponentLookupRow
        Dim caRows() As Cell.Table1Row
        Dim strFl, strCo As String

        For Each drow In dt.Rows
            strFl = "SheetName='" & drow.SheetName.Replace("'", "''") & "' And CellAddress='" & drow.CellAddress.Replace("'", "''") & "'"
            caRows = Me.dsCell.Table1.Select(strFl)
            ' An unmatched formula cell leaves CellId as it was and is not logged. Only unmatched
            ' components are reported.
            If caRows.Length > 0 Then
                drow.CellId = caRows(0).CellId
            End If

            strCo = "SheetName='" & drow.ComponentSheetName.Replace("'", "''") & "' And CellAddress='" & drow.ComponentCellAddress.Replace("'", "''") & "'"

            caRows = Me.dsCell.Table1.Select(strCo)

            If caRows.Length > 0 Then
                drow.ComponentCellId = caRows(0).CellId
            Else
                ' The log heading is written once, before the first unresolved component.
                If Not blnPrv Then

                    strLog = "Problem resolving ComponentCellId's. Check the following formula cells:"
                End If

                blnPrv = True
                strLog = strLog & vbCrLf & "Formula: " & strFl & "; Component: " & strCo

            End If

        Next

        ' Shown once per run, however many components failed to resolve.
        If blnPrv Then
            File.WriteAllText(Path.Combine(Application.StartupPath, "Log.txt"), strLog)
            MsgBox("Problem encountered resolving ComponentCellId's used in formulas." & vbCrLf & vbCrLf & "View the Log.txt file for more details.", MsgBoxStyle.Exclamation, "Formula Components Problem")
        End If

    End Sub

    ''' <summary>
    ''' Saves two tab-separated files in turn. Cancelling either dialog exits without any summary
    ''' message, and the cell file may already be written by then.
    ''' </summary>
    Private Sub ButtonSaveToFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSaveToFiles.Click
        Dim saveDlgRslt As DialogResult
        Dim savefn As String
        Dim cellr As Cell.Table1Row
        Dim formulacompr As FormulaCompIdLookup.ComponentLookupRow
        Dim fcs As System.IO.StreamWriter
        Dim errorflag As Boolean = False

        'Set options for data save files
        With Me.SaveFileDialog1
            .Filter = "Data Files(*.dat;*.txt)|*.dat;*.txt"
            .FilterIndex = 2
            .Title = "Specify file for Cell data"
            .FileName = "Cell.dat"
        End With


        saveDlgRslt = Me.SaveFileDialog1.ShowDialog()

        'If User canceled operation, bail
        If saveDlgRslt <> Windows.Forms.DialogResult.OK Then Exit Sub

        savefn = SaveFileDialog1.FileName

        Try
            ' This constructor overwrites an existing file and writes UTF-8.
            fcs = New StreamWriter(savefn)

            For Each cellr In Me.dsCell.Table1
                ' Column order is CellId, SheetName, SectionName, ColName, RowName, CellAddress,
                ' OnSheetCalcInd, Formula. Fields are not quoted, so a tab inside a label or
                ' formula shifts the later columns.
                fcs.WriteLine(CStr(cellr.CellId) & ControlChars.Tab & cellr.SheetName & ControlChars.Tab & cellr.SectionName & ControlChars.Tab & _
                              cellr.ColName & ControlChars.Tab & cellr.RowName & ControlChars.Tab & _
                              cellr.CellAddress & ControlChars.Tab & CStr(cellr.OnSheetCalcInd) & ControlChars.Tab & cellr.Formula)
            Next

            fcs.Flush()
            fcs.Close()
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("File " & savefn & " is read-only.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            errorflag = True
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        'Set options for data save files
        With Me.SaveFileDialog1
            .Filter = "Data Files(*.dat;*.txt)|*.dat;*.txt"
            .FilterIndex = 2
            .Title = "Specify file for FormulaComponent data"
            .FileName = "FormulaComponent.dat"
        End With


        saveDlgRslt = Me.SaveFileDialog1.ShowDialog()

        'If User canceled operation, bail
        If saveDlgRslt <> Windows.Forms.DialogResult.OK Then Exit Sub

        savefn = SaveFileDialog1.FileName

        Try
            fcs = New StreamWriter(savefn)

            For Each formulacompr In Me.dsFormulaCompIdLookup.ComponentLookup
                ' One line per formula use: the formula cell's id, then the id of the cell it
                ' uses.
                fcs.WriteLine(formulacompr.CellId.ToString & ControlChars.Tab & formulacompr.ComponentCellId.ToString)
            Next

            fcs.Flush()
            fcs.Close()
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("File " & savefn & " is read-only.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            errorflag = True
        Catch ex As ApplicationException
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' errorflag is set only by the read-only cases, so other caught errors still end with the
        ' success message.
        If Not errorflag Then
            MessageBox.Show("Data has been successfully saved.", Me.Text & " Data", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("One or more errors occurred during save.", Me.Text & " Data", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
End Class

End Namespace
