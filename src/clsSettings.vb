Imports Newtonsoft.Json.Linq

''' <summary>
''' The program's settings, kept between runs in a small JSON file in the user's application-data
''' folder.
''' </summary>
Public Class clsSettings

  Public Shared Property ImagePath As String = String.Empty
  Public Shared Property SourceFolder As String = String.Empty
  Public Shared Property SaveFolder As String = String.Empty
  Public Shared Property BlurFunction As String = gcWavelet
  ''' <summary>
  ''' 0 lists every result.
  ''' </summary>
  Public Shared Property NumToShow As Integer = 100
  Public Shared Property MaxTasks As Integer = Environment.ProcessorCount
  ''' <summary>
  ''' Where clsUpdate reads the latest version, a plain text such as "1.2.0".
  ''' </summary>
  Public Shared Property UpdateUrl As String = "https://sharpnesscheck.example/version.txt"

  Private Shared ReadOnly SettingsFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SharpnessCheck", "Settings.json")

  ''' <summary>
  ''' Reads the settings file; with no file, or a value missing from it, the defaults stay.
  ''' </summary>
  Public Shared Sub Load()

    Try
      If Not IO.File.Exists(SettingsFile) Then Return

      Dim obj = JObject.Parse(IO.File.ReadAllText(SettingsFile))
      ImagePath = If(obj.Value(Of String)("ImagePath"), ImagePath)
      SourceFolder = If(obj.Value(Of String)("SourceFolder"), SourceFolder)
      SaveFolder = If(obj.Value(Of String)("SaveFolder"), SaveFolder)
      BlurFunction = If(obj.Value(Of String)("BlurFunction"), BlurFunction)
      NumToShow = If(obj.Value(Of Integer?)("NumToShow"), NumToShow)
      MaxTasks = If(obj.Value(Of Integer?)("MaxTasks"), MaxTasks)
      UpdateUrl = If(obj.Value(Of String)("UpdateUrl"), UpdateUrl)

    Catch ex As Exception
      clsError.ShowError(ex)

    End Try

  End Sub

  Public Shared Sub Save()

    Try
      IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(SettingsFile))
      Dim obj As New JObject From {
          {"ImagePath", ImagePath},
          {"SourceFolder", SourceFolder},
          {"SaveFolder", SaveFolder},
          {"BlurFunction", BlurFunction},
          {"NumToShow", NumToShow},
          {"MaxTasks", MaxTasks},
          {"UpdateUrl", UpdateUrl}
        }
      IO.File.WriteAllText(SettingsFile, obj.ToString)

    Catch ex As Exception
      clsError.ShowError(ex)

    End Try

  End Sub

End Class
