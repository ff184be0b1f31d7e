' Writes the one-line command "ExportXMLFlagged " followed by Filename to a new temporary file,
' runs it through clsJolie or clsProfiler according to clsSettings.UseHttpJolie, deletes the file,
' and activates the main window again by its title.
Imports System.IO
Imports AutoIt

Public Class clsSelected

    Private Shared m_ProfilerCommand As String
    Private Shared m_CommandFile As String

    Public Shared Sub GetSelectedExport(ByVal Filename As Object)

        Try

            m_ProfilerCommand = String.Format("ExportXMLFlagged {0}", Filename)
            m_CommandFile = Path.GetTempFileName
            clsProfiler.BringWindowToFront()
            File.WriteAllText(m_CommandFile, m_ProfilerCommand)
            If clsSettings.UseHttpJolie Then
                clsJolie.RunCommandFile(m_CommandFile)
            Else
                clsProfiler.RunCommandFile(m_CommandFile)
            End If
            File.Delete(m_CommandFile)
            AutoItX.WinActivate(My.Application.MainWindow.Title)

        Catch ex As Exception
            clsError.ShowError(ex)
        End Try

    End Sub

End Class
