' Expands an Excel cell's formula into a single text expression by recursively inlining each
' referenced cell that itself holds a formula, and records every non-formula cell reached as a
' sheet and address component. GetFormula resets the Shared state and starts ParseFormula, which
' strips "$" signs and an IF(ISERROR(...)) wrapper, rewrites SUM and AVERAGE calls into explicit
' cell sums through EnumerateSums and HandleAverage, then scans the text for references and
' recurses into formula cells. The output text, component list and top sheet name are Shared
' fields, so GetComponents must follow the GetFormula call whose components it copies, and calls
' must not overlap. AddAtSymbols is a separate text pass that prefixes names with "@".
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports Microsoft.Vbe.Interop
Namespace FormulaParser
Public Class Formula
    ''' <summary>
    ''' A value type, so ArrayList.Contains compares sheet name and address field by field, which is
    ''' what lets duplicate components be skipped.
    ''' </summary>
    Public Structure FormulaComponent
        Public SheetName As String
        Public CellAddress As String
    End Structure
    ''' <summary>
    ''' Accumulates the expanded formula across all recursive ParseFormula calls; nested calls
    ''' append to it rather than returning text.
    ''' </summary>
    Private Shared mainFormula As String
    ''' <summary>
    ''' Name of the sheet GetFormula started on; references found on any other sheet are written
    ''' with their sheet prefix.
    ''' </summary>
    Private Shared sheetName As String

    ''' <summary>
    ''' Relative address of the cell ParseFormula was most recently given.
    ''' </summary>
    Private Shared cellAddress As String

    ''' <summary>
    ''' Distinct non-formula cells reached by the last GetFormula call, read afterwards by
    ''' GetComponents.
    ''' </summary>
    Private Shared arrComponents As ArrayList


    ''' <summary>
    ''' Each call starts from an empty formula and component list, so earlier results are discarded;
    ''' if parsing raises an error, the result is an empty string.
    ''' </summary>
    Public Shared Function GetFormula(ByRef wks As Microsoft.Office.Interop.Excel.Worksheet, _
                               ByVal r As Microsoft.Office.Interop.Excel.Range, _
                             ByRef wksFormula As Microsoft.Office.Interop.Excel.Worksheet) As String

        arrComponents = New ArrayList
        mainFormula = ""
        wksFormula = wks
        sheetName = wks.Name
        ParseFormula(wks, r, wksFormula)
        Return (mainFormula)
    End Function
    Public Shared Function AddAtSymbols(ByVal strFormula As String) As String

        ' Purpose: This Function places "@" in front of Excel functions in a string
        ' so that the recalc function will not attempt to recalc it.

        Dim strItem As String
        ' Example: "A1+B2" becomes "@A1+@B2"; a run of letters gets only one "@", because later
        ' letters are preceded by a letter.
        Dim itemVal As Integer
        Dim lastVal As Integer
        Dim lastItem As String
        Dim frmlaLength As Integer
        Dim i As Integer

        ' identify the length of strFormula

        frmlaLength = Len(strFormula)

        ' loop through characters in the formula and add a @ in
        ' front of any character preceded by a non character.
        ' The end is checked on each pass, as the formula grows with each "@".
        i = 1
        Do While i <= frmlaLength

            strItem = Mid(strFormula, i, 1)

            ' set lastItem equal to the preceding character

            If i > 1 Then

                lastItem = Mid(strFormula, (i - 1), 1)

            Else

                ' Treating the start as if preceded by "(" lets a leading letter receive an "@".
                lastItem = "("

            End If

            itemVal = Asc(strItem)
            lastVal = Asc(lastItem)

            If (65 <= itemVal And itemVal <= 90) Or (97 <= itemVal And itemVal <= 122) Then
                If lastVal < 65 Or 122 < lastVal Or (90 < lastVal And lastVal < 97) Then
                    ' Replace with a start position returns only the tail from position i, with
                    ' the one replacement made, so the head is re-attached; at i=5 in "@A1+B2",
                    ' "@A1+" joined with "@B2" gives "@A1+@B2".
                    strFormula = Mid(strFormula, 1, (i - 1)) & Replace(strFormula, strItem, "@" & strItem, i, 1, CompareMethod.Text)
                    frmlaLength = frmlaLength + 1
                    ' Steps past the inserted "@" so the same letter is not examined again.
                    i = i + 1
                End If
            End If

            i = i + 1
        Loop

        ' Case-sensitive, so only an upper-case "ABS" loses its marker.
        If InStr(1, strFormula, "@ABS") > 0 Then
            strFormula = Replace(strFormula, "@ABS", "ABS")
        End If

        ' A sheet reference such as "@Sheet1!@A1" ends up as "@Sheet1#A1".
        If InStr(1, strFormula, "!@") > 0 Then
            strFormula = Replace(strFormula, "!@", "#")
        End If

        AddAtSymbols = strFormula

    End Function


    ''' <summary>
    ''' Expands "SUM(A1:A2,-B1)" to "A1+A2-B1", listing each cell of each range individually and
    ''' leaving out any cell whose fill ColorIndex is 1.
    ''' </summary>
    Private Shared Function EnumerateSums(ByVal wks As Microsoft.Office.Interop.Excel.Worksheet, ByVal strSum As String) As String
        'input is the SUM function's inputs
        Dim arrToplevel() As String
        Dim arrSecondLevel() As String
        Dim oRange As Microsoft.Office.Interop.Excel.Range
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim [operator] As String
        Dim r As Microsoft.Office.Interop.Excel.Range
        Dim strTemp As String
        Dim strReturn As String
        strReturn = ""
        'Initially set the operator to "+". If one of the arguments to the SUM is negative,
        'the operator will be set to negative for subsequent ranges.

        [operator] = "+"

        ' Drops the four characters "SUM(" and the last character; "SUM(A1:A3)" (length 10) gives
        ' Mid from 5 for 5, "A1:A3".
        strTemp = Mid(strSum, 5, Len(strSum) - 5)

        'first break the sum into its primary components
        arrToplevel = Split(strTemp, ",")

        If arrToplevel.Length > 0 Then
            For i = 0 To UBound(arrToplevel)
                ' Drops the first two characters, taking them to be "-(".
                If InStr(arrToplevel(i), "-(") > 0 Then
                    arrToplevel(i) = Right(arrToplevel(i), Len(arrToplevel(i)) - 2)
                    [operator] = "-"
                ElseIf InStr(arrToplevel(i), "-") > 0 Then
                    arrToplevel(i) = Right(arrToplevel(i), Len(arrToplevel(i)) - 1)
                    [operator] = "-"
                End If
                ' Each "+"-separated piece must be an address that wks.Range accepts, or the call
                ' throws into ParseFormula's Catch.
                arrSecondLevel = Split(arrToplevel(i), "+")
                If arrSecondLevel.Length > 0 Then
                    For j = 0 To UBound(arrSecondLevel)
                        oRange = wks.Range(arrSecondLevel(j))
                        For k = 1 To oRange.Count
                            r = oRange.Cells(k)
                            If r.Interior.ColorIndex <> 1 Then
                                strReturn = strReturn & [operator] & r.Address(False, False)
                            End If
                        Next k
                    Next j
                    ' Resetting here confines a minus sign to the argument in which it appeared.
                    [operator] = "+"
                End If
            Next i
        End If
        r = Nothing
        oRange = Nothing
        ' With every cell left out, the sum is 0.
        If strReturn = "" Then strReturn = "+0"
        ' Removes the leading operator; "+A1+A2-B1" becomes "A1+A2-B1".
        Return (Right(strReturn, Len(strReturn) - 1))
    End Function

    ''' <summary>
    ''' "AVERAGE(A1:A3)" with A2 of ColorIndex 1 yields "(A1+A3)/ 3": the divisor counts every cell,
    ''' left-out ones included, and Str puts a space before a non-negative number.
    ''' </summary>
    Private Shared Function HandleAverage(ByVal wks As Microsoft.Office.Interop.Excel.Worksheet, ByVal strAvg As String) As String
        'input is the AVERAGE function's inputs
        Dim oRange As Microsoft.Office.Interop.Excel.Range
        Dim r As Microsoft.Office.Interop.Excel.Range
        Dim iCount As Integer
        Dim strReturn As String

        iCount = 0
        ' Drops the eight characters "AVERAGE(" and the closing parenthesis.
        oRange = wks.Range(Mid(strAvg, 9, Len(strAvg) - 9))
        strReturn = ""
        For Each r In oRange
            iCount = iCount + 1
            If r.Interior.ColorIndex <> 1 Then
                strReturn = strReturn & "+" & r.Address(False, False)
            End If
        Next

        r = Nothing
        oRange = Nothing
        ' With every cell left out, the sum is 0.
        If strReturn = "" Then strReturn = "+0"

        Return ("(" & Right(strReturn, Len(strReturn) - 1) & ")/" & (Str(iCount)))
    End Function

    Private Shared Sub ParseFormula(ByRef wks As Microsoft.Office.Interop.Excel.Worksheet, _
                                    ByRef r As Microsoft.Office.Interop.Excel.Range, _
                                   ByRef wksFormula As Microsoft.Office.Interop.Excel.Worksheet)

        Dim Searching As Boolean
        Dim strItem As String
        Dim frmlaLength As Integer
        Dim i As Integer
        Dim j As Integer
        Dim Components As FormulaComponent
        Dim absFlag As Boolean
        Dim strFormula As String

        Try
            cellAddress = r.Address(False, False)

            Dim intSum As Integer
            Dim intEnd As Integer
            Dim origLength As Integer


            strFormula = r.Formula
            If InStr(1, strFormula, "$") > 0 Then
                strFormula = Replace(strFormula, "$", "")
            End If
            ' For "=IF(ISERROR(A1/B1),"-",A1/B1)" (length 29), the last "\"-\"," starts at 20, so
            ' intSum is 24 and origLength is 5; Mid yields "A1/B1", dropping the final ")", and
            ' the formula becomes "=A1/B1".
            If strFormula Like "=IF(ISERROR(*),*,*)" Then
                If InStrRev(strFormula, """-"",") > 0 Then
                    intSum = InStrRev(strFormula, """-"",") + 4
                Else
                    intSum = InStrRev(strFormula, ",0,") + 3
                End If
                origLength = Len(strFormula) - intSum
                strFormula = "=" & Mid(strFormula, intSum, origLength)

            End If
            Dim sumString As String
            Dim sumReplace As String
            ' Works from the rightmost SUM, ending it at the first ")" after it; Replace rewrites
            ' every identical copy of that text at once, and the expansion holds no "SUM(", so the
            ' loop ends.
            While InStrRev(strFormula, "SUM(") > 0
                intSum = InStrRev(strFormula, "SUM(")
                intEnd = InStr(intSum, strFormula, ")")
                sumString = Mid(strFormula, intSum, intEnd - intSum + 1)
                sumReplace = "(" & EnumerateSums(wks, sumString) & ")"
                strFormula = Replace(strFormula, sumString, sumReplace)

            End While
            Dim avgString As String
            Dim avgReplace As String

            While InStr(1, strFormula, "AVERAGE(") > 0
                intSum = InStr(1, strFormula, "AVERAGE(")
                intEnd = InStr(intSum, strFormula, ")")
                avgString = Mid(strFormula, intSum, intEnd - intSum + 1)
                avgReplace = "(" & HandleAverage(wks, avgString) & ")"
                strFormula = Replace(strFormula, avgString, avgReplace)

            End While

            ' Hides ABS from the reference scan below, which would otherwise read its letters as a
            ' reference; the marker is restored once the scan finishes.
            If InStr(1, strFormula, "ABS(") > 0 Then
                strFormula = Replace(strFormula, "ABS(", "***(")
                absFlag = True
            Else
                absFlag = False
            End If

            'Strip off = sign at front of formula
            frmlaLength = Len(strFormula)

            If Mid(strFormula, 1, 1) = "=" Then
                strFormula = Right(strFormula, frmlaLength - 1)
                frmlaLength = Len(strFormula)
            End If

            'Parse through the formula looking for individual components such as cell addresses
            For i = 1 To frmlaLength
                strItem = Mid(strFormula, i, 1)

                Dim blnComponentStarts As Boolean
                Dim itemVal As Integer
                Dim lastVal As Integer
                Dim lastItem As String
                ' A digit starts a component only when the nearest non-digit before it has
                ' character code 122 or above, so constants such as the 100 in "A1*100" are copied
                ' through as text.
                If IsNumeric(strItem) And i = 1 Then
                    blnComponentStarts = False
                ElseIf IsNumeric(strItem) And i > 1 Then
                    blnComponentStarts = False
                    For j = i - 1 To 1 Step -1
                        lastItem = Mid(strFormula, j, 1)
                        If IsNumeric(lastItem) = False Then
                            lastVal = Asc(lastItem)
                            If (65 <= lastVal And 122 <= lastVal) Or (strItem = "!") Then blnComponentStarts = True
                            Exit For
                        End If
                    Next
                Else
                    blnComponentStarts = True
                End If

                itemVal = Asc(UCase(strItem))
                ' Upper-case letters, digits that start a component, and "!" open a reference,
                ' which runs over letters, digits and "!" until another character or the formula's
                ' end.
                If (IsNumeric(strItem) And blnComponentStarts) Or (strItem = "!") Or ((65 <= itemVal) And (itemVal <= 90)) Then
                    Dim intStart As Integer
                    intStart = i
                    Do
                        'Find the end of the reference
                        'This assumes that the referenced range contains letters and numbers only
                        i = i + 1
                        strItem = Mid(strFormula, i, 1)
                        itemVal = Asc(UCase(strItem))
                    Loop Until i = frmlaLength Or Not (IsNumeric(strItem) Or (strItem = "!") Or ((65 <= itemVal) And (itemVal <= 90)))
                    ' At the end of "A1+B2", the scan stops on "2" at i=5, so intEnd is 6 and "B2"
                    ' is included; in "(A1+B2)" it stops on ")" and intEnd excludes it.
                    If i = frmlaLength And Not Right(strFormula, 1) = ")" Then
                        intEnd = i + 1
                        If Mid(strFormula, 1, 1) = "(" Then strItem = ")"
                    Else
                        intEnd = i
                    End If
                    Dim refString As String
                    refString = Mid(strFormula, intStart, intEnd - intStart)
                    Dim ref As Microsoft.Office.Interop.Excel.Range
                    If InStr(1, refString, "!") = 0 Then
                        'simple range reference in same workbook. Add to componentlookup
                        wksFormula = wks
                        ' A letter run that Excel cannot resolve as a range, such as a function
                        ' name, raises an error that the Catch below handles.
                        ref = wks.Range(refString)
                        Components.SheetName = wks.Name
                        Components.CellAddress = refString
                        ' In a formula expanded from another sheet, the text keeps that sheet's name.
                        If wks.Name <> sheetName Then refString = wks.Name & "!" & refString

                    Else
                        Dim refLoc As Integer
                        Dim wSheet As String
                        refLoc = InStr(1, refString, "!")
                        wSheet = Mid(refString, 1, refLoc - 1)
                        ' Each reference reassigns the ByRef wksFormula, so after the call the
                        ' caller's variable holds the sheet of the last reference. The formula
                        ' keeps the sheet name; the component takes the cell address alone.
                        wksFormula = wks.Application.Worksheets(wSheet)
                        ref = wksFormula.Range(Mid(refString, refLoc + 1))
                        Components.SheetName = wksFormula.Name
                        Components.CellAddress = Mid(refString, refLoc + 1)
                    End If
                    ' A formula cell is inlined in parentheses by a nested call that reads its own
                    ' formula; only cells without formulas become components.
                    If ref.HasFormula Then
                        mainFormula = mainFormula & "("
                        'Go recursively 
                        If wks.Name = wksFormula.Name Then
                            ParseFormula(wks, ref, wksFormula)
                        Else
                            ' The parentheses pass a copy, so the nested formula's own references
                            ' can move wksFormula without moving its sheet.
                            ParseFormula((wksFormula), ref, wksFormula)
                        End If

                        mainFormula = mainFormula & ")"
                    Else
                        'Found a component 
                        If Not (arrComponents.Contains(Components)) Then
                            arrComponents.Add(Components)
                        End If
                        mainFormula = mainFormula & refString
                    End If
                    Searching = False
                Else
                    Searching = True
                End If


                ' After a reference, strItem holds the character that ended it; that character is
                ' appended unless it is the formula's final digit, which the reference already
                ' took in.
                If Not IsNumeric(strItem) Then
                    Searching = True
                End If
                If i < frmlaLength Or Searching Then
                    mainFormula = mainFormula & strItem


                End If

            Next i
        Catch ex As Exception
            ' Because mainFormula is Shared, clearing it inside a nested call also removes the
            ' text built by the outer calls, which then continue appending.
            MessageBox.Show("Error parsing formula in sheet " & wks.Name & ", cell " & r.Address & ".", "Formula Parser Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            mainFormula = ""
        End Try
        If absFlag Then
            mainFormula = Replace(mainFormula, "***(", "ABS(")
        End If
    End Sub

    ''' <summary>
    ''' Copies every component collected by the last GetFormula call into one new lookup row each,
    ''' pairing it with the given sheet and cell; arrComponents must already exist, so GetFormula
    ''' has to be called first.
    ''' </summary>
    Public Shared Sub GetComponents(ByRef wks As Microsoft.Office.Interop.Excel.Worksheet, _
                                    ByVal CellAddress As String, _
                                    ByVal formula As String, _
                                    ByRef wksFormula As Microsoft.Office.Interop.Excel.Worksheet, _
                                    ByRef dsFormulaComponents As FormulaParser.FormulaCompIdLookup)


        Dim newrow As FormulaParser.FormulaCompIdLookup.ComponentLookupRow
        For i As Integer = 0 To arrComponents.Count - 1
            newrow = dsFormulaComponents.ComponentLookup.NewComponentLookupRow()
            newrow.SheetName = wks.Name
            newrow.CellAddress = CellAddress
            ' ArrayList items are typed Object, so these member reads are late-bound.
            newrow.ComponentSheetName = arrComponents(i).SheetName
            newrow.ComponentCellAddress = arrComponents(i).CellAddress
            ' Ids are left at 0 here; the rows carry only names and addresses.
            newrow.CellId = 0
            newrow.ComponentCellId = 0
            dsFormulaComponents.ComponentLookup.AddComponentLookupRow(newrow)

        Next
    End Sub


End Class
End Namespace
