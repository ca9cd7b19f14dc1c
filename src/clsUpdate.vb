''' <summary>
''' Asks the update site, at clsSettings.UpdateUrl, for the latest version.
''' </summary>
Public Class clsUpdate

  ''' <summary>
  ''' Returns the latest version when it is newer than this program's, else String.Empty, also when
  ''' the site cannot be reached.
  ''' </summary>
  Public Shared Function CheckUpdate() As String

    Try
      Using client As New Net.WebClient
        Dim latest = client.DownloadString(clsSettings.UpdateUrl).Trim
        If New Version(latest) > My.Application.Info.Version Then Return latest
      End Using

    Catch ex As Exception
      ' Offline, the About window still opens and tells of no update.

    End Try

    Return String.Empty

  End Function

End Class
