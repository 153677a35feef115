' Stand-in for Excel's Application object (Excel can't be had here): created by
' CreateObject("Excel.Application") through its ProgId; it opens workbooks with NPOI.
Imports System.Runtime.InteropServices

<ProgId("Excel.Application")>
Public Class Application
    Friend ActiveWorkbook As Workbook

    Public Property Visible As Boolean
    Public Property ScreenUpdating As Boolean = True
    Public Property DisplayAlerts As Boolean = True
    Public ReadOnly Property Workbooks As New Workbooks(Me)

    ''' <summary>The sheets of the open workbook.</summary>
    Public ReadOnly Property Worksheets As Sheets
        Get
            Return ActiveWorkbook.Worksheets
        End Get
    End Property

    Public Sub Quit()
        ActiveWorkbook = Nothing
    End Sub
End Class

Public Class Workbooks
    Private ReadOnly _app As Application

    Friend Sub New(ByVal app As Application)
        _app = app
    End Sub

    Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing) As Workbook
        Using fs As New System.IO.FileStream(Filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            _app.ActiveWorkbook = New Workbook(_app, New NPOI.HSSF.UserModel.HSSFWorkbook(fs))
        End Using
        Return _app.ActiveWorkbook
    End Function
End Class
