' Applies edits from the property panel to the object held in CurrentSelection. Each handler
' returns when nothing is selected, many also return when CancelObjectUpdates is set, and most set
' TemplateA after a change. Handlers choose what to do from the runtime type name of the
' selection, so one control such as BoxRXV or BorderV writes different properties on different
' kinds of object. The text formatting handlers check RTBObj. Once SourceVChange has put a rich
' text box into edit mode, formatting goes to its selection, or to the whole document when nothing
' is selected; otherwise the property is set on the selected object itself. SourceVChange also
' picks new files, loads web addresses and turns on in-place editing for banners.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Changes what the selected object shows, by kind of object, and turns on in-place editing for
    ''' text objects. TemplateA is set before the dispatch, so it is set even when a dialog is
    ''' cancelled or the type matches no case.
    ''' </summary>
    Private Sub SourceVChange()
        If CurrentSelection IsNot Nothing Then
            TemplateA = True
            Dim FN As String
            FN = ""

            ' Dispatch compares full runtime type names as text. Renaming a class or the BraleTra
            ' namespace stops its case from matching without any error. Any other type falls
            ' through and does nothing.
            Select Case CurrentSelection.GetType.ToString
                Case "BraleTra.PictureControl"
                    ' GetFile gets the current source, passed through GetSource, as its starting
                    ' point. An empty result means nothing was chosen, and the object is left as
                    ' it was.
                    FN = GetFile("Image", "Select Image...", GetSource(TempObject.SelectedItem.Source))
                    If FN = "" Then
                        Exit Sub
                    Else
                        ' The file goes through DoUri with the object's name and the "image" kind,
                        ' and the resulting bitmap becomes the control's Source. The selected item
                        ' below keeps FN as chosen, not the DoUri result.
                        CurrentSelection.Source = GetBitMap(DoUri(FN, CurrentSelection.name, "image", Nothing))
                    End If
                    TempObject.SelectedItem.Source = FN
                    NameUpdate(TempFileName)
                Case "System.Windows.Controls.MediaElement"
                    FN = GetFile("Video", "Select Video...", GetSource(TempObject.SelectedItem.Source))
                    If FN = "" Then
                        Exit Sub
                    Else
                        ' DoUri returns a Uri here, and DoUriVideo receives its LocalPath rather
                        ' than the chosen file name.
                        CurrentSelection.Source = DoUriVideo(DoUri(FN, CurrentSelection.name, "video", Nothing).LocalPath)
                    End If
                    TempObject.SelectedItem.Source = FN
                    NameUpdate(TempFileName)
                Case "BraleTra.SlideShow"
                    FN = GetFile("Switcher", "Select Content...", GetSource(TempObject.SelectedItem.Source))
                    If FN = "" Then
                        Exit Sub
                    Else
                        ' The new files take the place of the old ones, as DoSwitcher builds them.
                        CurrentSelection.Clear()
                        ' The switcher is refilled from FN using the object's current Width and
                        ' Height. Unlike the picture and video cases, no NameUpdate call follows
                        ' in this case.
                        SwitcherAdd(CurrentSelection, FN, CurrentSelection.Width, CurrentSelection.Height)
                        CurrentSelection.Source = FN
                    End If
                    TempObject.SelectedItem.Source = FN

                Case "Awesomium.Windows.Controls.WebControl"
                    ' The current address is offered as the default. An empty answer, which is
                    ' also what a cancelled InputBox returns, leaves the page as it is.
                    FN = InputBox("Web Address must contain full URL ie http://", "Web Source", CurrentSelection.Source.ToString)
                    If FN = "" Then
                        Exit Sub
                    End If
                    If InStr(FN.ToUpper, "HTTP") <> 1 Then
                        FN = "http://" & FN
                    End If
                    CurrentSelection.LoadURL(FN)
                    NameUpdate(FN)
                Case "System.Windows.Controls.RichTextBox"
                    ' Puts the rich text box into edit mode. The shared fields RTBObj and RTBOC
                    ' hold the box and its item, and RTBObj is what the formatting handlers below
                    ' test to send changes into the document instead of setting properties on the
                    ' control.
                    DisableControls = True
                    DisableType = 1
                    RTBObj = CurrentSelection
                    RTBOC = TempObject.SelectedItem
                    ' EffectCancel runs on both the control and its item before the item is made
                    ' fully opaque.
                    EffectCancel(CurrentSelection, TempObject.SelectedItem)
                    RTBOC.Opaque = 1
                    RTBObjIsNew = True
                    ' Editing settings: drops are allowed, the caret is drawn with TCResize's
                    ' border brush, embedded elements are enabled, read-only is off, a fixed
                    ' selection colour is used, and the cursor is cleared so the inherited one
                    ' applies.
                    RTBObj.AllowDrop = True
                    RTBObj.CaretBrush = TCResize.BorderBrush
                    RTBObj.IsDocumentEnabled = True
                    RTBObj.IsReadOnly = False
                    RTBObj.SelectionBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#FF0078D7"))
                    RTBObj.Cursor = Nothing
                    ' Shows the formatting groups whose handlers in this file act on RTBObj, along
                    ' with Undo and Redo.
                    ForeColourG.Visibility = Visibility.Visible
                    FontFamilyG.Visibility = Visibility.Visible
                    FontSizeG.Visibility = Visibility.Visible
                    FontStyleG.Visibility = Visibility.Visible
                    FontWeightG.Visibility = Visibility.Visible
                    TextJustG.Visibility = Visibility.Visible
                    Undo.Visibility = Visibility.Visible
                    Redo.Visibility = Visibility.Visible
                    ' RTBObj_Changed follows selection changes and RTBObj_LostFocus follows focus
                    ' loss. The direct call below runs the selection handler once with no event
                    ' args, for the caret position the box has now.
                    AddHandler RTBObj.SelectionChanged, AddressOf RTBObj_Changed
                    AddHandler RTBObj.LostFocus, AddressOf RTBObj_LostFocus
                    RTBObj_Changed(RTBObj, Nothing)
                    ' DoEvents lets pending UI work run first. Then a left-button PreviewMouseUp
                    ' with timestamp 0 and the window as Source is raised on TempPaper, so its
                    ' PreviewMouseUp handlers run as if the button had just been released.
                    DoEvents()
                    Dim mbe As New MouseButtonEventArgs(Mouse.PrimaryDevice, 0, MouseButton.Left)
                    mbe.RoutedEvent = System.Windows.Input.Mouse.PreviewMouseUpEvent
                    mbe.Source = Me
                    TempPaper.RaiseEvent(mbe)
                Case "BraleTra.ScrollBanner"
                    ' Banner editing uses DisableType 2 instead of 1 and keeps the control in
                    ' RTBanner. The banner's own Edit property is switched on instead of the text
                    ' box settings used above.
                    DisableControls = True
                    DisableType = 2
                    RTBanner = CurrentSelection
                    EffectCancel(CurrentSelection, TempObject.SelectedItem)
                    RTBanner.Opacity = 1
                    CurrentSelection.Edit = True
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Sets text alignment from the label chosen in TextJustV. Without a rich text box in edit
    ''' mode, the label sets TextAlignment on the selected object and sets TemplateA; a label
    ''' outside the four cases sets only TemplateA.
    ''' </summary>
    Private Sub TextJustV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TextJustV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Then Exit Sub
        If RTBObj Is Nothing Then
            If TextJustV.SelectedIndex > -1 Then
                Select Case TextJustV.SelectedItem.ToString
                    Case "Left"
                        CurrentSelection.TextAlignment = TextAlignment.Left

                    Case "Center"
                        CurrentSelection.TextAlignment = TextAlignment.Center
                    Case "Right"
                        CurrentSelection.TextAlignment = TextAlignment.Right
                    Case "Justify"
                        CurrentSelection.TextAlignment = TextAlignment.Justify

                End Select
                TemplateA = True
            End If
        Else
            ' With no text selected, the alignment goes to a range spanning the whole document;
            ' otherwise it goes to the selection. Each case returns at once, so in this branch
            ' TemplateA is left as it was.
            If RTBObj.Selection.IsEmpty = True Then
                Dim TR As New System.Windows.Documents.TextRange(RTBObj.Document.ContentStart, RTBObj.Document.ContentEnd)
                Select Case TextJustV.SelectedItem.ToString
                    Case "Left"
                        TR.ApplyPropertyValue(System.Windows.Documents.FlowDocument.TextAlignmentProperty, System.Windows.TextAlignment.Left)
                        Exit Sub
                    Case "Center"
                        TR.ApplyPropertyValue(System.Windows.Documents.FlowDocument.TextAlignmentProperty, System.Windows.TextAlignment.Center)
                        Exit Sub
                    Case "Right"
                        TR.ApplyPropertyValue(System.Windows.Documents.FlowDocument.TextAlignmentProperty, System.Windows.TextAlignment.Right)
                        Exit Sub
                    Case "Justify"
                        TR.ApplyPropertyValue(System.Windows.Documents.FlowDocument.TextAlignmentProperty, System.Windows.TextAlignment.Justify)
                        Exit Sub
                End Select
            Else
                Select Case TextJustV.SelectedItem.ToString
                    Case "Left"
                        RTBObj.Selection.ApplyPropertyValue(System.Windows.Documents.FlowDocument.TextAlignmentProperty, System.Windows.TextAlignment.Left)
                        Exit Sub
                    Case "Center"
                        RTBObj.Selection.ApplyPropertyValue(System.Windows.Documents.FlowDocument.TextAlignmentProperty, System.Windows.TextAlignment.Center)
                        Exit Sub
                    Case "Right"
                        RTBObj.Selection.ApplyPropertyValue(System.Windows.Documents.FlowDocument.TextAlignmentProperty, System.Windows.TextAlignment.Right)
                        Exit Sub
                    Case "Justify"
                        RTBObj.Selection.ApplyPropertyValue(System.Windows.Documents.FlowDocument.TextAlignmentProperty, System.Windows.TextAlignment.Justify)
                        Exit Sub
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same three-way routing as the alignment handler: the selected object, the whole
    ''' document when the selection is empty, or the selection. The family is rebuilt from its name
    ''' through FontFamilyConverter, and every change adds that name to FontsNew, whichever path it
    ''' took.
    ''' </summary>
    Private Sub FontFamilyV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FontFamilyV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Then Exit Sub

        If RTBObj Is Nothing Then
            CurrentSelection.FontFamily = New FontFamilyConverter().ConvertFromString(FontFamilyV.SelectedItem.FontFamily.ToString)
        Else
            If RTBObj.Selection.IsEmpty = True Then
                Dim TR As New System.Windows.Documents.TextRange(RTBObj.Document.ContentStart, RTBObj.Document.ContentEnd)
                TR.ApplyPropertyValue(System.Windows.Documents.TextElement.FontFamilyProperty, New FontFamilyConverter().ConvertFromString(FontFamilyV.SelectedItem.FontFamily.ToString))
            Else
                RTBObj.Selection.ApplyPropertyValue(System.Windows.Documents.TextElement.FontFamilyProperty, New FontFamilyConverter().ConvertFromString(FontFamilyV.SelectedItem.FontFamily.ToString))
            End If
        End If
        TemplateA = True
        FontsNew.Add(FontFamilyV.SelectedItem.FontFamily.ToString)
    End Sub

    ''' <summary>
    ''' FontSizeV's value goes in unchanged, either as the control's FontSize or as the FontSize of
    ''' the document range or selection.
    ''' </summary>
    Private Sub FontSizeV_UpdateValue() Handles FontSizeV.UpdateValue
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Then Exit Sub
        If RTBObj Is Nothing Then
            CurrentSelection.FontSize = FontSizeV.Value
        Else
            If RTBObj.Selection.IsEmpty = True Then
                Dim TR As New System.Windows.Documents.TextRange(RTBObj.Document.ContentStart, RTBObj.Document.ContentEnd)
                TR.ApplyPropertyValue(System.Windows.Documents.TextElement.FontSizeProperty, FontSizeV.Value)
            Else
                RTBObj.Selection.ApplyPropertyValue(System.Windows.Documents.TextElement.FontSizeProperty, FontSizeV.Value)
            End If
        End If
        TemplateA = True
    End Sub

    ''' <summary>
    ''' The selected item is turned into text with CStr and parsed by FontWeightConverter, so list
    ''' entries must be names the converter accepts, such as Bold or Normal.
    ''' </summary>
    Private Sub FontWeightV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FontWeightV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Then Exit Sub
        If RTBObj Is Nothing Then
            CurrentSelection.FontWeight = New FontWeightConverter().ConvertFromString(CStr(FontWeightV.SelectedItem))
        Else
            If RTBObj.Selection.IsEmpty = True Then
                Dim TR As New System.Windows.Documents.TextRange(RTBObj.Document.ContentStart, RTBObj.Document.ContentEnd)
                TR.ApplyPropertyValue(System.Windows.Documents.TextElement.FontWeightProperty, New FontWeightConverter().ConvertFromString(CStr(FontWeightV.SelectedItem)))
            Else
                RTBObj.Selection.ApplyPropertyValue(System.Windows.Documents.TextElement.FontWeightProperty, New FontWeightConverter().ConvertFromString(CStr(FontWeightV.SelectedItem)))
            End If
        End If
        TemplateA = True
    End Sub

    ''' <summary>
    ''' Works like the weight handler but uses FontStyleConverter, so entries must be style names
    ''' such as Italic or Normal.
    ''' </summary>
    Private Sub FontStyleV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FontStyleV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Then Exit Sub
        If RTBObj Is Nothing Then
            CurrentSelection.FontStyle = New FontStyleConverter().ConvertFromString(CStr(FontStyleV.SelectedItem))
        Else
            If RTBObj.Selection.IsEmpty = True Then
                Dim TR As New System.Windows.Documents.TextRange(RTBObj.Document.ContentStart, RTBObj.Document.ContentEnd)
                TR.ApplyPropertyValue(System.Windows.Documents.TextElement.FontStyleProperty, New FontStyleConverter().ConvertFromString(CStr(FontStyleV.SelectedItem)))
            Else
                RTBObj.Selection.ApplyPropertyValue(System.Windows.Documents.TextElement.FontStyleProperty, New FontStyleConverter().ConvertFromString(CStr(FontStyleV.SelectedItem)))
            End If
        End If
        TemplateA = True
    End Sub

    ''' <summary>
    ''' SideV, InnerV and SecondsV write their value straight to the object's Side, Inner and
    ''' Seconds members. These value handlers do not check CancelObjectUpdates.
    ''' </summary>
    Private Sub SideV_UpdateValue() Handles SideV.UpdateValue
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        CurrentSelection.Side = SideV.Value
    End Sub

    Private Sub InnerVV_UpdateValue() Handles InnerV.UpdateValue
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        CurrentSelection.Inner = InnerV.Value
    End Sub

    ''' <summary>
    ''' The same control serves two meanings. On an ArrowControl it sets ArrowLength, and on any
    ''' other type it sets RadiusX, so a value of 20 is an arrow length in one case and an X radius
    ''' in the other.
    ''' </summary>
    Private Sub BoxRXV_UpdateValue() Handles BoxRXV.UpdateValue
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        Select Case CurrentSelection.GetType.ToString
            Case "BraleTra.ArrowControl"
                CurrentSelection.ArrowLength = BoxRXV.Value
            Case Else
                CurrentSelection.RadiusX = BoxRXV.Value
        End Select
    End Sub

    ''' <summary>
    ''' Pairs with BoxRXV: it sets TailWidth on an ArrowControl and RadiusY on anything else.
    ''' </summary>
    Private Sub BoxRYV_UpdateValue() Handles BoxRYV.UpdateValue
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True

        Select Case CurrentSelection.GetType.ToString
            Case "BraleTra.ArrowControl"
                CurrentSelection.TailWidth = BoxRYV.Value
            Case Else
                CurrentSelection.RadiusY = BoxRYV.Value
        End Select
    End Sub

    ''' <summary>
    ''' Labels map to Stretch values by meaning rather than by name. Clipped becomes UniformToFill,
    ''' which fills the area and cuts off the overflow, and Scale becomes Uniform, which fits the
    ''' whole content with its ratio kept. An unknown label changes nothing but TemplateA.
    ''' </summary>
    Private Sub StretchV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles StretchV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        Select Case StretchV.SelectedItem.ToString
            Case "None"
                CurrentSelection.Stretch = Stretch.None
            Case "Clipped"
                CurrentSelection.Stretch = Stretch.UniformToFill
            Case "Fill"
                CurrentSelection.Stretch = Stretch.Fill
            Case "Scale"
                CurrentSelection.Stretch = Stretch.Uniform
        End Select
    End Sub

    ''' <summary>
    ''' The chosen label is stored as plain text in Transition, and Direction below is set the same
    ''' way.
    ''' </summary>
    Private Sub TransV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TransV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        CurrentSelection.Transition = TransV.SelectedItem.ToString
    End Sub

    Private Sub DirectionV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DirectionV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        CurrentSelection.Direction = DirectionV.SelectedItem.ToString

    End Sub

    Private Sub SecondsV_UpdateValue() Handles SecondsV.UpdateValue
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        CurrentSelection.Seconds = SecondsV.Value
    End Sub

    ''' <summary>
    ''' Opens the shared colour popup for the border. Application properties are filled first, then
    ''' the popup is placed, tagged BorderColour and opened, and last its starting brush is taken
    ''' from the object.
    ''' </summary>
    Private Sub BorderColourV_Click(sender As Object, e As RoutedEventArgs) Handles BorderColourV.Click
        If CurrentSelection Is Nothing Then Exit Sub
        Application.Current.Properties.Item("Path") = Globals.DbHost
        Application.Current.Properties.Item("Customer") = CustomerFolder
        Application.Current.Properties.Item("TempPath") = TempPath.FullName
        Application.Current.Properties.Item("LREncrypt") = LREncrypt
        TempCP.JustColour = False
        ' The popup sits 165 to the left of the button, clamped at 0, and is lifted so that a
        ' popup 205 high fits within WinH. For example, a button at (100, 600) in a window 700
        ' high gives X = -65, clamped to 0, and since 805 exceeds 700, Y becomes 495.
        Dim Pos As Point = BorderColourV.TransformToVisual(BDMain).Transform(New Point(0, 0))
        TempPUX = Pos.X - 165
        If TempPUX < 0 Then TempPUX = 0
        TempPUY = Pos.Y
        If Pos.Y + 205 > WinH Then TempPUY = WinH - 205

        TempPU.Tag = "BorderColour"
        TempCP.Visibility = Visibility.Visible
        TempPU.IsOpen = True

        ' Shapes keep their border in Stroke and other controls in BorderBrush. An unset brush is
        ' shown as Transparent, so the picker always starts with a brush.
        Select Case CurrentSelection.GetType.ToString
            Case "System.Windows.Shapes.Rectangle", "System.Windows.Shapes.Ellipse", "BraleTra.StarPolygon", "BraleTra.ArrowControl"
                If CurrentSelection.Stroke Is Nothing Then
                    TempCP.BrushColour = Brushes.Transparent
                Else
                    TempCP.BrushColour = CurrentSelection.Stroke
                End If
            Case Else
                If CurrentSelection.BorderBrush Is Nothing Then
                    TempCP.BrushColour = Brushes.Transparent
                Else
                    TempCP.BrushColour = CurrentSelection.BorderBrush
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Uses the same split as the colour handler. Shapes take the value as StrokeThickness, and
    ''' other controls take it as a uniform Thickness, so 3 gives a border of 3 on all four sides.
    ''' </summary>
    Private Sub BorderV_UpdateValue() Handles BorderV.UpdateValue
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        Select Case CurrentSelection.GetType.ToString
            Case "System.Windows.Shapes.Rectangle", "System.Windows.Shapes.Ellipse", "BraleTra.StarPolygon", "BraleTra.ArrowControl"
                CurrentSelection.StrokeThickness = BorderV.Value
            Case Else
                CurrentSelection.BorderThickness = New Thickness(BorderV.Value)
        End Select
    End Sub

    Private Sub ItemHeightV_UpdateValue() Handles ItemHeightV.UpdateValue
        If CurrentSelection Is Nothing Then Exit Sub

        TemplateA = True
        CurrentSelection.ItemHeight = ItemHeightV.Value
    End Sub

    ''' <summary>
    ''' Moves a product to another group, and the CType cast throws if the selection is not a
    ''' Product. The group ID comes from the item's ID, the children are cleared and rebuilt by
    ''' TempLoadProduct, the filter list is reset and the name is updated.
    ''' </summary>
    Private Sub SelectGroupV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SelectGroupV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Or SelectGroupV.SelectedItem Is Nothing Then Exit Sub

        Dim PTemp As Product
        PTemp = CType(CurrentSelection, Product)
        PTemp.Group = CLng(SelectGroupV.SelectedItem.ID)
        PTemp.Children.Clear()
        FilterItemV.Clear("Filter Items ...")
        TempLoadProduct(PTemp, True, True)
        NameUpdate("Product " & SelectGroupV.SelectedItem.ToString)
        ' The price list is cleared and refilled with the levels of the new group.
        SelectPriceV.Items.Clear()
        If SelectPriceV.Items.Count = 0 Then
            ' FillList loads the levels WHERE PGID equals the new group. Selecting index 0 picks
            ' the first loaded level, which runs SelectPriceV_SelectionChanged when
            ' CancelObjectUpdates is not set.
            FillList("SelectPriceV", "WHERE PGID=" & PTemp.Group, 0)
            SelectPriceV.SelectedIndex = 0
        End If

        TemplateA = True
    End Sub

    ''' <summary>
    ''' Takes the level from the selected item's Name, read late-bound through CObj, then clears the
    ''' product's children and reloads them for that level. The Nothing check also turns away the
    ''' selection change raised while the list is being cleared.
    ''' </summary>
    Private Sub SelectPriceV_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SelectPriceV.SelectionChanged
        If CancelObjectUpdates Then Exit Sub
        If CurrentSelection Is Nothing Or SelectPriceV.SelectedItem Is Nothing Then Exit Sub

        Dim PTemp As Product
        PTemp = CType(CurrentSelection, Product)
        PTemp.PriceLevel = CObj(SelectPriceV.SelectedItem).Name

        PTemp.Children.Clear()

        TempLoadProduct(PTemp, False, False)
        TemplateA = True
    End Sub

    ''' <summary>
    ''' Copies FilterItemV's filter to the object's Filter each time its checks change. SelectGroupV
    ''' clears this list whenever a new group is picked.
    ''' </summary>
    Private Sub FilterItemV_UpdateCheck() Handles FilterItemV.UpdateCheck
        If CurrentSelection Is Nothing Then Exit Sub
        TemplateA = True
        CurrentSelection.Filter = FilterItemV.Filter

    End Sub

End Class
