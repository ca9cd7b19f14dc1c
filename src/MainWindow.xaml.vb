' Loads a profiler XML export in the background, then scans the configured image folder for front
' or back cover images and lists them with their variance scores in a grid, lowest first. Loading
' runs through g_objData, whose completion handler copies its dictionary and title list into the
' shared g_Dict and g_List and only then enables checking. A check calls GetBlur on objBlur inside
' Task.Run, while the Checked events of the two blur objects update progress on the UI thread, and
' Escape sets g_Abort to discard the result. Results live in m_DataTable, whose name records the
' side, so a save can be reloaded later with the same side selected. Selecting a row loads the
' matching image, and rows ticked as Handled are dropped when saving.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports ProfilerData

Public Class MainWindow
    ''' <summary>
    ''' The settings are handed to clsSettings.Save on close, so folders chosen during the session
    ''' are included.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        clsSettings.Save()
    End Sub
    ''' <summary>
    ''' Rebuilt by InitiateTable for each check and replaced by a reload; its TableName, "Front" or
    ''' "Back", tells mnuSave_Click which side the rows belong to.
    ''' </summary>
    Private m_DataTable As DataTable
    ''' <summary>
    ''' True only while CheckImages awaits the blur task, so MainWindow_KeyDown accepts Escape only
    ''' during a check.
    ''' </summary>
    Private m_IsChecking As Boolean = False
    ''' <summary>
    ''' Set by GetImagePath to the number of files matching the chosen side's pattern.
    ''' </summary>
    Private m_NumsToCheck As Integer = 100
    ''' <summary>
    ''' Start of the current check, used both for the final elapsed time and by GetEstimated.
    ''' </summary>
    Private m_Started As Date
    ''' <summary>
    ''' Declared without a type, so GetBlur is resolved late-bound; it holds objLaplacian or
    ''' objWavelet as chosen by clsSettings.BlurFunction, and is Nothing until MainWindow_Loaded
    ''' assigns it.
    ''' </summary>
    Private objBlur
    ''' <summary>
    ''' Both objects are declared WithEvents so that objBlur_Checked receives Checked from whichever
    ''' one objBlur currently points to.
    ''' </summary>
    Private WithEvents objLaplacian As New clsLaplacian
    Private WithEvents objWavelet As New clsWavelet

    ''' <summary>
    ''' The menu, the save item and the check button are locked here and given back by
    ''' objData_RunWorkerCompleted, which enables checking only when the load raised no error.
    ''' </summary>
    Private Sub mnuOpen_Click(sender As Object, e As RoutedEventArgs) Handles mnuOpen.Click
        Try
            Dim objFile As New OpenFileDialog
            With objFile
                .Filter = "Profiler exports (*.xml)|*.xml"
                .FilterIndex = 0
                .Title = "Select exported collection"
                .InitialDirectory = clsSettings.SourceFolder
                If .ShowDialog() Then
                    Me.Title = String.Format("SharpnessCheck - {0}", IO.Path.GetFileName(.FileName))
                    clsSettings.SourceFolder = IO.Path.GetDirectoryName(.FileName)
                    mnuMain.IsEnabled = False
                    mnuSave.IsEnabled = False
                    btnCheckImages.IsEnabled = False
                    ' A new ProData is created on each open, so the handlers are attached to that
                    ' fresh instance.
                    g_objData = New ProData
                    AddHandler g_objData.ProgressChanged, AddressOf objData_ProgressChanged
                    AddHandler g_objData.RunWorkerCompleted, AddressOf objData_RunWorkerCompleted
                    txtShowProcessing.Text = "Loading the xml file"
                    pbarLoad.Value = 0
                    pbarLoad.Maximum = 100
                    ' The loaded data is not read here; it is picked up in
                    ' objData_RunWorkerCompleted.
                    g_objData.Load(.FileName, "")
                End If
            End With
            objFile = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The percentage runs from 0 to 100, matching the Maximum set in mnuOpen_Click.
    ''' </summary>
    Private Sub objData_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs)
        Try
            txtShowProcessing.Text = String.Format("Processing {0}%", e.ProgressPercentage)
            pbarLoad.Value = e.ProgressPercentage
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub objData_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            ' The dictionary and list are taken even after a cancel. DataLoaded then enables
            ' checking, except after a failed load, whose error is shown instead.
            g_Dict = g_objData.ProfilerDictionary
            g_List = g_objData.TitleList
            ' An error takes precedence over a cancel when choosing what to show.
            If e.Error IsNot Nothing Then
                clsError.ShowError(e.Error)
            ElseIf e.Cancelled Then
                txtShowProcessing.Text = "Aborted!"
            Else
                txtShowProcessing.Text = String.Format("{0} profiles loaded.", g_Dict.Count)
                pbarLoad.Value = 100
            End If
            mnuMain.IsEnabled = True
            If e.Error Is Nothing Then DataLoaded()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The row's file name is switched to the requested side by swapping the suffix, e.g.
    ''' "123b.jpg" with Front True becomes "123f.jpg". With no row selected the lookup throws and
    ''' clsError reports it. The context menu then offers only the opposite side.
    ''' </summary>
    Public Sub LoadImage(Front As Boolean)
        Try
            Dim filenm As String = CType(CType(grdBlur.SelectedItem, System.Data.DataRowView)("Name"), String)
            If Front Then
                filenm = filenm.Replace("b.jpg", "f.jpg")
            Else
                filenm = filenm.Replace("f.jpg", "b.jpg")
            End If
            ' GetImagePath also recounts the folder's files for that side on every call.
            Dim fn As String = IO.Path.Combine(GetImagePath(Front), filenm)
            Dim bi As New System.Windows.Media.Imaging.BitmapImage()
            ' With the OnLoad cache option the image is fully decoded during EndInit, so the Using
            ' block can close the stream and the file is not held open afterwards.
            Using fs As New IO.FileStream(fn, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                bi.BeginInit()
                bi.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                bi.StreamSource = fs
                bi.EndInit()
            End Using
            imgCover.Source = bi
            If Front Then
                cmnuFront.Visibility = Visibility.Collapsed
                cmnuBack.Visibility = Visibility.Visible
            Else
                cmnuFront.Visibility = Visibility.Visible
                cmnuBack.Visibility = Visibility.Collapsed
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub

#Region "Methods for checking"
    Private Sub btnCheckImages_Click(sender As Object, e As RoutedEventArgs) Handles btnCheckImages.Click
        CheckImages()
    End Sub
    ''' <summary>
    ''' Being an Async Sub, every exception must be caught here, since none can reach a caller.
    ''' Controls are locked, the table is rebuilt for the chosen side and the blur work runs off the
    ''' UI thread.
    ''' </summary>
    Private Async Sub CheckImages()
        Try
            ' objBlur_Checked sets the bar's Value to the running count, so the maximum follows
            ' the number of loaded profiles.
            pbarLoad.Maximum = g_Dict.Count - 1
            pbarLoad.Value = 0
            imgCover.Source = Nothing
            mnuMain.IsEnabled = False
            spOptions.IsEnabled = False
            grdBlur.ItemsSource = Nothing
            InitiateTable(rbFront.IsChecked)

            ' Determine the imagepath so that it is not checked inside the loop ImageExists
            Dim ImagePath As String = GetImagePath(rbFront.IsChecked)
            Dim lBlur As New List(Of clsData)
            ' The side is read here on the UI thread because the task below must not touch WPF
            ' controls.
            Dim blnFront As Boolean = rbFront.IsChecked

            m_Started = Now
            m_IsChecking = True
            g_Abort = False
            ' Do the actul checking inside this pragma so that the UI thread can continue
            Await Task.Run(Sub()
                               ' lBlur is replaced inside the lambda; the Await ensures it has
                               ' been assigned before the code below reads it.
                               lBlur = objBlur.GetBlur(ImagePath, blnFront)
                           End Sub)
            pbarLoad.Value = pbarLoad.Maximum
            If Not g_Abort Then
                Dim iNum As Integer = clsSettings.NumToShow
                ' For example, NumToShow 50 with 300 results fills 50 rows, while 0 fills all 300.
                If iNum = 0 Then iNum = lBlur.Count 'Set to maximum so that all files are shown

                ' Fill the datatable with the blurest images
                For Each itm As clsData In lBlur.Take(iNum)
                    Dim newrow As DataRow = m_DataTable.NewRow
                    newrow("Handled") = False
                    newrow("Name") = itm.Name
                    ' CInt rounds to the nearest whole number, with halves going to the even one,
                    ' e.g. 12.5 becomes 12 and 13.5 becomes 14, although the column is typed
                    ' Double.
                    newrow("Variance") = CInt(itm.Variance)
                    newrow("Title") = itm.Title
                    newrow("ID") = itm.ID
                    newrow("CollNr") = itm.CollNr
                    m_DataTable.Rows.Add(newrow)
                Next

                SetItemsSource()

                Dim ts As TimeSpan = Now - m_Started
                txtShowProcessing.Text = String.Format("Elapsed time = {0}", ts)
                mnuSave.IsEnabled = True
            Else
                g_Abort = False
                grdBlur.ItemsSource = Nothing
                txtShowProcessing.Text = "Aborted!"
                mnuSave.IsEnabled = False
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        Finally
            ' The window is given back even when the check fails.
            m_IsChecking = False
            mnuMain.IsEnabled = True
            spOptions.IsEnabled = True
        End Try
    End Sub
    ''' <summary>
    ''' This handler may run on the task started by CheckImages, so UI access goes through
    ''' Dispatcher.Invoke, which waits until the update is done before returning.
    ''' </summary>
    Private Sub objBlur_Checked(Count As Integer) Handles objLaplacian.Checked, objWavelet.Checked
        Me.Dispatcher.Invoke(Sub()
                                 Try
                                     Dim txt As String = GetEstimated(Count, g_Dict.Count)
                                     txtShowProcessing.Text = String.Format("Checking {0} of {1}  {2}", Count, g_Dict.Count, txt)
                                     pbarLoad.Value = Count
                                 Catch ex As Exception
                                     clsError.ShowError(ex)
                                 End Try
                             End Sub)
    End Sub
    ''' <summary>
    ''' The remaining time is extrapolated linearly from the average so far, e.g. 20 of 200 after 40
    ''' seconds gives 2 seconds each, times 180 left, which is 360 seconds, shown as 00:06:00 with
    ''' the clock time six minutes ahead. Up to 10 items the result stays empty, since the average
    ''' is not yet trusted.
    ''' </summary>
    Private Function GetEstimated(Current As Integer, Total As Integer) As String
        Dim sResult As String = String.Empty
        Try
            If Current > 10 Then
                Dim ts As TimeSpan = Now - m_Started
                Dim span As TimeSpan = TimeSpan.FromSeconds(CInt((ts.TotalSeconds / Current) * (Total - Current)))
                Dim completion As Date = Now + span
                sResult = String.Format("Estimated remaining time {0}  (Completed {1}).", span, completion.ToLongTimeString)
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return sResult
    End Function
    ''' <summary>
    ''' The folder is the same for both sides; the side only chooses the "*f.jpg" or "*b.jpg"
    ''' pattern for the count. Because sResult is set before the count, a failing folder scan still
    ''' returns the configured path after the error is shown.
    ''' </summary>
    Private Function GetImagePath(Front As Boolean) As String
        Dim sResult As String = String.Empty
        Try
            sResult = clsSettings.ImagePath
            If Front Then
                m_NumsToCheck = IO.Directory.GetFiles(sResult, "*f.jpg").Count
            Else
                m_NumsToCheck = IO.Directory.GetFiles(sResult, "*b.jpg").Count
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
        Return sResult
    End Function
    ''' <summary>
    ''' The only place that enables the check button, reached from objData_RunWorkerCompleted.
    ''' </summary>
    Private Sub DataLoaded()
        btnCheckImages.IsEnabled = True
    End Sub
#End Region

#Region "DataGrid Methods"
    ''' <summary>
    ''' The grid is bound to the table's DefaultView, so rows removed from m_DataTable vanish from
    ''' the grid, and the ascending sort puts the lowest variance first.
    ''' </summary>
    Private Sub SetItemsSource()
        Try
            Dim dv As DataView = m_DataTable.DefaultView
            dv.Sort = "Variance ASC"
            grdBlur.ItemsSource = dv
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub grdBlur_AutoGeneratingColumn(sender As Object, e As DataGridAutoGeneratingColumnEventArgs) Handles grdBlur.AutoGeneratingColumn
        Try
            If e.PropertyName = "Name" Then
                ' Remove the Name of the file from the datagrid because it is not needed
                e.Column.Visibility = Visibility.Collapsed
            End If
            If e.PropertyName = "Handled" Then
                ' Remove the property name from the first column
                e.Column.Header = String.Empty
            Else
                ' Set all the columns except the first one read only to avoid accidwntal changes
                e.Column.IsReadOnly = True
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handled is typed Boolean so the grid shows a checkbox, and the columns without a type hold
    ''' strings. The Add order, not the creation order, sets the generated column order: Handled,
    ''' Name, ID, Title, Variance, CollNr. grdBlur_SelectionChanged relies on Handled being column
    ''' 0.
    ''' </summary>
    Private Sub InitiateTable(Front As Boolean)
        Try
            If Front Then
                m_DataTable = New DataTable("Front")
            Else
                m_DataTable = New DataTable("Back")
            End If
            Dim objColHandled As New DataColumn("Handled", Type.GetType("System.Boolean"))
            Dim objColName As New DataColumn("Name")
            Dim objColBlur As New DataColumn("Variance", Type.GetType("System.Double"))
            Dim objColTitle As New DataColumn("Title")
            Dim objColID As New DataColumn("ID")
            Dim objColCollNr As New DataColumn("CollNr", Type.GetType("System.Int32"))
            m_DataTable.Columns.Add(objColHandled)
            m_DataTable.Columns.Add(objColName)
            m_DataTable.Columns.Add(objColID)
            m_DataTable.Columns.Add(objColTitle)
            m_DataTable.Columns.Add(objColBlur)
            m_DataTable.Columns.Add(objColCollNr)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Space moves to the next row, which raises SelectionChanged and so loads the next image.
    ''' </summary>
    Private Sub grdBlur_KeyUp(sender As Object, e As KeyEventArgs) Handles grdBlur.KeyUp
        Try
            If e.Key = Key.Space Then
                If grdBlur.SelectedIndex >= 0 AndAlso grdBlur.SelectedIndex < grdBlur.Items.Count Then
                    grdBlur.SelectedIndex += 1
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub grdBlur_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles grdBlur.SelectionChanged
        Try
            If grdBlur.SelectedIndex >= 0 Then
                LoadImage(rbFront.IsChecked)
                ' The current cell is moved to the Handled column so that keyboard focus sits on
                ' the selected row's checkbox.
                grdBlur.CurrentCell = New DataGridCellInfo(grdBlur.SelectedItem, grdBlur.Columns(0))
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Pending cell and row edits are committed first so that a box just ticked has reached its
    ''' DataRow. The loop runs backwards so that a removal does not shift rows still to be visited.
    ''' </summary>
    Private Sub RemoveHandledItems()
        Try
            grdBlur.CommitEdit(DataGridEditingUnit.Cell, True)
            grdBlur.CommitEdit(DataGridEditingUnit.Row, True)
            For iRow As Integer = m_DataTable.Rows.Count - 1 To 0 Step -1
                Dim row As DataRow = m_DataTable.Rows(iRow)
                If row.Item("Handled") = True Then
                    m_DataTable.Rows.Remove(row)
                End If
            Next
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
#End Region

#Region "Menubar methods"
    Private Sub mnuTopmost_Click(sender As Object, e As RoutedEventArgs) Handles mnuTopmost.Click
        Topmost = Not Topmost
    End Sub
    ''' <summary>
    ''' The file holds the side name, a vbBack character and the table JSON, so part 0 gives the
    ''' side and part 1 the rows. Setting the radio button lets later image loads use the restored
    ''' side.
    ''' </summary>
    Private Sub mnuReload_Click(sender As Object, e As RoutedEventArgs) Handles mnuReload.Click
        Try
            Dim objLoadFile As New OpenFileDialog
            objLoadFile.InitialDirectory = clsSettings.SaveFolder
            objLoadFile.DefaultExt = ".scdata"
            objLoadFile.Filter = "Data files (*.scdata)|*.scdata"
            If objLoadFile.ShowDialog Then
                Dim StrIn As String = IO.File.ReadAllText(objLoadFile.FileName)
                Dim blnBack As Boolean = (StrIn.Split(CChar(vbBack))(0) = "Back")
                Dim strJson As String = StrIn.Split(CChar(vbBack))(1)
                m_DataTable = JsonConvert.DeserializeObject(Of DataTable)(strJson)
                ' The JSON holds no table name, so the saved side is set again for the next Save.
                m_DataTable.TableName = If(blnBack, "Back", "Front")
                SetItemsSource()
                txtShowProcessing.Text = "Idle"
                If blnBack Then
                    rbBack.IsChecked = True
                Else
                    rbFront.IsChecked = True
                End If
                mnuSave.IsEnabled = True
            End If
            objLoadFile = Nothing
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handled rows are removed before serialising, even if the dialog is then cancelled; the grid
    ''' is rebound afterwards to show the reduced table.
    ''' </summary>
    Private Sub mnuSave_Click(sender As Object, e As RoutedEventArgs) Handles mnuSave.Click
        Try
            RemoveHandledItems()
            Dim str As String = JsonConvert.SerializeObject(m_DataTable)
            ' The table name is "Front" or "Back" (set in InitiateTable or mnuReload_Click). vbBack
            ' separates it from the JSON so that mnuReload_Click can split the text on that character.
            str = m_DataTable.TableName & vbBack & str
            Dim objSaveFile As New SaveFileDialog
            objSaveFile.InitialDirectory = clsSettings.SaveFolder
            objSaveFile.DefaultExt = ".scdata"
            objSaveFile.Filter = "Data files (*.scdata)|*.scdata"
            If objSaveFile.ShowDialog Then
                ' The save folder is remembered only when the user confirms a file.
                clsSettings.SaveFolder = IO.Path.GetDirectoryName(objSaveFile.FileName)
                IO.File.WriteAllText(objSaveFile.FileName, str)
            End If
            objSaveFile = Nothing
            SetItemsSource()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The blur object is chosen again only when the settings dialog returns True.
    ''' </summary>
    Private Sub mnuSettings_Click(sender As Object, e As RoutedEventArgs) Handles mnuSettings.Click
        Try
            Dim win As New winSettings
            If win.ShowDialog Then
                If clsSettings.BlurFunction = gcLaplacian Then
                    objBlur = objLaplacian
                Else
                    objBlur = objWavelet
                End If
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub mnuHelp_Click(sender As Object, e As RoutedEventArgs) Handles mnuHelp.Click
        Try
            Dim fn As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "SharpnessCheck.chm")
            ' Nothing happens when the help file is absent next to the application.
            If IO.File.Exists(fn) Then Process.Start(fn)
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub mnuAbout_Click(sender As Object, e As RoutedEventArgs) Handles mnuAbout.Click
        Try
            Dim objWin As New winAbout
            objWin.ShowDialog()
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    Private Sub mnuExit_Click(sender As Object, e As RoutedEventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub
#End Region

#Region "Context menu methods"
    Private Sub cmnuBack_Click(sender As Object, e As RoutedEventArgs) Handles cmnuBack.Click
        LoadImage(False)
    End Sub
    Private Sub cmnuFront_Click(sender As Object, e As RoutedEventArgs) Handles cmnuFront.Click
        LoadImage(True)
    End Sub
#End Region

    ''' <summary>
    ''' Settings are loaded first; when no image folder is set the settings dialog opens before the
    ''' blur object is chosen, so a choice made there takes effect at once.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
            clsSettings.Load()
            If clsSettings.ImagePath.Trim = String.Empty Then
                Dim settings As New winSettings
                settings.ShowDialog()
            End If
            If clsSettings.BlurFunction = gcLaplacian Then
                objBlur = objLaplacian
            Else
                objBlur = objWavelet
            End If
        Catch ex As Exception
            clsError.ShowError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Escape sets g_Abort only during a check; CheckImages reads it after the task ends to throw
    ''' away the result.
    ''' </summary>
    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If m_IsChecking Then
            If e.Key = Key.Escape Then
                g_Abort = True
            End If
        End If
    End Sub

End Class
