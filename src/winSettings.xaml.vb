' Edits the shared values in clsSettings through a modal dialog. When the window loads, it fills
' its controls from clsSettings. Browsing sets the image folder and clears the error state. OK
' checks the fields in order, shows the first failure in txtError, and writes back and closes only
' when every check passes. Any exception is passed to clsError.ShowError.
Imports System.Windows
Imports System.Windows.Media
Imports Ookii.Dialogs.Wpf

Class winSettings

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Setting DialogResult closes a window shown with ShowDialog and returns False, and
        ' clsSettings is left untouched.
        DialogResult = False
    End Sub

    Private Sub btnImagePath_Click(sender As Object, e As RoutedEventArgs) Handles btnImagePath.Click
        Try
            Dim oFolderDlg = New VistaFolderBrowserDialog
            oFolderDlg.Description = "Path to image directory"
            oFolderDlg.UseDescriptionForTitle = True
            ' The result is a nullable Boolean, so the check below passes only on an explicit
            ' True; cancelling leaves the fields as they were.
            Dim blnResult As Boolean? = oFolderDlg.ShowDialog
            If blnResult = True Then
                txtImagePath.Text = oFolderDlg.SelectedPath
                btnOK.IsEnabled = True
                ' Clears the red border that Loaded adds when no path was saved.
                btnImagePath.BorderThickness = New Thickness(0)
                txtError.Text = String.Empty
                txtError.Visibility = Visibility.Collapsed
            End If
            oFolderDlg = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        Try
            ' A path made only of spaces counts as empty.
            If txtImagePath.Text.Trim = String.Empty Then
                txtError.Text = "Image path must be entered!"
                txtError.Visibility = Visibility.Visible
                Exit Sub
            End If

            ' IsNumeric accepts values like "2.5", which CInt then rounds to 2; a value too large
            ' for Integer throws and is reported by the Catch.
            If Not IsNumeric(txtNumProfiles.Text) Then
                txtError.Text = "Number of profile to show must be numeric"
                txtError.Visibility = Visibility.Visible
                Exit Sub
            End If

            If Not IsNumeric(txtTasks.Text) Then
                txtError.Text = "Max number of tasks must be numeric"
                txtError.Visibility = Visibility.Visible
                Exit Sub
            End If

            ' Nothing is written until all three checks pass.
            clsSettings.ImagePath = txtImagePath.Text
            clsSettings.NumToShow = CInt(txtNumProfiles.Text)
            clsSettings.MaxTasks = CInt(txtTasks.Text)
            If rbLaplacian.IsChecked Then
                clsSettings.BlurFunction = gcLaplacian
            Else
                clsSettings.BlurFunction = gcWavelet
            End If

            DialogResult = True
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

    Private Sub winSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Try
            txtImagePath.Text = clsSettings.ImagePath
            txtNumProfiles.Text = CStr(clsSettings.NumToShow)
            txtTasks.Text = clsSettings.MaxTasks.ToString
            ' Any stored value other than gcLaplacian selects the wavelet button.
            If clsSettings.BlurFunction = gcLaplacian Then
                rbLaplacian.IsChecked = True
            Else
                rbWavelet.IsChecked = True
            End If
            If txtImagePath.Text.Trim <> String.Empty Then
                btnOK.IsEnabled = True
            Else
                txtError.Text = "Please browse to DVD Profiler's image directory!"
                txtError.Visibility = Visibility.Visible
                btnImagePath.BorderBrush = Brushes.Red
                btnImagePath.BorderThickness = New Thickness(1)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

End Class
