''' <summary>
''' On load, shows every LogEntries line in txtLog, caret at start.
''' </summary>
Public Class ResultForm
    Private Sub ResultForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        txtLog.Lines = LogEntries.ToArray
        txtLog.Select(0, 0)
    End Sub
End Class
