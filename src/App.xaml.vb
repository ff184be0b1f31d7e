Imports System.Windows

''' <summary>
''' The startup window comes from StartupUri in App.xaml.
''' </summary>
Public Class Application

    ' Application-level events, such as Startup, Exit, and DispatcherUnhandledException

    ' can be handled in this file.

    ''' <summary>
    ''' My.Application.Info: the name, version and folder of this program.
    ''' </summary>
    Public ReadOnly Property Info As New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(GetType(Application).Assembly)

End Class
