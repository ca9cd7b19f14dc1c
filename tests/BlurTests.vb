Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports ProfilerData
Imports Xunit

''' <summary>
''' GetBlur of both methods, reached late bound as MainWindow reaches it through objBlur.
''' </summary>
Public Class BlurTests
  Implements IDisposable

  Private ReadOnly m_Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())

  Public Sub New()
    IO.Directory.CreateDirectory(m_Folder)
    g_Abort = False
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    IO.Directory.Delete(m_Folder, True)
  End Sub

  ' Both objects and the choice between them as MainWindow has them.
  Private WithEvents objLaplacian As New clsLaplacian
  Private WithEvents objWavelet As New clsWavelet
  Private ReadOnly m_Counts As New List(Of Integer)

  Private Function SelectBlur(BlurFunction As String) As Object
    If BlurFunction = gcLaplacian Then Return objLaplacian
    Return objWavelet
  End Function

  Private Sub objBlur_Checked(Count As Integer) Handles objLaplacian.Checked, objWavelet.Checked
    m_Counts.Add(Count)
  End Sub

  ''' <summary>
  ''' Writes a 56x56 checkerboard cover of 7 pixel squares, smoothed when Blurred. The odd size puts
  ''' edges inside the pixel pairs that the Haar transform compares.
  ''' </summary>
  Private Sub SaveCover(FileName As String, Blurred As Boolean)
    Using small As New Bitmap(8, 8), cover As New Bitmap(56, 56), g = Graphics.FromImage(cover)
      For y = 0 To 7
        For x = 0 To 7
          small.SetPixel(x, y, If((x + y) Mod 2 = 0, Color.White, Color.Black))
        Next
      Next
      g.InterpolationMode = If(Blurred, InterpolationMode.HighQualityBilinear, InterpolationMode.NearestNeighbor)
      g.PixelOffsetMode = PixelOffsetMode.Half
      g.DrawImage(small, 0, 0, 56, 56)
      cover.Save(IO.Path.Combine(m_Folder, FileName), Imaging.ImageFormat.Jpeg)
    End Using
  End Sub

  Private Sub AddProfiles(ParamArray IDs() As String)
    g_Dict = New Dictionary(Of String, clsProfile)
    For i = 0 To IDs.Length - 1
      g_Dict.Add(IDs(i), New clsProfile With {.ID = IDs(i), .Title = $"Title {IDs(i)}", .CollectionNumber = i + 1})
    Next
  End Sub

  <Theory>
  <InlineData(gcWavelet)>
  <InlineData(gcLaplacian)>
  Public Sub GetBlur_ListsBlurriestFirstForEitherSide(BlurFunction As String)
    ' Profile 1 has a sharp front and a blurred back, profile 2 the reverse; profile 3 has no
    ' images.
    SaveCover("1f.jpg", False)
    SaveCover("1b.jpg", True)
    SaveCover("2f.jpg", True)
    SaveCover("2b.jpg", False)
    AddProfiles("1", "2", "3")
    Dim objBlur = SelectBlur(BlurFunction)

    Dim front As List(Of clsData) = objBlur.GetBlur(m_Folder, True)
    Assert.Equal({"2f.jpg", "1f.jpg"}, front.Select(Function(x) x.Name))
    Assert.True(front(0).Variance < front(1).Variance)
    Assert.Equal({"2", "Title 2", "2"}, {front(0).ID, front(0).Title, CStr(front(0).CollNr)})

    Dim back As List(Of clsData) = objBlur.GetBlur(m_Folder, False)
    Assert.Equal({"1b.jpg", "2b.jpg"}, back.Select(Function(x) x.Name))
    Assert.Equal({"1", "Title 1", "1"}, {back(0).ID, back(0).Title, CStr(back(0).CollNr)})
  End Sub

  ''' <summary>
  ''' The scan is clsWavelet's for both methods.
  ''' </summary>
  <Fact>
  Public Sub GetBlur_RaisesCheckedEvery20AndEmptiesOnAbort()
    SaveCover("0f.jpg", False)
    Dim IDs = Enumerable.Range(0, 20).Select(Function(i) CStr(i)).ToArray
    For Each id In IDs.Skip(1)
      IO.File.Copy(IO.Path.Combine(m_Folder, "0f.jpg"), IO.Path.Combine(m_Folder, $"{id}f.jpg"))
    Next
    AddProfiles(IDs)
    ' With one task the running count passes 20 exactly once.
    clsSettings.MaxTasks = 1
    Dim objBlur = SelectBlur(gcWavelet)

    Assert.Equal(20, objBlur.GetBlur(m_Folder, True).Count)
    Assert.Equal({20}, m_Counts)

    g_Abort = True
    Assert.Empty(objBlur.GetBlur(m_Folder, True))
  End Sub

End Class
