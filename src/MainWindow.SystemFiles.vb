' Keeps a render-task monitor and a shared-folder content browser in the main window up to date.
' The render side rebinds the task and preview tables already loaded into SystRendDS and rewrites
' the count labels. It restores the selection remembered in a list's Tag and keeps one coloured
' status label per SystRendStatus entry. Clicking a task stores its ID in that list's Tag and
' loads its log through SystLogUpdate. The file side lists folders under the share path built from
' MainDB and LocalResourcePrefix, shows a folder's files as editable text boxes, and previews
' images or looping silent video. It queues renames for SystBW and lets a file be dragged over the
' folder list, where a highlight follows the pointer through the shared SystFileSel field.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports BraleTra.Globals
Imports MySql.Data.MySqlClient
Imports DirectoryInfo = System.IO.DirectoryInfo
Imports FileInfo = System.IO.FileInfo
Imports TextBox = System.Windows.Controls.TextBox


Partial Public Class MainWindow
    Inherits Window

#Region "System Definitions"

#End Region

#Region "System Files Handler"

#End Region

#Region "System Renaming Handler"

#End Region

#Region "System Render Handler"

#End Region

#Region "System Render Log reader"

    ''' <summary>
    ''' Refreshes labels, list bindings and the status strip from data already in SystRendDS and
    ''' runs no query of its own; its signature matches a BackgroundWorker ProgressChanged handler.
    ''' It ends by clearing Globals.SystUpdateWait.
    ''' </summary>
    Private Sub SystRend_Change(ByVal sender As [Object], ByVal e As ProgressChangedEventArgs)

        If SystRendDS.Tables.Contains("REND") Then
            ' Worked example: with SystTaskLogLimit at 50, a count of 70 gives "70 in list, 50
            ' shown, " and a count of 30 gives "30 in list, ".
            Select Case SystTaskCount
                Case 0
                    SystRendLabel.Content = "None in list, "
                Case 1 To SystTaskLogLimit
                    SystRendLabel.Content = SystTaskCount & " in list, "
                Case Else
                    SystRendLabel.Content = SystTaskCount & " in list, " & SystTaskLogLimit & " shown, "
            End Select
            ' The refresh interval and the clock time one interval from now are appended in
            ' 24-hour form; for example, 30 seconds at 14:00:10 gives "next at 14:00:40".
            SystRendLabel.Content = SystRendLabel.Content & SystRendRefreshSecs & " seconds refresh, next at " & Now().AddSeconds(SystRendRefreshSecs).ToString("HH:mm:ss")
        Else
            SystRendLabel.Content = SystRendRefreshSecs & " seconds refresh, next at " & Now().AddSeconds(SystRendRefreshSecs).ToString("HH:mm:ss")
        End If
        ' Same scheme for the preview table, using SystPreviewCount and SystPreviewLimit; an
        ' absent table reads as none.
        If SystRendDS.Tables.Contains("PREVIEW") Then
            Select Case SystPreviewCount
                Case 0
                    SystPreviewLabel.Content = "None in list"
                Case 1 To SystPreviewLimit
                    SystPreviewLabel.Content = SystPreviewCount & " in list"
                Case Else
                    SystPreviewLabel.Content = SystPreviewCount & " in list, " & SystPreviewLimit & " shown"
            End Select
        Else
            SystPreviewLabel.Content = "None In list"
        End If

        ' Any exception while rebinding or restoring a selection is swallowed, so the status strip
        ' below and the flag reset still run.
        Try
            SystRendTask.DataContext = SystRendDS.Tables("REND")
            SystPreviewTask.DataContext = SystRendDS.Tables("PREVIEW")
            ' An unset Tag compares equal to "" in this late-bound test, so nothing is reselected.
            ' Each click handler clears the other list's Tag, which normally leaves only one list
            ' driving the log reload and focus.
            If SystRendTask.Tag <> "" Then
                ' The saved ID is looked up in column 0 of the rebound items, so the selection
                ' survives the DataContext change.
                SystRendTask.SelectedIndex = FindDataColumn(SystRendTask.Items, 0, SystRendTask.Tag)
                SystLogUpdate(SystRendTask.Tag)
                SystRendTask.Focus()
            End If
            If SystPreviewTask.Tag <> "" Then
                SystPreviewTask.SelectedIndex = FindDataColumn(SystPreviewTask.Items, 0, SystPreviewTask.Tag)
                SystLogUpdate(SystPreviewTask.Tag)
                SystPreviewTask.Focus()
            End If
        Catch ex As Exception
        End Try

        If SystRendStatus.Count > 0 Then
            For Each LC As ListClass In SystRendStatus
                ' Labels are matched by ID and created when missing. An empty SystRendStatus
                ' clears the whole panel instead.
                Dim LCL As Label = SystRendStatusFind(LC)
                LCL.Tag = LC.ID
                ' Only the RenderM and RenderW types set a letter; other types keep the label's
                ' current content.
                Select Case LC.Type
                    Case CStr(Globals.RenderM)
                        LCL.Content = "M"
                    Case CStr(Globals.RenderW)
                        LCL.Content = "W"
                End Select
                LCL.ToolTip = LC.Name
                ' Colour by value: below 16 is lime, 16 through 300 is yellow and above 300 is
                ' red; for example, 120 gives yellow.
                Select Case LC.Value
                    Case Is < 16
                        LCL.Background = Brushes.Lime
                    Case 16 To 300
                        LCL.Background = Brushes.Yellow
                    Case Is > 300
                        LCL.Background = Brushes.Red
                End Select
            Next
        Else
            SystRendStatusPanel.Children.Clear()
        End If

        ' Cleared only after all UI work is done, so code that checks this flag sees a finished
        ' update.
        Globals.SystUpdateWait = False

    End Sub

    ''' <summary>
    ''' Searches SystRendStatusPanel for the label whose Tag equals the entry's ID. Every child is
    ''' cast to Label, so the panel must hold only labels. On no match, a new bold, centred label 20
    ''' wide is appended and returned with no Tag; the caller sets Tag so the next refresh finds it.
    ''' </summary>
    Private Function SystRendStatusFind(ByVal LC As ListClass) As Label

        Dim RL As Label

        RL = Nothing
        For Each Testing As Label In SystRendStatusPanel.Children
            If Testing.Tag = LC.ID Then
                RL = Testing
                Exit For
            End If
        Next
        If RL Is Nothing Then
            RL = New Label
            RL.FontSize = 13
            RL.FontWeight = FontWeights.Bold
            RL.Width = 20
            RL.HorizontalContentAlignment = HorizontalAlignment.Center
            RL.Padding = New Thickness(0)
            RL.Margin = New Thickness(0, 0, 1, 0)
            SystRendStatusPanel.Children.Add(RL)
        End If

        Return RL

    End Function

    ''' <summary>
    ''' Blanks all three count labels when the worker completes, so no stale "next at" time stays on
    ''' screen.
    ''' </summary>
    Private Sub SystRend_End(ByVal sender As [Object], ByVal e As RunWorkerCompletedEventArgs)

        SystRendLabel.Content = ""
        SystPreviewLabel.Content = ""
        SystLogLabel.Content = ""

    End Sub

    ''' <summary>
    ''' Switches SystTaskWhere between tasks updated today and tasks whose status ends in "ing",
    ''' such as Running or Cancelling. It then raises the same force flag the refresh button uses.
    ''' </summary>
    Private Sub SystRendShowAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SystRendShowAll.Click

        If SystRendShowAll.IsChecked Then
            ' Matches when the first ten characters of RTUpdate equal today's date in yyyy-mm-dd
            ' form.
            SystTaskWhere = " LEFT(rendertask.RTUpdate,10) = DATE_FORMAT(CURDATE(),'%Y-%m-%d')"
        Else
            SystTaskWhere = " RTStatus LIKE '%ing'"
        End If
        SystRendBWForce = True

    End Sub

    ''' <summary>
    ''' RunWorkerAsync throws InvalidOperationException on a busy BackgroundWorker, so a busy worker
    ''' gets the force flag instead.
    ''' </summary>
    Private Sub SystRendTaskRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SystRendTaskRefresh.Click

        If SystRendBW.IsBusy Then
            SystRendBWForce = True
        Else
            SystRendBW.RunWorkerAsync()
        End If

    End Sub

    ''' <summary>
    ''' Double-click asks to cancel a task, which needs a MID in column 1, a nonzero RTID in mods,
    ''' and a status in column 5 of Running, Restarted or Cancelling. Rows whose title in column 6
    ''' already contains "Cancelling Render Task" are skipped.
    ''' </summary>
    Private Sub SystRendTask_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles SystRendTask.MouseDoubleClick

        Dim TaskMID As Long
        Dim RTStatus As String
        Dim TaskTitle As String
        Dim RTID As Long

        If SystRendTask.SelectedItem Is Nothing Then Exit Sub
        Dim SystRendTaskRow As DataRowView = SystRendTask.SelectedItem
        TaskMID = 0
        RTStatus = ""
        TaskTitle = "No title"
        ' Column 0, the task ID, must be present before column 1 is taken as the MID; the
        ' assignment converts that text to Long implicitly.
        If Not String.IsNullOrEmpty(SystRendTaskRow(0).ToString()) Then
            TaskMID = SystRendTaskRow(1).ToString()
        End If
        If TaskMID > 0 Then
            RTID = DBReturn("SELECT RTID FROM mods WHERE MID=" & TaskMID)
            If RTID > 0 Then
                If Not String.IsNullOrEmpty(SystRendTaskRow(5).ToString()) Then
                    RTStatus = SystRendTaskRow(5).ToString()
                End If
                If Not String.IsNullOrEmpty(SystRendTaskRow(6).ToString()) Then
                    TaskTitle = SystRendTaskRow(6).ToString()
                End If
                If Not TaskTitle.Contains("Cancelling Render Task") Then
                    If RTStatus = "Running" Or RTStatus = "Restarted" Or RTStatus = "Cancelling" Then
                        If MsgBox("Cancel Command " & TaskTitle & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Cancel Command?") = MsgBoxResult.Yes Then
                            ' Only rows of this MID that are still Running or Waiting are marked
                            ' Cancelling. The mods row that follows carries Item "RTCC" plus the
                            ' RTID and a Command built from the escaped title.
                            DBExecute("UPDATE rendertask SET RTStatus='Cancelling' WHERE (RTStatus='Running' OR RTStatus='Waiting') AND MID=" & TaskMID, "")
                            DBExecute("INSERT INTO mods SET Type='MOD',Item='RTCC" & RTID & "',Command='Cancelling Render Task " & MySqlHelper.EscapeString(TaskTitle) & "',PID=" & GetRendPID() & ";", "")
                            ' Refreshes at once so the new status appears without waiting for the
                            ' next interval.
                            SystRendTaskRefresh_Click(Nothing, Nothing)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Selecting a render task clears the preview list's Tag, so only this list's ID is restored
    ''' and logged on the next refresh.
    ''' </summary>
    Private Sub SystRendTask_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles SystRendTask.MouseLeftButtonUp

        If SystRendTask.SelectedItem Is Nothing Then Exit Sub
        SystPreviewTask.Tag = ""
        SystRendTask.Tag = GetDataColumn(SystRendTask.SelectedItem, 0, "0")
        SystLogUpdate(SystRendTask.Tag)

    End Sub

    ''' <summary>
    ''' Mirror of the render-list click: it clears the render list's Tag and logs the preview task.
    ''' </summary>
    Private Sub SystPreviewTask_MouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles SystPreviewTask.MouseLeftButtonUp

        If SystPreviewTask.SelectedItem Is Nothing Then Exit Sub
        SystRendTask.Tag = ""
        SystPreviewTask.Tag = GetDataColumn(SystPreviewTask.SelectedItem, 0, "0")
        SystLogUpdate(SystPreviewTask.Tag)

    End Sub

    ''' <summary>
    ''' SystLogSQL carries an {RTID} placeholder, which is replaced with the ID; LIMIT
    ''' SystTaskLogLimit then caps the rows shown. A separate COUNT query gives the full total for
    ''' the label; for example, 120 log rows with a limit of 50 reads "120 in list, 50 shown". On
    ''' any error, the previous log binding and label stay unchanged.
    ''' </summary>
    Private Sub SystLogUpdate(ByVal RTID As String)

        Try
            Dim DA As New MySqlDataAdapter
            Dim DS As New DataSet
            DA.SelectCommand = New MySqlCommand(SystLogSQL.Replace("{RTID}", RTID) & " LIMIT " & SystTaskLogLimit, MySqlConn)
            DA.Fill(DS, "LOG")
            SystLogCount = DBReturn("SELECT Count(RLID) AS CRLID FROM renderlog WHERE RTID=" & RTID)
            SystLogList.DataContext = DS.Tables("LOG")
            If DS.Tables.Contains("LOG") Then
                Select Case SystLogCount
                    Case 0
                        SystLogLabel.Content = "None in list"
                    Case 1 To SystTaskLogLimit
                        SystLogLabel.Content = SystLogCount & " in list"
                    Case Else
                        SystLogLabel.Content = SystLogCount & " in list, " & SystTaskLogLimit & " shown"
                End Select
            Else
                SystLogLabel.Content = ""
            End If
            DBTryClose()
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "System File Handler"

    ''' <summary>
    ''' Lists the subfolders of the share, leaving out the three names in the empty Case. Each one
    ''' becomes a drop-enabled ObjectControl that holds the folder name.
    ''' </summary>
    Private Sub SystRefresh_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SystRefresh.Click

        Dim WorkDirectory As DirectoryInfo
        Dim Directories As Array
        Dim Directory As DirectoryInfo

        SystFolderList.Items.Clear()
        WorkDirectory = New DirectoryInfo("\\" & MainDB & "\" & LocalResourcePrefix)
        Directories = WorkDirectory.GetDirectories
        For Each Directory In Directories
            Select Case Directory.Name
                Case "Fonts", "Z000000", "Z000000 Preview Templates"
                Case Else
                    SystFolderList.Items.Add(New ObjectControl(Directory.Name) With {.AllowDrop = True})
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Opens the selected folder in Explorer; nothing happens when no folder is selected.
    ''' </summary>
    Private Sub SystFolderList_PreviewMouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles SystFolderList.PreviewMouseDoubleClick

        If SystFolderList.SelectedItem IsNot Nothing Then RunProgram("explorer", "\\" & MainDB & "\" & LocalResourcePrefix & "\" & SystFolderList.SelectedItem.FolderName, False, False)

    End Sub

    ''' <summary>
    ''' Rebuilds the file list for the selected folder. The Z-folder test also sets the delete
    ''' button's Tag for use elsewhere.
    ''' </summary>
    Private Sub SystFolderList_SelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs) Handles SystFolderList.SelectionChanged

        Dim FolderName As String
        Dim WorkDirectory As DirectoryInfo
        Dim Files As Array
        Dim File As FileInfo

        SystFileList.Items.Clear()
        If SystFolderList.SelectedItem Is Nothing Then Exit Sub
        FolderName = SystFolderList.SelectedItem.FolderName
        ' Z folders allow drops only when the name contains "LorbeFen"; the others are marked
        ' "CUSTOMER" on the delete button.
        If CheckIsZFolder(Nothing, FolderName) Then
            If FolderName.Contains("LorbeFen") Then
                SystFolderList.AllowDrop = True
                SystDelete.Tag = ""
            Else
                SystFolderList.AllowDrop = False
                SystDelete.Tag = "CUSTOMER"
            End If
        Else
            SystFolderList.AllowDrop = True
            SystDelete.Tag = ""
        End If
        WorkDirectory = New DirectoryInfo("\\" & MainDB & "\" & LocalResourcePrefix & "\" & FolderName)
        Files = WorkDirectory.GetFiles
        ' Each file except Thumbs.db becomes a 570-wide TextBox. Its Tag keeps the original name,
        ' which SystTBKeyUp compares against the edited text.
        For Each File In Files
            If Not File.Name = "Thumbs.db" Then
                Dim TB As New TextBox
                TB.Width = 570
                TB.Text = File.Name
                TB.Tag = File.Name
                AddHandler TB.PreviewMouseLeftButtonDown, AddressOf SystTBClick
                AddHandler TB.KeyUp, AddressOf SystTBKeyUp
                SystFileList.Items.Add(TB)
            End If
        Next

    End Sub

    Private Sub SystPreviewClear()

        ' A video's UnloadedBehavior is Manual, so it is closed here to release its file.
        For Each Shown As UIElement In SystPreview.Children
            If TypeOf Shown Is MediaElement Then CType(Shown, MediaElement).Close()
        Next
        SystPreview.Children.Clear()

    End Sub

    ''' <summary>
    ''' Builds the path relative to the share from the selected folder and file. The image and video
    ''' tests are independent, so a file matching both filter lists gets both previews.
    ''' </summary>
    Private Sub SystFileList_SelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs) Handles SystFileList.SelectionChanged

        Dim FileName As String

        If SystFileList.SelectedItem Is Nothing Then Exit Sub
        SystPreviewClear()
        FileName = SystFolderList.SelectedItem.FolderName & "\" & SystFileList.SelectedItem.Text

        If FindExt(FileName, Globals.ImageFilters) Then
            Try
                Dim ThisImage As New PictureControl
                ThisImage.Width = SystPreview.ActualWidth
                ThisImage.Height = SystPreview.ActualHeight
                Dim BIM As New BitmapImage
                BIM.BeginInit()
                ' OnLoad reads the whole file during EndInit, so no file handle stays open and the
                ' file can still be renamed. Freezing makes the bitmap read-only and usable across
                ' threads.
                BIM.CacheOption = BitmapCacheOption.OnLoad
                BIM.UriSource = New Uri("\\" & MainDB & "\" & LocalResourcePrefix & "\" & FileName)
                BIM.EndInit()
                If BIM.CanFreeze Then BIM.Freeze()
                ThisImage.Source = BIM
                SystPreview.Children.Add(ThisImage)
            Catch ex As Exception
            End Try
        End If

        If FindExt(FileName, Globals.VideoFilters) Then
            Try
                Dim ThisMedia As MediaElement
                ThisMedia = New MediaElement
                ThisMedia.Width = SystPreview.ActualWidth
                ThisMedia.Height = SystPreview.ActualHeight
                ' The video starts playing on load, muted and stretched to fill the panel.
                ' MediaEnded is handled by RepeatVideo. A failure in either Try simply leaves the
                ' preview empty.
                ThisMedia.LoadedBehavior = MediaState.Play
                ThisMedia.UnloadedBehavior = MediaState.Manual
                ThisMedia.Stretch = Stretch.Fill
                ThisMedia.Volume = 0
                ThisMedia.Source = New Uri("\\" & MainDB & "\" & LocalResourcePrefix & "\" & FileName)
                AddHandler ThisMedia.MediaEnded, AddressOf RepeatVideo
                SystPreview.Children.Add(ThisMedia)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The TextBox takes the mouse press itself, so the row is selected here to make the preview
    ''' follow a click into a name.
    ''' </summary>
    Private Sub SystTBClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

        SystFileList.SelectedItem = sender

    End Sub

    Private Sub SystTBKeyUp(ByVal TB As TextBox, ByVal e As KeyEventArgs)

        Dim FolderName As String

        ' Only Enter commits an edit, and the text passes through RemoveFile before it is compared
        ' with the original name in Tag.
        If e.Key <> Key.Return Then Exit Sub
        TB.Text = RemoveFile(TB.Text)
        ' Nothing is queued when the name is unchanged or already taken. Otherwise the preview is
        ' cleared and the rename added to SystRename; the worker is started only when idle.
        If TB.Tag <> TB.Text Then
            SystPreviewClear()
            FolderName = SystFolderList.SelectedItem.FolderName
            If New FileInfo("\\" & MainDB & "\" & LocalResourcePrefix & "\" & FolderName & "\" & TB.Text).Exists Then
                MsgBox("Content file " & FolderName & "\" & TB.Text & " already exists!", vbOKOnly, "Cannot Rename!")
                Exit Sub
            End If
            ' The queued ContClass holds the new path, the old path, the "Rename" kind and the
            ' text box itself.
            SystRename.Add(New ContClass(0, FolderName & "\" & TB.Text, FolderName & "\" & TB.Tag, "Rename", TB))
            If Not SystBW.IsBusy Then
                STComboAdd("CFR", "Renaming Content File, please wait ...")
                SystBW.RunWorkerAsync()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores the press position as the start point for the drag threshold and for the hit test.
    ''' </summary>
    Private Sub SystFileList_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles SystFileList.PreviewMouseLeftButtonDown

        DragM = e.GetPosition(SystFileList)

    End Sub

    ''' <summary>
    ''' A drag starts only while the left button is held, the pointer has moved past the system
    ''' minimum distance on either axis, and an item is selected.
    ''' </summary>
    Private Sub SystFileList_PreviewMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles SystFileList.PreviewMouseMove

        Dim Dif As Vector
        Dim Data As DataObject

        If e.LeftButton = MouseButtonState.Pressed Then
            Dif = DragM - e.GetPosition(SystFileList)
            If (Math.Abs(Dif.X) > SystemParameters.MinimumHorizontalDragDistance Or Math.Abs(Dif.Y) > SystemParameters.MinimumVerticalDragDistance) AndAlso SystFileList.SelectedItem IsNot Nothing Then
                SystFileSel = Nothing
                ' The hit test at the original press point must land on a row's Border, so a press
                ' outside any row starts no drag. The selected TextBox is carried under the
                ' "SystFile" format.
                VisualTreeHelper.HitTest(SystFileList, Nothing, New HitTestResultCallback(AddressOf SystFileHTest), New PointHitTestParameters(DragM))
                If SystFileSel IsNot Nothing Then
                    If SystFileList.SelectedItem IsNot Nothing Then
                        Data = New DataObject("SystFile", SystFileList.SelectedItem)
                        DragDrop.DoDragDrop(SystFileList, Data, DragDropEffects.Move)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stops at the first Border whose TemplatedParent is a ListBoxItem and stores that item in
    ''' SystFileSel; any other visual lets the walk continue.
    ''' </summary>
    Private Function SystFileHTest(ByVal Result As HitTestResult) As HitTestResultBehavior

        Dim Bord As Border

        If Result.VisualHit.GetType Is GetType(Border) Then
            Bord = Result.VisualHit
            If Bord.TemplatedParent.GetType Is GetType(ListBoxItem) Then
                SystFileSel = Bord.TemplatedParent
                Return HitTestResultBehavior.Stop
            End If
        End If
        Return HitTestResultBehavior.Continue

    End Function

    ''' <summary>
    ''' While something is dragged over the folder list, hit-tests the pointer position to move the
    ''' highlight to the folder underneath.
    ''' </summary>
    Private Sub SystFolderList_DragOver(ByVal sender As Object, ByVal e As DragEventArgs) Handles SystFolderList.DragOver

        VisualTreeHelper.HitTest(SystFolderList, Nothing, New HitTestResultCallback(AddressOf SystFolderHT), New PointHitTestParameters(e.GetPosition(SystFolderList)))

    End Sub

    ''' <summary>
    ''' Walks up from the hit TextBlock through Parent until it reaches an ObjectControl. If the
    ''' chain ends first, the exception is caught and the hit test continues.
    ''' </summary>
    Private Function SystFolderHT(ByVal Result As HitTestResult) As HitTestResultBehavior

        Dim Text As TextBlock
        Dim Parent As Object

        If Result.VisualHit.GetType Is GetType(TextBlock) Then
            Try
                Text = Result.VisualHit
                Parent = Text.Parent
                Do Until Parent.GetType Is GetType(ObjectControl)
                    Parent = Parent.Parent
                Loop
                ' The previous target is unhighlighted before being replaced, so only one folder
                ' stays outlined. SystFileSel is shared with the file-drag hit test, so on the
                ' first pass this clears the border of the dragged row.
                SystFolderGF(False)
                SystFileSel = Parent
                SystFolderGF(True)
                Return HitTestResultBehavior.Stop
            Catch ex As Exception
            End Try
        End If
        Return HitTestResultBehavior.Continue

    End Function

    ''' <summary>
    ''' True outlines the stored control in light blue and scrolls it into view; False resets the
    ''' border to transparent. It does nothing when nothing is stored.
    ''' </summary>
    Private Sub SystFolderGF(ByVal DoIt As Boolean)

        If SystFileSel Is Nothing Then Exit Sub
        If DoIt Then
            SystFileSel.BorderBrush = Brushes.LightBlue
            SystFileSel.BringIntoView()
        Else
            SystFileSel.BorderBrush = Brushes.Transparent
        End If

    End Sub

#End Region

End Class
