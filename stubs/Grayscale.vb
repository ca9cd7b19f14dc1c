' Stand-in for Accord.Imaging.Filters.Grayscale of the Accord.Imaging package, which the registry
' does not serve. Only the members SharpnessCheck calls are here.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Global.Accord.Imaging.Filters

  ''' <summary>
  ''' Turns a bitmap into an 8bpp indexed bitmap with a grey palette, each pixel cr*R + cg*G + cb*B.
  ''' </summary>
  Public Class Grayscale

    Private ReadOnly m_Red, m_Green, m_Blue As Double

    Public Sub New(cr As Double, cg As Double, cb As Double)
      m_Red = cr
      m_Green = cg
      m_Blue = cb
    End Sub

    Public Function Apply(image As Bitmap) As Bitmap
      Dim width = image.Width
      Dim height = image.Height
      Dim rect = New Rectangle(0, 0, width, height)

      Dim srcData = image.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
      Dim src = New Byte(srcData.Stride * height - 1) {}
      Marshal.Copy(srcData.Scan0, src, 0, src.Length)
      image.UnlockBits(srcData)

      Dim result As New Bitmap(width, height, PixelFormat.Format8bppIndexed)
      Dim palette = result.Palette
      For i = 0 To 255
        palette.Entries(i) = Color.FromArgb(i, i, i)
      Next
      result.Palette = palette

      Dim dstData = result.LockBits(rect, ImageLockMode.WriteOnly, PixelFormat.Format8bppIndexed)
      Dim dst = New Byte(dstData.Stride * height - 1) {}
      For y = 0 To height - 1
        For x = 0 To width - 1
          ' 32bpp ARGB is stored as B, G, R, A in memory.
          Dim s = y * srcData.Stride + x * 4
          dst(y * dstData.Stride + x) = CByte(m_Red * src(s + 2) + m_Green * src(s + 1) + m_Blue * src(s))
        Next
      Next
      Marshal.Copy(dst, 0, dstData.Scan0, dst.Length)
      result.UnlockBits(dstData)

      Return result
    End Function

  End Class

End Namespace
