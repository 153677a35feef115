''' <summary>
''' Answers the modal dialogs that the program opens while a test runs, from a WinForms timer:
''' a file dialog gets the next queued path and its Open or Save button, a message box is
''' recorded (caption and text) and closed.
''' </summary>
Friend NotInheritable Class Dialogs
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly _main As Form
    Private ReadOnly _files As Queue(Of String)
    Private ReadOnly _timer As New Timer With {.Interval = 100}

    Public Sub New(ByVal main As Form, ByVal ParamArray files() As String)
        _main = main
        _files = New Queue(Of String)(files)
        AddHandler _timer.Tick, AddressOf Answer
        _timer.Start()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim open As New List(Of Form)
        For Each f As Form In Application.OpenForms
            If f IsNot _main AndAlso f.Modal AndAlso f.Visible Then open.Add(f)
        Next
        For Each f As Form In open
            Dim accept As Button = Nothing
            For Each b As Button In Buttons(f)
                If b.Text = "&Open" OrElse b.Text = "&Save" OrElse b.Text = "Open" OrElse b.Text = "Save" Then accept = b
            Next
            If accept Is Nothing Then
                Dim text = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Messages.Add(f.Text & ": " & If(text Is Nothing, "", CStr(text.GetValue(f))))
                f.Close()
            ElseIf _files.Count > 0 Then
                f.ActiveControl.Text = _files.Dequeue()
                accept.PerformClick()
            Else
                f.Close()
            End If
        Next
    End Sub

    Private Shared Function Buttons(ByVal parent As Control) As List(Of Button)
        Dim found As New List(Of Button)
        For Each c As Control In parent.Controls
            If TypeOf c Is Button Then found.Add(CType(c, Button))
            found.AddRange(Buttons(c))
        Next
        Return found
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        _timer.Dispose()
    End Sub
End Class
