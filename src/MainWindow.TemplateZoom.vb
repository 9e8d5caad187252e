' Builds the template editor's product data and drives its design canvas. A product group's rows
' and prices are loaded into Product items and filtered into visibility. The canvas is zoomed,
' auto-fitted and centred, and zoom is saved to settings. Picker colours are applied to the target
' named in the popup's tag. Hit testing and mouse handlers select, draw, move and pan. Mouse-down
' sets the mode in TCRsta and the anchors TCRpt and DiffPT, mouse-move acts on that mode, and
' right-press stores the pan origin PP that mouse-move reads.
Imports MySql.Data.MySqlClient
Imports System
Imports System.Timers
Imports System.Drawing.Graphics
Imports System.Drawing.Text.TextRenderingHint
Imports System.Drawing.Drawing2D.SmoothingMode
Imports Microsoft.Web.WebView2.Core
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Windows.Media.Animation
Imports Microsoft.Win32
Imports System.Printing
Imports System.Windows.Xps
Imports System.Windows.Markup
Imports System.Net.Sockets
Imports Awesomium.Core
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Windows.Controls.Primitives.CustomPopupPlacement
Imports System.Windows.Controls.Primitives.PopupPrimaryAxis
Imports KBCsv
Imports System.Windows.Threading
Imports Microsoft.Web.WebView2
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Makes one ProductItem per product row in the selected customer's group, ordered by PDOrder.
    ''' Prices come from a group-wide price table loaded once and filtered in memory for each item.
    ''' PD.Filter, a list of IDs each prefixed with '#', decides each item's visibility.
    ''' </summary>
    Private Sub TempLoadProduct(PD As Product, UpdateControl As Boolean, Optional ByVal SetAllVisible As Boolean = False)
        Dim MyData As MySqlDataReader = DBRead("SELECT * FROM product WHERE CID=" & GetID(SelCust.SelectedItem) & " AND PGID=" & PD.Group & " ORDER BY PDOrder;")
        If MyData IsNot Nothing Then
            Dim DT As New DataTable
            Dim DT2 As New DataTable
            Dim UI As String = ""
            DT.Load(MyData)
            MyData.Close()
            ' The price query has no customer condition, so DT2 holds price rows for every product
            ' in the group. If it fails, DT2 stays empty and items keep no prices.
            MyData = DBRead("SELECT productprice.*, product.PGID FROM product " & _
                "RIGHT Join productprice On product.PDID = productprice.PDID " & _
                "Where product.PGID=" & PD.Group)
            If MyData IsNot Nothing Then
                DT2.Load(MyData)
                MyData.Close()
            End If
            For Each DR As DataRow In DT.Rows
                Dim PDI As ProductItem = PD.Add
                ' Product columns are read by position (0, 2, 6, 7), so this depends on the column
                ' order of the product table returned by SELECT *.
                PDI.PDID = CLng(DR(0))
                If Not DR.IsNull(2) Then PDI.Title = DR(2)
                If Not DR.IsNull(6) Then PDI.Detail = DR(6)
                If Not DR.IsNull(7) Then PDI.SetPGID(DR(7))
                If DT2.Rows.Count > 0 Then
                    ' Prefers the row for PD.PriceLevel and falls back to 'Default'. For example,
                    ' level "Trade" with no Trade row for this PDID uses the Default row; if the
                    ' level is already Default and no row exists, the item stays unpriced.
                    Dim PR() As DataRow = DT2.Select("PDID=" & PDI.PDID & " AND PPBCName='" & PD.PriceLevel & "'")
                    If PR.Length = 0 And PD.PriceLevel <> "Default" Then _
                        PR = DT2.Select("PDID=" & PDI.PDID & " AND PPBCName='Default'")
                    If PR.Length > 0 Then
                        ' Price columns 3 to 5 fill Price1 to Price3 only when non-null, while
                        ' SoldOut in column 6 is assigned without a null check.
                        If Not PR(0).IsNull(3) Then PDI.Price1 = PR(0)(3)
                        If Not PR(0).IsNull(4) Then PDI.Price2 = PR(0)(4)
                        If Not PR(0).IsNull(5) Then PDI.Price3 = PR(0)(5)
                        PDI.SoldOut = PR(0)(6)
                    End If
                End If
                If SetAllVisible Then
                    PDI.Visibility = Visibility.Visible
                    If UpdateControl Then
                        FilterItemV.Add(PDI.PDID, PDI.Title, True)
                        ' UI collects every ID in the filter's format, e.g. "#12#15", so the
                        ' filter can be rewritten to list all items.
                        UI = UI & "#" & PDI.PDID
                    End If
                Else
                    ' The trailing '#' lets the last ID match. Filter "#12#15" becomes "#12#15#",
                    ' so ID 15 matches "#15#", but ID 1 matches neither "#12" nor "#15".
                    If (PD.Filter & "#").Contains("#" & PDI.PDID & "#") Then
                        PDI.Visibility = Visibility.Visible
                        If UpdateControl Then FilterItemV.Add(PDI.PDID, PDI.Title, True)
                    Else
                        PDI.Visibility = Visibility.Collapsed
                        If UpdateControl Then FilterItemV.Add(PDI.PDID, PDI.Title, False)
                    End If
                End If
                PD.Children.Add(PDI)
            Next
            ' The filter is only replaced when both flags are set. With SetAllVisible alone, UI
            ' stays empty and PD.Filter is left as it was.
            If SetAllVisible And UpdateControl Then PD.Filter = UI
        End If
    End Sub

    ''' <summary>
    ''' Keeps calling RegisterName and bumps the name's number after each failure until registration
    ''' succeeds. It returns the name that was actually registered. Any exception counts as a clash.
    ''' </summary>
    Private Function TryRegister(Name As String, Obj As Object) As String
        Dim Done As Boolean = False, FirstNum As Integer = 0
        While Not Done
            Try
                RegisterName(Name, Obj)
                Done = True
            Catch ex As Exception
                Done = False
                If FirstNum = 0 Then
                    ' Finds the first digit once, and every later retry reuses that position.
                    For I As Integer = 0 To Name.Length - 1
                        If IsNumeric(Name.Substring(I, 1)) Then
                            FirstNum = I : Exit For
                        End If
                    Next
                End If
                ' Val reads the number after that digit, so "Text5" becomes "Text6" and "Text09"
                ' becomes "Text10", dropping the leading zero.
                Dim TN As Double = Val(Name.Substring(FirstNum)) + 1
                Name = Name.Substring(0, FirstNum) & TN
            End Try
        End While
        TryRegister = Name
    End Function

    ''' <summary>
    ''' True only when Test is a prefix and the rest is numeric. ("Text12","Text") is True.
    ''' ("Text","Text") is False because the remainder is empty. ("MyText1","Text") is False because
    ''' InStr returns 3.
    ''' </summary>
    Private Function IsStdName(ObjName As String, Test As String) As Boolean
        Dim Result As Boolean = False

        If InStr(ObjName, Test) = 1 Then
            If IsNumeric(Mid(ObjName, Test.Length + 1)) Then Result = True
        End If

        IsStdName = Result
    End Function

    ''' <summary>
    ''' Returns to 100%, reapplies the line widths, saves the setting and centres at scale 1.
    ''' </summary>
    Private Sub TempZoom_ResetValue() Handles TempZoom.ResetValue
        TempZoom.Value = 100
        TempZoom_UpdateValue()
        TempCanvasCentre(1)
    End Sub

    Private Sub TempZoom_UpdateValue() Handles TempZoom.UpdateValue
        Dim SC As Double = TempZoom.Value / 100
        ' A LayoutTransform rather than a RenderTransform, so the ScrollViewer's extent grows and
        ' shrinks with the zoom.
        TempPaper.LayoutTransform = New ScaleTransform(SC, SC)

        ' Thickness is 300 / zoom, so thickness times scale stays 3. That is 1.5 at 200% and 6 at
        ' 50%.
        TCResize.BorderThickness = New Thickness(100 / TempZoom.Value * 3)

        ' The inverse scale keeps guide and paper lines one unit thick after scaling: 0.5 at 200%,
        ' 2 at 50%.
        Dim BT As Double = 1 / (TempZoom.Value / 100)
        PaperTopLine.StrokeThickness = BT : PaperMidLine.StrokeThickness = BT
        TPX1.StrokeThickness = BT : TPX2.StrokeThickness = BT
        TPX3.StrokeThickness = BT : TPX4.StrokeThickness = BT
        TPX5.StrokeThickness = BT : TPX6.StrokeThickness = BT
        GuideLine7.StrokeThickness = BT : GuideLine8.StrokeThickness = BT
        GuideLine9.StrokeThickness = BT : GuideLine10.StrokeThickness = BT
        GuideLine11.StrokeThickness = BT : GuideLine12.StrokeThickness = BT
        GuideLine13.StrokeThickness = BT : GuideLine14.StrokeThickness = BT
        GuideLine15.StrokeThickness = BT

        ' Saved on every change, including auto-zoom and reset, so the last zoom survives a
        ' restart.
        My.Settings.ZoomValue = TempZoom.Value
        My.Settings.Save()
    End Sub

    Private Sub TempAutoZoom_Click(sender As Object, e As RoutedEventArgs) Handles TempAutoZoom.Click
        'Ratio Viewport (TempScroll.ViewportWidth, TempScroll.ViewportHeight)
        Dim SC As Double
        ' Fits to whichever axis allows the smaller scale once 20 is added to the paper size.
        If (TempScroll.ViewportWidth / (TempWidth + 20)) < (TempScroll.ViewportHeight / (TempHeight + 20)) Then
            ' Two passes are needed. The first scale ignores the margin, and the second adds 30
            ' on-screen pixels converted to paper units. For example, viewport 800 and width 1000
            ' give SC 0.8, then 800 / 1037.5 ≈ 0.771, which leaves about 29 pixels spare.
            SC = TempScroll.ViewportWidth / TempWidth
            SC = TempScroll.ViewportWidth / (TempWidth + (30 / SC))
        Else
            SC = TempScroll.ViewportHeight / TempHeight
            SC = TempScroll.ViewportHeight / (TempHeight + (30 / SC))
        End If
        TempZoom.Value = SC * 100
        TempZoom_UpdateValue()
        ' Forces layout so the ScrollViewer sees the new scaled extent before centring scrolls
        ' within it.
        TempPaper.UpdateLayout()
        TempCanvasCentre(SC)
    End Sub

    ''' <summary>
    ''' Offset is half the difference between the scaled paper size and the viewport. Paper 2000 at
    ''' 0.5 in a 600 viewport gives 200. A negative result, when the paper is smaller, leaves the
    ''' view at its start. The paper's Height and Width must be set.
    ''' </summary>
    Private Sub TempCanvasCentre(SC As Double)
        TempScroll.ScrollToVerticalOffset((TempPaper.Height * SC - TempScroll.ViewportHeight) / 2)
        TempScroll.ScrollToHorizontalOffset((TempPaper.Width * SC - TempScroll.ViewportWidth) / 2)
    End Sub

    Private Sub TempTB_Click(sender As Object, e As RoutedEventArgs)
        ' Enters creation mode: clears the selection and its properties, hides the handle, and
        ' remembers the tool from the clicked control's Tag for the rectangle the user draws next.
        CurrentSelection = Nothing : UpdateProp()
        TCResize.Visibility = Visibility.Collapsed
        TCResize.Width = 0 : TCResize.Height = 0
        TempTB.Tag = sender.Tag
        STLog.Text = "Create " & TempTB.Tag & ", now draw a rectangle to position object"
        RotationV.Value = 0
        TempScroll.Focus()
    End Sub

    Private Sub TempCP_UpdateColour() Handles TempCP.UpdateColour
        ' TempPU.Tag names what the picked colour applies to. TemplateA is set afterwards even
        ' when no case matched or nothing was selected.
        Select Case TempPU.Tag
            Case "Background"
                TempCanvas.Background = TempCP.BrushColour
            Case "BackColour"
                If CurrentSelection IsNot Nothing Then
                    If CurrentSelection.GetType.ToString = "System.Windows.Controls.Canvas" Then
                        ' Brushes are compared by their text form. A transparent pick on a Canvas
                        ' is stored as white with alpha 1 instead of alpha 0.
                        If TempCP.BrushColour.ToString = Brushes.Transparent.ToString Then
                            CurrentSelection.BackGround = New SolidColorBrush(ColorConverter.ConvertFromString("#01FFFFFF"))
                        Else
                            CurrentSelection.BackGround = TempCP.BrushColour
                        End If
                    Else
                        CurrentSelection.BackGround = TempCP.BrushColour
                    End If
                End If
            Case "ForeColour"
                ' Text colour has two routes. With no rich text box active, the selected object is
                ' coloured and the colour is stored on its list item. Otherwise the rich text is
                ' coloured, the whole document when nothing is selected.
                If RTBObj Is Nothing Then
                    If CurrentSelection IsNot Nothing Then
                        Select Case CurrentSelection.GetType.ToString
                            ' These shape types take Fill rather than Foreground, and Stroke
                            ' rather than BorderBrush in the next case.
                            Case "System.Windows.Shapes.Rectangle", "System.Windows.Shapes.Ellipse",
                                "BraleTra.StarPolygon", "BraleTra.ArrowControl"
                                CurrentSelection.Fill = TempCP.BrushColour
                            Case Else
                                CurrentSelection.ForeGround = TempCP.BrushColour
                        End Select
                        If TempObject.SelectedItem IsNot Nothing Then
                            TempObject.SelectedItem.ForeColour = DBGetBrush(TempCP.BrushColour)
                        End If
                    End If
                Else
                    If RTBObj.Selection.IsEmpty Then
                        Dim TR As New TextRange(RTBObj.Document.ContentStart, RTBObj.Document.ContentEnd)
                        TR.ApplyPropertyValue(TextElement.ForegroundProperty, TempCP.BrushColour)
                    Else
                        RTBObj.Selection.ApplyPropertyValue(TextElement.ForegroundProperty, TempCP.BrushColour)
                    End If
                End If
            Case "BorderColour"
                If CurrentSelection IsNot Nothing Then
                    Select Case CurrentSelection.GetType.ToString
                        Case "System.Windows.Shapes.Rectangle", "System.Windows.Shapes.Ellipse",
                            "BraleTra.StarPolygon", "BraleTra.ArrowControl"
                            CurrentSelection.Stroke = TempCP.BrushColour
                        Case Else
                            CurrentSelection.BorderBrush = TempCP.BrushColour
                    End Select
                End If
            Case "EffectFromColour"
                If CurrentSelection IsNot Nothing Then
                    ' Updates the swatch, the stored item value and the live effect together, so
                    ' all three stay matched.
                    EffectFromColourV.Background = TempCP.BrushColour
                    TempObject.SelectedItem.EffectVFrom = DBGetBrush(TempCP.BrushColour)
                    EffectUpdate(CurrentSelection, TempObject.SelectedItem)
                End If
            Case "EffectToColour"
                If CurrentSelection IsNot Nothing Then
                    EffectToColourV.Background = TempCP.BrushColour
                    TempObject.SelectedItem.EffectVTo = DBGetBrush(TempCP.BrushColour)
                    EffectUpdate(CurrentSelection, TempObject.SelectedItem)
                End If
        End Select
        TemplateA = True
    End Sub

    ''' <summary>
    ''' Ignores the sizes and offset it is given and always returns one placement at TempPUX,
    ''' TempPUY, with vertical as the primary axis.
    ''' </summary>
    Private Function TempPUPlace(popupSize As Size, targetSize As Size, offset As Point) As CustomPopupPlacement()
        Dim PR As New CustomPopupPlacement(New Point(TempPUX, TempPUY), Vertical)
        Return New CustomPopupPlacement() {PR}
    End Function

    Private Sub TempPU_MouseLeave(sender As Object, e As MouseEventArgs) Handles TempPU.MouseLeave
        ' Leaving the popup closes it only while the picker's Tag is empty; any non-empty tag
        ' keeps it open.
        If TempCP.Tag = "" Then TempPU.IsOpen = False
    End Sub

    ''' <summary>
    ''' Hit-test callback over the canvas. It passes through text-layout visuals, climbs from
    ''' template parts to the named object element, and then deselects, toggles or selects. Stop
    ''' ends the test once a decision is made. Any exception continues to the next hit.
    ''' </summary>
    Private Function TempCanvasHT(Result As System.Windows.Media.HitTestResult) As System.Windows.Media.HitTestResultBehavior
        Try
            Dim TestResult As Object = Result.VisualHit
            Select Case TestResult.GetType().ToString()
                Case "MS.Internal.PtsHost.PageVisual", "MS.Internal.PtsHost.LineVisual", "System.Windows.Controls.TextBoxLineDrawingVisual"
                    Return System.Windows.Media.HitTestResultBehavior.Continue
            End Select
            Dim TypeCheck As UIElement = Result.VisualHit
            If TypeCheck.GetType.ToString = "Microsoft.Windows.Themes.ListBoxChrome" Then
                ' The parent counts (1, 3 and 4 levels) match the depth of the elements inside
                ' each object's template, so changing those templates changes these climbs.
                TypeCheck = VisualTreeHelper.GetParent(TypeCheck)
            End If
            If TypeCheck.GetType.ToString = "System.Windows.Controls.Grid" Then
                TypeCheck = VisualTreeHelper.GetParent(TypeCheck)
                TypeCheck = VisualTreeHelper.GetParent(TypeCheck)
                TypeCheck = VisualTreeHelper.GetParent(TypeCheck)
            End If
            If TypeCheck.GetType.ToString = "System.Windows.Controls.StackPanel" Then
                TypeCheck = VisualTreeHelper.GetParent(TypeCheck)
                TypeCheck = VisualTreeHelper.GetParent(TypeCheck)
                TypeCheck = VisualTreeHelper.GetParent(TypeCheck)
                TypeCheck = VisualTreeHelper.GetParent(TypeCheck)
            End If
            ' The resize handle is hit-transparent, bare canvas or paper clears the selection, and
            ' unnamed elements let the test go deeper.
            Dim NM As String = TypeCheck.GetValue(NameProperty)
            Select Case NM
                Case "TCResize"
                    Return System.Windows.Media.HitTestResultBehavior.Continue
                Case "TempCanvas", "TempPaper"
                    TCResize.Visibility = Visibility.Collapsed
                    DisableControlsCheck()
                    TempObject.SelectedIndex = -1
                    Return System.Windows.Media.HitTestResultBehavior.[Stop]
                Case ""
                    Return System.Windows.Media.HitTestResultBehavior.Continue
            End Select
            ' FindType gives the list index for the name, or -1. Ctrl toggles the object within a
            ' multi-selection. A plain click changes the index only when it differs, so clicking
            ' an already selected object keeps the current selection.
            Dim T As Long = FindType("TempObject", NM)
            If T = -1 Then Return System.Windows.Media.HitTestResultBehavior.Continue
            If Keyboard.Modifiers = ModifierKeys.Control Then
                Dim OC As ObjectControl = TempObject.Items(T)
                If FindSelOC(OC) Then
                    TempObject.SelectedItems.Remove(OC)
                Else
                    TempObject.SelectedItems.Add(OC)
                End If
            Else
                If T <> TempObject.SelectedIndex Then
                    DisableControlsCheck()
                    TempObject.SelectedIndex = T
                End If
            End If
            Return System.Windows.Media.HitTestResultBehavior.[Stop]
        Catch ex As Exception
            Return System.Windows.Media.HitTestResultBehavior.Continue
        End Try
    End Function

    ''' <summary>
    ''' Matches by the Type property, not by reference, so any selected item with an equal Type
    ''' counts. The result is returned as Object.
    ''' </summary>
    Private Function FindSelOC(FOC As ObjectControl)
        Dim Success As Boolean = False
        For Each OC As ObjectControl In TempObject.SelectedItems
            If OC.Type = FOC.Type Then
                Success = True
                Exit For
            End If
        Next
        FindSelOC = Success
    End Function

    ''' <summary>
    ''' Records the press point and picks the mode that mouse-move acts on: 1 draws, 3 moves, 6 when
    ''' TempIsMain is visible. A non-zero mode left from elsewhere, such as 4 or 5, is kept.
    ''' </summary>
    Private Sub TempPaper_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles TempPaper.PreviewMouseLeftButtonDown
        TCRpt = e.GetPosition(TempCanvas)
        DiffPT = TCRpt
        If DisableControls Then
            TCRsta = 1
        Else
            If TCRsta = 0 Then
                If TempIsMain.Visibility = Visibility.Visible Then
                    TCRsta = 6
                    TCResize.Width = 0 : TCResize.Height = 0
                Else
                    TCRsta = 1
                End If
            End If
        End If
        If TCRsta = 1 Then
            TCRwd = Int(e.GetPosition(TCResize).X)
            TCRht = Int(e.GetPosition(TCResize).Y)
            Dim BT = TCResize.BorderThickness.Left + 1
            ' A press strictly inside the handle, more than the border plus one from every edge,
            ' starts a move. For example, a 100x50 handle with border 3 gives BT 4, so (10,10)
            ' moves and (2,10) keeps drawing. With nothing selected, the mode falls back to
            ' drawing.
            If TCRwd > BT And TCRht > BT And TCRwd < (TCResize.Width - BT) And TCRht < (TCResize.Height - BT) Then
                TCRsta = 3
                If TempObject.SelectedItems.Count > 0 Then
                    TempCanvasCursor(Cursors.Hand)
                Else
                    TCRsta = 1
                End If
            End If
        End If
    End Sub

    Private Sub TempPaper_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles TempPaper.PreviewMouseRightButtonDown
        If Not DisableControls Then
            TempCanvasCursor(Cursors.Hand)
            ' Pan origin, in paper coordinates, read by mouse-move while the right button is held.
            PP = e.GetPosition(TempPaper)
        End If
    End Sub

    Private Sub TempPaper_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles TempPaper.PreviewMouseMove
        If Not DisableControls Then
            Dim currentPoint As Point = e.GetPosition(TempCanvas)
            Dim V As Vector = currentPoint - TCRpt

            STPos.Text = Int(currentPoint.X).ToString & "," & Int(currentPoint.Y).ToString

            ' Both axes must move more than 2 units, so a click without a drag leaves a zero-size
            ' rectangle. The box is normalised: press (50,80) and current (20,100) give left 20,
            ' top 80, size 30x20.
            If TCRsta = 1 And Math.Abs(V.X) > 2 And Math.Abs(V.Y) > 2 Then
                Dim figLeft As Double, figTop As Double
                If TCRpt.X < currentPoint.X Then figLeft = TCRpt.X Else figLeft = currentPoint.X
                If TCRpt.Y < currentPoint.Y Then figTop = TCRpt.Y Else figTop = currentPoint.Y
                TCResize.SetValue(Canvas.LeftProperty, figLeft)
                TCResize.SetValue(Canvas.TopProperty, figTop)
                TCResize.Width = Math.Abs(V.X)
                TCResize.Height = Math.Abs(V.Y)
                STPos.Text += " " & Int(Math.Abs(V.X)).ToString & "x" & Int(Math.Abs(V.Y)).ToString
            ElseIf TCRsta = 1 Then
                TCResize.Width = 0 : TCResize.Height = 0
            End If

            If TCRsta = 2 Or TCRsta = 3 Then
                Dim P As Point = e.GetPosition(TempCanvas)
                ' Moves by the change since the previous event, then resets DiffPT so movement
                ' never accumulates twice.
                TempCanvasRM(P - DiffPT, TCRsta)
                DiffPT = P
            End If

            If TCRsta = 4 Then EffectFromPointV.Text = Int(e.GetPosition(TCResize).X) & "," & Int(e.GetPosition(TCResize).Y)
            If TCRsta = 5 Then EffectToPointV.Text = Int(e.GetPosition(TCResize).X) & "," & Int(e.GetPosition(TCResize).Y)

            ' The handle becomes visible once any mode is active.
            If TCRsta > 0 And TCResize.Visibility = Visibility.Collapsed Then TCResize.Visibility = Visibility.Visible

            If e.RightButton = MouseButtonState.Pressed Then
                ' Panning is refused below 50% zoom. Above it, the view scrolls opposite to the
                ' pointer's offset from PP in paper units. PP is not reset, and because the paper
                ' shifts as the view scrolls, the offset shrinks as the view catches up.
                If TempZoom.Value < 50 Then
                    TempCanvasCursor(Cursors.No)
                Else
                    TempCanvasCursor(Cursors.Hand)
                    V = e.GetPosition(TempPaper) - PP
                    TempScroll.ScrollToHorizontalOffset(TempScroll.HorizontalOffset - V.X)
                    TempScroll.ScrollToVerticalOffset(TempScroll.VerticalOffset - V.Y)
                End If
            End If
        End If
    End Sub

End Class
