' Stand-in for AutoItX, which drives DVD Profiler's window on Windows and is not served here. It
' holds only the members that the program calls, and answers as AutoIt does when the window isn't
' there: a zero handle, and 0 from the activate, wait and active calls. Send sends nowhere.

Public Class AutoItX

    Public Shared Function WinGetHandle(Title As String) As IntPtr
        Return IntPtr.Zero
    End Function

    Public Shared Function WinActivate(Handle As IntPtr) As Integer
        Return 0
    End Function

    Public Shared Function WinActivate(Title As String) As Integer
        Return 0
    End Function

    Public Shared Function WinWaitActive(Title As String) As Integer
        Return 0
    End Function

    Public Shared Function WinWait(Title As String, Optional Text As String = "", Optional Timeout As Integer = 0) As Integer
        Return 0
    End Function

    Public Shared Function WinActive(Title As String) As Integer
        Return 0
    End Function

    Public Shared Sub Send(Keys As String, Optional Mode As Integer = 0)
    End Sub

    Public Shared Sub Sleep(Milliseconds As Integer)
        Threading.Thread.Sleep(Milliseconds)
    End Sub

End Class
