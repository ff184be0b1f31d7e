' Drives the target window directly with AutoIt keystrokes instead of the TCP service in clsJolie.
' A command file runs by activating the window, opening its command dialog with a key sequence,
' typing the file path and waiting until the progress window is no longer active; the list
' overload first writes its lines to a fixed temporary file. SelectProfile either hands off to
' clsJolie or activates the window on a BackgroundWorker thread and types the id from the
' completion handler.
Imports System.IO
Imports System.Windows
Imports AutoIt


Public Class clsProfiler

    Private Const WindowTitle As String = "Invelos Software DVD Profiler"
    Private Const CommandWindowTitle As String = "Run Command File..."
    ''' <summary>
    ''' AutoIt Send syntax: ! stands for Alt, braces name a key, and a number after the key name
    ''' repeats it.
    ''' </summary>
    Private Const ExportCommands As String = "!f{down 6}{enter}"

    ''' <summary>
    ''' Unlike the copy in clsJolie, this one shows a message box when no window matches and pauses
    ''' 100 ms after activating.
    ''' </summary>
    Public Shared Function BringWindowToFront() As Boolean
        Dim result As Boolean = False

        Try
            Dim hWnd As IntPtr = AutoItX.WinGetHandle(WindowTitle)
            If hWnd.ToInt64 <> 0 Then
                AutoItX.WinActivate(hWnd)
                System.Threading.Thread.Sleep(100)
                result = True
            Else
                MessageBox.Show("DVD Profiler is not running")
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns False when no window matches, and also when AutoIt throws, because the function then
    ''' reaches its end and yields the Boolean default.
    ''' </summary>
    Public Shared Function IsProfilerRunning() As Boolean

        Try
            Dim hwnd As IntPtr = AutoItX.WinGetHandle(WindowTitle)
            Return (hwnd <> IntPtr.Zero)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Function


    Public Shared Sub RunCommandFile(ByVal CommandFile As String)

        Try

            If File.Exists(CommandFile) Then

                If BringWindowToFront() Then
                    ' A zero result from WinWaitActive skips the remaining steps without any
                    ' message.
                    Dim winState = AutoItX.WinWaitActive(WindowTitle)
                    If winState <> 0 Then

                        AutoItX.Sleep(10)
                        AutoItX.Send(ExportCommands)
                        AutoItX.Sleep(10)
                        ' Waits up to 10 seconds for the command dialog. Without it the path is not
                        ' typed.
                        If AutoItX.WinWait(CommandWindowTitle,, 10) = 0 Then
                            clsError.ShowError("Could not find command window!")
                            Exit Sub
                        End If
                        AutoItX.Sleep(10)
                        AutoItX.Send(CommandFile)
                        AutoItX.Send(vbCrLf)
                        If Not AutoItX.WinWait("[Class:TfrmGeneralProgress]",, 5) = 0 Then
                            Do While AutoItX.WinActive("[Class:TfrmGeneralProgress]") = 1
                                AutoItX.Sleep(500)
                            Loop
                        Else
                            clsError.ShowError("Could not find export window!")
                        End If

                    End If
                End If

            Else

                MessageBox.Show(String.Format("Command file not found:{0}{1}", vbCrLf, CommandFile), "ProfilerQuery", MessageBoxButton.OK, MessageBoxImage.Error)

            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the lines to CommandFile.txt in the temp folder, overwriting any earlier file of that
    ''' name, runs it, and leaves it in place afterwards.
    ''' </summary>
    Public Shared Sub RunCommandFile(ByVal Data As List(Of String))

        Try

            Dim tmpFileName As String = System.IO.Path.GetTempPath & "CommandFile.txt"
            File.WriteAllLines(tmpFileName, Data.ToArray)
            RunCommandFile(tmpFileName)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    Public Shared Sub RunCustom(ByVal KeyStrokes As String)

        Try
            If BringWindowToFront() Then
                Dim winState = AutoItX.WinWaitActive(WindowTitle)
                If winState <> 0 Then
                    AutoItX.Send(KeyStrokes)
                End If
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaced on each non-service SelectProfile call; WithEvents attaches the Handles methods
    ''' below to each new worker, and the completion handler sets it back to Nothing.
    ''' </summary>
    Private Shared WithEvents m_bgw As System.ComponentModel.BackgroundWorker

    Friend Shared Sub SelectProfile(ByVal ID As String)

        Try

            If clsSettings.UseHttpJolie Then
                clsJolie.SelectProfile(ID)
            Else
                m_bgw = New System.ComponentModel.BackgroundWorker

                m_bgw.RunWorkerAsync(ID)
            End If

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on a pool thread: only activation and a 500 ms wait happen here, and the id becomes the
    ''' Result only when activation succeeds, since an early exit or a caught exception leaves
    ''' Result as Nothing.
    ''' </summary>
    Private Shared Sub m_bgw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_bgw.DoWork

        Try
            ' Without the profiler window the id is not handed on, so no keys are sent.
            If Not BringWindowToFront() Then Exit Sub
            System.Threading.Thread.Sleep(500)
            e.Result = e.Argument

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' BackgroundWorker raises this on the thread that started it when that thread has a
    ''' synchronization context, as the WPF UI thread does; a Nothing result means activation failed
    ''' or DoWork caught an error.
    ''' </summary>
    Private Shared Sub m_bgw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_bgw.RunWorkerCompleted
        Try
            Dim pid As String = e.Result
            m_bgw = Nothing
            If pid Is Nothing Then Exit Sub

            ' Sends Alt+F10 to the profiler window, then after 300 ms types the id and Enter.
            AutoItX.Send("!{F10}")
            AutoItX.Sleep(300)
            AutoItX.Send(pid & vbCrLf)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
