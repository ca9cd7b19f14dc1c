Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' clsUpdate against a stand-in update site on this machine.
''' </summary>
Public Class UpdateTests

  ''' <summary>
  ''' Binding to port 0 lets the system choose a free port, which is read and then released for the
  ''' test to use.
  ''' </summary>
  Private Shared Function FreePort() As Integer
    Dim listener As New TcpListener(IPAddress.Loopback, 0)
    listener.Start()
    FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
    listener.Stop()
  End Function

  ''' <summary>
  ''' Serves Version once at clsSettings.UpdateUrl and returns what CheckUpdate makes of it.
  ''' </summary>
  Private Shared Function CheckAgainst(Version As String) As String
    clsSettings.UpdateUrl = $"http://127.0.0.1:{FreePort()}/version.txt"
    Using listener As New HttpListener
      listener.Prefixes.Add(clsSettings.UpdateUrl.Replace("version.txt", ""))
      listener.Start()
      ' Answers one request with Version as the body.
      Dim serve = listener.GetContextAsync().ContinueWith(Sub(t)
                                                             Dim body = Text.Encoding.UTF8.GetBytes(Version)
                                                             t.Result.Response.OutputStream.Write(body, 0, body.Length)
                                                             t.Result.Response.Close()
                                                           End Sub)
      CheckAgainst = clsUpdate.CheckUpdate()
      ' Lets the serving task finish before the listener is disposed.
      serve.Wait(5000)
    End Using
  End Function

  <Fact>
  Public Sub CheckUpdate_ReturnsOnlyANewerVersion()
    ' Build + 1 is newer than the assembly's version, the same version is not, and Major - 1 is
    ' older.
    With GetType(clsUpdate).Assembly.GetName().Version
      ' CheckUpdate trims the trailing line feed and returns the trimmed text.
      Assert.Equal($"{.Major}.{.Minor}.{.Build + 1}", CheckAgainst($"{.Major}.{.Minor}.{.Build + 1}" & vbLf))
      Assert.Equal(String.Empty, CheckAgainst($"{.Major}.{.Minor}.{.Build}"))
      Assert.Equal(String.Empty, CheckAgainst($"{.Major - 1}.9.9"))
    End With

    ' Nothing listens on a port just freed.
    clsSettings.UpdateUrl = $"http://127.0.0.1:{FreePort()}/version.txt"
    ' The refused connection is caught inside CheckUpdate, which then returns String.Empty.
    Assert.Equal(String.Empty, clsUpdate.CheckUpdate())
  End Sub

End Class
