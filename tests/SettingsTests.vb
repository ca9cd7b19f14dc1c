Imports Xunit

Public Class SettingsTests

  <Fact>
  Public Sub SaveThenLoad_BringsBackEverySetting_AndNoFileKeepsThem()
    ' The same path clsSettings uses for its file.
    Dim settingsFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "SharpnessCheck", "Settings.json")
    ' The user's own settings file, if there is one, is put back afterwards.
    Dim original = If(IO.File.Exists(settingsFile), IO.File.ReadAllText(settingsFile), Nothing)
    Try
      ' With the file gone, the first Load finds nothing and must leave the values set just below.
      If original IsNot Nothing Then IO.File.Delete(settingsFile)
      clsSettings.ImagePath = "/covers"
      clsSettings.SourceFolder = "/exports"
      clsSettings.SaveFolder = "/results"
      clsSettings.BlurFunction = gcLaplacian
      clsSettings.NumToShow = 0
      clsSettings.MaxTasks = 3
      clsSettings.UpdateUrl = "http://127.0.0.1:8080/version.txt"
      clsSettings.Load()
      Assert.Equal("/covers", clsSettings.ImagePath)
      Assert.Equal(3, clsSettings.MaxTasks)

      ' Save writes these values; they are then overwritten, so the second Load can only restore
      ' them from the file.
      clsSettings.Save()
      clsSettings.ImagePath = String.Empty
      clsSettings.SourceFolder = String.Empty
      clsSettings.SaveFolder = String.Empty
      clsSettings.BlurFunction = gcWavelet
      clsSettings.NumToShow = 100
      clsSettings.MaxTasks = 1
      clsSettings.UpdateUrl = String.Empty
      clsSettings.Load()
      Assert.Equal({"/covers", "/exports", "/results", gcLaplacian, "http://127.0.0.1:8080/version.txt"},
                   {clsSettings.ImagePath, clsSettings.SourceFolder, clsSettings.SaveFolder, clsSettings.BlurFunction, clsSettings.UpdateUrl})
      ' NumToShow 0 comes back as 0 rather than as the default, because Load reads it as Integer?
      ' and only a missing value keeps the default.
      Assert.Equal({0, 3}, {clsSettings.NumToShow, clsSettings.MaxTasks})
    Finally
      ' Puts back the user's file, or removes the one this test wrote.
      If original Is Nothing Then IO.File.Delete(settingsFile) Else IO.File.WriteAllText(settingsFile, original)
    End Try
  End Sub

End Class
