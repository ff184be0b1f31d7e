' Shows an exception in a modal winError dialog, always created on the WPF dispatcher thread;
' calls from other threads are marshalled there. The string overload wraps its message in an
' ApplicationException first.
Imports System.Threading

Public Class clsError
    Private Shared except As Exception

    Public Delegate Sub ErrorDelegate(ByVal ex As Exception)

    Friend Shared Sub ShowError(ByVal ex As Exception)
        If Thread.CurrentThread Is Application.Current.Dispatcher.Thread Then
            DisplayError(ex)
        Else
            Dim UpdateDelegate = New ErrorDelegate(AddressOf DisplayError)
            ' Dispatcher.Invoke is synchronous, so the calling thread waits until the dialog is
            ' closed.
            Application.Current.Dispatcher.Invoke(UpdateDelegate, ex)
        End If
    End Sub

    Friend Shared Sub ShowError(ByVal Message As String)
        ShowError(New ApplicationException(vbLf & Message))
    End Sub

    Private Shared Sub DisplayError(ByVal ex As Exception)
        Dim win As winError
        win = New winError(ex)
        win.ShowDialog()
    End Sub

End Class
