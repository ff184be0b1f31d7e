Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Xml.Serialization
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports CommonName
Imports System.Windows.Media
Imports ProfilerData

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Public Class MainWindow

    Private WithEvents m_Bgw As New BackgroundWorker
    Private m_Dict As Dictionary(Of String, clsProfile)
    Private m_List() As ProData.TitleID
    Private WithEvents m_objCommonName As New clsCommonNames
    Private m_objData As ProData
    Private m_TempFiles As New List(Of String)

#Region "Toolbar clicks"

    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click

        Try

            '*****************************************
            ' Open an export file to process
            '*****************************************
            Dim objFile As New Microsoft.Win32.OpenFileDialog With {
                .Filter = "Profiler exports (*.xml)|*.xml",
                .FilterIndex = 0,
                .Title = "Select exported collection"
            }

            ' LastLoadPath is empty until a file has been opened once.
            If clsSettings.LastLoadPath <> String.Empty Then objFile.InitialDirectory = clsSettings.LastLoadPath

            If objFile.ShowDialog Then

                ' Initiate the result object, only one datasource is in use at each time.
                objResult.Clear()

                ' Prevent user from clicking any buttons
                mnuMain.IsEnabled = False

                ' Prepare processing from beginning
                m_objData = New ProData
                ' Handlers are attached to each new ProData; the previous instance is replaced.
                AddHandler m_objData.ProgressChanged, AddressOf objData_ProgressChanged
                AddHandler m_objData.RunWorkerCompleted, AddressOf objData_RunWorkerCompleted

                ' Show initial status in menubar
                mnuShowProcessing.Header = "Loading the xml file"
                pbarLoad.Value = 0
                pbarLoad.Maximum = 100

                ' Load the selected xml file
                m_objData.Load(objFile.FileName, "")
                ' Stores the folder, not the file, for the next dialog's InitialDirectory.
                clsSettings.LastLoadPath = System.IO.Path.GetDirectoryName(objFile.FileName)
            End If

            objFile = Nothing

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuFlagged_Click(sender As Object, e As RoutedEventArgs) Handles mnuFlagged.Click

        Try

            '*****************************************
            ' Process the selected collection
            '*****************************************

            ' Initiate the result object, only one datasource is in use at each time.
            objResult.Clear()

            ' Prevent user from clicking any buttons
            mnuMain.IsEnabled = False

            ' Prepare processing from beginning
            m_objData = New ProData
            AddHandler m_objData.ProgressChanged, AddressOf objData_ProgressChanged
            AddHandler m_objData.RunWorkerCompleted, AddressOf objData_RunWorkerCompleted

            ' Get the exported collection
            Dim strName As String = Path.GetFileNameWithoutExtension(Path.GetRandomFileName)
            ' The .CNS_tmp extension lets DeleteOldTempfiles find the file by pattern; GetTempPath
            ' ends with a separator, so plain interpolation gives a valid path.
            Dim strFile As String = $"{Path.GetTempPath}{strName}.CNS_tmp"
            clsProfiler.BringWindowToFront()
            clsSelected.GetSelectedExport(strFile)

            ' Ingest the collection
            m_objData.Load(strFile, "")

            ' Add to temporary file list, to be deleted when app is closed
            m_TempFiles.Add(strFile)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuSave_Click(sender As Object, e As RoutedEventArgs) Handles mnuSave.Click

        '**********************************************
        ' Show the save dialog
        '**********************************************

        ' Turn off top most temporarily
        Dim blnTopMostState As Boolean = Topmost
        ' Topmost is turned off so the dialog can't be hidden behind this window, then restored to
        ' its earlier state.
        Topmost = False

        objResult.SaveData()

        ' Turn on top most
        Topmost = blnTopMostState

    End Sub

    Private Sub mnuSort_Click(sender As Object, e As RoutedEventArgs) Handles mnuSort.Click

        '*************************************************
        ' Turn off top most temporarily
        '*************************************************
        Dim blnTopMostState As Boolean = Topmost
        Topmost = False

        '*************************************************
        ' Set sorting order
        '*************************************************
        Dim SortHeader As String = objResult.SetSorting

        ' Avoid error if no sorting has been selected
        If SortHeader = String.Empty Then SortHeader = "Default"

        ' Turn on top most
        Topmost = blnTopMostState

        ' Show sorting status
        txtSorting.Text = $"Sorting: {SortHeader}"

    End Sub

    Private Sub mnuTopmost_Click(sender As Object, e As RoutedEventArgs) Handles mnuTopmost.Click

        ' Swap Topmost - no need to show a stateful MenuItem then as the mnuTopmost_Click() is executed before the Checked property is set
        Topmost = Not Topmost

    End Sub

    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click

        '**************************
        ' Close the application
        '**************************
        Close()

    End Sub

    Private Sub mnuEditExclusions_Click(sender As Object, e As RoutedEventArgs) Handles mnuEditExclusions.Click

        '*****************************************
        ' Edit the exclusion items
        '*****************************************

        ' Turn off top most temporarily
        Topmost = False
        ' Topmost isn't restored after editing, so the menu check is cleared to match.
        mnuTopmost.IsChecked = False

        objResult.EditExclusions()

    End Sub

    Private Sub mnuJolie_Click(sender As Object, e As RoutedEventArgs) Handles mnuJolie.Click

        Try

            '***************************************
            ' Set HTTP to Jolie 
            '***************************************

            ' Turn off top most temporarily
            Dim blnTopMostState As Boolean = Topmost
            Topmost = False

            Dim objJolieSettings As New winJolieSettings
            Dim blnState As Boolean? = objJolieSettings.ShowDialog
            ' A cancelled or closed dialog returns False or Nothing, and both skip the status
            ' refresh.
            If blnState Then ShowJolieStatus()

            ' Turn on top most
            Topmost = blnTopMostState

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click

        Try

            '***************************************
            ' Show the about window
            '***************************************

            ' Turn off top most temporarily
            Dim blnTopMostState As Boolean = Topmost
            Topmost = False

            Dim objAbout As New winAbout
            objAbout.ShowDialog()

            ' Turn on top most
            Topmost = blnTopMostState

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click

        Try

            '***************************************
            ' Show the help file
            '***************************************

            ' Turn off top most
            Topmost = False
            ' Topmost stays off so the help viewer can come to the front; the check is cleared to
            ' match.
            mnuTopmost.IsChecked = False

            Dim strHelpFile As String = Path.Combine(My.Application.Info.DirectoryPath, "CommonNameScanner.chm")
            If File.Exists(strHelpFile) Then
                Process.Start(strHelpFile)
            Else
                MessageBox.Show("Help file not available!")
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub
#End Region

