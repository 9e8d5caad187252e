' Loads a template record from the MySQL database into the template tab and sizes its drawing
' canvas to the chosen screen count and orientation. It also clears canvas children and the
' resources they hold, and handles keyboard, mouse-wheel zoom and edge auto-scroll on the scroll
' viewer. TempUpdate is the main path: it resets and disables controls, reads the template row,
' rebuilds the canvas through TempCanvasSetup, then loads or clears the objects and auto-zooms.
' The shared TemplateA flag marks unapplied changes: edit handlers set it, TempUpdate resets it,
' and preview refuses to run while it is set. TCRsta values 4 and 5 mark point-picking modes,
' which focus loss and Escape cancel.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports MySql.Data.MySqlClient
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Works depth-first. Group objects of this template name child templates as TID &amp; "GROUP"
    ''' &amp; OID, so TID 7 with OID 3 gives "7GROUP3". Each found child is deleted recursively
    ''' before this template's own objects, effects and row are removed.
    ''' </summary>
    Private Sub TempDelGroup(ByVal TID As Long)
        'Delete all Groupped Templates that have the GROUPID of TID
        Dim dr As MySqlDataReader = DBRead("SELECT OID FROM tempobject WHERE Type LIKE 'Group%' AND TID=" & TID & ";")
        ' Child names are gathered first and the reader is closed before any nested lookup runs,
        ' so no reader is left open while the recursive calls issue their own queries.
        Dim Temps As New List(Of String)
        If dr IsNot Nothing Then
            While dr.Read
                Temps.Add(TID & "GROUP" & dr.GetInt32(0))
            End While
            dr.Close()
        End If
        For Each TempGroup In Temps
            Dim GTID As Long = DBReturn("SELECT TID FROM template WHERE Name='" & TempGroup & "';")
            ' A result of zero or less means no template has that name, so nothing is recursed
            ' into.
            If GTID > 0 Then TempDelGroup(GTID)
        Next
        DBExecute("DELETE FROM tempobject WHERE TID=" & TID, "")
        DBExecute("DELETE FROM tempeffect WHERE TID=" & TID, "")
        DBExecute("DELETE FROM template WHERE TID=" & TID, "")
    End Sub

    ''' <summary>
    ''' SIndex -1 means there are no templates. -2 only matters when nothing is selected: it allows
    ''' up to 14 screens instead of 1.
    ''' </summary>
    Private Sub TempUpdate(ByVal SIndex As Long)
        Dim TC, TemID As Long
        TC = 0
        TemID = 0
        Dim RC As Boolean = False
        Dim TLog As String = ""
        Dim IsOK As Boolean
        If SIndex = -1 Then
            'No templates
            IsOK = False
        Else
            IsOK = True
            ' Editing needs the fifth character of AccessLevel to read as 2 or more. Val gives 0
            ' for a non-digit, so any other character blocks editing.
            If Val(Mid(AccessLevel, 5, 1)) < 2 Then IsOK = False
        End If
        TempApp.IsEnabled = IsOK
        TempChan.Visibility = Visibility.Collapsed
        TempDis.IsEnabled = IsOK
        ShowProp("000000000000000000000000100000000000000", False, False)
        BackgroundG.Visibility = Visibility.Visible
        ' Disables editing and shows the wait cursor during the load. The cursor is cleared later,
        ' either in the RC branch or by TempEnable(True) or the explicit reset when IsOK is false.
        TempEnable(False)
        If TempList.SelectedIndex < 0 Then
            'No applicable list section selected
            TempList.Tag = -1
            TempName.Text = ""
            TempCID.Text = ""
            PortraitV.IsChecked = False
            ScreensV.Value = 1
            If SIndex = -2 Then
                ScreensV.Max = 14
            Else
                ScreensV.Max = 1
            End If
        Else
            'Load Template from the database into the Template Tab's Controls
            TempCanvasClear()
            TempList.Tag = TempList.SelectedIndex
            TemID = CType(TempList.SelectedItem.Tag, Long)
            ' A template counts as read-only (RC) if its list entry is drawn green, or if column 4
            ' of its row is non-zero.
            If CType(TempList.SelectedItem, TextBlock).Foreground.ToString = Brushes.Green.ToString Then RC = True
            ' Columns are read by position: 1 name, 2 background brush, 3 the value preselected in
            ' TempCID, 4 the read-only flag, 5 screen count, 6 portrait flag. Only the first row
            ' is read.
            Dim dr As MySqlDataReader = DBRead("SELECT * FROM template WHERE TID=" & TemID)
            If dr IsNot Nothing Then
                dr.Read()
                TempName.Text = dr.GetValue(1).ToString
                TempCanvas.Background = DBSetBrush(dr.GetValue(2), "", "Background")
                TC = Val(dr.GetValue(3))
                If dr.GetInt16(4) <> 0 Then RC = True
                ScreensV.Value = dr.GetInt16(5)
                ScreensV.Max = 14
                If dr.GetInt16(6) = 0 Then
                    PortraitV.IsChecked = False
                Else
                    PortraitV.IsChecked = True
                End If
                dr.Close()
                TempName.Focus()
            End If
            ' Runs whether or not the read returned a reader.
            Globals.DBTryClose()
        End If
        ' A UCID of 1 lists every entry. Otherwise only entries matching the selected customer's
        ' CID are listed. In both cases TC is preselected.
        If UCID = 1 Then
            FillList("TempCID", "", TC)
        Else
            FillList("TempCID", "WHERE CID=" & GetID(SelCust.SelectedItem), TC)
        End If
        ' Filling TempName and TempCID above raises their change handlers, which set TemplateA, so
        ' the flag is cleared here. It is cleared again after loading.
        TemplateA = False
        ' False suppresses the layout-change warning, since this is a load and not a user edit.
        TempCanvasSetup(False)
        If TemID > 0 Then
            'If Template selected then Load
            TempLoadDB(TemID)
        Else
            TempCanvasClear()
        End If
        ' Read-only templates keep the edit controls disabled and enable only listing, copying and
        ' (for UCID 1) deleting. Editable ones are fully enabled only when access allows.
        If RC Then
            TempObject.IsEnabled = True
            TempCopy.IsEnabled = True
            TempCopyObject.IsEnabled = True
            If UCID = 1 Then
                TempDel.IsEnabled = True
            Else
                TempDel.IsEnabled = False
            End If
            TempScroll.Visibility = Visibility.Visible
            TempIsMain.Visibility = Visibility.Visible
            Mouse.OverrideCursor = Nothing
        Else
            TempDel.IsEnabled = True
            If IsOK Then
                TempEnable(IsOK)
            Else
                Mouse.OverrideCursor = Nothing
            End If
            TempIsMain.Visibility = Visibility.Collapsed
        End If
        STLog.Text = TLog
        FontsNew.Clear()
        ' Loading objects can also set TemplateA, so it is reset once more before auto-zoom fits
        ' the new canvas.
        TemplateA = False
        TempAutoZoom_Click(Me, Nothing)
    End Sub

    ''' <summary>
    ''' Turns the tab's edit controls on or off together and shows the wait cursor while they are
    ''' disabled.
    ''' </summary>
    Private Sub TempEnable(ByVal IsE As Boolean)
        TempApp.IsEnabled = IsE
        TempDis.IsEnabled = IsE
        TempName.IsEnabled = IsE
        TempCID.IsEnabled = IsE
        TempObject.IsEnabled = IsE
        If IsE Then
            TempScroll.Visibility = Visibility.Visible
        Else
            TempScroll.Visibility = Visibility.Hidden
        End If
        TempPropS.IsEnabled = IsE
        TempPreview.IsEnabled = IsE
        AlignLV.IsEnabled = IsE
        AlignMV.IsEnabled = IsE
        AlignRV.IsEnabled = IsE
        AlignTV.IsEnabled = IsE
        AlignCV.IsEnabled = IsE
        AlignBV.IsEnabled = IsE
        GroupV.IsEnabled = IsE
        PortraitV.IsEnabled = IsE
        ScreensV.IsEnabled = IsE
        TempCopy.IsEnabled = IsE
        TempCutObject.IsEnabled = IsE
        TempCopyObject.IsEnabled = IsE
        TempPasteObject.IsEnabled = IsE
        TempDelObject.IsEnabled = IsE
        If IsE Then
            Mouse.OverrideCursor = Nothing
        Else
            Mouse.OverrideCursor = Cursors.Wait
        End If
        ' Toolbar buttons need an access digit of 3 or more. Only the local copy of IsE is
        ' lowered, after the other controls were already set.
        If Val(Mid(AccessLevel, 5, 1)) < 3 Then IsE = False
        ' Each of TempTB1 to TempTB12 must exist in TempT's name scope, because FindName returns
        ' Nothing for a missing name. Button 12 is also enabled only when UsingRender is set.
        For I = 1 To 12
            If I = 12 And IsE Then
                If UsingRender Then
                    TempT.FindName("TempTB" & I).IsEnabled = IsE
                Else
                    TempT.FindName("TempTB" & I).IsEnabled = False
                End If
            Else
                TempT.FindName("TempTB" & I).IsEnabled = IsE
            End If
        Next
        TempCanvas.Visibility = Visibility.Visible
        ' Pumps pending UI work so the changes render before keyboard focus moves to the scroll
        ' viewer.
        Globals.DoEvents()
        Keyboard.Focus(TempScroll)
    End Sub

    ''' <summary>
    ''' Removes every canvas child except index 0. It walks backwards so each removal does not shift
    ''' the indexes still to be visited. TempDisable is held true for the whole clear.
    ''' </summary>
    Private Sub TempCanvasClear()
        TempDisable = True
        For I = TempCanvas.Children.Count - 1 To 1 Step -1
            Dim El As Object = TempCanvas.Children(I)
            ' Types are matched by their full name string, and El is Object, so the Source, Clear
            ' and Close calls are late-bound.
            Select Case El.GetType.ToString
                Case "BraleTra.PictureControl"
                    El.Source = Nothing
                Case "System.Windows.Controls.MediaElement"
                    If El.Source IsNot Nothing Then
                        Dim URIV As Uri = El.Source
                        El.Source = Nothing
                        ' Only media files under TempPath are deleted. The source is released
                        ' first and pending UI work is pumped before the delete, and delete
                        ' failures are ignored.
                        If URIV.LocalPath.Contains(TempPath.FullName) Then
                            Dim DF As New FileInfo(URIV.LocalPath)
                            If DF.Exists Then
                                Globals.DoEvents()
                                Try
                                    DF.Delete()
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
                Case "BraleTra.SlideShow"
                    El.Clear()
                Case "Awesomium.Windows.Controls.WebControl"
                    El.Close()
                Case "System.Windows.Controls.Canvas"
                    TempDeleteGroup(El)
            End Select
            TempCanvas.Children.Remove(El)
        Next
        TempCanvas.Background = Brushes.Transparent
        TempObject.Items.Clear()
        ' Unregisters every name recorded in TONN, ignoring names that are already gone, then
        ' empties the list.
        For Each TEName In TONN
            Try
                Me.UnregisterName(TEName)
            Catch ex As Exception
            End Try
        Next
        TONN.Clear()
        TCResize.Visibility = Visibility.Collapsed
        TempDisable = False
    End Sub

    ''' <summary>
    ''' The canvas spans ScreensV screens and has one screen of margin on each side of the paper.
    ''' For example, with a 1920x1080 default in landscape and 2 screens, the canvas is 3840x1080 at
    ''' (1920,1080) on paper 7680x3240. In portrait the width and height swap roles.
    ''' </summary>
    Private Sub TempCanvasSetup(ByVal ConfirmChange As Boolean)
        'Resize and Re-Position Canvas
        If TempCanvas.Children.Count > 1 And ConfirmChange Then MsgBox("Template contains Objects, Objects will not be moved or re-sized to fit new layout!", MsgBoxStyle.Information, "Change Layout")
        If PortraitV.IsChecked.GetValueOrDefault Then
            TempWidth = Globals.DefaultHeight * ScreensV.Value
            TempHeight = Globals.DefaultWidth
            TempPaper.Width = TempWidth + (Globals.DefaultHeight * 2)
            TempPaper.Height = TempHeight + (TempHeight * 2)
            TempRectangle.SetValue(Canvas.LeftProperty, Globals.DefaultHeight)
            TempRectangle.SetValue(Canvas.TopProperty, Globals.DefaultWidth)
            TempCanvas.SetValue(Canvas.LeftProperty, Globals.DefaultHeight)
            TempCanvas.SetValue(Canvas.TopProperty, Globals.DefaultWidth)
            TempSetLines(Globals.DefaultHeight)
        Else
            TempWidth = Globals.DefaultWidth * ScreensV.Value
            TempHeight = Globals.DefaultHeight
            TempPaper.Width = TempWidth + (Globals.DefaultWidth * 2)
            TempPaper.Height = TempHeight + (Globals.DefaultHeight * 2)
            TempRectangle.SetValue(Canvas.LeftProperty, Globals.DefaultWidth)
            TempRectangle.SetValue(Canvas.TopProperty, Globals.DefaultHeight)
            TempCanvas.SetValue(Canvas.LeftProperty, Globals.DefaultWidth)
            TempCanvas.SetValue(Canvas.TopProperty, Globals.DefaultHeight)
            TempSetLines(Globals.DefaultWidth)
        End If
        TempRectangle.Width = TempWidth
        TempRectangle.Height = TempHeight
        TempCanvas.Width = TempWidth
        TempCanvas.Height = TempHeight
        ' These horizontal lines sit at the top and bottom edges of the canvas band on the paper.
        PaperTopLine.Y1 = TempHeight
        PaperTopLine.Y2 = TempHeight
        PaperMidLine.Y1 = TempHeight * 2
        PaperMidLine.Y2 = TempHeight * 2
        PaperTopLine.X2 = TempPaper.Width
        PaperMidLine.X2 = TempPaper.Width
    End Sub

    Private Sub TempSetLines(ByVal Amount As Double)
        For I As Integer = 1 To ScreensV.Value + 1
            Dim TPX As Line = TempPaper.FindName(If(I < 7, "TPX", "GuideLine") & I)
            TPX.X1 = Amount * I
            TPX.X2 = Amount * I
        Next
    End Sub

    ''' <summary>
    ''' Switching orientation warns if objects exist, then refits the zoom and marks the template
    ''' changed.
    ''' </summary>
    Private Sub TempPort_Click(sender As Object, e As RoutedEventArgs) Handles PortraitV.Click
        TempCanvasSetup(True)
        TempAutoZoom_Click(Me, Nothing)
        TemplateA = True
    End Sub

    Private Sub ScreensV_UpdateValue() Handles ScreensV.UpdateValue
        TempCanvasSetup(False)
        TempAutoZoom_Click(Me, Nothing)
        TemplateA = True
    End Sub

    Private Sub TempName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TempName.TextChanged
        TemplateA = True
    End Sub

    Private Sub TempCID_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TempCID.SelectionChanged
        TemplateA = True
    End Sub

    ''' <summary>
    ''' When the toolbar overflows, its viewport is shorter than its actual height. The difference
    ''' pushes the editing area down, so an actual height of 40 with a viewport of 23 gives a top
    ''' margin of 23 + 17.
    ''' </summary>
    Private Sub TempToolBar1_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles TempToolBar1.ScrollChanged
        If TempToolBar1.ViewportHeight = TempToolBar1.ActualHeight Then
            TempScroll.Margin = New Thickness(6, 23, 0, 6)
            TempScrollL.Margin = New Thickness(6, 0, 0, 0)
        Else
            Dim OffsetV As Double = TempToolBar1.ActualHeight - TempToolBar1.ViewportHeight
            TempScroll.Margin = New Thickness(6, 23 + OffsetV, 0, 6)
            TempScrollL.Margin = New Thickness(6, OffsetV, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' A pending toolbar tool (TempTB.Tag) is cleared only if the mouse is outside the scroll
    ''' viewer when focus leaves. Point-picking modes 4 and 5 are cancelled either way.
    ''' </summary>
    Private Sub TempScroll_LostFocus(sender As Object, e As RoutedEventArgs) Handles TempScroll.LostFocus
        If TempTB.Tag <> "" Then
            Dim MousePos As Point = Mouse.GetPosition(TempScroll)
            If MousePos.X > 0 And MousePos.X < TempScroll.ActualWidth And MousePos.Y > 0 And MousePos.Y < TempScroll.ActualHeight Then
            Else
                TempTB.Tag = ""
                STLog.Text = ""
            End If
        End If
        If TCRsta = 4 Or TCRsta = 5 Then TempCancelPoint()
    End Sub

    ''' <summary>
    ''' Mode 4 resets the "from" point text. Any other mode (5 in practice) resets the "to" point
    ''' text.
    ''' </summary>
    Private Sub TempCancelPoint()
        TempCanvasCursor(Cursors.Arrow)
        If TCRsta = 4 Then
            EffectFromPointV.Text = "Original Position"
        Else
            EffectToPointV.Text = "Original Position"
        End If
        TCRsta = 0
        STLog.Text = ""
    End Sub

    ''' <summary>
    ''' Keys are left alone when focus is in the properties, list or name panes, so those fields
    ''' keep normal editing. Arrows nudge the selection by one unit through the same update handlers
    ''' the spin boxes use. Ctrl shortcuts need Control as the only modifier.
    ''' </summary>
    Private Sub TempDP_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles TempDP.PreviewKeyDown
        If Not DisableControls Then
            Dim TabV As String = ""
            If TempPropS.IsKeyboardFocusWithin Then TabV = "Props"
            If TempListG.IsKeyboardFocusWithin Then TabV = "List"
            If TempNameG.IsKeyboardFocusWithin Then TabV = "Name"
            If TabV = "Props" Or TabV = "List" Or TabV = "Name" Then
            Else
                Select Case e.Key
                    Case Key.Up
                        TopV.Value -= 1
                        TopV_UpdateValue()
                        e.Handled = True
                    Case Key.Down
                        TopV.Value += 1
                        TopV_UpdateValue()
                        e.Handled = True
                    Case Key.Left
                        LeftV.Value -= 1
                        LeftV_UpdateValue()
                        e.Handled = True
                    Case Key.Right
                        LeftV.Value += 1
                        LeftV_UpdateValue()
                        e.Handled = True
                    Case Key.Delete
                        ' Deleting is blocked while TempIsMain is shown, which TempUpdate does
                        ' only for read-only templates.
                        If TempIsMain.Visibility <> Visibility.Visible Then TempDeleteObject()
                        e.Handled = True
                    Case Key.Escape
                        If TCRsta = 4 Or TCRsta = 5 Then TempCancelPoint() : e.Handled = True
                    Case Key.A
                        If Keyboard.Modifiers = ModifierKeys.Control Then
                            For Each OB As ObjectControl In TempObject.Items
                                TempObject.SelectedItems.Add(OB)
                            Next
                            e.Handled = True
                        End If
                    Case Key.X
                        If Keyboard.Modifiers = ModifierKeys.Control Then
                            TempCutCopyPaste("CUT")
                            e.Handled = True
                        End If
                    Case Key.C
                        If Keyboard.Modifiers = ModifierKeys.Control Then
                            TempCutCopyPaste("COPY")
                            e.Handled = True
                        End If
                    Case Key.V
                        If Keyboard.Modifiers = ModifierKeys.Control Then
                            TempCutCopyPaste("PASTE")
                            e.Handled = True
                        End If
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' While dragging with the left button, a pointer within 15 pixels of a viewport edge scrolls
    ''' one unit per move event. NotScroll limits this to drags that began inside the viewport.
    ''' </summary>
    Private Sub TempScroll_MouseMove(sender As Object, e As MouseEventArgs) Handles TempScroll.MouseMove
        Dim MousePos As Point = e.GetPosition(TempScroll)
        If e.LeftButton = MouseButtonState.Pressed And NotScroll Then
            If TempScroll.ComputedHorizontalScrollBarVisibility = Visibility.Visible Then
                If MousePos.X < 15 Then TempScroll.ScrollToHorizontalOffset(TempScroll.HorizontalOffset - 1)
                If MousePos.X > (TempScroll.ViewportWidth - 15) And MousePos.X < TempScroll.ViewportWidth Then TempScroll.ScrollToHorizontalOffset(TempScroll.HorizontalOffset + 1)
            End If
            If TempScroll.ComputedVerticalScrollBarVisibility = Visibility.Visible Then
                If MousePos.Y < 15 Then TempScroll.ScrollToVerticalOffset(TempScroll.VerticalOffset - 1)
                If MousePos.Y > (TempScroll.ViewportHeight - 15) And MousePos.Y < TempScroll.ViewportHeight Then TempScroll.ScrollToVerticalOffset(TempScroll.VerticalOffset + 1)
            End If
        End If
    End Sub

    Private Sub TempScroll_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles TempScroll.PreviewMouseDown
        If e.MiddleButton = MouseButtonState.Pressed Then TempAutoZoom_Click(sender, Nothing)
    End Sub

    ''' <summary>
    ''' The viewport size excludes the scroll bars, so a press on a scroll bar sets NotScroll false
    ''' and prevents auto-scroll.
    ''' </summary>
    Private Sub TempScroll_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles TempScroll.PreviewMouseLeftButtonDown
        Dim MousePos As Point = e.GetPosition(TempScroll)
        If MousePos.X < TempScroll.ViewportWidth And MousePos.Y < TempScroll.ViewportHeight Then
            NotScroll = True
        Else
            NotScroll = False
        End If
    End Sub

    ''' <summary>
    ''' Each wheel event changes zoom by 5 regardless of delta size. The paper point under the
    ''' cursor is then kept fixed. If it read x 500 before and 480 after at 110%, the horizontal
    ''' offset grows by 20 × 1.1 = 22.
    ''' </summary>
    Private Sub TempScroll_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles TempScroll.PreviewMouseWheel
        Dim PosBefore As Point = e.GetPosition(TempPaper)
        If e.Delta > 0 Then
            TempZoom.Value += 5
            TempZoom_UpdateValue()
        End If
        If e.Delta < 0 Then
            TempZoom.Value -= 5
            TempZoom_UpdateValue()
        End If
        ' Forces layout so the position measured after the zoom reflects the new scale.
        TempScroll.UpdateLayout()
        Dim PosAfter As Point = e.GetPosition(TempPaper)
        If TempScroll.ComputedHorizontalScrollBarVisibility = Visibility.Visible Then
            TempScroll.ScrollToHorizontalOffset(TempScroll.HorizontalOffset - ((PosAfter.X - PosBefore.X) * (TempZoom.Value / 100)))
        End If
        If TempScroll.ComputedVerticalScrollBarVisibility = Visibility.Visible Then
            TempScroll.ScrollToVerticalOffset(TempScroll.VerticalOffset - ((PosAfter.Y - PosBefore.Y) * (TempZoom.Value / 100)))
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Preview loads the template from the database by its ID, so unapplied edits (TemplateA) must
    ''' be saved first.
    ''' </summary>
    Private Sub TempPreview_Click(sender As Object, e As RoutedEventArgs) Handles TempPreview.Click
        If TempList.SelectedItem IsNot Nothing Then
            If TemplateA Then
                MsgBox("You must apply changes before you can Preview the Template!", MsgBoxStyle.Exclamation, "Apply Changes!")
            Else
                PreviewTemplate(CType(TempList.SelectedItem.Tag, Long))
            End If
        End If
    End Sub

End Class
