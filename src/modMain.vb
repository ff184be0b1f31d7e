' Holds a module-wide reference to the main window, shared across the program.
Imports Newtonsoft.Json.Linq

Partial Module modMain

    Public gMain As MainWindow

End Module