#Region "Winjolie processing"

    Private Sub Run()

        Try

            pbarLoad.Value = 0
            ' The bar's Maximum is the last profile index, so the raw index reported by DoWork
            ' fills it; 2500 profiles give Maximum 2499.
            pbarLoad.Maximum = m_objData.ProfilerDictionary.Count - 1
            m_Bgw.WorkerReportsProgress = True
            ' RunWorkerAsync throws if the worker is still busy from an earlier scan; the Catch
            ' shows that error.
            m_Bgw.RunWorkerAsync()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub ShowJolieStatus()

        Try

            ' Show whether HTTPJolie is in use
            If clsSettings.UseHttpJolie Then
                txtJolieStatus.Text = "HTTPJolie is available"
                txtJolieStatus.Foreground = Brushes.Green
            Else
                txtJolieStatus.Text = "HTTPJolie is not available"
                txtJolieStatus.Foreground = Brushes.Red
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

#End Region

#Region "BackgroundWorker events"

    Private Sub m_Bgw_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles m_Bgw.DoWork

        For i As Integer = 0 To m_objData.ProfilerDictionary.Count - 1

            ' Progress reports the profile index, not a percentage, once every 100 profiles; with
            ' 2500 profiles it reports 0, 100, ... 2400.
            If i Mod 100 = 0 Then m_Bgw.ReportProgress(i)

            Dim objProfile As clsProfile = m_objData.ProfilerDictionary.Values(i)
            For Each objActor As clsActor In objProfile.Actors
                Dim colActors As List(Of String) = m_objCommonName.GetCommonName(objActor.FullName)
                Dim strName As String = objActor.FullName
                If objActor.BirthYear <> "0" Then strName = $"{objActor.FullName} ({objActor.BirthYear})"

                For j As Integer = 0 To colActors.Count - 1
                    If colActors(j).Contains("(????)") Then colActors(j) = colActors(j).Replace(" (????)", "").Trim
                    ' An entry with " (????)" carries no birth year, so the placeholder is dropped
                    ' to match strName, which also omits the year when BirthYear is "0".
                    Dim strActors() As String = colActors(j).Split("|"c)
                    ' Commas in the name part before "|" become Chr(27), so the ", " used to join
                    ' the suggestions below is the only comma between entries; Replace changes
                    ' every occurrence of that name part in the entry.
                    If strActors(0).Contains(",") Then
                        Dim strOriginal As String = strActors(0)
                        Dim strCorrected As String = strOriginal.Replace(",", Chr(27))
                        colActors(j) = colActors(j).Replace(strOriginal, strCorrected)
                    End If

                Next

                ' Only add actors that have a common name recognized
                If (colActors.Count > 0) Then
                    ' Don't want to mark people that are already correct
                    If colActors.Count = 1 AndAlso colActors.Item(0).Split("|"c)(0) = strName.Replace(",", Chr(27)) Then
                        ' Skip
                    Else
                        ' Add title names in a prefered form, that is reversed and short names resolved
                        Dim strActors As String = String.Join(", ", colActors)

                        ' Add results to listviewitem
                        objResult.AddData(objProfile.ID,
                                          objProfile.CollectionNumber,
                                          $"{objProfile.Title} ({objProfile.ProductionYear})",
                                          strName,
                                          $"Cast: {objActor.Role}",
                                          strActors.Replace("|", ": "))
                    End If
                End If

            Next
            For Each objCredit As clsCredit In objProfile.Credits
                Dim colCredits As List(Of String) = m_objCommonName.GetCommonName(objCredit.FullName)
                Dim strName As String = objCredit.FullName
                If objCredit.BirthYear <> "0" Then strName = $"{objCredit.FullName} ({objCredit.BirthYear})"

                ' Unlike the cast loop, credit names keep their commas when joined.
                For j As Integer = 0 To colCredits.Count - 1
                    If colCredits(j).Contains("(????)") Then colCredits(j) = colCredits(j).Replace(" (????)", "").Trim
                Next

                ' Only add crew that have a common name recognized
                If (colCredits.Count > 0) Then
                    ' Don't want to mark people that are already correct
                    If colCredits.Count = 1 AndAlso colCredits.Item(0).Split("|"c)(0) = strName Then
                        ' Skip
                    Else
                        ' Add title names in a preferred form, that is reversed and short names resolved
                        Dim strCredits As String = String.Join(", ", colCredits)

                        ' Add results to listview
                        objResult.AddData(objProfile.ID,
                                          objProfile.CollectionNumber,
                                          $"{objProfile.Title} ({objProfile.ProductionYear})",
                                          strName,
                                          $"{objCredit.CreditSubtype}",
                                          strCredits.Replace("|", ": "))
                    End If
                End If

            Next

        Next

    End Sub

    Private Sub m_Bgw_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles m_Bgw.ProgressChanged

        ' This value is a profile index, scaled by the Maximum set in Run.
        pbarLoad.Value = e.ProgressPercentage

    End Sub

    Private Sub m_Bgw_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles m_Bgw.RunWorkerCompleted

        If Not (e.Error Is Nothing) Then clsError.ShowError(e.Error)
        ' The bar is filled even when the scan ended with an error.
        pbarLoad.Value = pbarLoad.Maximum
        ' The grid is bound only once every row has been added.
        objResult.SetItemsSource()

        ' Make mainmenu active; it stays off while a file loads and its scan runs
        mnuMain.IsEnabled = True

    End Sub

