' Stand-in for Excel's Workbook and Sheets objects, over an NPOI workbook read from the .xls file.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Public Class Workbook
    Friend ReadOnly App As Application
    Friend ReadOnly Book As HSSFWorkbook
    Friend ReadOnly Formatter As New DataFormatter()
    Friend ReadOnly Evaluator As IFormulaEvaluator

    Friend Sub New(ByVal app As Application, ByVal book As HSSFWorkbook)
        Me.App = app
        Me.Book = book
        Evaluator = New HSSFFormulaEvaluator(book)
    End Sub

    Public ReadOnly Property Worksheets As Sheets
        Get
            Return New Sheets(Me)
        End Get
    End Property

    ''' <summary>Nothing is written back to the file, whatever SaveChanges says.</summary>
    Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
        If App.ActiveWorkbook Is Me Then App.ActiveWorkbook = Nothing
    End Sub
End Class

Public Class Sheets
    Implements IEnumerable

    Private ReadOnly _book As Workbook

    Friend Sub New(ByVal book As Workbook)
        _book = book
    End Sub

    ''' <summary>A sheet by its name, or by its position from 1.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As Worksheet
        Get
            Dim i As Integer = If(TypeOf Index Is String, _book.Book.GetSheetIndex(CStr(Index)), CInt(Index) - 1)
            If i < 0 OrElse i >= _book.Book.NumberOfSheets Then Throw Range.Failure()
            Return New Worksheet(_book, _book.Book.GetSheetAt(i))
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Dim list As New List(Of Worksheet)
        For i As Integer = 0 To _book.Book.NumberOfSheets - 1
            list.Add(New Worksheet(_book, _book.Book.GetSheetAt(i)))
        Next
        Return list.GetEnumerator()
    End Function
End Class
