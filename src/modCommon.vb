''' <summary>
''' Shared scoring-method names and global state: an abort flag read by the worker loops and the
''' profile dictionary that GetBlur walks.
''' </summary>
Module modCommon

  Public Const gcVariance = "Variance"
  Public Const gcWavelet = "Wavelet"
  Public Const gcLaplacian = "Laplacian"

  Public g_Abort As Boolean = False
  Public g_Dict As Dictionary(Of String, ProfilerData.clsProfile)
  Public g_List() As ProfilerData.ProData.TitleID
  Public g_objData As ProfilerData.ProData

  Public Sub Bugger(Data As String)

    ' Used for debugging programatically.

  End Sub

End Module
