Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The list of common names, read from CommonNames.txt in the program's folder. Each line is
''' "common name|note|links": the name with its birth year, "John Smith (1970)", or with "(????)"
''' when the year is unknown; a note, which may be empty; forum links separated by spaces, which
''' may be left out.
''' </summary>
Public Class clsCommonNames

    ''' <summary>
    ''' Raised on the thread that called Load once the list is read, also when the file is missing.
    ''' </summary>
    Public Event Done()

    Private WithEvents m_Bgw As New BackgroundWorker
    ' Name without its year, to the "common name|note" entries for it.
    Private m_Names As New Dictionary(Of String, List(Of String))
    ' Common name with " (????)" removed, to the links of its entries.
    Private m_Links As New Dictionary(Of String, List(Of String))

    ''' <summary>
    ''' Starts reading the list and returns at once.
    ''' </summary>
    Public Sub Load()
        m_Bgw.RunWorkerAsync(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CommonNames.txt"))
    End Sub

    ''' <summary>
    ''' A new list of "common name|note" for each entry of FullName, empty when it has none.
    ''' </summary>
    Public Function GetCommonName(FullName As String) As List(Of String)
        If m_Names.ContainsKey(FullName) Then Return New List(Of String)(m_Names(FullName))
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' The links of the entries named Name, where an unknown year " (????)" is left out.
    ''' </summary>
    Public Function GetLinks(Name As String) As List(Of String)
        If m_Links.ContainsKey(Name) Then Return New List(Of String)(m_Links(Name))
        Return New List(Of String)
    End Function

    Private Sub m_Bgw_DoWork(sender As Object, e As DoWorkEventArgs) Handles m_Bgw.DoWork
        Dim Names As New Dictionary(Of String, List(Of String))
        Dim Links As New Dictionary(Of String, List(Of String))
        If File.Exists(CStr(e.Argument)) Then
            For Each Line As String In File.ReadAllLines(CStr(e.Argument), Encoding.UTF8)
                Dim Parts() As String = Line.Split("|"c)
                If Parts(0).Trim = String.Empty Then Continue For
                Dim Note As String = If(Parts.Length > 1, Parts(1), String.Empty)
                AddTo(Names, Regex.Replace(Parts(0), " \((\d+|\?\?\?\?)\)$", ""), $"{Parts(0)}|{Note}")
                If Parts.Length > 2 Then
                    For Each Link As String In Parts(2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                        AddTo(Links, Parts(0).Replace(" (????)", ""), Link)
                    Next
                End If
            Next
        End If
        e.Result = {Names, Links}
    End Sub

    Private Shared Sub AddTo(Dict As Dictionary(Of String, List(Of String)), Key As String, Value As String)
        If Not Dict.ContainsKey(Key) Then Dict.Add(Key, New List(Of String))
        Dict(Key).Add(Value)
    End Sub

    Private Sub m_Bgw_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles m_Bgw.RunWorkerCompleted
        If e.Error Is Nothing Then
            m_Names = e.Result(0)
            m_Links = e.Result(1)
        End If
        RaiseEvent Done()
    End Sub

End Class
