' Stand-in for Excel's Range, Interior and XlDirection: a block of cells of one sheet, read through NPOI.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

Public Enum XlDirection
    xlDown = -4121
    xlToLeft = -4159
    xlToRight = -4161
    xlUp = -4162
End Enum

Public Class Range
    Implements IEnumerable

    Friend Const MaxRows As Integer = 65536
    Friend Const MaxColumns As Integer = 256

    Private ReadOnly _sheet As Worksheet
    Private ReadOnly _top, _left, _bottom, _right As Integer
    ''' <summary>What Count counts: the cells, the rows (Rows) or the columns (Columns).</summary>
    Private ReadOnly _counts As Char

    Friend Sub New(ByVal sheet As Worksheet, ByVal top As Integer, ByVal left As Integer, ByVal bottom As Integer, ByVal right As Integer, Optional ByVal counts As Char = "C"c)
        _sheet = sheet
        _top = top
        _left = left
        _bottom = bottom
        _right = right
        _counts = counts
    End Sub

    Friend Sub New(ByVal sheet As Worksheet, ByVal row As Integer, ByVal column As Integer)
        Me.New(sheet, row, column, row, column)
    End Sub

    ''' <summary>The error Excel raises for a reference it can't take.</summary>
    Friend Shared Function Failure() As COMException
        Return New COMException("Exception from HRESULT: 0x800A03EC", &H800A03EC)
    End Function

    ''' <summary>One cell, counted from this block's top-left cell.</summary>
    Default Public ReadOnly Property Item(ByVal RowIndex As Integer, ByVal ColumnIndex As Integer) As Range
        Get
            Return New Range(_sheet, _top + RowIndex - 1, _left + ColumnIndex - 1)
        End Get
    End Property

    ''' <summary>The Index-th cell of the block, counting row by row from 1.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Range
        Get
            Dim width As Integer = _right - _left + 1
            Return New Range(_sheet, _top + (Index - 1) \ width, _left + (Index - 1) Mod width)
        End Get
    End Property

    Public ReadOnly Property Cells As Range
        Get
            Return New Range(_sheet, _top, _left, _bottom, _right)
        End Get
    End Property

    Public ReadOnly Property Rows As Range
        Get
            ' Unlike Excel, where Item and For Each on Rows or Columns yield whole rows or
            ' columns, this stub changes only Count: Item(i) and enumeration still give single
            ' cells row by row, so For Each over Rows of a two-column block yields its first
            ' cells, not its rows.
            Return New Range(_sheet, _top, _left, _bottom, _right, "R"c)
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return New Range(_sheet, _top, _left, _bottom, _right, "K"c)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Select Case _counts
                Case "R"c : Return _bottom - _top + 1
                Case "K"c : Return _right - _left + 1
                Case Else : Return (_bottom - _top + 1) * (_right - _left + 1)
            End Select
        End Get
    End Property

    Public ReadOnly Property Row As Integer
        Get
            Return _top
        End Get
    End Property

    Public ReadOnly Property Column As Integer
        Get
            Return _left
        End Get
    End Property

    ''' <summary>
    ''' Only the top-left cell is read, so Text, Formula and HasFormula of a multi-cell block
    ''' describe that one cell, whereas Excel gives an array from Formula of such a block.
    ''' </summary>
    Private ReadOnly Property Cell As ICell
        Get
            Return _sheet.GetCell(_top, _left)
        End Get
    End Property

    ''' <summary>The text the cell shows, results of formulas included.</summary>
    Public ReadOnly Property Text As String
        Get
            Dim c As ICell = Cell
            If c Is Nothing Then Return ""
            Return _sheet.Parent.Formatter.FormatCellValue(c, _sheet.Parent.Evaluator)
        End Get
    End Property

    ''' <summary>"=" and the formula for a formula cell, else the value as text.</summary>
    Public ReadOnly Property Formula As String
        Get
            Dim c As ICell = Cell
            If c Is Nothing Then Return ""
            Select Case c.CellType
                Case CellType.Formula : Return "=" & c.CellFormula
                Case CellType.Numeric : Return c.NumericCellValue.ToString(CultureInfo.InvariantCulture)
                Case CellType.String : Return c.StringCellValue
                Case CellType.Boolean : Return If(c.BooleanCellValue, "TRUE", "FALSE")
                Case CellType.Blank : Return ""
                Case Else : Return _sheet.Parent.Formatter.FormatCellValue(c)
            End Select
        End Get
    End Property

    Public ReadOnly Property HasFormula As Boolean
        Get
            Dim c As ICell = Cell
            Return c IsNot Nothing AndAlso c.CellType = CellType.Formula
        End Get
    End Property

    Public ReadOnly Property Interior As Interior
        Get
            Return New Interior(Cell)
        End Get
    End Property

    Public ReadOnly Property Address(Optional ByVal RowAbsolute As Boolean = True, Optional ByVal ColumnAbsolute As Boolean = True) As String
        Get
            Dim first As String = Reference(_top, _left, RowAbsolute, ColumnAbsolute)
            If _top = _bottom AndAlso _left = _right Then Return first
            Return first & ":" & Reference(_bottom, _right, RowAbsolute, ColumnAbsolute)
        End Get
    End Property

    Private Shared Function Reference(ByVal row As Integer, ByVal column As Integer, ByVal rowAbsolute As Boolean, ByVal columnAbsolute As Boolean) As String
        Return If(columnAbsolute, "$", "") & CellReference.ConvertNumToColString(column - 1) & If(rowAbsolute, "$", "") & row
    End Function

    ''' <summary>
    ''' As Ctrl+arrow: from a filled cell whose neighbour that way is filled, the last filled cell of
    ''' that run; otherwise the next filled cell that way, or the sheet's edge where there is none.
    ''' </summary>
    Public Function [End](ByVal Direction As XlDirection) As Range
        Dim dr As Integer = If(Direction = XlDirection.xlDown, 1, If(Direction = XlDirection.xlUp, -1, 0))
        Dim dc As Integer = If(Direction = XlDirection.xlToRight, 1, If(Direction = XlDirection.xlToLeft, -1, 0))
        Dim r As Integer = _top, c As Integer = _left
        If Filled(r, c) AndAlso Filled(r + dr, c + dc) Then
            While Filled(r + dr, c + dc)
                r += dr
                c += dc
            End While
        Else
            While r + dr >= 1 AndAlso r + dr <= MaxRows AndAlso c + dc >= 1 AndAlso c + dc <= MaxColumns
                r += dr
                c += dc
                If Filled(r, c) Then Exit While
            End While
        End If
        Return New Range(_sheet, r, c)
    End Function

    Private Function Filled(ByVal row As Integer, ByVal column As Integer) As Boolean
        Dim c As ICell = _sheet.GetCell(row, column)
        Return c IsNot Nothing AndAlso c.CellType <> CellType.Blank
    End Function

    ''' <summary>The block's cells, row by row.</summary>
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim list As New List(Of Range)
        For i As Integer = 1 To Count
            list.Add(Item(i))
        Next
        Return list.GetEnumerator()
    End Function
End Class

Public Class Interior
    Private ReadOnly _cell As ICell

    Friend Sub New(ByVal cell As ICell)
        _cell = cell
    End Sub

    ''' <summary>Excel's colour number: the .xls palette index less 7; -4142 where there is no fill.</summary>
    Public ReadOnly Property ColorIndex As Integer
        Get
            If _cell Is Nothing OrElse _cell.CellStyle.FillPattern = FillPattern.NoFill Then Return -4142
            Return _cell.CellStyle.FillForegroundColor - 7
        End Get
    End Property
End Class
