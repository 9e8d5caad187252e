' Runs the template editor's object handling: it ends in-place editing of a rich text box or a
' banner, creates new canvas objects of a chosen kind, keeps the object list box and the canvas in
' step through selection and drag reordering, sizes the selection frame around the chosen objects,
' and does cut, copy and paste. Each list entry is an ObjectControl whose Type is used with
' FindName to reach the canvas element, so every created element is registered by name first. A
' drag runs in order: mouse move sets TempObjectSel, DragOver updates the target and
' TempObjectSelInd, and Drop reorders the list and rewrites every ZIndex. DisableControls and
' DisableType record which edit session is open, and TemplateA is set by actions that change the
' template.
Imports System.Xaml
Imports System.Windows.Markup
Imports System.Data
Imports DotRas
Imports System.ComponentModel
Imports KBCsv
Imports System.IO
Imports System.Windows.Threading
Imports Awesomium.Windows.Controls
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Ends rich text editing: flattens the typed text to one line for NameUpdate, returns the box
    ''' to display-only, hides the formatting tools, detaches the editing handlers and clears the
    ''' shared edit state. For example "Hello" CRLF "World" TAB "!" becomes "Hello World !".
    ''' </summary>
    Private Sub RTBObj_Close()
        Dim textRange As TextRange
        Dim textObj As String
        textRange = New TextRange(RTBObj.Document.ContentStart, RTBObj.Document.ContentEnd)
        If Not textRange Is Nothing Then
            textObj = textRange.Text
            ' CRLF pairs become a space first so separate lines stay separated; lone CR or LF
            ' characters left after that are removed without a space.
            textObj = textObj.Replace(vbCrLf, " ")
            textObj = textObj.Replace(Chr(13), "")
            textObj = textObj.Replace(Chr(10), "")
            textObj = textObj.Replace(Chr(9), " ")
            textObj = textObj.Trim
            NameUpdate(textObj)
        End If

        ' No caret, no visible selection, read-only and an arrow cursor make the box act as plain
        ' content again.
        RTBObj.AllowDrop = False
        RTBObj.CaretBrush = Brushes.Transparent
        RTBObj.IsDocumentEnabled = False
        RTBObj.IsReadOnly = True
        RTBObj.SelectionBrush = Brushes.Transparent
        RTBObj.Cursor = Cursors.Arrow

        ForeColourG.Visibility = Windows.Visibility.Collapsed
        FontFamilyG.Visibility = Windows.Visibility.Collapsed
        FontSizeG.Visibility = Windows.Visibility.Collapsed
        FontStyleG.Visibility = Windows.Visibility.Collapsed
        FontWeightG.Visibility = Windows.Visibility.Collapsed
        TextJustG.Visibility = Windows.Visibility.Collapsed
        Undo.Visibility = Windows.Visibility.Collapsed
        Redo.Visibility = Windows.Visibility.Collapsed

        ' Without these removals, selection changes in the released box would keep writing its
        ' formatting into the toolbar.
        RemoveHandler RTBObj.SelectionChanged, AddressOf RTBObj_Changed
        RemoveHandler RTBObj.LostFocus, AddressOf RTBObj_LostFocus

        ' Runs before RTBObj and RTBOC are cleared because both are passed in.
        EffectUpdate(RTBObj, RTBOC)

        RTBObj = Nothing
        RTBOC = Nothing
        ' With DisableType back at 0, DisableControlsCheck does nothing until a new edit session
        ' sets it.
        DisableControls = False
        DisableType = 0
    End Sub
    ''' <summary>
    ''' Mirrors the formatting of the current selection into the toolbar; CancelObjectUpdates is
    ''' raised around the writes so they can be told apart from user changes.
    ''' </summary>
    Private Sub RTBObj_Changed(sender As Object, e As RoutedEventArgs)
        Dim textRange As TextRange
        If Not RTBObj Is Nothing Then
            textRange = New TextRange(RTBObj.Selection.Start, RTBObj.Selection.End)
            CancelObjectUpdates = True
            FontFamilyV.Text = textRange.GetPropertyValue(FlowDocument.FontFamilyProperty).ToString
            Dim WholeSize As Long
            ' For a selection with mixed sizes WPF returns DependencyProperty.UnsetValue, whose
            ' text Val reads as 0; a size of 10.5 becomes 10 in the Long, because the conversion
            ' rounds halves to even.
            WholeSize = Val(textRange.GetPropertyValue(FlowDocument.FontSizeProperty).ToString)
            FontSizeV.Value = WholeSize
            FontStyleV.Text = textRange.GetPropertyValue(FlowDocument.FontStyleProperty).ToString
            FontWeightV.Text = textRange.GetPropertyValue(FlowDocument.FontWeightProperty).ToString
            TextJustV.Text = textRange.GetPropertyValue(FlowDocument.TextAlignmentProperty).ToString
            CancelObjectUpdates = False
        End If
    End Sub
    Private Sub RTBObj_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Marking the event handled stops it from routing on to parent elements.
        e.Handled = True
    End Sub
    ''' <summary>
    ''' Undo and Redo act on the box being edited; both buttons are collapsed again when editing
    ''' ends.
    ''' </summary>
    Private Sub Undo_Click(sender As Object, e As RoutedEventArgs) Handles Undo.Click
        If RTBObj.CanUndo Then RTBObj.Undo()
    End Sub
    Private Sub Redo_Click(sender As Object, e As RoutedEventArgs) Handles Redo.Click
        If RTBObj.CanRedo Then RTBObj.Redo()
    End Sub
    ''' <summary>
    ''' Ends banner editing the same way: tabs become spaces, the trimmed text goes to NameUpdate,
    ''' and the edit state is cleared.
    ''' </summary>
    Private Sub BannerClose()
        NameUpdate(RTBanner.Text.Replace(Chr(9), " ").Trim)
        RTBanner.Edit = False
        RTBanner = Nothing
        DisableControls = False
        DisableType = 0
    End Sub
    ''' <summary>
    ''' DisableType 1 means a rich text box is being edited and 2 means a banner; other values close
    ''' nothing.
    ''' </summary>
    Private Sub DisableControlsCheck()
        If Not DisableControls Then Exit Sub
        Select Case DisableType
            Case 1
                RTBObj_Close()
            Case 2
                BannerClose()
        End Select
    End Sub
    ''' <summary>
    ''' Creates one object of kind OType at LTv, TPv with size WDv by HTv, plus its list entry LO.
    ''' On success the element is registered, added to the canvas and inserted at the top of the
    ''' list; when a file or address is not supplied only the status message changes.
    ''' </summary>
    Private Sub TempCreate(OType As String, LTv As Double, TPv As Double, WDv As Double, HTv As Double)
        ' Spaces are removed because the name is registered with RegisterName, and WPF names
        ' cannot contain spaces.
        Dim tmpOName As String = Replace(TempGetNN(OType), " ", "")
        Dim StatusMsg As String
        Dim TmpBrush As System.Windows.Media.Brush
        Dim LO As ObjectControl
        Dim tmpFileName As String

        TmpBrush = Brushes.Black
        ' Brushes are compared by their text, so any solid brush of the same colour as one of
        ' these five dark colours gets a white foreground; all other backgrounds get black.
        Select Case TempCanvas.Background.ToString
            Case Brushes.Black.ToString, Brushes.DarkBlue.ToString, Brushes.Indigo.ToString, Brushes.MidnightBlue.ToString, Brushes.Navy.ToString
                TmpBrush = Brushes.White
        End Select
        ' Cleared first so that a cancelled case leaves Nothing, which sends control to the branch
        ' that hides TCResize.
        CurrentSelection = Nothing
        LO = New ObjectControl(-1, tmpOName, tmpOName, "", "", "None")
        LO.AllowDrop = True
        StatusMsg = "Added object " & tmpOName
        Select Case OType
            Case "Arrow"
                ' The arrow gets half the width and height as its last two size values.
                CurrentSelection = DoArrow(tmpOName, LTv, TPv, WDv, HTv, WDv / 2, HTv / 2, TmpBrush)
                LO.ForeColour = DBGetBrush(TmpBrush)
            Case "Banner"
                CurrentSelection = DoBanner(tmpOName, LTv, TPv, WDv, HTv, 1, TmpBrush, "Arial", 20, tmpOName)
                LO.ForeColour = DBGetBrush(TmpBrush)
            Case "Box"
                CurrentSelection = DoBox(tmpOName, LTv, TPv, WDv, HTv, 1, TmpBrush)
                LO.ForeColour = DBGetBrush(TmpBrush)
            Case "Ellipse"
                CurrentSelection = DoEllipse(tmpOName, LTv, TPv, WDv, HTv, 1, TmpBrush)
                LO.ForeColour = DBGetBrush(TmpBrush)
            Case "Image"
                tmpFileName = GetFile("Image", "Select Image...", "")
                If tmpFileName = "" Then
                    StatusMsg = "Image object not added, no image file selected!"
                    ' Exit Select skips object creation, leaving CurrentSelection as Nothing.
                    Exit Select
                End If
                CurrentSelection = DoPicture(tmpOName, LTv, TPv, WDv, HTv, 1, tmpFileName)
                LO.Source = tmpFileName
                LO.ObjName = TempFileName
            Case "Polygon"
                ' The width is passed for both sizes, so polygons and stars are built in a square
                ' box and HTv is not used; a polygon gets 3 and 0, a star gets 6 and half the
                ' width.
                CurrentSelection = DoPolyStar(tmpOName, LTv, TPv, WDv, WDv, 3, 0, TmpBrush)
                LO.ForeColour = DBGetBrush(TmpBrush)
            Case "Product"
                CurrentSelection = DoProduct(tmpOName, LTv, TPv, WDv, HTv, 1, Brushes.Transparent, TmpBrush)
                ' Product objects get the layout code PT0L and no foreground colour on the list
                ' entry.
                CurrentSelection.ItemLayout = "PT0L"
            Case "Star"
                CurrentSelection = DoPolyStar(tmpOName, LTv, TPv, WDv, WDv, 6, WDv / 2, TmpBrush)
                LO.ForeColour = DBGetBrush(TmpBrush)
            Case "Switcher"
                tmpFileName = GetFile("Switcher", "Select Content...", "")
                If tmpFileName = "" Then
                    StatusMsg = "Content objects not added, no content files selected!"
                    Exit Select
                End If
                CurrentSelection = DoSwitcher(tmpOName, LTv, TPv, WDv, HTv, 1, tmpFileName)
                LO.Source = tmpFileName
                LO.ObjName = TempFileName
            Case "Text"
                CurrentSelection = DoRichTextBox(tmpOName, LTv, TPv, WDv, HTv, 1, Brushes.Transparent, TmpBrush, tmpOName)
            Case "Video"
                tmpFileName = GetFile("Video", "Select Video...", "")
                If tmpFileName = "" Then
                    StatusMsg = "Video object not added, no video file selected!"
                    Exit Select
                End If
                CurrentSelection = DoVideo(tmpOName, LTv, TPv, WDv, HTv, 1, tmpFileName)
                LO.Source = tmpFileName
                LO.ObjName = TempFileName
            Case "www"
                tmpFileName = InputBox("Web Address must contain full URL ie https://", "Web Source")
                If tmpFileName <> "" AndAlso InStr(tmpFileName.ToUpper, "HTTP") <> 1 Then tmpFileName = "https://" & tmpFileName
                If tmpFileName = "" Then
                    StatusMsg = "Web object not added, no Web Address given!"
                    Exit Select
                End If
                CurrentSelection = DoWeb(tmpOName, LTv, TPv, WDv, HTv, 1, tmpFileName)
                LO.ObjName = tmpFileName
        End Select
        If Not CurrentSelection Is Nothing Then
            ' Registration lets FindName return this element later from the list entry.
            Me.RegisterName(tmpOName, CurrentSelection)
            CurrentSelection.Tag = ""
            TempCanvas.Children.Add(CurrentSelection)
            ' The new entry goes to index 0 and gets ZIndex 0, which places it on top in the same
            ' order Drop uses; setting SelectedIndex fires SelectionChanged, which loads its
            ' properties.
            TempObject.Items.Insert(0, LO)
            TONN.Add(tmpOName)
            TempObject.SelectedIndex = 0
            CurrentSelection.SetValue(Canvas.ZIndexProperty, 0)
        Else
            TCResize.Visibility = Windows.Visibility.Collapsed
        End If
        STLog.Text = StatusMsg
    End Sub
    ''' <summary>
    ''' Loops playback by rewinding to zero and playing again.
    ''' </summary>
    Private Sub RepeatVideo(MV As MediaElement, e As EventArgs)
        MV.Position = TimeSpan.FromSeconds(0)
        MV.Play()
    End Sub
    ''' <summary>
    ''' NoneSelected stays True only if neither SelectionChanged nor a drag clears it, so a click
    ''' that selects nothing clears the selection on button up.
    ''' </summary>
    Private Sub TempObject_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles TempObject.PreviewMouseLeftButtonDown
        NoneSelected = True
        DragM = e.GetPosition(TempObject)
    End Sub
    Private Sub TempObject_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles TempObject.PreviewMouseLeftButtonUp
        If NoneSelected Then TempObject.SelectedIndex = -1
        NoneSelected = False
    End Sub
    Private Sub TempObject_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles TempObject.PreviewMouseMove
        Dim mouseM As Vector
        ' A drag needs the left button held and is blocked while TempIsMain is visible.
        If e.LeftButton <> MouseButtonState.Pressed Then Exit Sub
        If TempIsMain.Visibility = Windows.Visibility.Visible Then Exit Sub
        mouseM = DragM - e.GetPosition(TempObject)
        ' Absolute values make direction irrelevant; the move must pass the system drag distance
        ' on at least one axis before a drag starts.
        If (Math.Abs(mouseM.X) > SystemParameters.MinimumHorizontalDragDistance) Or (Math.Abs(mouseM.Y) > SystemParameters.MinimumVerticalDragDistance) Then
            TempObjectSel = Nothing
            VisualTreeHelper.HitTest(TempObject, Nothing, New HitTestResultCallback(AddressOf TempObjectHTest), New PointHitTestParameters(DragM))
            If TempObjectSel Is Nothing Then Exit Sub
            Dim dataO As New DataObject("TempObject", TempObjectSel.Content)
            ' DoDragDrop returns only after the drop ends, so NoneSelected is cleared afterwards
            ' to keep the button-up handler from dropping the selection.
            DragDrop.DoDragDrop(TempObject, dataO, DragDropEffects.Move)
            NoneSelected = False
        End If
    End Sub
    ''' <summary>
    ''' Looks for the Border of a list item's template under the press point and takes its
    ''' ListBoxItem as the dragged item; index -1 means append at the end unless DragOver finds a
    ''' target.
    ''' </summary>
    Private Function TempObjectHTest(Result As HitTestResult) As HitTestResultBehavior
        Dim TmpBdr As Border
        If Result.VisualHit.GetType Is GetType(Border) Then
            TmpBdr = Result.VisualHit
            If TmpBdr.TemplatedParent.GetType Is GetType(ListBoxItem) Then
                TempObjectSel = TmpBdr.TemplatedParent
                TempObjectSelInd = -1
                Return HitTestResultBehavior.Stop
            End If
        End If
        Return HitTestResultBehavior.Continue
    End Function
    Private Sub TempObject_DragOver(sender As Object, e As DragEventArgs) Handles TempObject.DragOver
        VisualTreeHelper.HitTest(TempObject, Nothing, New HitTestResultCallback(AddressOf TempObjectHT), New PointHitTestParameters(e.GetPosition(TempObject)))
    End Sub
    ''' <summary>
    ''' Walks up from the hit TextBlock to its ObjectControl, moves the highlight from the old
    ''' target to it and records its list index. If the parent chain runs out, the failed type check
    ''' is caught and the hit test goes on.
    ''' </summary>
    Private Function TempObjectHT(Result As HitTestResult) As HitTestResultBehavior
        Dim TmpTB As TextBlock
        If Result.VisualHit.GetType Is GetType(TextBlock) Then
            TmpTB = Result.VisualHit
            Try
                Dim TmpCont As Object
                TmpCont = TmpTB.Parent
                Do While TmpCont.GetType IsNot GetType(ObjectControl)
                    TmpCont = TmpCont.Parent
                Loop
                Dim TmpOC As ObjectControl = TmpCont
                TempObjectGF(False)
                TempObjectSel = TmpCont
                TempObjectGF(True)
                TempObjectSelInd = TempObject.Items.IndexOf(TmpOC)
                Return HitTestResultBehavior.Stop
            Catch ex As Exception
                Return HitTestResultBehavior.Continue
            End Try
        End If
        Return HitTestResultBehavior.Continue
    End Function
    ''' <summary>
    ''' True draws a light blue 1-pixel border around TempObjectSel, and False removes it.
    ''' </summary>
    Private Sub TempObjectGF(DoIt As Boolean)
        If TempObjectSel Is Nothing Then Exit Sub
        If DoIt Then
            TempObjectSel.BorderBrush = Brushes.LightBlue
            TempObjectSel.BorderThickness = New Thickness(1)
        Else
            TempObjectSel.BorderBrush = Brushes.Transparent
            TempObjectSel.BorderThickness = New Thickness(0)
        End If
    End Sub
    ''' <summary>
    ''' Moves the dragged entry to the target index, or to the end, then renumbers ZIndex from the
    ''' list order. For list A B C D, dropping A on C (index 2) gives B C A D, while dropping D on B
    ''' (index 1) gives A D B C, because the index is read before the removal.
    ''' </summary>
    Private Sub TempObject_Drop(sender As Object, e As DragEventArgs) Handles TempObject.Drop
        Dim ttOC As ObjectControl
        If e.Data.GetDataPresent("TempObject") = False Then Exit Sub
        ' TempDisable keeps SelectionChanged from reacting while items are removed and reinserted.
        TempDisable = True
        ttOC = e.Data.GetData("TempObject")
        TempObjectGF(False)
        TempObjectSel = Nothing
        TempObject.Items.Remove(ttOC)
        If TempObjectSelInd = -1 Then
            TempObject.Items.Add(ttOC)
        Else
            TempObject.Items.Insert(TempObjectSelInd, ttOC)
        End If
        For I As Integer = 0 To TempObject.Items.Count - 1
            Dim TempO As ObjectControl = TempObject.Items(I)
            ' The first entry gets ZIndex 0 and each later one is one lower, so with three items
            ' the values are 0, -1 and -2 and the top list entry draws in front.
            TempCanvas.FindName(TempO.Type).SetValue(Canvas.ZIndexProperty, 0 - I)
        Next
        ' Set before SelectedIndex changes, so SelectionChanged sees it as already set and leaves
        ' it True.
        TemplateA = True
        TempDisable = False
        If TempObjectSelInd = -1 Then
            TempObject.SelectedIndex = TempObject.Items.Count - 1
        Else
            TempObject.SelectedIndex = TempObjectSelInd
        End If
    End Sub
    Private Sub TempObject_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TempObject.PreviewMouseDoubleClick
        If CurrentSelection Is Nothing Then Exit Sub
        ' Only these types open a source change; types are matched by their full type name.
        Select Case CurrentSelection.GetType.ToString
            Case "BraleTra.ScrollBanner", "BraleTra.PictureControl", "System.Windows.Controls.MediaElement", "BraleTra.SlideShow", "Awesomium.Windows.Controls.WebControl", "System.Windows.Controls.RichTextBox"
                SourceVChange()
        End Select
    End Sub
    ''' <summary>
    ''' Loads the properties of a single selected object, or clears them for no selection or for
    ''' several selected objects.
    ''' </summary>
    Private Sub TempObject_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TempObject.SelectionChanged
        Dim TemplateACheck As Boolean
        TemplateACheck = TemplateA
        NoneSelected = False
        If TempDisable Then Exit Sub
        If TempObject.SelectedItem Is Nothing Then
            CurrentSelection = Nothing
            TCResize.Visibility = Windows.Visibility.Collapsed
            UpdateProp()
        Else
            If TempObject.SelectedItems.Count = 1 Then
                ' The entry's Type holds the registered element name.
                CurrentSelection = TempCanvas.FindName(TempObject.SelectedItem.Type)
                CurrentSelection.Tag = ""
                UpdateProp()
                ' EffectDisable is raised while the effect box is filled in, and a missing
                ' EffectType is stored as "None".
                EffectDisable = True
                If TempObject.SelectedItem.EffectType Is Nothing Then
                    TempObject.SelectedItem.EffectType = "None"
                    EffectTypeV.Text = "None"
                Else
                    EffectTypeV.Text = TempObject.SelectedItem.EffectType
                End If
                EffectDisable = False
                EffectUpdateProp()
                STLog.Text = TempObject.SelectedItem.ToString & " selected"
            Else
                CurrentSelection = Nothing
                UpdateProp()
                STLog.Text = TempObject.SelectedItems.Count & " objects selected"
            End If
            TempScroll.Focus()
        End If
        ' If TemplateA was False on entry and got set while the selection was being handled, it is
        ' reset, so selecting alone never marks the template changed.
        If Not TemplateACheck And TemplateA Then TemplateA = False
    End Sub
    ''' <summary>
    ''' Sizes TCResize to the axis-aligned box around every selected element, including rotation. A
    ''' temporary rectangle copies each element's position, size and rotation, and its transformed
    ''' bounds are merged. A 100 by 50 element at 0,0 rotated 90 degrees gives bounds at left 25,
    ''' top -25, width 50 and height 100.
    ''' </summary>
    Private Sub TCResizeGetBounds()
        Dim TmpTLM, TmpBRM As Point
        Dim TmpR As Rectangle
        ' The starting corners are extreme values, so the first element found replaces them.
        TmpTLM = New Point(10000, 10000)
        TmpBRM = New Point(-10000, -10000)
        If TempObject.SelectedItems.Count <= 0 Then Exit Sub
        TmpR = New Rectangle
        TempCanvas.Children.Add(TmpR)
        For Each TmpOC As ObjectControl In TempObject.SelectedItems
            Dim TempCanvasO As Object = TempCanvas.FindName(TmpOC.Type)
            Dim TmpRect As Rect
            If TempCanvasO Is Nothing Then Continue For
            TmpR.SetValue(Canvas.LeftProperty, TempCanvasO.GetValue(Canvas.LeftProperty))
            TmpR.SetValue(Canvas.TopProperty, TempCanvasO.GetValue(Canvas.TopProperty))
            TmpR.Width = TempCanvasO.Width
            TmpR.Height = TempCanvasO.Height
            If TmpOC.Rotation <> 0 Then
                TmpR.RenderTransform = New RotateTransform(TmpOC.Rotation, TmpR.Width / 2, TmpR.Height / 2)
            Else
                TmpR.RenderTransform = Nothing
            End If
            ' The layout pass applies the new transform before TransformToVisual reads it.
            TmpR.UpdateLayout()
            TmpRect = TmpR.TransformToVisual(TempCanvas).TransformBounds(New Rect(0, 0, TmpR.Width, TmpR.Height))
            If TmpRect.Left < TmpTLM.X Then TmpTLM.X = TmpRect.Left
            If TmpRect.Top < TmpTLM.Y Then TmpTLM.Y = TmpRect.Top
            If TmpRect.Left + TmpRect.Width > TmpBRM.X Then TmpBRM.X = TmpRect.Left + TmpRect.Width
            If TmpRect.Top + TmpRect.Height > TmpBRM.Y Then TmpBRM.Y = TmpRect.Top + TmpRect.Height
        Next
        TempCanvas.Children.Remove(TmpR)
        TCResize.SetValue(Canvas.LeftProperty, TmpTLM.X)
        TCResize.SetValue(Canvas.TopProperty, TmpTLM.Y)
        TCResize.Width = TmpBRM.X - TmpTLM.X
        TCResize.Height = TmpBRM.Y - TmpTLM.Y
        ' False is passed because TCResize has already been placed and sized.
        TCResizeUpdateProp(TCResize.GetValue(Canvas.LeftProperty), TCResize.GetValue(Canvas.TopProperty), TCResize.Width, TCResize.Height, False)

    End Sub
    ''' <summary>
    ''' Writes the four position and size boxes and copies each value into its Tag; when DoTCResize
    ''' is True, it also moves the frame to match.
    ''' </summary>
    Private Sub TCResizeUpdateProp(Lt As Double, Tp As Double, Wd As Double, Ht As Double, DoTCResize As Boolean)
        LeftV.Value = Lt
        LeftV.Tag = LeftV.Value
        TopV.Value = Tp
        TopV.Tag = TopV.Value
        WidthV.Value = Wd
        WidthV.Tag = WidthV.Value
        HeightV.Value = Ht
        HeightV.Tag = HeightV.Value
        If DoTCResize Then
            TCResize.SetValue(Canvas.LeftProperty, Lt)
            TCResize.SetValue(Canvas.TopProperty, Tp)
            TCResize.Width = Wd
            TCResize.Height = Ht
        End If
    End Sub
    Private Sub TempCutObject_Click(sender As Object, e As RoutedEventArgs) Handles TempCutObject.Click
        TempCutCopyPaste("Cut")
    End Sub
    Private Sub TempCopyObject_Click(sender As Object, e As RoutedEventArgs) Handles TempCopyObject.Click
        TempCutCopyPaste("Copy")
    End Sub
    Private Sub TempPasteObject_Click(sender As Object, e As RoutedEventArgs) Handles TempPasteObject.Click
        TempCutCopyPaste("Paste")
    End Sub
    ''' <summary>
    ''' Cut and Copy replace the object clipboard with the selected objects in TempOrderSel order.
    ''' Cut also unregisters each element, removes it from the canvas and from TONN, and deletes its
    ''' list entry. Paste recreates the clipboard contents through TempCBCreate.
    ''' </summary>
    Private Sub TempCutCopyPaste(OType As String)
        Select Case OType.ToUpper
            Case "CUT", "COPY"
                If TempObject.SelectedItems.Count <= 0 Then Exit Sub
                TempCB.Clear()
                For Each TObj As ObjectControl In TempOrderSel()
                    Dim TCC As Object
                    TCC = TempCanvas.FindName(TObj.Type)
                    TempCBAdd(TObj, TCC)
                    If OType.ToUpper = "CUT" Then
                        ' Unregistering frees the name so it can be registered again, for example
                        ' when the object is pasted.
                        UnregisterName(TCC.Name)
                        TempCanvas.Children.Remove(TCC)
                        ' A Canvas element is handled as a group, and TempDeleteGroup is called to
                        ' remove its parts.
                        If TCC.GetType.ToString = "System.Windows.Controls.Canvas" Then TempDeleteGroup(TCC)
                        TONN.Remove(TObj.Type)
                        TempObject.Items.Remove(TObj)
                    End If
                Next
                If TempCB.Count = 1 Then
                    DoSTLog(TempCB(0).Name & " Object " & OType.ToLower & " to clipboard", False)
                Else
                    DoSTLog(TempCB.Count & " Objects " & OType.ToLower & " to clipboard", False)
                End If
                If OType.ToUpper = "CUT" Then
                    TemplateA = True
                    TempObject.SelectedIndex = -1
                End If
            Case "PASTE"
                If TempCB.Count > 0 Then
                    TempCBCreate()
                    ' After a paste that leaves exactly one entry selected, the first list entry
                    ' is selected.
                    If TempObject.SelectedItems.Count = 1 Then TempObject.SelectedIndex = 0
                    TemplateA = True
                End If
        End Select
    End Sub
End Class
