' Supplies the My namespace members of a WPF project unless _MyType is "Empty". Application casts
' the running WPF application to this program's Application class, while Computer, User, Log and
' Windows each return what their ThreadSafeObjectProvider hands out. MyWindows keeps one default
' instance per window type: reading a property builds the window on first use through
' Create__Instance__, and assigning Nothing drops the stored reference so the next read builds a
' new one. A per-thread table of types under construction stops a window's constructor from
' reading its own property.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF
    ''' projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension
        ''' <summary>
        ''' These providers are the only state behind Computer, User, Log and Windows; the
        ''' properties add no caching of their own, so what a caller receives is whatever the
        ''' provider's GetInstance returns.
        ''' </summary>
        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        Private ReadOnly s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private ReadOnly s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Provides access to the application object for the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Application() As Global.CommonNameScanner.Application
            Get
                ' CType throws InvalidCastException if Application.Current is some other
                ' Application subclass, and gives Nothing when Current is Nothing.
                Return CType(Global.System.Windows.Application.Current, Global.CommonNameScanner.Application)
            End Get
        End Property
        ''' <summary>
        ''' Provides access to the computer object for the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to the user object for the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Provides access to the application Log for the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' The default window instances are fields of the MyWindows object returned here, so
        ''' callers share them exactly as far as they share that object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()>
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Equals, GetHashCode and ToString pass straight through to Object, and GetType is
        ''' shadowed to report MyWindows; the EditorBrowsable attributes keep them and the backing
        ''' fields out of IntelliSense.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, starting as Nothing, so a constructor
            ''' running on one thread never blocks creation on another.
            ''' </summary>
            <Global.System.ThreadStatic()>
            Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Returns instance when it already exists; otherwise it builds a new T while its type
            ''' sits in the table. Example: if MainWindow's constructor reads My.Windows.MainWindow,
            ''' m_MainWindow is still Nothing, so the nested call finds GetType(MainWindow) as a key
            ''' and throws InvalidOperationException instead of recursing until the stack overflows.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()>
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(instance As T) As T
                If instance Is Nothing Then
                    If s_WindowBeingCreated IsNot Nothing Then
                        ' A key that is still present means a constructor of this same type is
                        ' running further up this thread's stack.
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Const errorMessage As String = "The window cannot be accessed via My.Windows from the Window constructor."
                            Throw New InvalidOperationException(errorMessage)
                        End If
                    Else
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable
                    End If
                    ' The type is recorded during construction so that a nested request for it can
                    ' be detected.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' Finally removes the key even when the constructor throws, so one failed
                    ' construction does not make every later read of that property throw.
                    Try
                        Return New T()
                    Finally
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function
            ''' <summary>
            ''' Clears only the caller's field through ByRef; the window is not closed here, so an
            ''' open window stays open after its property is set to Nothing.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()>
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub
            <Global.System.Diagnostics.DebuggerHidden()>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Sub New()
                MyBase.New()
            End Sub
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function Equals(o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' Each read stores the result back into m_MainWindow, so the first read creates the
            ''' window and later reads return the same one until the property is set to Nothing.
            ''' </summary>
            Public Property MainWindow As MainWindow
                Get
                    Me.m_MainWindow = Create__Instance__(Me.m_MainWindow)
                    Return Me.m_MainWindow
                End Get
                Set(value As MainWindow)
                    ' Assigning the window already stored, or Nothing when nothing is stored,
                    ' changes nothing; any other window throws ArgumentException, so clearing is
                    ' the only change allowed from outside.
                    If value IsNot Me.m_MainWindow Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_MainWindow)
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Public backing field; writing it directly skips the Nothing-only check of the
            ''' setter.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public m_MainWindow As MainWindow

            ''' <summary>
            ''' Same create-on-read, clear-on-Nothing behaviour as MainWindow, backed by m_winAbout.
            ''' </summary>
            Public Property winAbout As winAbout
                Get
                    Me.m_winAbout = Create__Instance__(Me.m_winAbout)
                    Return Me.m_winAbout
                End Get
                Set(value As winAbout)
                    If value IsNot Me.m_winAbout Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_winAbout)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public m_winAbout As winAbout

            ''' <summary>
            ''' Same pattern again, backed by m_winJolieSettings.
            ''' </summary>
            Public Property winJolieSettings As winJolieSettings
                Get
                    Me.m_winJolieSettings = Create__Instance__(Me.m_winJolieSettings)
                    Return Me.m_winJolieSettings
                End Get
                Set(value As winJolieSettings)
                    If value IsNot Me.m_winJolieSettings Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_winJolieSettings)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public m_winJolieSettings As winJolieSettings

            ''' <summary>
            ''' Same pattern again, backed by m_winSort.
            ''' </summary>
            Public Property winSort As winSort
                Get
                    Me.m_winSort = Create__Instance__(Me.m_winSort)
                    Return Me.m_winSort
                End Get
                Set(value As winSort)
                    If value IsNot Me.m_winSort Then
                        If value IsNot Nothing Then
                            Throw New Global.System.ArgumentException("Property can only be set to Nothing")
                        End If
                        Me.Dispose__Instance__(Me.m_winSort)
                    End If
                End Set
            End Property

            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
            Public m_winSort As winSort

        End Class

    End Module

End Namespace

#End If
