' Sends single-line commands over TCP to the service at clsSettings.IpAddress and
' clsSettings.PortNum and reads its JSON replies into TCPResult objects with Json.NET. GetResponse
' does the socket work and returns the raw reply, an empty string when no connection can be made,
' or cErrTimeout; the public methods turn that into a version, profile XML or a warning and report
' exceptions through clsError. The shared client is closed after every request, so each call
' connects anew.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports AutoIt
Imports Newtonsoft.Json
Imports System.Xml.Linq

Public Class clsJolie

    ''' <summary>
    ''' Reply sentinel; callers compare GetResponse output with it to tell a timeout from JSON
    ''' before deserializing.
    ''' </summary>
    Public Const cErrTimeout As String = "ERR: Timeout"
    Private Const WindowTitle As String = "Invelos Software DVD Profiler"
    Private Shared m_TcpClient As TcpClient

#Region "Request"

    ''' <summary>
    ''' With pid 123 the command sent is
    ''' ?cmd="xml"&amp;pid="123"&amp;ol="true"&amp;pers="true"&amp;raw="true".
    ''' </summary>
    Private Shared Function GetProfile(ByVal pid As String) As String
        Return GetResponse(String.Format("?cmd=""xml""&pid=""{0}""&ol=""true""&pers=""true""&raw=""true""", pid))
    End Function

    Private Shared Function GetResponse(ByVal Command As String) As String
        Dim result As String = ""
        Try

            ' If even the first connection fails, an empty string is returned without an error
            ' dialog; Json.NET turns an empty string into Nothing, the case Ping and
            ' RunCommandFile test for.
            If m_TcpClient Is Nothing Then
                Try
                    m_TcpClient = New TcpClient(clsSettings.IpAddress, clsSettings.PortNum)
                    m_TcpClient.ReceiveTimeout = 100000
                Catch ex As Exception
                    If Not m_TcpClient Is Nothing Then m_TcpClient.Close()
                    Return result
                End Try
            End If

            ' The client closed at the end of the previous call reports Connected as False, so
            ' this branch is what reconnects; a failure here is caught by the outer Catch and
            ' shown.
            If Not m_TcpClient.Connected Then
                m_TcpClient.Close()
                m_TcpClient = New TcpClient(clsSettings.IpAddress, clsSettings.PortNum)
                m_TcpClient.ReceiveTimeout = 100000
            End If

            Try

                Dim sw As StreamWriter
                sw = New StreamWriter(m_TcpClient.GetStream)

                Dim reader As StreamReader
                reader = New StreamReader(m_TcpClient.GetStream)
                reader.DiscardBufferedData()

                sw.AutoFlush = True
                sw.WriteLine(Command)

                Try
                    ' Polls Peek up to 10 times 100 ms apart, about one second in all, before
                    ' falling back to a blocking ReadLine; a Peek that throws counts as no data
                    ' yet.
                    Dim i As Integer = 0
                    While i < 10
                        Try
                            If reader.Peek >= 0 Then
                                Exit While
                            End If
                        Catch ex As Exception
                        End Try
                        System.Threading.Thread.Sleep(100)
                        i += 1
                    End While
                    If reader.Peek >= 0 Then
                        Dim sb As New StringBuilder
                        While reader.Peek >= 0
                            sb.Append(ChrW(reader.Read))
                        End While
                        result = sb.ToString
                        Try
                            result &= reader.ReadLine & vbCrLf
                        Catch
                        End Try
                    Else
                        ' A reply that has not begun within the polling time is read with a
                        ' blocking ReadLine, bounded by the 100000 ms ReceiveTimeout; a receive
                        ' timeout throws and the Catch below maps it to cErrTimeout.
                        result = reader.ReadLine
                        If String.IsNullOrEmpty(result) And i >= 1000 Then
                            result = cErrTimeout
                        End If
                    End If

                    sw.Close()
                    reader.Close()
                Catch
                    result = cErrTimeout
                End Try

            Catch ex As Exception
                clsError.ShowError(ex)
            End Try

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        If Not m_TcpClient Is Nothing Then m_TcpClient.Close()
        Return result
    End Function

    Private Shared Function BringWindowToFront() As Boolean
        Dim result As Boolean = False

        Try
            Dim hWnd As IntPtr = AutoItX.WinGetHandle(WindowTitle)
            If hWnd.ToInt64 <> 0 Then
                AutoItX.WinActivate(hWnd)
                result = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns version 0.0 unless the reply has code 200; a Version string that cannot be parsed
    ''' throws, is shown, and also leaves 0.0.
    ''' </summary>
    Public Shared Function Ping() As Version
        Dim result As New Version(0, 0)
        Try
            Dim tcp As TCPResult
            tcp = GetResult("?cmd=""ping""")
            If tcp IsNot Nothing Then
                If tcp.HTTPResult = "200" Then
                    result = New Version(tcp.Version)
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the XML parsed from RawData on code 200, and Nothing on 404, on timeout (after a
    ''' plain message box) or on any caught error. For any other code the thrown exception carries
    ''' newErrMesg, so after its dialog is closed the process ends with exit code 0.
    ''' </summary>
    Public Shared Function GetFromHttpJolie(ByVal pid As String) As XElement
        Dim result As XElement = Nothing
        Dim newErrMesg As String = String.Empty
        Try
            Dim responseResult = GetProfile(pid)
            If responseResult = cErrTimeout Then
                MessageBox.Show("Timeout", My.Application.Info.ProductName)
            Else
                Dim tcp As TCPResult
                tcp = JsonConvert.DeserializeObject(Of TCPResult)(responseResult)
                Select Case tcp.HTTPResult
                    Case "200"
                        result = XElement.Parse(tcp.RawData)
                    Case "404"
                    Case Else
                        newErrMesg = String.Format("Unexpected response: {0} - {1}", tcp.HTTPResult, tcp.Description)
                        Throw New Exception(newErrMesg)
                End Select
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
            If ex.Message = newErrMesg Then
                Environment.Exit(0)
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Timeouts and exceptions both become a TCPResult with HTTPResult "0", so callers can branch
    ''' on the code without their own Catch.
    ''' </summary>
    Public Shared Function GetResult(ByVal Command As String) As TCPResult
        Try
            Dim response = GetResponse(Command)
            If response <> cErrTimeout Then
                Return JsonConvert.DeserializeObject(Of TCPResult)(response)
            Else
                Dim d As New TCPResult()
                d.Description = cErrTimeout
                d.HTTPResult = "0"
                Return d
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
            Dim d As New TCPResult()
            d.Description = ex.Message
            d.HTTPResult = "0"
            Return d
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Activates the window only when Description is exactly "OK"; a timeout reply is not JSON, so
    ''' deserializing it throws and goes to the error dialog.
    ''' </summary>
    Public Shared Sub SelectProfile(ByVal ID As String)
        Try
            Dim result As TCPResult
            result = JsonConvert.DeserializeObject(Of TCPResult)(GetResponse(String.Format("?cmd=""select""&pid=""{0}""", ID)))
            If result.Description = "OK" Then
                BringWindowToFront()
            Else
                MessageBox.Show(result.Description, "OverviewCheck", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Sub EditProfile(ByVal ID As String)
        Try
            BringWindowToFront()
            Dim response = GetResponse("?cmd=""trigger""&form=""main""&menu=""mainform""&menupath=""dvd""&menuitem=""edit""")
            Dim result As TCPResult
            If response <> cErrTimeout Then
                result = JsonConvert.DeserializeObject(Of TCPResult)(response)
            Else
                result = New TCPResult()
                result.Description = "Timeout"
                result.HTTPResult = "0"
            End If
            Select Case result.HTTPResult
                Case "200"
                    Exit Sub
                Case Else
                    MessageBox.Show(result.Description, "OverviewCheck", MessageBoxButton.OK, MessageBoxImage.Warning)
            End Select
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Sub RunCommandFile(ByVal CommandFile As String)
        ' A failed trigger, or no reply at all, is reported, and the path is then not typed.
        Dim tcp = GetResult("?cmd=""trigger""&form=""main""&menu=""mainform""&menupath=""File""&menuitem=""Run Command File...""")
        If tcp Is Nothing Then
            clsError.ShowError("HTTPJolie did not answer!")
            Exit Sub
        ElseIf tcp.HTTPResult <> "200" Then
            clsError.ShowError(tcp.Description)
            Exit Sub
        End If

        ' Types the path and Enter into whichever window has focus; flag 0 makes AutoIt read
        ' characters such as ! + ^ # and braces in the path as key syntax.
        AutoItX.Send(CommandFile, 0)
        AutoItX.Send(vbCrLf, 0)
        ' WinWait returns 0 when no progress window of that class appears within 5 seconds;
        ' otherwise the loop polls every 500 ms until it is no longer active, blocking the caller
        ' meanwhile.
        If Not AutoItX.WinWait("[Class:TfrmGeneralProgress]",, 5) = 0 Then
            Do While AutoItX.WinActive("[Class:TfrmGeneralProgress]") = 1
                AutoItX.Sleep(500)
            Loop
        Else
            clsError.ShowError("Could not find export window!")
        End If

    End Sub

End Class

''' <summary>
''' Json.NET fills these public fields by name; any field missing from the reply keeps its
''' empty-string default.
''' </summary>
Public Class TCPResult
    Public RequestUrl As String = ""
    Public HTTPResult As String = ""
    Public Description As String = ""
    Public Elevated As String = ""
    Public Version As String = ""
    Public RawData As String = ""
End Class
