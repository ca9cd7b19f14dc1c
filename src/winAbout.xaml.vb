Imports System.Diagnostics
Imports System.IO
Imports System.Windows
Imports System.Windows.Navigation

Public Class winAbout

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click

    Me.Close()

  End Sub

  Private Sub hlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs) Handles hlink.RequestNavigate
    Try
      Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri))
      ' Marking the event as handled stops the hyperlink from navigating on its own.
      e.Handled = True

    Catch ex As Exception
      clsError.ShowError(ex)

    End Try

  End Sub

  Private Sub winAbout_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

    Try
      Dim objFile As New FileInfo(Reflection.Assembly.GetExecutingAssembly.Location)
      ' The build date shown is the last-write time of the running assembly's file.
      Dim BuildDate As DateTime = objFile.LastWriteTime

      txtProgram.Text = My.Application.Info.ProductName
      With My.Application.Info.Version
        txtVersion.Text = $"Version {.Major}.{.Minor}.{.Build} {BuildDate.ToShortDateString}"
      End With

      txtCopyright.Text = My.Application.Info.Copyright

      Dim ver = clsUpdate.CheckUpdate()
      If ver = String.Empty Then
        'Show current section
        brdCurrent.Visibility = Visibility.Visible

      Else
        'Show new version section
        brdNewVersion.Visibility = Visibility.Visible
        txtNewVer.Text = $"Version {ver} is available."

      End If

    Catch ex As Exception
      clsError.ShowError(ex)

    End Try

  End Sub

End Class
