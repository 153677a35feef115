' Stand-in for Excel's Worksheet object, over one sheet of an NPOI workbook.
Imports System.Text.RegularExpressions
Imports NPOI.SS.UserModel

Public Class Worksheet
    Friend ReadOnly Parent As Workbook
    Friend ReadOnly Sheet As ISheet

    Public Sub New()
    End Sub

    Friend Sub New(ByVal parent As Workbook, ByVal sheet As ISheet)
        Me.Parent = parent
        Me.Sheet = sheet
    End Sub

    ''' <summary>A rename holds in the open workbook, so formulas show the new name.</summary>
    Public Property Name As String
        Get
            Return Sheet.SheetName
        End Get
        Set(ByVal value As String)
            If value <> Sheet.SheetName Then Parent.Book.SetSheetName(Parent.Book.GetSheetIndex(Sheet), value)
        End Set
    End Property

    Public ReadOnly Property Application As Application
        Get
            Return Parent.App
        End Get
    End Property

    ''' <summary>Every cell of the sheet.</summary>
    Public ReadOnly Property Cells As Range
        Get
            Return New Range(Me, 1, 1, Excel.Range.MaxRows, Excel.Range.MaxColumns)
        End Get
    End Property

    ''' <summary>A cell such as "A1" or a block such as "A1:B3".</summary>
    Public Function Range(ByVal Cell1 As String) As Range
        ' Only the A1 or A1:B3 forms are taken here, each part with an optional $; Excel's Range
        ' also accepts names, whole rows or columns and unions, which throw in this stub.
        Dim m As Match = Regex.Match(Cell1, "^\$?([A-Z]{1,3})\$?(\d+)(?::\$?([A-Z]{1,3})\$?(\d+))?$", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw Excel.Range.Failure()
        Dim top As Integer = CInt(m.Groups(2).Value)
        Dim left As Integer = NPOI.SS.Util.CellReference.ConvertColStringToIndex(m.Groups(1).Value) + 1
        Dim bottom As Integer = top, right As Integer = left
        If m.Groups(3).Success Then
            bottom = CInt(m.Groups(4).Value)
            right = NPOI.SS.Util.CellReference.ConvertColStringToIndex(m.Groups(3).Value) + 1
        End If
        For Each v As Integer In New Integer() {top, bottom}
            If v < 1 OrElse v > Excel.Range.MaxRows Then Throw Excel.Range.Failure()
        Next
        For Each v As Integer In New Integer() {left, right}
            If v < 1 OrElse v > Excel.Range.MaxColumns Then Throw Excel.Range.Failure()
        Next
        Return New Range(Me, Math.Min(top, bottom), Math.Min(left, right), Math.Max(top, bottom), Math.Max(left, right))
    End Function

    ''' <summary>From the first to the last used row and column; A1 alone on an empty sheet.</summary>
    Public ReadOnly Property UsedRange As Range
        Get
            Dim top As Integer = Integer.MaxValue, left As Integer = Integer.MaxValue, bottom As Integer = 0, right As Integer = 0
            For Each row As IRow In Sheet
                For Each cell As ICell In row
                    top = Math.Min(top, cell.RowIndex + 1)
                    bottom = Math.Max(bottom, cell.RowIndex + 1)
                    left = Math.Min(left, cell.ColumnIndex + 1)
                    right = Math.Max(right, cell.ColumnIndex + 1)
                Next
            Next
            If bottom = 0 Then Return New Range(Me, 1, 1, 1, 1)
            Return New Range(Me, top, left, bottom, right)
        End Get
    End Property

    Friend Function GetCell(ByVal row As Integer, ByVal column As Integer) As ICell
        Dim r As IRow = Sheet.GetRow(row - 1)
        If r Is Nothing Then Return Nothing
        Return r.GetCell(column - 1)
    End Function
End Class
