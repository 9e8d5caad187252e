' Drives two editors in the main window: a signage template picker and a weekly schedule grid. In
' the picker, templates are double-clicked or dragged from DigiTempList into DigiSignList, and
' their run times are summed and saved as ordered rows of the digilist table. In the scheduler,
' choosing a playlist reloads the available signs and rebuilds a grid of labels, 48 slots per
' column, from the schedule table. Mouse handlers share state through DragM (the last press point)
' and DigiSignSel (set by the hit-test callback). Edits set DigitalA, and switching lists or
' discarding goes through CheckChanges first.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2.Core
Imports MySql.Data.MySqlClient

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''DigiLists
    Private Sub DigiTempList_PreviewMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DigiTempList.PreviewMouseDoubleClick
        ' Cleared so that after the hit test it is non-null only if the point at DragM, the last
        ' left-button press, lies on an item rather than on empty list space.
        DigiSignSel = Nothing
        VisualTreeHelper.HitTest(DigiTempList, Nothing, AddressOf DigiTempHTest, New PointHitTestParameters(DragM))
        If DigiSignSel IsNot Nothing AndAlso DigiTempList.SelectedItem IsNot Nothing Then
            ' DigiDisable is held True while the new item is built and wired, and is cleared
            ' before the item joins DigiSignList.
            DigiDisable = True
            Dim SIdx As Long = DigiSignList.SelectedIndex
            DigiSignSel = Nothing
            ' The new entry copies the text, the Tag (the template id) and the tooltip from the
            ' selected template row.
            Dim DItm As New DigiTempListItem
            DItm.DigiName = DigiTempList.SelectedItem.Text
            DItm.TemplateId = DigiTempList.SelectedItem.Tag
            DItm.ToolTip = DigiTempList.SelectedItem.ToolTip
            DigiTempListItemAddHandlers(DItm)
            DigiDisable = False
            ' The new entry is appended at the end, the total is recomputed and the selection
            ' moves to the new last item.
            DigiSignList.Items.Add(DItm)
            DigiTotal()
            DigiSignList.SelectedIndex = DigiSignList.Items.Count - 1
            DigitalA = True
        End If
    End Sub
    Private Sub DigiTempList_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles DigiTempList.PreviewMouseLeftButtonDown
        ' Recorded in list coordinates; it serves both as the drag origin and as the hit point for
        ' a double-click.
        DragM = e.GetPosition(DigiTempList)
    End Sub
    Private Sub DigiTempList_PreviewMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles DigiTempList.PreviewMouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Dim Diff As Vector = DragM - e.GetPosition(DigiTempList)
            ' A drag starts only once the pointer passes the system threshold on either axis. With
            ' a 4 px threshold, a 5 px horizontal move starts it and a 3 px move does not.
            If Math.Abs(Diff.X) > SystemParameters.MinimumHorizontalDragDistance Or Math.Abs(Diff.Y) > SystemParameters.MinimumVerticalDragDistance Then
                If DigiTempList.SelectedItem IsNot Nothing Then
                    DigiSignSel = Nothing
                    VisualTreeHelper.HitTest(DigiTempList, Nothing, AddressOf DigiTempHTest, New PointHitTestParameters(DragM))
                    If DigiSignSel IsNot Nothing AndAlso DigiTempList.SelectedItem IsNot Nothing Then
                        ' The payload is keyed by the format name "DigiTemp", so a drop handler
                        ' must ask for that exact name.
                        Dim DD As New DataObject("DigiTemp", DigiTempList.SelectedItem)
                        ' DoDragDrop blocks until the drop finishes or is cancelled.
                        DragDrop.DoDragDrop(DigiTempList, DD, DragDropEffects.Move)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Hit-test callback: stops at the first Border whose templated parent is exactly a ListBoxItem
    ''' and stores that item in DigiSignSel; any other visual lets the walk continue.
    ''' </summary>
    Private Function DigiTempHTest(ByVal Result As HitTestResult) As HitTestResultBehavior
        If Result.VisualHit.GetType Is GetType(Border) Then
            Dim CBrd As Border = Result.VisualHit
            If CBrd.TemplatedParent.GetType Is GetType(ListBoxItem) Then
                DigiSignSel = CBrd.TemplatedParent
                Return HitTestResultBehavior.Stop
            End If
        End If
        Return HitTestResultBehavior.Continue
    End Function
    Private Sub DigiTempFilter_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles DigiTempFilter.KeyUp
        ' Enter applies the filter text: the button shows "X" when text is present and "Go" when
        ' it is empty. The list is reloaded only if CheckChanges returns True.
        If e.Key = Key.Enter Then
            If CheckChanges(Tabs.SelectedIndex) Then
                If DigiTempFilter.Text.Length > 0 Then
                    DigiTempFilterGo.Content = "X"
                Else
                    DigiTempFilterGo.Content = "Go"
                End If
                DigiTempListFillList(0)
            End If
        End If
    End Sub
    Private Sub DigiTempFilterGo_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DigiTempFilterGo.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' The button caption is the filter state: "Go" turns filtering on and "X" turns it
            ' off, and the list is refilled either way.
            If DigiTempFilterGo.Content = "Go" Then
                DigiTempFilterGo.Content = "X"
            Else
                DigiTempFilterGo.Content = "Go"
            End If
            DigiTempListFillList(0)
        End If
    End Sub
    Private Sub DigiTempListFillList(ByVal SelID As Long)
        ' The caption, not the textbox, decides whether to filter. With "X", the text is passed
        ' through DBs and wrapped as WHERE Template.Name LIKE '%text%'.
        If DigiTempFilterGo.Content = "X" Then
            Dim Filt As String = " LIKE '%" & DBs(DigiTempFilter.Text) & "%'"
            FillList("DigiTempList", "WHERE Template.Name" & Filt, SelID)
        Else
            FillList("DigiTempList", "", SelID)
        End If
    End Sub
    ''' <summary>
    ''' Every item placed in DigiSignList needs these handlers, or its remove, set-all, tooltip,
    ''' edit and double-click actions do nothing.
    ''' </summary>
    Private Sub DigiTempListItemAddHandlers(ByVal DItm As DigiTempListItem)
        AddHandler DItm.Remove_Click, AddressOf DigiTempListRemove
        AddHandler DItm.SetAll, AddressOf DigiTempListSetAll
        AddHandler DItm.ToolTipClosing, AddressOf VideoTTClose
        AddHandler DItm.ToolTipOpening, AddressOf VideoTTOpen
        AddHandler DItm.UpdateValue, AddressOf DigiTempListUpdate
        AddHandler DItm.Name_DoubleClick, AddressOf DigiTempDoubleClick
    End Sub
    Private Sub DigiTempListUpdate(ByVal Type As String)
        DigitalA = True
        ' Any edit marks the list as changed, but only a Runtime edit changes the total.
        If Type = "Runtime" Then DigiTotal()
    End Sub
    Private Sub DigiTempListRemove(ByVal Sender As DigiTempListItem)
        If Sender IsNot Nothing Then
            DigiSignList.Items.Remove(Sender)
            DigiTotal()
            DigitalA = True
        End If
    End Sub
    Private Sub DigiTempDoubleClick(ByVal sender As Object)
        If CheckChanges(Tabs.SelectedIndex) Then
            ' Switches the view with UpdateControl(4, "", 0), then selects the TempList row whose
            ' Tag equals the item's TemplateId. If no row matches, nothing is selected.
            UpdateControl(4, "", 0)
            For Each TLst As TextBlock In TempList.Items
                If TLst.Tag = sender.TemplateId Then
                    TempList.SelectedItem = TLst
                    Exit Sub
                End If
            Next
        End If
    End Sub
    Private Sub DigiTempListSetAll(ByVal Type As String, ByVal Value As Object)
        ' Copies one value to every item in the sign list; a Type other than Runtime, Secs or
        ' Trans leaves the items unchanged.
        For Each DLst As DigiTempListItem In DigiSignList.Items
            Select Case Type
                Case "Runtime"
                    DLst.Runtime = Value
                Case "Secs"
                    DLst.TransSecs = Value
                Case "Trans"
                    DLst.Transition = Value
            End Select
        Next
        If Type = "Runtime" Then DigiTotal()
    End Sub
    Private Sub DigiTotal()
        Dim TotRT As Long = 0
        For Each DLst As DigiTempListItem In DigiSignList.Items
            TotRT += DLst.Runtime
        Next
        ' Splits the summed Runtime into a leading part and a remainder of 60, both padded to two
        ' digits. For example, 135 gives Int(2.25)=2 and 135-120=15, shown as "02:15"; 6000 shows
        ' "100:00".
        Dim HMin As Long = Int(TotRT / 60)
        Dim Min As Long = TotRT - HMin * 60
        DigiTotalRT.Content = "Total Run Time (mins) - " & HMin.ToString("00") & ":" & Min.ToString("00")
    End Sub
    Private Sub DigiListSave(ByVal DID As Long)
        Dim SQL As String
        ' A stamp of the user name plus the time to the second is written on every row in this
        ' pass; the closing DELETE keys on it.
        Dim DTime As String = DBs(UName & Format(Now, "yyyyMMddHHmmss"))
        Dim DLvl As Long = 0
        ' OLevel is the item's position, counting from 0, so list order is what gets stored.
        For Each DLst As DigiTempListItem In DigiSignList.Items
            ' ID -1 marks an item not yet saved: it is inserted, and it takes DBLID as its ID so
            ' that a later save updates it.
            If DLst.ID = -1 Then
                SQL = "INSERT INTO digilist (OLevel,RunTime,Transition,TransSecs,DID,TID,Updated) VALUES (" & DLvl & "," & DLst.Runtime & ",'"
                SQL &= DBs(DLst.Transition) & "'," & DLst.TransSecs & "," & DID & "," & DLst.TemplateId & ",'" & DTime & "');"
                DBExecute(SQL, "")
                DLst.ID = DBLID
            Else
                SQL = "UPDATE digilist SET OLevel=" & DLvl & ",RunTime=" & DLst.Runtime & ",Transition='" & DBs(DLst.Transition) & "',TransSecs=" & DLst.TransSecs
                SQL &= ",DID=" & DID & ",TID=" & DLst.TemplateId & ",Updated='" & DTime & "' WHERE DLID=" & DLst.ID & ";"
                DBExecute(SQL, "")
            End If
            DLvl += 1
        Next
        ' Runs after all writes: every row of this sign whose stamp differs from this pass is
        ' deleted, which removes items that were dropped from the list.
        DBExecute("DELETE FROM digilist WHERE DID=" & DID & " AND Updated <> '" & DTime & "';", "")
    End Sub
    Private Sub DigiCID_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles DigiCID.SelectionChanged
        DigitalA = True
    End Sub
    Private Sub DigiName_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles DigiName.TextChanged
        DigitalA = True
    End Sub

    ''Scheduler
    Private Sub SchePlayList_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SchePlayList.SelectionChanged
        ' Tag holds the last accepted index. If CheckChanges refuses, the old index is restored;
        ' the SelectionChanged that this raises finds the index equal to Tag and does nothing.
        If SchePlayList.SelectedIndex <> SchePlayList.Tag Then
            If CheckChanges(Tabs.SelectedIndex) Then
                ScheUpdate(SchePlayList.SelectedIndex)
                SchePlayList.Tag = SchePlayList.SelectedIndex
                ScheC.Tag = GetID(SchePlayList.SelectedItem)
                ScheduleA = False
            Else
                SchePlayList.SelectedIndex = Val(SchePlayList.Tag)
            End If
        End If
    End Sub
    Private Sub ScheDigiList_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ScheDigiList.SelectionChanged
        If ScheDigiList.SelectedItem IsNot Nothing Then
            Dim Dtxt As TextBlock = ScheDigiList.SelectedItem
            ' Mid is 1-based, so this takes characters 2 and 3; for example, text "(AB) Lobby"
            ' gives "AB". These cached values are for painting grid cells.
            ScheSelTxt = Mid(Dtxt.Text, 2, 2)
            ScheSelCol = Dtxt.Background
            ScheSelID = Dtxt.Tag
        Else
            ' Clearing the selection resets the text and brush but keeps the previous ScheSelID.
            ScheSelTxt = ""
            ScheSelCol = Brushes.Transparent
        End If
    End Sub
    Private Sub ScheUpdate(ByVal SIndex As Object)
        Dim CanDo As Boolean = False
        Dim DID As Long = 0
        ' The controls stay disabled during the reload and are re-enabled only if CanDo is True.
        SchePlayList.IsEnabled = False
        ScheDigiList.IsEnabled = False
        ScheZoom.IsEnabled = False
        ScheAutoZoom.IsEnabled = False
        ScheApp.IsEnabled = False
        ScheDis.IsEnabled = False
        ScheChan.Visibility = Visibility.Collapsed
        ' Editing is allowed only when a playlist is selected and the 4th character of AccessLevel
        ' is above 1; for example, "1123" gives Val("3")=3, so editing is allowed.
        If SIndex > -1 AndAlso Val(Mid(AccessLevel, 4, 1)) > 1 Then CanDo = True
        ' Customer id 1 lists every sign; any other customer filters the list by CID.
        If GetID(SelCust.SelectedItem) = 1 Then
            FillList("ScheDigiList", "", DID)
        Else
            FillList("ScheDigiList", "WHERE CID=" & GetID(SelCust.SelectedItem), DID)
        End If
        ScheLoadDB()
        ScheAutoZoom_Click(Nothing, Nothing)
        SchePlayList.IsEnabled = CanDo
        ScheDigiList.IsEnabled = CanDo
        ScheZoom.IsEnabled = CanDo
        ScheAutoZoom.IsEnabled = CanDo
        ScheApp.IsEnabled = CanDo
        ScheDis.IsEnabled = CanDo
        STLog.Text = ""
    End Sub
    Private Sub ScheScroll_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles ScheScroll.MouseMove
        Dim ScrollP As Point = e.GetPosition(ScheScroll)
        ' Auto-scroll by edge: while the button is held after a press inside the viewport, a
        ' pointer within 15 px of an edge moves the view 1 unit for each move event. The check
        ' against the viewport's right and bottom excludes the scrollbar strip.
        If e.LeftButton = Input.MouseButtonState.Pressed And NotScroll Then
            If ScheScroll.ComputedHorizontalScrollBarVisibility = Visibility.Visible Then
                If ScrollP.X < 15 Then ScheScroll.ScrollToHorizontalOffset(ScheScroll.HorizontalOffset - 1)
                If ScrollP.X > ScheScroll.ViewportWidth - 15 And ScrollP.X < ScheScroll.ViewportWidth Then ScheScroll.ScrollToHorizontalOffset(ScheScroll.HorizontalOffset + 1)
            End If
            If ScheScroll.ComputedVerticalScrollBarVisibility = Visibility.Visible Then
                If ScrollP.Y < 15 Then ScheScroll.ScrollToVerticalOffset(ScheScroll.VerticalOffset - 1)
                If ScrollP.Y > ScheScroll.ViewportHeight - 15 And ScrollP.Y < ScheScroll.ViewportHeight Then ScheScroll.ScrollToVerticalOffset(ScheScroll.VerticalOffset + 1)
            End If
        End If
    End Sub
    Private Sub ScheScroll_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ScheScroll.PreviewMouseLeftButtonDown
        Dim ScrollP As Point = e.GetPosition(ScheScroll)
        ' NotScroll is True only for presses inside the viewport, so dragging a scrollbar never
        ' triggers edge scrolling.
        If ScrollP.X < ScheScroll.ViewportWidth And ScrollP.Y < ScheScroll.ViewportHeight Then
            NotScroll = True
        Else
            NotScroll = False
        End If
    End Sub
    Private Sub ScheApp_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ScheApp.Click
        DoSTLog("Applying Schedule Settings ...", True)
        ScheSaveDB()
        ' Puts the cursor back to the default for each control once the save returns.
        Mouse.OverrideCursor = Nothing
    End Sub
    Private Sub ScheDis_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ScheDis.Click
        ' Discards edits by reloading from the database when CheckChanges allows it; the status
        ' text is set to CheckChangesTxt in either case.
        If CheckChanges(Tabs.SelectedIndex) Then
            ScheUpdate(SchePlayList.SelectedIndex)
            ScheduleA = False
        End If
        STLog.Text = CheckChangesTxt
    End Sub
    Private Sub ScheLoadDB()
        Dim GCol As Long = 0
        Dim GWd As Long = 0
        Dim GDay As Long = 1
        Dim GDWd As Long = 193
        Dim GDIdx As Long = 1
        Dim Lbl As New Label
        Dim DID As Long = 0
        Dim PID As Long = GetID(SchePlayList.SelectedItem)
        Dim SFound As Boolean = False
        Dim SDgtl As TextBlock = Nothing
        Dim GridIx As Integer = 0
        ScheScroll.Visibility = Visibility.Hidden
        STComboAdd("SCHELOAD", "Loading Schedule, please wait ...")
        If SchePlayList.SelectedItem IsNot Nothing Then
            ' Value is the number of slot columns per day (1 to 14). GWd is the column width and
            ' GDWd the day width; columns overlap by 1 px, so for example 2 columns give
            ' 2*97-1=193 and 14 give 14*22-13=295.
            GCol = SchePlayList.SelectedItem.Value
            Select Case GCol
                Case 1
                    GWd = 193
                Case 2
                    GWd = 97
                Case 3
                    GWd = 65
                Case 4
                    GWd = 49
                Case 5
                    GWd = 39
                    GDWd = 191
                Case 6
                    GWd = 33
                Case 7
                    GWd = 28
                    GDWd = 190
                Case 8
                    GWd = 25
                Case 9
                    GWd = 22
                    GDWd = 190
                Case 10
                    GWd = 22
                    GDWd = 211
                Case 11
                    GWd = 22
                    GDWd = 232
                Case 12
                    GWd = 22
                    GDWd = 253
                Case 13
                    GWd = 22
                    GDWd = 274
                Case 14
                    GWd = 22
                    GDWd = 295
            End Select
            For GridIx = 1 To 7
                ScheControls.FindName("ScheGridD" & GridIx).visibility = Visibility.Visible
                ScheControls.FindName("ScheGridD" & GridIx).Width = GDWd
                ' Day headers sit at 50 + (GDWd-1)*(i-1) + 29*(i-1); for example, day 3 at width
                ' 193 starts at 50+384+58=492. The "B" copy repeats each header 1181 px lower, as
                ' a footer.
                ScheControls.FindName("ScheGridD" & GridIx).Margin = New Thickness(50 + (GDWd - 1) * (GridIx - 1) + (GridIx - 1) * 29, 0, 0, 0)
                ScheControls.FindName("ScheGridD" & GridIx & "B").Width = GDWd
                ScheControls.FindName("ScheGridD" & GridIx & "B").Margin = New Thickness(50 + (GDWd - 1) * (GridIx - 1) + (GridIx - 1) * 29, 1181, 0, 0)
            Next
            ' Demo player types show one 54 px header row, with "Demo Player" in the first header,
            ' while other types size the panel to all seven days and 1212 px. The loop below still
            ' builds 7*GCol columns.
            Select Case SelPlay.SelectedItem.Type
                Case Globals.Demo, Globals.DemoRend
                    ScheGridD1.Content = "Demo Player"
                    ScheControls.Width = ScheGridD1.Margin.Left + ScheGridD1.Width
                    ScheControls.Height = 54
                Case Else
                    ScheGridD1.Content = "Sunday"
                    ScheControls.Width = ScheGridD7.Margin.Left + ScheGridD7.Width
                    ScheControls.Height = 1212
            End Select
            ' Removes RH/RF labels from the end of ScheControls, stopping at the first child that
            ' is not such a label, so those labels must stay last. Names are unregistered so that
            ' the rebuild can register them again.
            For GHOff As Integer = ScheControls.Children.Count - 1 To 0 Step -1
                If ScheControls.Children(GHOff).GetType.ToString <> "System.Windows.Controls.Label" Then Exit For
                Lbl = ScheControls.Children(GHOff)
                If Lbl.Name.Substring(0, 2) = "RH" Or Lbl.Name.Substring(0, 2) = "RF" Then
                    UnregisterName(Lbl.Name)
                    ScheControls.Children.Remove(Lbl)
                Else
                    Exit For
                End If
            Next
            ' Removes every cell label; every child of ScheGrid is treated as a Label.
            For GLOff As Integer = ScheGrid.Children.Count - 1 To 0 Step -1
                Lbl = ScheGrid.Children(GLOff)
                UnregisterName(Lbl.Name)
                ScheGrid.Children.Remove(Lbl)
            Next
            ScheGridHL.Width = GWd
            DoEvents()
            ' Runs 7*GCol times: GDay walks the columns 1..GCol within day GDIdx, and the offset
            ' overlaps columns by 1 px. For example, GCol=2, day 1, column 2 gives 50+96=146.
            For GridIx = 0 To 7 * GCol - 1
                Dim GOff As Double = ScheControls.FindName("ScheGridD" & GDIdx).Margin.Left + (GDay - 1) * (GWd - 1)
                ScheAddLabel("RH", GWd, GDIdx, GDay, GOff)
                ScheAddLabel("RF", GWd, GDIdx, GDay, GOff)
                ' One schedule row per playlist, day and column number; a Nothing reader is
                ' treated as no row, and every cell shows its column number.
                Dim DBR As MySqlDataReader = DBRead("SELECT * FROM schedule WHERE PID=" & PID & " AND Day=" & GDIdx & " AND SNo=" & GDay)
                If DBR Is Nothing Then
                    SFound = False
                Else
                    SFound = True
                    DBR.Read()
                End If
                ' 48 slots are placed 24 px apart but drawn 25 px tall, so the borders overlap;
                ' slot n reads field n+1, which skips field 0.
                For Lst As Integer = 0 To 47
                    Dim Lbl2 As New Label
                    Lbl2.Margin = New Thickness(GOff - 50, Lst * 24, 0, 0)
                    Lbl2.Width = GWd
                    Lbl2.Height = 25
                    Lbl2.FontFamily = New Media.FontFamily("Arial")
                    Lbl2.FontSize = 12
                    Lbl2.Tag = 0
                    If SFound Then
                        ' A null slot yields -1 and shows the column number in light gray.
                        If DBR.IsDBNull(Lst + 1) Then
                            DID = -1
                        Else
                            DID = DBR.GetInt32(Lst + 1)
                        End If
                        If DID >= 0 Then
                            ' The last matched sign is reused across consecutive slots with the
                            ' same id, and the list is searched again only when the id changes; an
                            ' id with no match shows "NA".
                            If SDgtl IsNot Nothing AndAlso DID <> SDgtl.Tag Then SDgtl = Nothing
                            If SDgtl Is Nothing And ScheDigiList.Items.Count > 0 Then
                                For Each DigiL As TextBlock In ScheDigiList.Items
                                    If DigiL.Tag = DID Then
                                        SDgtl = DigiL
                                        Exit For
                                    End If
                                Next
                            End If
                            If SDgtl Is Nothing Then
                                Lbl2.Background = Brushes.Transparent
                                Lbl2.Content = "NA"
                                Lbl2.Foreground = Brushes.DimGray
                                Lbl2.Tag = -1
                            Else
                                Lbl2.Background = SDgtl.Background
                                ' Shows the text between the first character and the first ")";
                                ' for example, "(AB) Lobby" gives IndexOf=3 and
                                ' Substring(1,2)="AB".
                                Lbl2.Content = SDgtl.Text.Substring(1, SDgtl.Text.IndexOf(")") - 1)
                                Lbl2.Foreground = Brushes.Black
                            End If
                            Lbl2.Tag = DBR.GetInt32(Lst + 1)
                        Else
                            Lbl2.Content = GDay
                            Lbl2.Foreground = Brushes.LightGray
                        End If
                    Else
                        Lbl2.Content = GDay
                        Lbl2.Tag = -1
                        Lbl2.Foreground = Brushes.LightGray
                    End If
                    ' Each cell name encodes its day, its two-digit column and its slot; for
                    ' example, D3S02T17.
                    Lbl2.Name = "D" & GDIdx & "S" & GDay.ToString("00") & "T" & Lst
                    TryRegisterName(Lbl2.Name, Lbl2)
                    Lbl2.HorizontalAlignment = HorizontalAlignment.Left
                    Lbl2.VerticalAlignment = VerticalAlignment.Top
                    Lbl2.HorizontalContentAlignment = HorizontalAlignment.Center
                    Lbl2.VerticalContentAlignment = VerticalAlignment.Center
                    Lbl2.Padding = New Thickness(0)
                    Lbl2.BorderBrush = Brushes.LightGray
                    Lbl2.BorderThickness = New Thickness(1)
                    ' These handlers let a press and a drag over cells paint the selected sign.
                    AddHandler Lbl2.PreviewMouseLeftButtonDown, AddressOf ScheGridHLmc
                    AddHandler Lbl2.PreviewMouseMove, AddressOf ScheGridHLmm
                    ScheGrid.Children.Add(Lbl2)
                Next
                If DBR IsNot Nothing Then DBR.Close()
                ' Moves to the next column and wraps to column 1 of the next day after GCol.
                GDay += 1
                If GDay > GCol Then
                    GDay = 1
                    GDIdx += 1
                End If
                ' Reports progress as cells built out of 7*GCol.
                STComboUpdate("SCHELOAD", GridIx + 1, 7 * GCol, "", "", False)
            Next
            ScheGridHL.Visibility = Visibility.Visible
        Else
            ' With no playlist selected, the header labels and cells are cleared and the highlight
            ' is hidden.
            ScheGridHL.Visibility = Visibility.Hidden
            For GHOff As Integer = ScheControls.Children.Count - 1 To 0 Step -1
                If ScheControls.Children(GHOff).GetType.ToString <> "System.Windows.Controls.Label" Then Exit For
                Lbl = ScheControls.Children(GHOff)
                If Lbl.Name.Substring(0, 2) = "RH" Or Lbl.Name.Substring(0, 2) = "RF" Then
                    UnregisterName(Lbl.Name)
                    ScheControls.Children.Remove(Lbl)
                Else
                    Exit For
                End If
            Next
            For GLOff As Integer = ScheGrid.Children.Count - 1 To 0 Step -1
                Lbl = ScheGrid.Children(GLOff)
                UnregisterName(Lbl.Name)
                ScheGrid.Children.Remove(Lbl)
            Next
        End If
        ' Runs on both paths, so the progress entry is always removed and the scroll view is shown
        ' again.
        STComboRemove("SCHELOAD")
        DBTryClose()
        ScheScroll.Visibility = Visibility.Visible
    End Sub
End Class