#End Region

#Region "CommonName events"

    Private Sub m_objCommonName_Done() Handles m_objCommonName.Done

        ' Make mainmenu active
        mnuMain.IsEnabled = True

        ' The status is refreshed once the common names are done loading, after the startup ping
        ' may have changed the setting.
        ShowJolieStatus()

    End Sub

#End Region

#Region "ProData events"

    Private Sub objData_ProgressChanged(sender As Object, e As ProgressChangedEventArgs)

        Try

            ' Loading reports a true percentage on a 0 to 100 scale, unlike the scan.
            mnuShowProcessing.Header = $"Processing {e.ProgressPercentage}%"
            pbarLoad.Value = e.ProgressPercentage

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub objData_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

        Try

            ' Both values are taken from the finished load; the scan in Run reads m_objData
            ' directly.
            m_Dict = m_objData.ProfilerDictionary
            m_List = m_objData.TitleList

            If e.Cancelled Then
                ' Should not occur
                mnuShowProcessing.Header = "Aborted!"
            Else
                mnuShowProcessing.Header = $"{m_Dict.Count} profiles loaded."
                pbarLoad.Value = 100
            End If

            ' The scan starts only after loading completes, and runs even when loading was
            ' cancelled.
            Run()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

#End Region

#Region "ucResult events"

    Private Sub objResult_ColumnSorted(Header As String) Handles objResult.ColumnSorted

        ' Show sorting status
        txtSorting.Text = $"Sorting: {Header}"

    End Sub

    Private Sub objResult_NumSelected(Selected As Integer) Handles objResult.NumSelected

        mnuShowProcessing.Header = $"{Selected} items shown"
        ' Save is possible only while at least one row is shown.
        mnuSave.IsEnabled = (Selected > 0)

    End Sub

