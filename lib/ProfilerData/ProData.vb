Imports System.ComponentModel
Imports System.IO
Imports System.Xml

''' <summary>
''' Reads a DVD Profiler collection export in the background. Progress is a percentage of the
''' file read; RunWorkerCompleted fires when every profile is in ProfilerDictionary.
''' </summary>
Public Class ProData
    Inherits BackgroundWorker

    Public Structure TitleID
        Public ID As String
        Public Title As String
    End Structure

    ''' <summary>
    ''' Keyed by profile ID, in file order; empty when the file can't be read.
    ''' </summary>
    Public ReadOnly Property ProfilerDictionary As New Dictionary(Of String, clsProfile)

    Public ReadOnly Property TitleList As TitleID()
        Get
            Return ProfilerDictionary.Values.Select(Function(p) New TitleID With {.ID = p.ID, .Title = p.Title}).ToArray
        End Get
    End Property

    Public Sub New()
        WorkerReportsProgress = True
    End Sub

    ''' <summary>
    ''' Starts reading FileName and returns at once. Every profile is loaded; Reserved is kept for
    ''' the callers' form and changes nothing.
    ''' </summary>
    Public Sub Load(FileName As String, Reserved As String)
        ProfilerDictionary.Clear()
        RunWorkerAsync(FileName)
    End Sub

    Protected Overrides Sub OnDoWork(e As DoWorkEventArgs)
        Dim intLast As Integer = -1
        Using fs As New FileStream(CStr(e.Argument), FileMode.Open, FileAccess.Read), reader As XmlReader = XmlReader.Create(fs)
            reader.MoveToContent()
            Do Until reader.EOF
                ' Only the DVD elements directly under Collection are profiles.
                If reader.NodeType = XmlNodeType.Element AndAlso reader.Depth = 1 AndAlso reader.Name = "DVD" Then
                    Dim objProfile As New clsProfile(CType(XNode.ReadFrom(reader), XElement))
                    ProfilerDictionary(objProfile.ID) = objProfile
                    Dim intPercent As Integer = CInt(fs.Position * 100 \ fs.Length)
                    If intPercent <> intLast Then ReportProgress(intPercent)
                    intLast = intPercent
                Else
                    reader.Read()
                End If
            Loop
        End Using
        If intLast <> 100 Then ReportProgress(100)
    End Sub

End Class
