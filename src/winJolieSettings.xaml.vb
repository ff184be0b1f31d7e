Imports System.Windows

''' <summary>
''' Edits the HTTPJolie settings in clsSettings; DialogResult is True once OK has stored them.
''' </summary>
Public Class winJolieSettings

    Private Sub winJolieSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            Me.txtIpAddress.Text = clsSettings.IpAddress
            Me.txtPort.Text = clsSettings.PortNum.ToString
            Me.chkUseLocalIP.IsChecked = clsSettings.UseLocalIP
            Me.chkUseHttpJolie.IsChecked = clsSettings.UseHttpJolie
            Me.txtIpAddress.IsEnabled = Not clsSettings.UseLocalIP
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub chkUseLocalIP_Click(sender As Object, e As RoutedEventArgs) Handles chkUseLocalIP.Click
        Try
            ' As in clsSettings.Load, the local IP replaces the address typed in.
            If Me.chkUseLocalIP.IsChecked.Value Then Me.txtIpAddress.Text = clsSettings.GetIpAddress
            Me.txtIpAddress.IsEnabled = Not Me.chkUseLocalIP.IsChecked.Value
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            Dim intPort As Integer
            If Not Integer.TryParse(Me.txtPort.Text, intPort) Then
                MessageBox.Show("The port must be a whole number.", Me.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                Exit Sub
            End If
            clsSettings.UseLocalIP = Me.chkUseLocalIP.IsChecked.Value
            ' With Use local IP ticked, the box already holds the local IP and can't be edited.
            clsSettings.IpAddress = Me.txtIpAddress.Text
            clsSettings.PortNum = intPort
            ' Kept only when the plugin answers at the new address, so the status bar tells the
            ' truth.
            clsSettings.UseHttpJolie = Me.chkUseHttpJolie.IsChecked.Value AndAlso clsJolie.Ping > New Version(0, 0)
            Me.DialogResult = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
