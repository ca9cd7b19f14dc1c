' Scores how sharp each profile's front or back JPEG is and returns the scores in ascending order.
' GetBlur walks the shared profile dictionary in parallel and builds one record for each image
' that exists on disk. It raises Checked as the count of records grows. Each image is scored by
' the overridable ComputeSharpness, which here runs a one-level 2D Haar transform and sums the
' absolute detail coefficients per pixel. The global abort flag makes the remaining iterations do
' nothing and throws away the partial results.
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports Accord.Imaging
Imports Accord.Imaging.Filters
Imports Ookii.Dialogs.Wpf
Imports ProfilerData

Public Class clsWavelet

  ''' <summary>
  ''' Raised from inside the parallel loop, so handlers may run on worker threads.
  ''' </summary>
  Public Event Checked(Count As Integer)

  Public Function GetBlur(ImagePath As String, Front As Boolean) As List(Of clsData)

    Dim bagData As New ConcurrentBag(Of clsData)
    Dim lstData As New List(Of clsData)

    Try

      ' Both suffixes are five characters long, and the ID derivation below relies on that.
      Dim Suffix = "f.jpg"
      If Not Front Then Suffix = "b.jpg"

      Dim po As New ParallelOptions With {
          .MaxDegreeOfParallelism = clsSettings.MaxTasks
        }

      Parallel.For(0, g_Dict.Count, po, Sub(index)
                                          Try
                                            ' Once the flag is set, the remaining iterations
                                            ' return without doing any work.
                                            If g_Abort Then Return

                                            Dim proFile As clsProfile = g_Dict.Values(index)
                                            Dim fileName = $"{proFile.ID}{Suffix}"
                                            Dim ImageFile = IO.Path.Combine(ImagePath, fileName)

                                            ' A profile with no image on disk is skipped and adds
                                            ' no record.
                                            If Not IO.File.Exists(ImageFile) Then Return

                                            ' The ID drops the last five characters of the name,
                                            ' so "123f.jpg" becomes "123".
                                            Dim data As New clsData With {
                                                .Name = fileName,
                                                .Variance = ComputeSharpness(ImageFile),
                                                .Title = proFile.Title,
                                                .ID = .Name.Substring(0, .Name.Length - 5),
                                                .CollNr = proFile.CollectionNumber
                                              }
                                            bagData.Add(data)

                                            ' Progress is reported roughly every 20 images, using
                                            ' the running total added by all threads.
                                            If bagData.Count Mod 20 = 0 Then RaiseEvent Checked(bagData.Count)

                                          Catch ex As Exception
                                            clsError.ShowError(ex)
                                          End Try

                                        End Sub)

      ' After an abort, the partial results are replaced with an empty bag, so the caller gets an
      ' empty list.
      If g_Abort Then bagData = New ConcurrentBag(Of clsData)
      ' Ascending order puts the lowest scores, the images with the least detail energy, first.
      lstData = bagData.OrderBy(Function(x) x.Variance).ToList

    Catch ex As Exception
      clsError.ShowError(ex)

    End Try

    Return lstData

  End Function

  ''' <summary>
  ''' The score of one image. clsLaplacian gives its own.
  ''' </summary>
  Protected Overridable Function ComputeSharpness(file As String) As Double
    ' Scales the per-pixel wavelet energy by 1000 to give the stored score.
    Return ComputeWaveletSharpness(file) * 1000
  End Function

  Private Function ComputeWaveletSharpness(file As String) As Double
    Dim waveletEnergy As Double = 0.0

    Using bmp = DirectCast(System.Drawing.Image.FromFile(file), System.Drawing.Bitmap)

      ' Step 1: Convert the input image to grayscale
      Dim grayscaleFilter = New Grayscale(0.2125, 0.7154, 0.0721)
      Using grayBmp = grayscaleFilter.Apply(bmp)

        Try
          ' Step 2: Convert grayBmp to a 2D array of pixel intensities
          Dim rect = New System.Drawing.Rectangle(0, 0, grayBmp.Width, grayBmp.Height)
          ' The grayscale filter's output is 8 bits per pixel, so each pixel is one byte.
          Dim bitmapData = grayBmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format8bppIndexed)

          Dim stride = bitmapData.Stride
          Dim imageData = New Byte(stride * grayBmp.Height - 1) {}
          Marshal.Copy(bitmapData.Scan0, imageData, 0, imageData.Length)
          grayBmp.UnlockBits(bitmapData)

          Dim pixels = New Double(grayBmp.Height - 1, grayBmp.Width - 1) {}
          For y = 0 To grayBmp.Height - 1
            For x = 0 To grayBmp.Width - 1
              ' Rows are padded to stride bytes, so a pixel's index uses the stride rather than
              ' the width. For width 10 and stride 12, pixel (1, 3) is at byte 15.
              Dim index = y * stride + x
              pixels(y, x) = imageData(index)
            Next
          Next

          ' Step 3: Apply Haar wavelet transform to the image data
          Dim waveletCoefficients = Haar2D(pixels)

          ' Step 4: Compute the sum of absolute values of the detail coefficients
          Dim centerY = waveletCoefficients.GetLength(0) \ 2
          ' After Haar2D, the top-left quadrant holds the averages, and the other three quadrants
          ' hold the detail coefficients.
          Dim centerX = waveletCoefficients.GetLength(1) \ 2

          ' Detail coefficients are all coefficients except the top-left quadrant (approximation coefficients)
          For y = 0 To centerY - 1
            ' Top-right quadrant: horizontal differences averaged vertically. Each sum stops at 2
            ' * center - 1, so for an odd size the last row or column is left out.
            For x = centerX To 2 * centerX - 1
              waveletEnergy += Math.Abs(waveletCoefficients(y, x))
            Next
          Next

          ' Bottom-left quadrant: horizontal averages differenced vertically.
          For y = centerY To 2 * centerY - 1
            For x = 0 To centerX - 1
              waveletEnergy += Math.Abs(waveletCoefficients(y, x))
            Next
          Next

          ' Bottom-right quadrant: differences in both directions.
          For y = centerY To 2 * centerY - 1
            For x = centerX To 2 * centerX - 1
              waveletEnergy += Math.Abs(waveletCoefficients(y, x))
            Next
          Next

        Catch ex As Exception
          clsError.ShowError(ex)

        End Try

        ' If an exception was caught above, whatever was summed before it is still returned.
        Return waveletEnergy / (grayBmp.Width * grayBmp.Height) ' Normalize by the number of pixels

      End Using
    End Using
  End Function

  ''' <summary>
  ''' Single-level Haar step: each pair of neighbouring values becomes its average and half its
  ''' difference, first along rows, then along columns.
  ''' </summary>
  Private Function Haar2D(input As Double(,)) As Double(,)
    Dim height = input.GetLength(0)
    Dim width = input.GetLength(1)
    Dim tempData = New Double(height - 1, width - 1) {}
    Dim output = New Double(height - 1, width - 1) {}

    Try

      ' Horizontal wavelet transform
      For y = 0 To height - 1
        For x = 0 To width \ 2 - 1
          Dim index1 = 2 * x
          Dim index2 = 2 * x + 1
          Dim a = input(y, index1)
          Dim b = input(y, index2)
          ' For a = 10 and b = 6, the average stored on the left is 8 and the detail stored on the
          ' right is 2.
          tempData(y, x) = (a + b) / 2
          tempData(y, x + width \ 2) = (a - b) / 2
        Next
      Next

      ' Vertical wavelet transform
      For x = 0 To width - 1
        For y = 0 To height \ 2 - 1
          Dim index1 = 2 * y
          Dim index2 = 2 * y + 1
          Dim a = tempData(index1, x)
          Dim b = tempData(index2, x)
          output(y, x) = (a + b) / 2
          ' Same pairing down each column of the row result, with averages in the top half and
          ' differences in the bottom half.
          output(y + height \ 2, x) = (a - b) / 2
        Next
      Next

    Catch ex As Exception
      clsError.ShowError(ex)

    End Try

    Return output

  End Function

End Class
