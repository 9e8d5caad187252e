' Partial MainWindow code for the product-group tab, holding three strands of work. A
' BackgroundWorker reads every text object of one customer's templates and appends their text as
' CSV rows to a file on the user's desktop. The group and product filter buttons keep their filter
' state in their own Content, "Go" or "X". Product items are reordered by drag and drop through
' the shared fields DragM, ProdListSel and ProdListSelInd. Groups and products are added, deleted
' and applied against MySQL; ProductA goes True on edits and False after apply or delete, and
' ProdUpload then queues schedule changes for templates that use a group.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports DotRas
Imports KBCsv
Imports Microsoft.Web.WebView2.Core
Imports MySql.Data.MySqlClient
Imports System.ComponentModel

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' DoWork handler: e.Argument supplies the customer filter in its ID and the output file name
    ''' in its Type. All rows are read into OL before any text is parsed, so the reader is closed
    ''' before the slow document loading starts.
    ''' </summary>
    Private Sub SystET_Run(sender As Object, e As DoWorkEventArgs)
        Dim WL As ListClass = e.Argument
        Dim OL As New List(Of ListClass)
        Dim CommaTxt As String = ","

        ' Rows come sorted by template name, then by each object's Lft and Top, so objects of one
        ' template stay together in position order. The later uses show that the second column
        ' lands in Name, the third in Data and the source markup in Type.
        Dim MDR1 As MySqlDataReader = DBRead("SELECT tempobject.OID, template.Name, tempobject.Name, tempobject.Source FROM template RIGHT JOIN tempobject ON template.TID = tempobject.TID WHERE tempobject.Type Like 'Text%' AND template.CID=" & WL.ID & " ORDER BY template.Name, tempobject.Lft, tempobject.Top;")
        If MDR1 IsNot Nothing Then
            Try
            Do While MDR1.Read
                OL.Add(New ListClass(MDR1.GetInt32(0), MDR1.GetString(1), MDR1.GetString(2), MDR1.GetString(3)))
            Loop
            Finally
            ' Finally closes the reader even if a Read or GetString throws part way through.
            MDR1.Close()
            End Try
            ' The header row gives three column titles; every cell written below passes through
            ' DoQ, and rows end with CR LF.
            Dim ExStr As String = DoQ("Template Name") & CommaTxt & DoQ("Text Object Name") & CommaTxt & DoQ("Extracted Text") & Chr(13) & Chr(10)
            Dim TempName As String = ""
            Dim Cnt As Integer = 0
            For Each TL In OL
                Dim TempName2 As String
                ' Because of the sort order, TempName changes only on the first object of each
                ' template, so the template name is written once per template and progress is
                ' reported once per template.
                If TL.Name <> TempName Then
                    TempName = TL.Name
                    TempName2 = TL.Name
                    ' Cnt counts objects already handled before this one, so for the 4th of 12
                    ' objects the percentage is Int(3 / 12 * 100) = 25. OL is never empty inside
                    ' this loop, so there is no division by zero.
                    SystET.ReportProgress(CType(Int(CDbl(Cnt) / CDbl(OL.Count) * 100.0R), Integer), TL.Name)
                Else
                    TempName2 = ""
                End If
                Cnt += 1
                ' The source is tried as RTF, then XAML, then plain text; Nothing means all
                ' three failed.
                Dim RTBDL As FlowDocument = TempDocumentLoad(TL.Type)
                If RTBDL IsNot Nothing Then
                    Dim RTR As New TextRange(RTBDL.ContentStart, RTBDL.ContentEnd)
                    ' TextRange text separates paragraphs with CR LF; splitting on CR alone leaves
                    ' a leading LF on each later piece, which the Trim below removes.
                    Dim TLines As String() = RTR.Text.Split(Chr(13))
                    Dim LCnt As Integer = 0
                    For Each TLine In TLines
                        If TLine.Trim.Length > 0 Then
                            ' Trim also strips outer tabs before the split, so for "A<tab><tab>B"
                            ' the cells are "A", "" and "B", and the blank one is dropped below.
                            Dim TCols As String() = TLine.Trim.Split(Chr(9))
                            Dim TCLine As String = ""
                            For Each TCol In TCols
                                If TCol.Trim.Length > 0 Then
                                    ' Blank cells are skipped rather than written empty, so a
                                    ' row's later cells shift left and do not keep their tab
                                    ' position.
                                    TCLine &= CommaTxt & DoQ(TCol.Trim)
                                End If
                            Next
                            If LCnt = 0 Then
                                ' TCLine starts with a comma, so text cells begin in the third
                                ' column on every row. Only the
                                ' first non-blank line carries the template and object names;
                                ' later lines leave those cells empty.
                                ExStr &= DoQ(TempName2) & CommaTxt & DoQ(TL.Data) & TCLine & Chr(13) & Chr(10)
                                LCnt += 1
                            Else
                                ExStr &= CommaTxt & TCLine & Chr(13) & Chr(10)
                            End If
                        End If
                    Next
                End If
            Next
            ' The file is opened in append mode, so repeated runs with the same name add rows,
            ' header included, after the earlier output. Nothing is written when the query returns
            ' Nothing.
            Dim SWW As StreamWriter = New StreamWriter(Environ("USERPROFILE") & "\Desktop\" & WL.Type, True)
            SWW.Write(ExStr)
            SWW.Close()
        End If
    End Sub

    ''' <summary>
    ''' ProgressChanged is raised on the UI thread, so the status entry keyed "ET" can be updated
    ''' directly; UserState carries the template name passed to ReportProgress.
    ''' </summary>
    Private Sub SystET_Change(sender As Object, e As ProgressChangedEventArgs)
        Dim WN As String = e.UserState
        STComboUpdate("ET", e.ProgressPercentage, 100, WN & " Extracting Text", "", False)
    End Sub

    ''' <summary>
    ''' Runs on completion, whether or not DoWork threw; it drops the "ET" status entry and enables
    ''' SystETB again.
    ''' </summary>
    Private Sub SystET_End(sender As Object, e As RunWorkerCompletedEventArgs)
        STComboRemove("ET")
        SystETB.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Return applies the typed filter: non-empty text switches the button to "X", which is what
    ''' ProdGroupListFillList reads as filter mode, and empty text switches it back to "Go".
    ''' </summary>
    Private Sub ProdGroupFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles ProdGroupFilter.KeyUp
        If e.Key = Key.Return AndAlso CheckChanges(Tabs.SelectedIndex) Then
            If ProdGroupFilter.Text.Length > 0 Then
                ProdGroupFilterGo.Content = "X"
            Else
                ProdGroupFilterGo.Content = "Go"
            End If
            ProdGroupListFillList(0)
            ProdGroupUpdate(-1)
        End If
    End Sub

    Private Sub ProdGroupFilterGo_Click(sender As Object, e As RoutedEventArgs) Handles ProdGroupFilterGo.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' The button toggles: "Go" turns the filter on with the current text, and "X" turns it
            ' off while leaving the text in the box.
            If ProdGroupFilterGo.Content = "Go" Then
                ProdGroupFilterGo.Content = "X"
            Else
                ProdGroupFilterGo.Content = "Go"
            End If
            ProdGroupListFillList(0)
            ProdGroupUpdate(-1)
        End If
    End Sub

    ''' <summary>
    ''' SelID goes straight to FillList; callers pass 0 after a filter change and the group's PGID
    ''' after an apply.
    ''' </summary>
    Private Sub ProdGroupListFillList(SelID As Long)
        If ProdGroupFilterGo.Content = "X" Then
            FillList("ProdGroupList", "WHERE PGName LIKE '%" & Globals.DBs(ProdGroupFilter.Text) & "%'", SelID)
        Else
            FillList("ProdGroupList", "", SelID)
        End If
    End Sub

    Private Sub ProdGroupList_KeyUp(sender As Object, e As KeyEventArgs) Handles ProdGroupList.KeyUp
        ProdGroupChange()
    End Sub

    Private Sub ProdGroupList_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles ProdGroupList.MouseUp
        ProdGroupChange()
    End Sub

    ''' <summary>
    ''' ProdFilterGo is reset to "Go" on every click or key, before the check, so a later product
    ''' refill is not in search mode.
    ''' </summary>
    Private Sub ProdGroupChange()
        ProdFilterGo.Content = "Go"
        ' ProdGroupList.Tag holds the index last accepted; if CheckChanges returns False, the
        ' selection is put back to that index, so a refused change leaves the list where it was.
        If ProdGroupList.SelectedIndex <> ProdGroupList.Tag Then
            If CheckChanges(Tabs.SelectedIndex) Then
                ProdGroupUpdate(ProdGroupList.SelectedIndex)
                ProdGroupList.Tag = ProdGroupList.SelectedIndex
                ProdApp.Tag = "EDIT"
            Else
                ProdGroupList.SelectedIndex = Val(ProdGroupList.Tag)
            End If
        End If
    End Sub

    ''' <summary>
    ''' ProdApp.Tag "ADD" sends the next apply down the insert branch, and Tag -1 makes the next
    ''' click on any list item count as a change.
    ''' </summary>
    Private Sub ProdGroupAdd_Click(sender As Object, e As RoutedEventArgs) Handles ProdGroupAdd.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ProdGroupList.SelectedIndex = -1
            ProdGroupList.Tag = -1
            ProdGroupUpdate(-2)
            ProdApp.Tag = "ADD"
            ProdAdd.IsEnabled = False
            ProdDel.IsEnabled = False
            STLog.Text = "Adding new Product Group"
            ProdGroup.Focus()
        End If
    End Sub

    ''' <summary>
    ''' This handler does not go through CheckChanges. The product count taken first chooses the
    ''' wording of both the confirmation and the status text; Case 0 covers a group with no
    ''' products.
    ''' </summary>
    Private Sub ProdGroupDel_Click(sender As Object, e As RoutedEventArgs) Handles ProdGroupDel.Click
        If ProdGroupList.SelectedItem IsNot Nothing Then
            Dim DelID As Long = GetID(ProdGroupList.SelectedItem)
            Dim DelName As String = ProdGroupList.SelectedItem.ToString
            ' HAVING PGID= limits the grouped counts to this one group, so the value is the number
            ' of its products.
            Dim ProdCnt As Long = DBReturn("SELECT Count(PDID) FROM product GROUP BY PGID HAVING PGID=" & DelID & ";")
            Dim DelMsg As String
            Select Case ProdCnt
                Case 0
                    DelMsg = "Delete Product Group " & DelName & "?"
                Case 1
                    DelMsg = "Delete Product Group " & DelName & "? This will also delete one Product!"
                Case Else
                    DelMsg = "Delete Product Group " & DelName & "? This will also delete " & ProdCnt & " Products!"
            End Select
            If MsgBox(DelMsg, MsgBoxStyle.Information + MsgBoxStyle.YesNo, "Delete Product Group!") = MsgBoxResult.Yes Then
                ' After deletion the list is refilled and the editor reset with -1, and ProductA
                ' is cleared because nothing is left to apply.
                ProdDeleteGroup(DelID, True)
                ProdGroupListFillList(0)
                ProdGroupUpdate(-1)
                ProductA = False
                Select Case ProdCnt
                    Case 0
                        STLog.Text = "Product Group deleted"
                    Case 1
                        STLog.Text = "Product Group deleted and one Product"
                    Case Else
                        STLog.Text = "Product Group deleted and " & ProdCnt & " Products"
                End Select
                BDCChange("Delete Product Group " & Globals.DBs(DelName) & " and Products", "DPROD", DelID)
            End If
        End If
    End Sub

    Private Sub ProdGroup_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles ProdGroup.SelectionChanged
        ' Ignore is True while the code fills controls itself, as in
        ' ProdPriceLevel_DropDownClosed, so only user edits set ProductA.
        If Not Ignore Then ProductA = True
    End Sub

    Private Sub ProdFilter_KeyUp(sender As Object, e As KeyEventArgs) Handles ProdFilter.KeyUp
        If e.Key = Key.Return AndAlso CheckChanges(Tabs.SelectedIndex) Then
            If ProdFilter.Text.Length > 0 Then
                ProdFilterGo.Content = "X"
            Else
                ProdFilterGo.Content = "Go"
            End If
            ProdListFillList(0)
        End If
    End Sub

    Private Sub ProdFilterGo_Click(sender As Object, e As RoutedEventArgs) Handles ProdFilterGo.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            If ProdFilterGo.Content = "Go" Then
                ProdFilterGo.Content = "X"
            Else
                ProdFilterGo.Content = "Go"
            End If
            ProdListFillList(0)
        End If
    End Sub

    ''' <summary>
    ''' In search mode the group selection is cleared and products are matched by name or detail
    ''' across groups. ProductA is cleared and Delete, Apply and Discard are enabled; ProdApp_Click
    ''' then takes its product-only branch because the button reads "X".
    ''' </summary>
    Private Sub ProdListFillList(SelID As Long)
        If ProdFilterGo.Content = "X" Then
            ProdGroupList.SelectedIndex = -1
            ProdGroupUpdate(-1)
            ' FillList gets -1 as its selection value here, and the template list is emptied
            ' because the results are not tied to one group.
            FillList("ProdList", "WHERE (PDName LIKE '%" & Globals.DBs(ProdFilter.Text) & "%' OR PDDetail LIKE '%" & Globals.DBs(ProdFilter.Text) & "%')", -1)
            ProdTempList.Items.Clear()
            ProdDel.IsEnabled = True
            ProdApp.IsEnabled = True
            ProdDis.IsEnabled = True
            ProductA = False
        Else
            ProdGroupList.SelectedIndex = -1
            ProdGroupUpdate(-1)
        End If
    End Sub

    ''' <summary>
    ''' The press point is kept in DragM; the move handler measures the drag distance from it and
    ''' hit-tests at it.
    ''' </summary>
    Private Sub ProdList_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ProdList.PreviewMouseLeftButtonDown
        DragM = e.GetPosition(ProdList)
    End Sub

    Private Sub ProdList_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles ProdList.PreviewMouseMove
        ' No drag starts while ProdAllowDrag is False, which is the case between an item's
        ' Selected and UnSelected events. A move beyond the system drag distance on either axis
        ' starts the drag.
        If (e.LeftButton = MouseButtonState.Pressed) And ProdAllowDrag Then
            Dim DX As Vector = DragM - e.GetPosition(ProdList)
            If Math.Abs(DX.X) > SystemParameters.MinimumHorizontalDragDistance Or Math.Abs(DX.Y) > SystemParameters.MinimumVerticalDragDistance Then
                ProdListSel = Nothing
                ' The hit test runs at the original press point, not the current mouse position,
                ' so the dragged item is the one first pressed.
                VisualTreeHelper.HitTest(ProdList, Nothing, New HitTestResultCallback(AddressOf ProdListHTest), New PointHitTestParameters(DragM))
                If ProdListSel IsNot Nothing Then
                    ' The item's Content goes into a DataObject under the custom format
                    ' "ProdList", which ProdList_Drop reads back. DoDragDrop does not return until
                    ' the drop or cancel is finished.
                    Dim DataObj As New DataObject("ProdList", ProdListSel.Content)
                    DragDrop.DoDragDrop(ProdList, DataObj, DragDropEffects.Move)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops at the first Border whose templated parent is a ListBoxItem. ProdListSelInd is set to
    ''' -1, which means "append at the end" unless DragOver later finds a target item.
    ''' </summary>
    Private Function ProdListHTest(Result As HitTestResult) As HitTestResultBehavior
        If Result.VisualHit.GetType Is GetType(Border) Then
            Dim HB As Border = Result.VisualHit
            If HB.TemplatedParent.GetType Is GetType(ListBoxItem) Then
                ProdListSel = HB.TemplatedParent
                ProdListSelInd = -1
                Return HitTestResultBehavior.Stop
            End If
        End If
        Return HitTestResultBehavior.Continue
    End Function

    ''' <summary>
    ''' Each DragOver hit-tests under the pointer to move the drop target and its highlight.
    ''' </summary>
    Private Sub ProdList_DragOver(sender As Object, e As DragEventArgs) Handles ProdList.DragOver
        DragM = e.GetPosition(ProdList)
        VisualTreeHelper.HitTest(ProdList, Nothing, New HitTestResultCallback(AddressOf ProdListHT), New PointHitTestParameters(e.GetPosition(ProdList)))
    End Sub

    ''' <summary>
    ''' The hit Border must belong to a ProductItem. The old highlight is cleared before ProdListSel
    ''' moves to the new Border, and the item's list index becomes the insert position.
    ''' </summary>
    Private Function ProdListHT(Result As HitTestResult) As HitTestResultBehavior
        If Result.VisualHit.GetType Is GetType(Border) Then
            Dim HB As Border = Result.VisualHit
            If HB.TemplatedParent.GetType Is GetType(ProductItem) Then
                Dim SP As ProductItem = HB.TemplatedParent
                ProdListGF(False)
                ProdListSel = HB
                ProdListGF(True)
                ProdListSelInd = ProdList.Items.IndexOf(SP)
                Return HitTestResultBehavior.Stop
            End If
        End If
        Return HitTestResultBehavior.Continue
    End Function

    ''' <summary>
    ''' True gives ProdListSel a 1-pixel light blue border and scrolls it into view, so the list
    ''' scrolls during a drag; False makes the border transparent with zero width.
    ''' </summary>
    Private Sub ProdListGF(DoIt As Boolean)
        If ProdListSel IsNot Nothing Then
            If DoIt Then
                ProdListSel.BorderBrush = Brushes.LightBlue
                ProdListSel.BorderThickness = New Thickness(1.0R)
                ProdListSel.BringIntoView()
            Else
                ProdListSel.BorderBrush = Brushes.Transparent
                ProdListSel.BorderThickness = New Thickness(0.0R)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The highlight is cleared before ProdListSel is set to Nothing, since ProdListGF does nothing
    ''' once the field is empty.
    ''' </summary>
    Private Sub ProdList_Drop(sender As Object, e As DragEventArgs) Handles ProdList.Drop
        Dim DI As ProductItem = e.Data.GetData("ProdList")
        ProdListGF(False)
        ProdListSel = Nothing
        ' The item is removed first, then inserted at the target index. With A,B,C,D,E, dropping B
        ' on D (index 3) gives A,C,D,B,E, after D; dropping D on B (index 1) gives A,D,B,C,E,
        ' before B.
        ProdList.Items.Remove(DI)
        If ProdListSelInd = -1 Then
            ProdList.Items.Add(DI)
        Else
            ProdList.Items.Insert(ProdListSelInd, DI)
        End If
        If ProdListSelInd = -1 Then
            ProdList.SelectedIndex = ProdList.Items.Count - 1
        Else
            ProdList.SelectedIndex = ProdListSelInd
        End If
        ProductA = True
        ' ProdListSelInd goes back to 0 after the drop; the next drag sets it to -1 again in
        ' ProdListHTest.
        ProdListSelInd = 0
    End Sub

    Private Sub ProdTempList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles ProdTempList.MouseDoubleClick
        If ProdTempList.SelectedItem IsNot Nothing Then
            If CheckChanges(Tabs.SelectedIndex) Then
                UpdateControl(4, "", ProdTempList.SelectedItem.ID)
            End If
        End If
    End Sub

    Private Sub ProdPriceLevel_DropDownClosed(sender As Object, e As EventArgs) Handles ProdPriceLevel.DropDownClosed
        If ProdPriceLevel.SelectedItem IsNot Nothing Then
            If CheckChanges(Tabs.SelectedIndex) Then
                ' Ignore is held True while the products are reloaded, so change events from the
                ' new items do not set ProductA.
                Ignore = True
                FillList("ProdList", "WHERE PGID=" & GetID(ProdGroupList.SelectedItem), -1)
                Ignore = False
            End If
        End If
    End Sub

    Private Sub ProdImportExport_Click(sender As Object, e As RoutedEventArgs) Handles ProdImportExport.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ' The shared PGIDList property is emptied before the dialog opens and read after it
            ' closes. It holds "|"-separated group IDs, and each one is passed to ProdUpload.
            Application.Current.Properties("PGIDList") = ""
            Dim ImpW As New ImportExport With {
                .CID = GetID(SelCust.SelectedItem),
                .CustomerName = SelCust.SelectedItem.ToString
            }
            ' A Tag of "READ" disables the dialog's Import button; export stays available.
            If ProdImportExport.Tag = "READ" Then
                ImpW.Import.IsEnabled = False
            End If
            ImpW.ShowDialog()
            ProdGroupListFillList(0)
            ProdGroupUpdate(-1)
            ' ShowDialog is modal, so the group list is refilled and the list read only after the
            ' dialog has closed.
            Dim PGIDList As String = Application.Current.Properties("PGIDList")
            If PGIDList.Length > 0 Then
                For Each PGID In PGIDList.Split("|")
                    ProdUpload(PGID)
                Next
            End If
        End If
    End Sub

    Private Sub ProdAdd_Click(sender As Object, e As RoutedEventArgs) Handles ProdAdd.Click
        Dim NewP As ProductItem = ProdNewItem()
        ' ProdNewItem adds the group entries in ProdGroupList order, so the item's SelectedIndex
        ' matches the group currently selected in the list.
        NewP.SelectedIndex = ProdGroupList.SelectedIndex
        ProdList.Items.Add(NewP)
        ProdList.SelectedItem = NewP
        ProdList.ScrollIntoView(NewP)
        ' DoEvents lets layout create the item's visuals before SetFocus looks for its "tbTitle"
        ' field.
        Globals.DoEvents()
        NewP.SetFocus("tbTitle")
        ProductA = True
    End Sub

    ''' <summary>
    ''' Each new item is white, 73 high and editable. Its four events are wired to the handlers
    ''' below, and it holds every group currently shown in ProdGroupList.
    ''' </summary>
    Private Function ProdNewItem() As ProductItem
        Dim NewP As New ProductItem With {
            .Background = Brushes.White
        }
        NewP.AllowEdit = True
        NewP.Height = 73
        AddHandler NewP.Changed, AddressOf ProdItemChange
        AddHandler NewP.NextItem, AddressOf ProdItemNextItem
        AddHandler NewP.Selected, AddressOf ProdItemSelect
        AddHandler NewP.UnSelected, AddressOf ProdItemUnSelect
        For Each PGL As ListClass In ProdGroupList.Items
            NewP.Add(PGL)
        Next
        Return NewP
    End Function

    Private Sub ProdItemChange()
        If Not Ignore Then ProductA = True
    End Sub

    ''' <summary>
    ''' Moves to the next item and wraps around: with 5 items, index 4 goes to 0. DoEvents runs
    ''' before ScrollIntoView and SetFocus so the new selection is laid out first.
    ''' </summary>
    Private Sub ProdItemNextItem(PI As ProductItem)
        Dim Cur As Integer = ProdList.Items.IndexOf(PI)
        If Cur < ProdList.Items.Count - 1 Then
            Cur += 1
        Else
            Cur = 0
        End If
        ProdList.SelectedIndex = Cur
        Globals.DoEvents()
        ProdList.ScrollIntoView(ProdList.SelectedItem)
        ProdList.SelectedItem.SetFocus("tbTitle")
    End Sub

    ''' <summary>
    ''' While an item is selected for editing, ProdAllowDrag is False, so mouse moves inside it
    ''' start no drag.
    ''' </summary>
    Private Sub ProdItemSelect(PI As ProductItem)
        ProdList.SelectedItem = PI
        ProdAllowDrag = False
    End Sub

    Private Sub ProdItemUnSelect()
        ProdAllowDrag = True
    End Sub

    Private Sub ProdDel_Click(sender As Object, e As RoutedEventArgs) Handles ProdDel.Click
        If ProdList.SelectedItem IsNot Nothing Then
            Dim PI As ProductItem = ProdList.SelectedItem
            If MsgBox("Delete Product " & PI.Title & "?" & Chr(13) & Chr(10) & "Product will be deleted on next Apply.", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Delete Product?") = MsgBoxResult.Yes Then
                ' Only items with a PDID other than -1 are queued in ProdDelList for ProdDelete on
                ' the next apply. An item with PDID -1 is only removed from the list, and that
                ' path does not set ProductA.
                If PI.PDID <> -1 Then
                    ProdDelList.Add(PI)
                    ProductA = True
                End If
                ProdList.Items.Remove(PI)
            End If
        End If
    End Sub

    ''' <summary>
    ''' In group mode (filter not "X"), a group name is required and the group is inserted or
    ''' renamed before its products are saved. In search mode only ProdSave with PGID 0 and
    ''' ProdDelete run. The wait cursor is cleared on every path.
    ''' </summary>
    Private Sub ProdApp_Click(sender As Object, e As RoutedEventArgs) Handles ProdApp.Click
        Dim ErrTxt As String = ""
        Dim PGID As Long
        Dim CID As Long = GetID(SelCust.SelectedItem)
        Mouse.OverrideCursor = Cursors.Wait
        ' DoEvents lets the wait cursor show before the database work starts.
        Globals.DoEvents()
        If ProdFilterGo.Content <> "X" Then
            If ProdGroup.Text = "" Then
                ErrTxt = "Product Group is required!"
            End If
            If ErrTxt = "" Then
                DoSTLog("Saving Product Group ...", True)
                If ProdApp.Tag = "ADD" Then
                    ' A new group is inserted only when DBReturn gives 0 for the same name under
                    ' this customer.
                    If DBReturn("SELECT PGID FROM productgroup WHERE CID=" & CID & " AND PGName='" & Globals.DBs(ProdGroup.Text) & "';") = 0 Then
                        If DBExecute("INSERT INTO productgroup (CID,PGName) VALUES (" & CID & ",'" & Globals.DBs(ProdGroup.Text) & "');", "") Then
                            ' The new row's ID is taken from Globals.DBLID, set by DBExecute.
                            ' Products are saved only if the list has any, and the list is
                            ' refilled with the new group selected.
                            PGID = Globals.DBLID
                            If ProdList.Items.Count > 0 Then
                                ProdSave(CID, PGID)
                            End If
                            ProdGroupListFillList(PGID)
                            ProdGroupUpdate(PGID)
                            ProdApp.Tag = "EDIT"
                            STLog.Text = "Product Group added"
                            ' In the add branch ProdDelList is emptied without calling ProdDelete,
                            ' so any queued items are dropped rather than deleted.
                            ProdDelList.Clear()
                            BDCChange("Added New Product Group " & Globals.DBs(ProdGroup.Text) & " and Products", "IPROD", PGID)
                        Else
                            MsgBox("Cannot Add Product Group " & ProdGroup.Text & "!", MsgBoxStyle.Critical, "Cannot Add!")
                        End If
                    Else
                        MsgBox("Product Group already exists as " & ProdGroup.Text & "!", MsgBoxStyle.Critical, "Cannot Add!")
                    End If
                Else
                    PGID = GetID(ProdGroupList.SelectedItem)
                    ' The name check leaves out the group itself, so saving under an unchanged
                    ' name passes.
                    If DBReturn("SELECT PGID FROM productgroup WHERE CID=" & CID & " AND PGID<>" & PGID & " AND PGName='" & Globals.DBs(ProdGroup.Text) & "';") = 0 Then
                        If DBExecute("UPDATE productgroup SET PGName='" & Globals.DBs(ProdGroup.Text) & "' WHERE PGID=" & PGID, "") Then
                            If ProdList.Items.Count > 0 Then
                                ' Schedule changes are queued only when ProdSave returns True;
                                ' queued deletions run either way. An empty product list calls
                                ' ProdDeleteGroup with False instead.
                                If ProdSave(CID, PGID) Then
                                    ProdUpload(PGID)
                                End If
                                ProdDelete()
                            Else
                                ProdDeleteGroup(PGID, False)
                            End If
                            ProdGroupListFillList(PGID)
                            STLog.Text = "Product Group updated"
                            BDCChange("Updated Product Group " & Globals.DBs(ProdGroup.Text) & " and Products", "UPROD", PGID)
                        Else
                            MsgBox("Cannot Update Product Group " & ProdGroup.Text & "!", MsgBoxStyle.Critical, "Cannot Update!")
                        End If
                    Else
                        MsgBox("Product Group already exists as " & ProdGroup.Text & "!", MsgBoxStyle.Critical, "Cannot Update!")
                    End If
                End If
                Globals.DBTryClose()
                ProductA = False
            Else
                MsgBox(ErrTxt, MsgBoxStyle.Critical, "Cannot Apply!")
                ProdGroup.Focus()
                STLog.Text = "Product Group NOT updated!"
            End If
        Else
            ' In search mode the products may belong to several groups, so ProdSave gets 0 for the
            ' group and no upload runs.
            DoSTLog("Saving Product(s) ...", True)
            ProdSave(CID, 0)
            ProdDelete()
            ProductA = False
            STLog.Text = "Product(s) updated"
        End If
        Mouse.OverrideCursor = Nothing
    End Sub

    ''' <summary>
    ''' Collects the schedules affected by a group in three steps. It finds the customer's templates
    ''' with a 'Product' object whose BoxRX is the group, then the display IDs in digilist for each
    ''' template, then the schedule PIDs whose slots list those IDs. Pairs are passed to ChangeAdd
    ''' only if ChangeFind reports no change already recorded for the template.
    ''' </summary>
    Private Sub ProdUpload(PGID As Long)
        Dim TL As New List(Of ListClass)
        Dim DIDList As New List(Of Long)
        Dim TCIDList As New List(Of ListClass)
        If PGID > 0 Then
            ' Only a positive PGID is searched, so the 0 used in search mode does nothing.
            Dim DBR As MySqlDataReader = DBRead("SELECT tempobject.TID,template.name FROM tempobject LEFT JOIN template ON tempobject.TID = template.TID WHERE tempobject.Type Like 'Product%' AND tempobject.BoxRX=" & PGID & " AND template.CID=" & GetID(SelCust.SelectedItem) & ";")
            If DBR IsNot Nothing Then
                Do While DBR.Read
                    ' Globals.InList keeps each template ID once even when it has several matching
                    ' objects.
                    If Not Globals.InList(DBR.GetInt32(0), TL) Then
                        TL.Add(New ListClass(DBR.GetInt32(0), DBR.GetString(1), "", "TEMP", 0))
                    End If
                Loop
                DBR.Close()
                If TL.Count > 0 Then
                    For Each TL2 In TL
                        DIDList.Clear()
                        ' DIDList is cleared for each template, so each template gets its own set
                        ' of display IDs.
                        DBR = DBRead("SELECT DID FROM digilist WHERE TID=" & TL2.ID & " GROUP BY DID;")
                        If DBR IsNot Nothing Then
                            Do While DBR.Read
                                If DIDList.IndexOf(DBR.GetInt32(0)) = -1 Then
                                    DIDList.Add(DBR.GetInt32(0))
                                End If
                            Loop
                            DBR.Close()
                            If DIDList.Count > 0 Then
                                ' The pipes around the ID make the match exact: slots 5 and 17
                                ' build "||5|17||", which matches '%|17|%' but not '%|7|%'.
                                For Each DID As String In DIDList
                                    ' CONCAT_WS puts a '|' before every non-NULL value of T00 to
                                    ' T47 and skips NULL slots, so LIKE '%|DID|%' tests whether any
                                    ' slot holds this display ID.
                                    DBR = DBRead("SELECT schedule.PID FROM schedule WHERE CONCAT_WS('|','|',T00,T01,T02,T03,T04,T05,T06,T07,T08,T09,T10,T11,T12,T13,T14,T15,T16,T17,T18,T19,T20,T21,T22,T23,T24,T25,T26,T27,T28,T29,T30,T31,T32,T33,T34,T35,T36,T37,T38,T39,T40,T41,T42,T43,T44,T45,T46,T47,'|') Like '%|" & DID & "|%' GROUP BY schedule.PID;")
                                    If DBR IsNot Nothing Then
                                        Do While DBR.Read
                                            Dim SchedPID As Long = DBR.GetInt32(0)
                                            ' Each matching schedule row adds one entry with that
                                            ' schedule's PID, so one template can appear several
                                            ' times with different PIDs.
                                            If Not ChangeFind(TL2.ID, "TEMP") Then
                                                TCIDList.Add(New ListClass(TL2.ID, TL2.Name, "", TL2.Type, SchedPID))
                                            End If
                                        Loop
                                        DBR.Close()
                                    End If
                                Next
                            End If
                        End If
                    Next
                End If
                Globals.DBTryClose()
                If TCIDList.Count > 0 Then
                    ' ChangeAdd is called once with the whole list, and only if at least one entry
                    ' was collected.
                    ChangeAdd("Prod", TCIDList)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Discard reloads the selected group into the editor only when CheckChanges returns True, and
    ''' sets the apply mode back to "EDIT".
    ''' </summary>
    Private Sub ProdDis_Click(sender As Object, e As RoutedEventArgs) Handles ProdDis.Click
        If CheckChanges(Tabs.SelectedIndex) Then
            ProdGroupUpdate(ProdGroupList.SelectedIndex)
            ProdApp.Tag = "EDIT"
        End If
        ' The status line shows CheckChangesTxt whether or not the reload happened.
        STLog.Text = CheckChangesTxt
    End Sub

End Class
