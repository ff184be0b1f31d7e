Imports System.Windows

''' <summary>
''' The product name and version, and a newer version when the update list has one.
''' </summary>
Public Class winAbout

    Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Me.txtProduct.Text = $"{My.Application.Info.ProductName} {My.Application.Info.Version}"
            Dim strNewVersion As String = clsUpdate.CheckUpdate()
            If strNewVersion <> String.Empty Then Me.txtUpdate.Text = $"Version {strNewVersion} is available."
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
