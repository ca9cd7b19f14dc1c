''' <summary>
''' One scored image, as GetBlur returns it.
''' </summary>
Public Class clsData

  ''' <summary>
  ''' The image file name, such as "123f.jpg".
  ''' </summary>
  Public Property Name As String
  ''' <summary>
  ''' The sharpness score; the lower, the blurrier.
  ''' </summary>
  Public Property Variance As Double
  Public Property Title As String
  Public Property ID As String
  Public Property CollNr As Integer

End Class
