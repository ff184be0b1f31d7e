Imports System.Windows

''' <summary>
''' Shows an exception for clsError: its type as a heading with the message after it, and the
''' stack trace.
''' </summary>
Public Class winError

    Public Sub New(ex As Exception)
        InitializeComponent()
        ' A message that starts with a line feed, from ShowError(String), stands on its own line.
        Me.txtMessage.Text = $"{ex.GetType.Name}: {ex.Message}"
        Me.txtStackTrace.Text = ex.StackTrace
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
