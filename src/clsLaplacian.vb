Imports System.Runtime.InteropServices
Imports Accord.Imaging.Filters

''' <summary>
''' Scores image sharpness as the variance of the Laplacian. The scan, its order and Checked are
''' clsWavelet's.
''' </summary>
Public Class clsLaplacian
  Inherits clsWavelet

  ''' <summary>
  ''' Returns the variance of the 3x3 Laplacian (0 1 0 / 1 -4 1 / 0 1 0) over the inner pixels of
  ''' the grayscale image. Sharp edges give high values, blurred ones low.
  ''' </summary>
  Protected Overrides Function ComputeSharpness(file As String) As Double

    Using bmp = DirectCast(System.Drawing.Image.FromFile(file), System.Drawing.Bitmap)
      Using grayBmp = New Grayscale(0.2125, 0.7154, 0.0721).Apply(bmp)

        Dim rect = New System.Drawing.Rectangle(0, 0, grayBmp.Width, grayBmp.Height)
        Dim bitmapData = grayBmp.LockBits(rect, System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format8bppIndexed)
        Dim stride = bitmapData.Stride
        Dim imageData = New Byte(stride * grayBmp.Height - 1) {}
        Marshal.Copy(bitmapData.Scan0, imageData, 0, imageData.Length)
        grayBmp.UnlockBits(bitmapData)

        Dim sum, sumSquares As Double
        Dim count = (grayBmp.Width - 2) * (grayBmp.Height - 2)
        For y = 1 To grayBmp.Height - 2
          For x = 1 To grayBmp.Width - 2
            Dim i = y * stride + x
            Dim lap = CInt(imageData(i - stride)) + imageData(i + stride) + imageData(i - 1) + imageData(i + 1) - 4 * imageData(i)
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
