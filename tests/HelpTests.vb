Imports Xunit

Public Class HelpTests

  <Fact>
  Public Sub HelpFile_StandsBesideTheProgram()
    ' mnuHelp_Click opens SharpnessCheck.chm from the program's folder, found here through clsData
    ' (WPF types don't load under Mono) and its CodeBase (the runner may load a shadow copy).
    Dim programFolder = IO.Path.GetDirectoryName(New Uri(GetType(clsData).Assembly.CodeBase).LocalPath)
    Assert.True(IO.File.Exists(IO.Path.Combine(programFolder, "SharpnessCheck.chm")))
  End Sub

End Class
