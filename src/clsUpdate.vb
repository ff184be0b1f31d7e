' Checks whether a newer release of a program is listed in a plain-text version file served over
' HTTP. Each CheckUpdate overload reduces its input to a program name and a major.minor.build
' string, then calls the two-argument form. That form downloads the list into the shared
' dictionary through BuildDictionary and compares versions numerically with NewExists. The result
' is the listed version string when it is newer, and an empty string otherwise, including no
' network, a failed download or an unknown name.
Imports System.Reflection
Imports System.Net.NetworkInformation
Imports System.Net
Imports System.IO

Public Class clsUpdate


    ''' <summary>
    ''' Rebuilt from scratch on every check, and read by NewExists only for a name CheckUpdate has
    ''' already found in it.
    ''' </summary>
    Private Shared dict As Dictionary(Of String, String)
    Private Const VersionFile As String = "http://updates.example/Versions.txt"

    Public Shared Function CheckUpdate(ProgName As String, CurrentVersion As String) As String
        Try
            If Not NetworkInterface.GetIsNetworkAvailable() Then Return String.Empty
            If Not BuildDictionary() Then Return String.Empty
            If Not dict.ContainsKey(ProgName) Then Return String.Empty
            ' The string test only skips identical text, and differing text is still compared part
            ' by part. Current 1.4.2 with listed 1.4.10 returns "1.4.10", while listed 1.04.2 is
            ' numerically equal to 1.4.2 and gives an empty result.
            If dict(ProgName) = CurrentVersion Then Return String.Empty
            Dim result As String = dict(ProgName)
            If Not NewExists(ProgName, CurrentVersion) Then Return String.Empty
            Return result
        Catch ex As Exception
            clsError.ShowError(ex)
            Return String.Empty
        End Try
    End Function

    Public Shared Function CheckUpdate(assembly As [Assembly]) As String
        Dim AssemblyName, ProgVersion As String
        Dim SplitName() As String = assembly.FullName.Split(","c)
        AssemblyName = SplitName(0)
        Dim SplitVersion() As String = SplitName(1).Split("="c)(1).Split("."c)
        ProgVersion = String.Join(".", New String() {SplitVersion(0), SplitVersion(1), SplitVersion(2)})
        Return CheckUpdate(AssemblyName, ProgVersion)
    End Function

    Public Shared Function CheckUpdate() As String
        Dim CurrentVersion As Version = My.Application.Info.Version
        Dim ProgVersion As String
        With CurrentVersion
            ' Builds the same three-part form, dropping the revision, so it compares with the
            ' listed three-part versions.
            ProgVersion = $"{ .Major}.{ .Minor}.{ .Build}"
        End With
        Return CheckUpdate(My.Application.Info.ProductName, ProgVersion)
    End Function

    Private Shared Function BuildDictionary() As Boolean
        Dim result As Boolean = False
        Try
            dict = New Dictionary(Of String, String)
            Dim client As New WebClient()
            Dim stream As Stream
            Dim reader As StreamReader
            Try
                ' The single-string Add form takes "name: value" and sets the User-Agent header
                ' for the request.
                client.Headers.Add("User-Agent: Other")
                stream = client.OpenRead(VersionFile)
            Catch ex As Exception
                ' A failed download returns False without reporting, so an unreachable server
                ' gives a silent empty result.
                Return False
            End Try
            reader = New StreamReader(stream)
            ' Closing the reader closes the response stream and its connection, also on an error.
            Using reader
                Dim VerPair() As String
                Do While reader.Peek >= 0
                    ' Split with no arguments breaks on whitespace; only lines with exactly two
                    ' tokens, name then version, are kept, and other lines are skipped.
                    VerPair = reader.ReadLine.Split
                    If VerPair.Count = 2 Then
                        ' A name listed twice makes Add throw; the outer handler reports it and
                        ' the method returns whatever result already held, True if an earlier line
                        ' was added.
                        dict.Add(VerPair(0), VerPair(1))
                        result = True
                    End If
                Loop
            End Using
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Compares the running version with the listed one, part by part. For example,
    ''' 1.4.2 against listed 1.5.0 gives True at the second part, and equal versions give False. A
    ''' non-numeric part, or fewer than three parts, ends in False.
    ''' </summary>
    Private Shared Function NewExists(ProgName As String, CurrentVersion As String) As Boolean
        Try
            Dim CurrentProgVersion() As String = CurrentVersion.Split("."c)
            Dim ServerVersion() As String = dict(ProgName).Split("."c)
            ' Earlier parts decide first; a later part is reached only when all earlier ones are
            ' equal, and any fourth part is ignored.
            If CInt(CurrentProgVersion(0)) > CInt(ServerVersion(0)) Then Return False
            If CInt(CurrentProgVersion(0)) < CInt(ServerVersion(0)) Then Return True
            If CInt(CurrentProgVersion(1)) > CInt(ServerVersion(1)) Then Return False
            If CInt(CurrentProgVersion(1)) < CInt(ServerVersion(1)) Then Return True
            If CInt(CurrentProgVersion(2)) > CInt(ServerVersion(2)) Then Return False
            If CInt(CurrentProgVersion(2)) < CInt(ServerVersion(2)) Then Return True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        ' Reached when all three parts are equal, or after a reported exception.
        Return False
    End Function


End Class
