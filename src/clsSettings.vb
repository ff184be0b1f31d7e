' Keeps the program's connection settings and main-window placement in shared fields, and stores
' them under a per-product key in the current user's registry. Load fills the fields from stored
' values or defaults, and Save writes them back. Load must therefore run before the fields are
' read, and Save after they change. GetIpAddress supplies the local IPv4 address that Load prefers
' or falls back to.
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.Windows
Imports CommonName

Public Class clsSettings


    Public Shared LastLoadPath As String = String.Empty

    ''' <summary>
    ''' Opened or created when the class is first used, so Load and Save find the key even on a
    ''' first run; the subkey is named after the product name.
    ''' </summary>
    Private Shared RegKey As RegistryKey = Registry.CurrentUser.CreateSubKey(String.Format("Software\Example Vendor\{0}", My.Application.Info.ProductName))

    Public Shared IpAddress As String
    Public Shared PortNum As Integer
    Public Shared UseHttpJolie As Boolean
    Public Shared UseLocalIP As Boolean

    Private Const cIpAddress As String = "IpAddress"
    Private Const cPortNum As String = "PortNum"
    Private Const cUseHttpJolie As String = "UseHttpJolie"
    Private Const cUseLocalIP As String = "useLocalIP"
    Private Const cState As String = "State"
    Private Const cTop As String = "Top"
    Private Const cLeft As String = "Left"
    Private Const cHeight As String = "Height"
    Private Const cWidth As String = "Width"

    Public Shared WinPos As WindowPos

    Public Shared Sub Load()
        Try
            ' Save stores the flags as the strings "True" or "False", and CBool turns them back
            ' into Booleans; the defaults are the same strings, so a fresh install enables both.
            UseLocalIP = CBool(RegKey.GetValue(cUseLocalIP, "True"))
            UseHttpJolie = CBool(RegKey.GetValue(cUseHttpJolie, "True"))
            ' Save writes the port as a DWord, while the default here is a string; CInt accepts
            ' either, giving 41415 when nothing is stored.
            PortNum = CInt(RegKey.GetValue(cPortNum, "41415"))
            ' With UseLocalIP set, any stored address is ignored and the current interface address
            ' is used instead; without a route the stored address is kept. The interface address
            ' is the default only when no address is stored.
            If UseLocalIP Then
                Try
                    IpAddress = GetIpAddress()
                Catch ex As SocketException
                    IpAddress = RegKey.GetValue(cIpAddress, String.Empty).ToString()
                End Try
            Else
                ' The If operator calls GetIpAddress only when no address is stored. A
                ' SocketException from it is not caught here, so the outer handler reports it and
                ' the window-position reads below are skipped.
                IpAddress = If(RegKey.GetValue(cIpAddress), GetIpAddress()).ToString()
            End If
            With WinPos
                ' The state is stored as its integer value by Save and cast back here; with no
                ' stored value the window opens maximized.
                .State = CType(CInt(RegKey.GetValue(cState, WindowState.Maximized)), WindowState)
                .Top = CInt(RegKey.GetValue(cTop, 0))
                .Left = CInt(RegKey.GetValue(cLeft, 0))
                .Height = CInt(RegKey.GetValue(cHeight, 500))
                .Width = CInt(RegKey.GetValue(cWidth, 500))
                ' Holding Shift while settings load discards the stored placement and uses the
                ' same defaults as a first run.
                If My.Computer.Keyboard.ShiftKeyDown Then
                    .State = WindowState.Maximized
                    .Top = 0
                    .Left = 0
                    .Height = 500
                    .Width = 500
                End If
            End With
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Public Shared Sub Save()
        Try
            RegKey.SetValue(cUseLocalIP, UseLocalIP.ToString(), RegistryValueKind.String)
            RegKey.SetValue(cUseHttpJolie, UseHttpJolie.ToString(), RegistryValueKind.String)
            RegKey.SetValue(cPortNum, PortNum, RegistryValueKind.DWord)
            RegKey.SetValue(cIpAddress, IpAddress, RegistryValueKind.String)
            ' The enum is converted to Integer so it round-trips through the CInt cast in Load.
            RegKey.SetValue(cState, CInt(WinPos.State), RegistryValueKind.DWord)
            ' Without an explicit kind, SetValue stores these Integer values as DWords.
            RegKey.SetValue(cTop, WinPos.Top)
            RegKey.SetValue(cLeft, WinPos.Left)
            RegKey.SetValue(cHeight, WinPos.Height)
            RegKey.SetValue(cWidth, WinPos.Width)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub


    Public Shared Function GetIpAddress() As String
        Dim result As String

        Using udpSocket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.IP)
            ' Connecting a UDP socket sends no packet; it only makes the system choose the route
            ' and local interface toward that address, and LocalEndPoint then reports that
            ' interface's IPv4 address. Without a route, Connect throws a SocketException, which
            ' Load handles.
            udpSocket.Connect("8.8.8.8", 65530)
            Dim Endpoint As System.Net.IPEndPoint = CType(udpSocket.LocalEndPoint, System.Net.IPEndPoint)
            result = Endpoint.Address.ToString()
        End Using

        Return result
    End Function 'GetIpAddress

    ''' <summary>
    ''' Value type held in the WinPos field; Load fills it through With on the field itself, so the
    ''' changes land on the shared value.
    ''' </summary>
    Public Structure WindowPos
        Public Top As Integer
        Public Left As Integer
        Public Height As Integer
        Public Width As Integer
        Public State As WindowState
    End Structure

End Class
