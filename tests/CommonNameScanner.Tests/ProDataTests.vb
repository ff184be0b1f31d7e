Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports ProfilerData
Imports Xunit

''' <summary>
''' Checks ProData on small export files: LoadExport starts the background read with posted events
''' run inline, waits for RunWorkerCompleted, and hands back the data with every progress value
''' reported.
''' </summary>
Public Class ProDataTests

    ' Runs each posted event at once on the worker's thread, so they come in the order raised.
    Private Class InlineContext
        Inherits SynchronizationContext
        ''' <summary>
        ''' Without this context the events would be queued to the thread pool, where additions to
        ''' Progress could overlap or arrive out of order.
        ''' </summary>
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            d(state)
        End Sub
    End Class

    ' Loads FileName as MainWindow does and returns the data with the progress values reported.
    Private Shared Function LoadExport(FileName As String, Progress As List(Of Integer)) As ProData
        Dim objData As New ProData
        Dim Finished As New ManualResetEventSlim
        AddHandler objData.ProgressChanged, Sub(s As Object, e As ProgressChangedEventArgs) Progress.Add(e.ProgressPercentage)
        AddHandler objData.RunWorkerCompleted, Sub(s As Object, e As RunWorkerCompletedEventArgs) Finished.Set()
        Dim objContext As SynchronizationContext = SynchronizationContext.Current
        ' Set only around Load, since RunWorkerAsync takes the current context when it starts, and
        ' restored so later code on this thread is unaffected.
        SynchronizationContext.SetSynchronizationContext(New InlineContext)
        Try
            objData.Load(FileName, "")
        Finally
            SynchronizationContext.SetSynchronizationContext(objContext)
        End Try
        Assert.True(Finished.Wait(10000))
        Return objData
    End Function

    <Fact>
    Public Sub Load_ReadsProfilesCastAndCrewInFileOrder()
        Dim strFile As String = Path.GetTempFileName
        File.WriteAllText(strFile,
            "<?xml version=""1.0"" encoding=""utf-8""?><Collection>" &
            "<DVD><ID>111.4</ID><CollectionNumber>7</CollectionNumber><Title>Alpha</Title><ProductionYear>1999</ProductionYear>" &
            "<Actors><Divider Caption=""Main"" Type=""Episode""/><Actor FirstName=""John"" MiddleName="""" LastName=""Smith"" BirthYear=""1970"" Role=""Bob""/>" &
            "<Actor FirstName=""Ann"" MiddleName=""B."" LastName=""Lee"" BirthYear=""0"" Role=""""/></Actors>" &
            "<Credits><Credit FirstName="""" MiddleName="""" LastName=""Prince"" BirthYear=""0"" CreditType=""Music"" CreditSubtype=""Composer""/></Credits></DVD>" &
            "<DVD><ID>222</ID><CollectionNumber></CollectionNumber><Title>Beta</Title><ProductionYear>2001</ProductionYear><Actors/><Credits/></DVD>" &
            "</Collection>")
        Dim Progress As New List(Of Integer)
        Dim objData As ProData = LoadExport(strFile, Progress)
        File.Delete(strFile)

        ' Keys keep insertion order here, and the ID "111.4" stays text.
        Assert.Equal({"111.4", "222"}, objData.ProfilerDictionary.Keys)
        Dim objFirst As clsProfile = objData.ProfilerDictionary("111.4")
        Assert.Equal(7, objFirst.CollectionNumber)
        Assert.Equal("1999", objFirst.ProductionYear)
        ' The empty MiddleName is skipped, giving "John Smith"; an empty Role stays empty, and the
        ' Divider in Actors is not read as an actor.
        Assert.Equal({"John Smith|1970|Bob", "Ann B. Lee|0|"}, objFirst.Actors.Select(Function(a) $"{a.FullName}|{a.BirthYear}|{a.Role}"))
        Assert.Equal("Prince|0|Composer", objFirst.Credits.Select(Function(c) $"{c.FullName}|{c.BirthYear}|{c.CreditSubtype}").Single)
        ' The empty CollectionNumber fails Integer.TryParse, which leaves 0.
        Assert.Equal(0, objData.ProfilerDictionary("222").CollectionNumber)
        Assert.Empty(objData.ProfilerDictionary("222").Actors)
        Assert.Equal({"111.4|Alpha", "222|Beta"}, objData.TitleList.Select(Function(t) $"{t.ID}|{t.Title}"))
        ' OnDoWork sends a last 100 when its final percent, Position*100\Length, fell short of it.
        Assert.Equal(100, Progress.Last)
        Assert.All(Progress, Sub(p) Assert.InRange(p, 0, 100))
    End Sub

    <Fact>
    Public Sub Load_MissingExportGivesNoProfiles()
        ' Opening the missing file throws inside OnDoWork; BackgroundWorker passes the exception
        ' to RunWorkerCompleted, so Finished is still set and the dictionary cleared by Load stays
        ' empty.
        Dim objData As ProData = LoadExport(Path.Combine(Path.GetTempPath, "no such export.CNS_tmp"), New List(Of Integer))
        Assert.Empty(objData.ProfilerDictionary)
        Assert.Empty(objData.TitleList)
    End Sub

End Class
