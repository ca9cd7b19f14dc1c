' Stand-in for Ookii.Dialogs.Wpf.VistaFolderBrowserDialog of the Ookii.Dialogs.Wpf package, which
' the registry does not serve. It hands its work to Windows Forms' FolderBrowserDialog.
Imports System.Windows.Forms

Namespace Global.Ookii.Dialogs.Wpf

  Public Class VistaFolderBrowserDialog

    Public Property Description As String = String.Empty
    ''' <summary>
    ''' FolderBrowserDialog has no title of its own, so the description is always shown.
    ''' </summary>
    Public Property UseDescriptionForTitle As Boolean
    Public Property SelectedPath As String = String.Empty

    ''' <summary>
    ''' True when a folder was chosen.
    ''' </summary>
    Public Function ShowDialog() As Boolean?
      Using dlg As New FolderBrowserDialog With {.Description = Description, .SelectedPath = SelectedPath}
        If dlg.ShowDialog() <> DialogResult.OK Then Return False
        SelectedPath = dlg.SelectedPath
        Return True
      End Using
    End Function

  End Class

End Namespace
