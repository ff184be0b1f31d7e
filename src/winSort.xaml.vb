' Builds a comma-separated sort expression from a fixed set of fields, each ascending or
' descending, and exposes it as SortFields. Each add button passes its field and the state of its
' ascending radio button to AddToSort, then disables itself, so each field is added at most once.
' Clear empties the text, re-enables every add button and disables itself until the next add. OK
' and Cancel only set DialogResult.
Imports System.Windows
Imports System.Windows.Controls

Public Class winSort

    Public ReadOnly Property SortFields As String
        Get
            Return Me.txtSort.Text
        End Get
    End Property

    ''' <summary>
    ''' Builds "Field ASC" or "Field DESC" and appends it after a comma, except into an empty box.
    ''' For example, with "Title ASC" present, adding Common descending gives "Title ASC, Common
    ''' DESC".
    ''' </summary>
    Private Sub AddToSort(SortField As String, ASC As Boolean)
        Try
            Dim strField As String
            If ASC Then
                strField = String.Format("{0} ASC", SortField)
            Else
                strField = String.Format("{0} DESC", SortField)
            End If
            If Me.txtSort.Text = String.Empty Then
                Me.txtSort.Text = strField
            Else
                Me.txtSort.Text &= String.Format(", {0}", strField)
            End If
            Me.btnClear.IsEnabled = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnAddColnum_Click(sender As Object, e As RoutedEventArgs) Handles btnAddColnum.Click
        ' ASC is chosen only when the ascending radio button is checked; otherwise DESC is used.
        Me.AddToSort("CollNum", Me.rbCollASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddCommon_Click(sender As Object, e As RoutedEventArgs) Handles btnAddCommon.Click
        Me.AddToSort("Common", Me.rbCommonASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddCredit_Click(sender As Object, e As RoutedEventArgs) Handles btnAddCredit.Click
        Me.AddToSort("Credit", Me.rbCreditASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddFunction_Click(sender As Object, e As RoutedEventArgs) Handles btnAddFunction.Click
        ' This button adds the field named Role.
        Me.AddToSort("Role", Me.rbFunctionASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnAddTitle_Click(sender As Object, e As RoutedEventArgs) Handles btnAddTitle.Click
        Me.AddToSort("Title", Me.rbTitleASC.IsChecked.Value)
        CType(sender, Button).IsEnabled = False
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Setting DialogResult closes a window shown with ShowDialog.
        Me.DialogResult = False
    End Sub

    Private Sub btnClear_Click(sender As Object, e As RoutedEventArgs) Handles btnClear.Click
        Try
            Me.txtSort.Text = String.Empty
            Me.btnAddColnum.IsEnabled = True
            Me.btnAddCommon.IsEnabled = True
            Me.btnAddCredit.IsEnabled = True
            Me.btnAddFunction.IsEnabled = True
            Me.btnAddTitle.IsEnabled = True
            ' With the text empty, Clear stays disabled until AddToSort enables it again.
            Me.btnClear.IsEnabled = False
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Me.DialogResult = True
    End Sub

End Class
