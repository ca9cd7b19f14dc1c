Imports System.Collections.Concurrent
Imports System.Threading
Imports ProfilerData
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ProDataTests

  <Fact>
  Public Sub Load_ReadsOneProfilePerDvdAndReportsProgress()
    ' No whitespace between the DVD elements, and one empty collection number.
    Dim xml = <Collection>
                <DVD><ID>A1</ID><Title>First</Title><CollectionNumber>7</CollectionNumber><Notes>n</Notes></DVD>
                <DVD><ID>B2</ID><Title>Second</Title><CollectionNumber/></DVD>
                <DVD><ID>C3</ID><Title>Third</Title><CollectionNumber>12</CollectionNumber></DVD>
              </Collection>
    ' The export goes to a temporary file without formatting, so each XNode.ReadFrom leaves the
    ' reader directly on the next DVD element rather than on whitespace.
    Dim fileName = IO.Path.GetTempFileName()
    xml.Save(fileName, SaveOptions.DisableFormatting)

    Dim progress As New ConcurrentBag(Of Integer)
    Dim completed As New ManualResetEventSlim
    Dim objData As New ProData
    AddHandler objData.ProgressChanged, Sub(s, e) progress.Add(e.ProgressPercentage)
    ' Both handlers are attached before Load, since Load starts the worker at once.
    AddHandler objData.RunWorkerCompleted, Sub(s, e) completed.Set()
    ' An empty collection type keeps every profile.
    objData.Load(fileName, "")

    ' ProfilerDictionary is replaced only at the end of OnDoWork, so it is read after completion,
    ' waiting at most 10 seconds.
    Assert.True(completed.Wait(10000))
    Dim dict = objData.ProfilerDictionary
    Assert.Equal({"A1", "B2", "C3"}, dict.Keys)
    Assert.Equal({"First", "Second", "Third"}, dict.Values.Select(Function(x) x.Title))
    ' B2's empty CollectionNumber reads as 0.
    Assert.Equal({7, 0, 12}, dict.Values.Select(Function(x) x.CollectionNumber))
    ' TitleList is built from the same dictionary's values, so its index 1 is B2.
    Assert.Equal({"B2", "Second"}, {objData.TitleList(1).ID, objData.TitleList(1).Title})
    ' Without a window's synchronization context, progress arrives on pool threads.
    Assert.True(SpinWait.SpinUntil(Function() progress.Contains(100), 5000))
    IO.File.Delete(fileName)
  End Sub

End Class
