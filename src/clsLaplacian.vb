Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports Accord.Imaging.Filters
Imports ProfilerData

''' <summary>
''' Scores image sharpness as the variance of the Laplacian and raises Checked with the running
''' count as images are scored. It keeps the contract of clsWavelet.
''' </summary>
Public Class clsLaplacian

  Public Event Checked(Count As Integer)

  ''' <summary>
  ''' Returns one entry per existing image, ordered ascending by score, so the blurriest come first.
  ''' The list is empty when g_Abort is set or the outer step fails.
  ''' </summary>
  Public Function GetBlur(ImagePath As String, Front As Boolean) As List(Of clsData)

    Dim bgl As New ConcurrentBag(Of clsData)
    Dim lstData As New List(Of clsData)

    Try

      Dim Suffix = "f.jpg"
      If Not Front Then Suffix = "b.jpg"

      Dim po As New ParallelOptions With {
          .MaxDegreeOfParallelism = clsSettings.MaxTasks
        }

      Parallel.For(0, g_Dict.Count, po, Sub(index)
                                          Try
                                            If g_Abort Then Return

                                            Dim proFile As clsProfile = g_Dict.Values(index)
                                            Dim file_id = $"{proFile.ID}{Suffix}"
                                            Dim ImageFile = IO.Path.Combine(ImagePath, file_id)
                                            If Not IO.File.Exists(ImageFile) Then Return

                                            bgl.Add(New clsData With {
                                                .Name = file_id,
                                                .Variance = ComputeLaplacianVariance(ImageFile),
                                                .Title = proFile.Title,
                                                .ID = proFile.ID,
                                                .CollNr = proFile.CollectionNumber
                                              })

                                            ' Raised on worker threads, as in clsWavelet.
                                            If bgl.Count Mod 20 = 0 Then RaiseEvent Checked(bgl.Count)

                                          Catch ex As Exception
                                            clsError.ShowError(ex)
                                          End Try

                                        End Sub)

      If g_Abort Then bgl = New ConcurrentBag(Of clsData)
      lstData = bgl.OrderBy(Function(x) x.Variance).ToList

    Catch ex As Exception
      clsError.ShowError(ex)

    End Try

    Return lstData

  End Function

  ''' <summary>
  ''' Returns the variance of the 3x3 Laplacian (0 1 0 / 1 -4 1 / 0 1 0) over the inner pixels of
  ''' the grayscale image. Sharp edges give high values, blurred ones low.
  ''' </summary>
  Private Function ComputeLaplacianVariance(file As String) As Double

    Using bmp = DirectCast(System.Drawing.Image.FromFile(file), System.Drawing.Bitmap)
      Using grayBmp = New Grayscale(0.2125, 0.7154, 0.0721).Apply(bmp)

        Dim rect = New System.Drawing.Rectangle(0, 0, grayBmp.Width, grayBmp.Height)
        Dim bitmapData = grayBmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format8bppIndexed)
        Dim stride = bitmapData.Stride
        Dim p = New Byte(stride * grayBmp.Height - 1) {}
        Marshal.Copy(bitmapData.Scan0, p, 0, p.Length)
        grayBmp.UnlockBits(bitmapData)

        Dim sum, sumSquares As Double
        Dim count = (grayBmp.Width - 2) * (grayBmp.Height - 2)
        For y = 1 To grayBmp.Height - 2
          For x = 1 To grayBmp.Width - 2
            Dim i = y * stride + x
            Dim lap = CInt(p(i - stride)) + p(i + stride) + p(i - 1) + p(i + 1) - 4 * p(i)
            sum += lap
            sumSquares += lap * lap
          Next
        Next

        Dim mean = sum / count
        Return sumSquares / count - mean * mean

      End Using
    End Using

  End Function

End Class
