Imports System.IO
Imports System.Threading
Imports CommonName
Imports Xunit

''' <summary>
''' Checks clsCommonNames against a list file written into the folder it reads from: each test loads
''' the list through LoadList, which blocks until Done, then looks names up.
''' </summary>
Public Class CommonNamesTests

    Private Shared ReadOnly ListFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CommonNames.txt")

    ' Loads the list as MainWindow does and waits for Done.
    Private Shared Function LoadList() As clsCommonNames
        Dim objCommonName As New clsCommonNames
        Dim Finished As New ManualResetEventSlim
        AddHandler objCommonName.Done, Sub() Finished.Set()
        objCommonName.Load()
        ' Done comes from RunWorkerCompleted; after ten seconds without it Wait returns False and
        ' the test fails instead of hanging.
        Assert.True(Finished.Wait(10000))
        Return objCommonName
    End Function

    <Fact>
    Public Sub Lookup_FindsEveryEntryOfANameAndTheirLinks()
        File.WriteAllLines(ListFile, {
            "John Smith (1970)|actor, born in Leeds|https://forum.example/a https://forum.example/b",
            "John Smith (1985)|",
            "John Smith (????)|the musician|https://forum.example/c",
            "Ann Lee (1960)"})
        Try
            Dim objCommonName As clsCommonNames = LoadList()

            Dim colNames As List(Of String) = objCommonName.GetCommonName("John Smith")
            ' The year or "(????)" is cut from each common name to form the key, so all three
            ' lines land under "John Smith" in file order.
            Assert.Equal({"John Smith (1970)|actor, born in Leeds", "John Smith (1985)|", "John Smith (????)|the musician"}, colNames)
            ' The caller edits the items of the list it gets.
            colNames(0) = "changed"
            Assert.Equal("John Smith (1970)|actor, born in Leeds", objCommonName.GetCommonName("John Smith")(0))
            ' A line with no bar gets an empty note, stored as "Ann Lee (1960)|".
            Assert.Equal({"Ann Lee (1960)|"}, objCommonName.GetCommonName("Ann Lee"))
            Assert.Empty(objCommonName.GetCommonName("John Smithson"))

            Assert.Equal({"https://forum.example/a", "https://forum.example/b"}, objCommonName.GetLinks("John Smith (1970)"))
            ' Link keys drop only " (????)", so a known year stays part of the key and "John
            ' Smith" finds only the unknown-year entry.
            Assert.Equal({"https://forum.example/c"}, objCommonName.GetLinks("John Smith"))
            Assert.Empty(objCommonName.GetLinks("John Smith (1985)"))
        Finally
            File.Delete(ListFile)
        End Try
    End Sub

    <Fact>
    Public Sub Load_MissingListIsEmptyAndStillDone()
        File.Delete(ListFile)
        Dim objCommonName As clsCommonNames = LoadList()
        Assert.Empty(objCommonName.GetCommonName("John Smith"))
        Assert.Empty(objCommonName.GetLinks("John Smith"))
    End Sub

End Class