#End Region

#Region "MainWindow events"

    Private Sub DeleteOldTempfiles()

        Try

            ' This deletes every .CNS_tmp file in the temp folder, including ones left by earlier
            ' runs; the first file that can't be deleted ends the loop and shows the error.
            Dim files As String() = Directory.GetFiles(Path.GetTempPath, "*.CNS_tmp")
            For Each strFile As String In files
                File.Delete(strFile)
            Next

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Temp files go after the window has closed; settings and exclusions are saved earlier, in
    ''' Closing.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' Delete old temp files, created by this program
        DeleteOldTempfiles()

    End Sub

    Private Sub MainWindow_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing

        Try

            ' Store windowposition and size
            With clsSettings.WinPos
                ' WindowState is stored separately from the bounds, and the bounds are rounded to
                ' whole units by CInt.
                .State = Me.WindowState
                .Top = CInt(Top)
                .Left = CInt(Left)
                .Width = CInt(Width)
                .Height = CInt(Height)
            End With
            objResult.SaveExclusions()

            '  Store settings
            clsSettings.Save()

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub MainWindow_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

        Try

            ' Ctrl+T toggles Topmost and keeps the menu check in step with it.
            If My.Computer.Keyboard.CtrlKeyDown = True Then
                Select Case e.Key
                    Case Key.T
                        Me.Topmost = Not Me.Topmost
                        mnuTopmost.IsChecked = Me.Topmost
                End Select
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Try

            '***********************************************************************************
            ' Load common names
            '***********************************************************************************
            m_objCommonName.Load()

            ' Set common name object so that GetLinks can find the forum links
            objResult.objCommonName = m_objCommonName

            '***********************************************************************************
            ' Load the saved settings from the config file
            '***********************************************************************************
            clsSettings.Load()

            ' If user wanted httpjolie last and it now cannot be reached, set setting to false
            If clsSettings.UseHttpJolie AndAlso clsJolie.GetResult("?cmd=""Ping""") Is Nothing Then
                ' Clears the setting when the ping returns nothing, so the status bar doesn't
                ' report HTTPJolie as available.
                clsSettings.UseHttpJolie = False
            End If

            '***********************************************************************************
            ' Initiate the result window
            '***********************************************************************************
            objResult.InitializeDatatable()

            '***********************************************************************
            ' Set last position and size of the window
            '***********************************************************************
            With clsSettings.WinPos
                ' Position and size are applied only after clsSettings.Load has filled WinPos.
                Top = .Top
                Left = .Left
                Height = .Height
                Width = .Width
                WindowState = .State
            End With

            '***********************************************************************************
            ' Check if settings folder exists
            '***********************************************************************************
            Dim strSettingsPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Example Author\CommonNameScanner")
            If (Not Directory.Exists(strSettingsPath)) Then Directory.CreateDirectory(strSettingsPath)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

#End Region


End Class
