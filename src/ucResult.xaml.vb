Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports CommonName

' <summary>
' This control contains a table which is filled with data about each profile that may contain a possible common name.
' Double-clicking on a row will select the Profile control with the corresponding book-ID.
' </summary>
Partial Public Class ucResult
    Public Event ColumnSorted(Header As String)
    Public Event NumSelected(Selected As Integer)


    Private m_ExclusionFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                      "Example Author\CommonNameScanner\Exclusions.txt")
    Private m_Exclusions As New List(Of String)
    ' An instance of the CommonName-class
    Private m_objCommonName As clsCommonNames
    Private m_Sorting As String = String.Empty
    ''' <summary>
    ''' A DispatcherTimer ticks on the UI thread, so Tick may read the column.
    ''' </summary>
    Private WithEvents m_SortTimer As New DispatcherTimer
    Private m_Table As System.Data.DataTable

    Sub New()
        InitializeComponent() ' Required for WPF designer
    End Sub

    Public WriteOnly Property objCommonName As clsCommonNames
        Set(value As clsCommonNames)
            m_objCommonName = value
        End Set
    End Property
    ' <summary>
    ' Add a new data to the table.
    ' <summary>
    ' <param name="ID">Book ID</param>
    ' <param name="CollNum">Collection number</param>
    ' <param name="Title">Caption title</param>
    ' <param name="Cred">Credit name</param>
    ' <param name="Role">Credited function</param>
    ' <param name="CommonNames">Possible common names</param>
    Public Sub AddData(ID As String, CollNum As Integer, Title As String, Cred As String, Role As String, CommonNames As String)
        Try
            ' Exclusion key. It must match the format SaveExclusions writes: ID "12", Title "T",
            ' Credit "C" and Role "R" give "12|T|C|R". CollNum and Common are not part of it.
            Dim StringToCheck As String = $"{ID}|{Title}|{Cred}|{Role}"

            ' This is an exact, case-sensitive match against the lines read at initialization.
            ' Excluded entries never enter the table.
            If Not m_Exclusions.Contains(StringToCheck) Then
                Dim Links As String = GetLinks(CommonNames)
                Dim row As DataRow = m_Table.NewRow
                row("ID") = ID
                row("CollNum") = CollNum
                row("Title") = Title
                row("Credit") = Cred
                row("Role") = Role
                row("Common") = CommonNames
                ' A "Yes" in Hidden is what the row style trigger collapses.
                row("Hidden") = "No"
                row("Excluded") = "No"
                row("Links") = Links
                m_Table.Rows.Add(row)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' Clear the content of the table.
    ' <summary>
    Public Sub Clear()
        Try
            ' Hidden rows are saved first, as on closing, so a new scan doesn't lose them.
            SaveExclusions()
            ' The columns are kept. The grid stays empty until SetItemsSource runs again.
            m_Table.Rows.Clear()
            grdResult.ItemsSource = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' If there is an exclusion file, it will be opened.
    ' <summary>
    Public Sub EditExclusions()
        Try
            If File.Exists(m_ExclusionFile) Then
                ' Opens the file with its associated application.
                Process.Start(m_ExclusionFile)
            Else
                System.Windows.Forms.MessageBox.Show("There is no exclusion file yet!")
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' Set up the data table.
    ' <summary>
    Public Sub InitializeDatatable()
        Try
            m_Table = New DataTable("CommonNames")
            Dim Col1 As New DataColumn("ID")
            ' Int32 makes CollNum sort numerically. The other columns are strings.
            Dim Col2 As New DataColumn("CollNum", Type.GetType("System.Int32"))
            Dim Col3 As New DataColumn("Title")
            Dim Col4 As New DataColumn("Credit")
            Dim Col5 As New DataColumn("Role")
            Dim Col6 As New DataColumn("Common")
            Dim Col7 As New DataColumn("Hidden")
            Dim Col8 As New DataColumn("Excluded")
            Dim Col9 As New DataColumn("Links")
            m_Table.Columns.Add(Col1)
            m_Table.Columns.Add(Col2)
            m_Table.Columns.Add(Col3)
            m_Table.Columns.Add(Col4)
            m_Table.Columns.Add(Col5)
            m_Table.Columns.Add(Col6)
            m_Table.Columns.Add(Col7)
            m_Table.Columns.Add(Col8)
            m_Table.Columns.Add(Col9)

            If File.Exists(m_ExclusionFile) Then
                ' Exclusions are read only here, so ones saved later take effect after the next
                ' InitializeDatatable. This method must run before AddData, Clear or SaveData use
                ' m_Table.
                m_Exclusions = File.ReadAllLines(m_ExclusionFile).ToList
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' Save the content of the table to a file.
    ' <summary>
    Public Sub SaveData()
        Try
            Dim saveDialog As New System.Windows.Forms.SaveFileDialog()
            saveDialog.DefaultExt = ".csv"
            saveDialog.Filter = "Csv files|*.csv"
            saveDialog.FilterIndex = 0
            saveDialog.Title = "Save the result to file"
            If saveDialog.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                Dim sb As New StringBuilder
                sb.AppendLine("ID;Coll#;Title;Credit;Credited function;Possible common names")
                ' Every table row is exported regardless of filter, sort or Hidden, and only the
                ' first six columns are written.
                For i As Integer = 0 To m_Table.Rows.Count - 1
                    Dim dr As DataRow = m_Table.Rows(i)
                    sb.Append(dr(0) & ";") ' ID
                    sb.Append(dr(1) & ";") ' Col#
                    sb.Append(dr(2) & ";") ' Title
                    sb.Append(dr(3) & ";") ' Credit
                    sb.Append(dr(4) & ";") ' Role
                    sb.AppendLine(CStr(dr(5))) ' Common
                Next
                File.WriteAllText(saveDialog.FileName, sb.ToString)
            End If
            saveDialog = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' Save the current exclusions to a file.
    ' <summary>
    Public Sub SaveExclusions()
        Try
            Dim sb As New StringBuilder
            For i As Integer = 0 To m_Table.Rows.Count - 1
                Dim dr As DataRow = m_Table.Rows(i)
                ' Rows are picked by Hidden, so rows hidden with Hide are written as well as
                ' excluded ones. A row whose Exclude was toggled off has Hidden "No" and is
                ' skipped.
                If dr("Hidden") = "Yes" Then
                    Dim ID As String = dr("ID")
                    Dim Title As String = dr("Title")
                    Dim Credit As String = dr("Credit")
                    Dim Role As String = dr("Role")
                    sb.AppendLine($"{ID}|{Title}|{Credit}|{Role}")
                End If
            Next
            If sb.Length > 0 Then
                ' Appends to any existing file. Nothing is written when no row is hidden.
                My.Computer.FileSystem.WriteAllText(m_ExclusionFile, sb.ToString, True)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' Display the content of the table in the datagrid.
    ' <summary>
    Public Sub SetItemsSource()
        Try
            If m_Table IsNot Nothing Then
                If rboAll.IsChecked Then
                    ' The count passed on includes rows collapsed by the Hidden trigger, because
                    ' they remain items of the view.
                    grdResult.ItemsSource = New DataView(m_Table, Nothing, m_Sorting, DataViewRowState.CurrentRows)
                    ' Display the amount of caption titles
                    RaiseEvent NumSelected(grdResult.Items.Count)
                ElseIf rboBY.IsChecked Then
                    ' A "(" anywhere in Common marks an entry as having a forum user. The other
                    ' filter takes the complement.
                    grdResult.ItemsSource = New DataView(m_Table, "Common LIKE '*(*'", m_Sorting, DataViewRowState.CurrentRows)
                    ' Display the amount of caption titles
                    RaiseEvent NumSelected(grdResult.Items.Count)
                Else
                    grdResult.ItemsSource = New DataView(m_Table, "Common NOT LIKE '*(*'", m_Sorting, DataViewRowState.CurrentRows)
                    ' Display the amount of caption titles
                    RaiseEvent NumSelected(grdResult.Items.Count)
                End If
                ' Adjust the layout of the datagrid
                grdResult.Columns(0).Visibility = Windows.Visibility.Hidden
                grdResult.Columns(4).Header = "Credited function"
                grdResult.Columns(5).Header = "Possible common name(s)"
                grdResult.Columns(6).Visibility = Windows.Visibility.Hidden
                grdResult.Columns(8).Visibility = Windows.Visibility.Hidden
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' When sorting is clicked, this routine will ask for new sorting criteria
    ' and then set the ItemsSource of the result datagrid
    ' <summary>
    ' <returns>
    ' The new sorting criteria which is in form of a string.
    ' <returns>
    Public Function SetSorting() As String
        Try
            Dim w As New winSort
            If w.ShowDialog Then
                m_Sorting = w.SortFields
                SetItemsSource()
            End If
            ' Returns the previous sorting when the dialog is cancelled.
            Return m_Sorting
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function


    Private Sub cmnuExclude_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmnuExclude.Click
        HideCurrentEntry(True)
    End Sub

    Private Sub cmnuHide_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmnuHide.Click
        HideCurrentEntry(False)
    End Sub

    Private Sub cmnuUnhide_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles cmnuUnhide.Click
        Try
            ' Only rows in the current filtered view are unhidden. Excluded flags are left as they
            ' are.
            For i As Integer = 0 To grdResult.Items.Count - 1
                Dim Row As System.Data.DataRowView = CType(grdResult.Items.Item(i), System.Data.DataRowView)
                Row.Row("Hidden") = "No"
            Next
            cmnuUnhide.Visibility = Windows.Visibility.Hidden
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' Get the index of a column by its name.
    ' <summary>
    ' <returns>
    ' The index of the column, or 0 if it was not found.
    ' <returns>
    Private Function GetColumnNumber(ColName As String) As Integer
        Try
            Dim lstDG As List(Of DataGridColumn) = grdResult.Columns.ToList
            For i As Integer = 0 To lstDG.Count - 1
                If lstDG(i).Header = ColName Then GetColumnNumber = i
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Function

    ' Create links to the forum user entry for each possible common name
    Private Function GetLinks(ByVal CommonNames As String) As String
        Dim lstLinks As New List(Of String)
        Dim lstUsers As New List(Of String)

        Dim arrNames() As String = CommonNames.Split(",")
        ' First loop through all entries and get the username from each entry
        For j As Integer = 0 To arrNames.Length - 1
            Dim strPossibleName As String = arrNames(j)
            ' Only parts containing ":" carry a username, taken from before the first colon.
            If strPossibleName.Contains(":") Then
                Dim UserArray() As String = strPossibleName.Split(":")
                Dim strBYuserName As String = UserArray(0).Replace(Chr(27), ",") ' Replace the escape character in case of more than one username
                ' Usernames are deduplicated before trimming, so the links are deduplicated again
                ' below.
                If Not lstUsers.Contains(strBYuserName) Then
                    lstUsers.Add(strBYuserName)
                End If
            End If
        Next

        ' Now get the actual link
        For Each user As String In lstUsers
            Dim lstMessageLinks As List(Of String) = m_objCommonName.GetLinks(user.Trim)
            For Each MsgLink As String In lstMessageLinks
                If Not lstLinks.Contains(MsgLink) Then
                    lstLinks.Add(MsgLink)
                End If
            Next
        Next

        ' Empty when no part has a username.
        Return String.Join(",", lstLinks.ToArray)
    End Function

    ' <summary>
    ' Get the ID for the selected entry in the datagrid.
    ' <summary>
    ' <returns>
    ' The ID-string, or an empty string if the selection was not valid.
    ' <returns>
    Private Function GetSelectedRowID() As String
        Dim strID As String = String.Empty
        Try
            strID = CType(CType(grdResult.SelectedItem, System.Data.DataRowView).Row.ItemArray(GetColumnNumber("ID")), String)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return strID
    End Function
    ' <summary>
    ' Send the ID for the entry row that was double-clicked.
    ' <summary>
    Private Sub grdResult_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles grdResult.MouseDoubleClick
        Try
            If grdResult.SelectedIndex >= 0 Then
                clsProfiler.SelectProfile(GetSelectedRowID())
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' A new column header was clicked. Start the timer to ensure that the SortDirection will be set.
    ' <summary>
    Private Sub grdResult_Sorting(sender As Object, e As System.Windows.Controls.DataGridSortingEventArgs) Handles grdResult.Sorting
        ' The Sorting event fires before the grid updates the column's SortDirection, so the
        ' direction is read 100 ms later in Tick. Restarting the timer on each click keeps only
        ' the latest column.
        m_SortTimer.Interval = New TimeSpan(0, 0, 0, 0, 100)
        m_SortTimer.Tag = e.Column
        m_SortTimer.Start()
    End Sub
    ' <summary>
    ' Hide the currently selected row, or if Exclude is true, mark it as an excluded entry.
    ' <summary>
    Private Sub HideCurrentEntry(Exclude As Boolean)
        Try
            If grdResult.SelectedIndex >= 0 Then
                Dim row As Object = grdResult.SelectedItem.row
                row("Hidden") = "Yes"
                ' Exclude toggles. On an already excluded row, e.g. after Unhide all, it clears
                ' both Excluded and Hidden.
                If Exclude Then
                    If row("Excluded") = "No" Then
                        row("Excluded") = "Yes"
                    Else
                        row("Excluded") = "No"
                        row("Hidden") = "No"
                    End If
                End If
                cmnuUnhide.Visibility = Windows.Visibility.Visible
                ' Moves the selection down so repeated Ctrl+H or Ctrl+X walks through the list. On
                ' the last item the selection stays.
                If grdResult.SelectedIndex < grdResult.Items.Count - 1 Then grdResult.SelectedIndex += 1
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ' <summary>
    ' Finally! The SortDirection is set and the event is sent.
    ' <summary>
    Private Sub m_SortTimer_Tick(sender As Object, e As EventArgs) Handles m_SortTimer.Tick
        ' Stopped first so each header click raises ColumnSorted only once.
        m_SortTimer.Stop()
        ' Get the column header from the sender
        Dim sender_column As DataGridColumn = CType(m_SortTimer.Tag, DataGridColumn)

        ' Stays ASC when SortDirection is still Nothing. The event text is the header and the
        ' direction, e.g. "Credited function DESC".
        Dim direction As String = "ASC"
        ' Get the SortDirection, which is set by clicking on the column header
        If sender_column.SortDirection = ListSortDirection.Ascending Then
            direction = "ASC"
        ElseIf sender_column.SortDirection = ListSortDirection.Descending Then
            direction = "DESC"
        End If
        ' Send the event
        RaiseEvent ColumnSorted($"{sender_column.Header} {direction}")
    End Sub
    ' <summary>
    ' When clicking on a radiobutton, the ItemsSource is set.
    ' <summary>
    Private Sub RadioButton_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles rboAll.Checked, rboBY.Checked, rboNoBY.Checked
        SetItemsSource()
    End Sub
    ' <summary>
    ' Hides the selected row in the datagrid.
    ' Uses GetContainerFromIndex . This method will typically return null until the ItemsControl is rendered
    ' so this code will not work during Loaded. At that time, the control is still being created, and the container for this item inside it does not exist yet.
    ' <summary>
    Private Sub SetRowVisibility(RowIndex As Integer, Visible As Boolean)
        Try
            Dim dgRow As DataGridRow = CType(grdResult.ItemContainerGenerator.ContainerFromIndex(RowIndex), DataGridRow)
            If dgRow IsNot Nothing Then
                If Visible Then
                    dgRow.Visibility = Windows.Visibility.Visible
                Else
                    ' Hidden keeps the row's space, unlike the Collapsed used by the row style.
                    dgRow.Visibility = Windows.Visibility.Hidden
                End If
                cmnuUnhide.Visibility = Windows.Visibility.Visible
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ucResult_KeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp
        Try
            ' This is checked on key release, so Ctrl must still be held when H or X is released.
            If My.Computer.Keyboard.CtrlKeyDown Then
                If e.Key = Input.Key.H Then
                    HideCurrentEntry(False)
                ElseIf e.Key = Input.Key.X Then
                    HideCurrentEntry(True)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub grdResult_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles grdResult.ContextMenuOpening
        Try
            ' Clear the context menu up to the number of items in the first submenu
            For n As Integer = ctxMenu.Items.Count - 1 To 5 Step -1
                ' Items 0 to 4 are the fixed Hide, Unhide, separator, Exclude and separator
                ' entries. Only the per-row items added below are removed.
                ctxMenu.Items.RemoveAt(n)
            Next

            Dim row As DataRowView = grdResult.SelectedItem
            Dim Title As String = CStr(row.Row.ItemArray(2))
            ' Drops the last seven characters before URL-escaping. A title shorter than that
            ' throws, and only the fixed menu items remain.
            Dim TitleForSearch As String = Uri.EscapeDataString(Title.Substring(0, Title.Length - 7))

            Dim ctxItem1 As New MenuItem With {.Header = "IMDb title lookup", .Tag = $"https://www.imdb.com/find?s=tt&q={TitleForSearch}&ref_=nv_sr_sm"}
            AddHandler ctxItem1.Click, AddressOf ctxClick
            ctxMenu.Items.Add(ctxItem1)

            ' Links is comma-joined by GetLinks. An empty value still yields one empty element
            ' from Split.
            Dim links() As String = CStr(row.Row.ItemArray(8)).Split(",")
            For Each link As String In links
                Dim ctxItem As New MenuItem With {.Header = "Forum link", .Tag = link}
                AddHandler ctxItem.Click, AddressOf ctxClick
                ctxMenu.Items.Add(ctxItem)
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub ctxClick(sender As Object, e As RoutedEventArgs)
        Try
            Dim ctxMenu As MenuItem = CType(sender, MenuItem)
            Process.Start($"""{ctxMenu.Tag}""")
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
End Class
