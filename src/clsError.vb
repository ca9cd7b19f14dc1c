Imports System.Windows

''' <summary>
''' Reports an exception in winError.
''' </summary>
Public Class clsError

  ''' <summary>
  ''' Shows winError for ex as a dialog owned by the main window. It may be called from any thread:
  ''' the window is made on the UI thread, and the caller waits until it is closed.
  ''' </summary>
  Public Shared Sub ShowError(ex As Exception)

    Application.Current.Dispatcher.Invoke(Sub()
                                            Dim win As New winError(ex)
                                            win.Owner = Application.Current.MainWindow
                                            win.ShowDialog()
                                          End Sub)

  End Sub

End Class
