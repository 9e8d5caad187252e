' Handles left and right button releases, cursor changes and drag resizing or moving of objects in
' the template editor's canvas. The shared state code TCRsta records which gesture is in progress,
' and TCRpt records where it started. On release, TCRsta decides whether the gesture was a
' rubber-band selection, a new object, the end of a resize, a click or double-click, or an effect
' point being picked. TCRsta and TCRdir are then reset to 0. The TCResize frame surrounds the
' selection: moving the pointer near its edges chooses the direction code TCRdir, and pressing on
' it turns a selection state into a resize. TempCanvasRM then applies each drag delta to the
' selected objects and the frame, scaling their positions and sizes together and recursing into
' grouped canvases.
Imports System.Windows.Threading
Imports DotRas
Imports KBCsv
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient
Imports System.Windows.Input.MouseButtonState
Imports System.Windows.Input
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "template control"

    ''' <summary>
    ''' TCRsta codes handled here: 1 selection rectangle, 2 resize, 3 move, 4 and 5 effect start and
    ''' end point, 6 plain hit test; any other value only resets the state and cursor.
    ''' </summary>
    Private Sub TempPaper_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles TempPaper.PreviewMouseLeftButtonUp
        Dim TPT As Point = e.GetPosition(TempCanvas)
        Dim FromX, FromY As Double
        FromX = 0 : FromY = 0
        Select Case TCRsta
            Case 1 'selectrect
                ' Takes the smaller coordinate on each axis, so dragging up or left still gives
                ' the rectangle's top-left corner.
                If TCRpt.X < TPT.X Then FromX = TCRpt.X Else FromX = TPT.X
                If TCRpt.Y < TPT.Y Then FromY = TCRpt.Y Else FromY = TPT.Y
                ' A drag larger than 4 pixels on either axis counts as a rectangle; anything
                ' smaller falls to the click branch below.
                Dim Diff As Vector : Diff = e.GetPosition(TempCanvas) - TCRpt : If Math.Abs(Diff.X) > 4 Or Math.Abs(Diff.Y) > 4 Then
                    If DisableControls Then Return
                    If TempTB.Tag <> "" Then
                        ' A non-empty Tag holds the type of object waiting to be drawn; it is
                        ' cleared before TempCreate so the next drag selects instead of creating
                        ' again.
                        Dim Obj As String = TempTB.Tag : TempTB.Tag = "" : TempCreate(Obj, Math.Round(FromX), Math.Round(FromY), Math.Abs(Diff.X), Math.Abs(Diff.Y))
                    Else
                        ' TempDisable is held True while items are added one by one, then the
                        ' selection-changed handler is called once by hand after the loop.
                        TempDisable = True
                        Dim LeftTM As Double = TCResize.GetValue(Canvas.LeftProperty)
                        Dim TopTM As Double = TCResize.GetValue(Canvas.TopProperty)
                        Dim temp As Boolean = False
                        ' These are the frame's right and bottom margins to the canvas edge, e.g.
                        ' a 200x100 frame at (100,50) on an 800x600 canvas gives 500 and 450.
                        Dim WidthTM As Double = TempCanvas.Width - (LeftTM + TCResize.Width)
                        Dim HeightTM As Double = TempCanvas.Height - (TopTM + TCResize.Height)
                        For Each Child In TempCanvas.Children
                            Dim CLeftTM As Double = Child.GetValue(Canvas.LeftProperty)
                            Dim CTopTM As Double = Child.GetValue(Canvas.TopProperty)
                            ' A child is selected only if it lies strictly inside the frame: with
                            ' the margins above, a 150x50 child at (120,60) has margins 530 and
                            ' 490, both larger, so it is added.
                            If CLeftTM > LeftTM And CTopTM > TopTM Then
                                Dim CWidthTM As Double = TempCanvas.Width - CLeftTM - Child.Width
                                Dim CHeightTM As Double = TempCanvas.Height - CTopTM - Child.Height
                                If CWidthTM > WidthTM And CHeightTM > HeightTM Then
                                    temp = True : TempObject.SelectedItems.Add(TempObject.Items(FindType("TempObject", Child.Name.ToString)))
                                End If
                            End If
                        Next : TempDisable = False : If temp Then TempObject_SelectionChanged(Nothing, Nothing) Else TCResize.Visibility = Visibility.Collapsed : TempObject.SelectedIndex = -1
                    End If
                Else
                    ' A newly created rich text object swallows exactly one click, so that release
                    ' does not also run a hit test.
                    If RTBObjIsNew = True Then
                        RTBObjIsNew = False
                    Else
                        ' The point and time are kept for the double-click check in the move case.
                        TempPaperDCPoint = TPT : TempPaperDCTime = Now
                        Dim HitTestParams As New PointHitTestParameters(e.GetPosition(TempPaper))
                        VisualTreeHelper.HitTest(TempPaper, Nothing, AddressOf TempCanvasHT, HitTestParams)
                    End If
                End If
                ' Point is a structure, so Nothing resets the start point to (0,0).
                TCRpt = Nothing
            Case 2
                TCResizeGetBounds()
            Case 3 'move
                Dim Diff As Vector = e.GetPosition(TempCanvas) - TCRpt
                ' A move shorter than 4 pixels on both axes is treated as a click; two such clicks
                ' within 500 ms on one of the listed content types open its source editing through
                ' SourceVChange.
                If Math.Abs(Diff.X) < 4 And Math.Abs(Diff.Y) < 4 Then
                    If (Now.Subtract(TempPaperDCTime).TotalMilliseconds < 500) And CurrentSelection IsNot Nothing Then
                        Select Case CurrentSelection.GetType.ToString
                            Case "BraleTra.ScrollBanner", "BraleTra.PictureControl", "System.Windows.Controls.MediaElement", "BraleTra.SlideShow", "Awesomium.Windows.Controls.WebControl", "System.Windows.Controls.RichTextBox" : SourceVChange()
                        End Select
                    Else
                        TempPaperDCPoint = TPT : TempPaperDCTime = Now
                        Dim HitTestParams As New PointHitTestParameters(e.GetPosition(TempPaper))
                        VisualTreeHelper.HitTest(TempPaper, Nothing, AddressOf TempCanvasHT, HitTestParams)
                    End If
                End If
            ' Picking an effect point leaves the editor disabled until this release, which
            ' re-enables it.
            Case 4, 5
                TempEnable(True) : TempList.IsEnabled = True : TempFilter.IsEnabled = True : TempFilterGo.IsEnabled = True : TempCanvasCursor(Cursors.Arrow)
                If TCRsta = 4 Then
                    ' Int rounds down, so a position of (12.7,-3.2) inside the frame is written as
                    ' "12,-4".
                    EffectFromPointV.Text = Int(e.GetPosition(TCResize).X) & "," & Int(e.GetPosition(TCResize).Y) : EffectFromPointVChange()
                Else
                    EffectToPointV.Text = Int(e.GetPosition(TCResize).X) & "," & Int(e.GetPosition(TCResize).Y) : EffectToPointVChange()
                End If
                STLog.Text = ""

            Case 6
                TempPaperDCPoint = TPT : TempPaperDCTime = Now
                Dim HitTestParams As New PointHitTestParameters(e.GetPosition(TempPaper))
                VisualTreeHelper.HitTest(TempPaper, Nothing, AddressOf TempCanvasHT, HitTestParams)
        End Select
        ' Runs after every case, so every gesture ends with the state code and direction cleared.
        TCRsta = 0 : TCRdir = 0 : TempCanvasCursor(Cursors.Arrow)
    End Sub

    Private Sub TempPaper_PreviewMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles TempPaper.PreviewMouseRightButtonUp
        If Not DisableControls Then
            TempCanvasCursor(Cursors.Arrow)
        End If
    End Sub
    ''' <summary>
    ''' Children are late-bound, so each direct child gets the cursor without a cast; nested group
    ''' members are not visited.
    ''' </summary>
    Private Sub TempCanvasCursor(SetCursor As Cursor)
        TempPaper.Cursor = SetCursor : TempCanvas.Cursor = SetCursor
        For Each Child In TempCanvas.Children
            Child.Cursor = SetCursor
        Next
    End Sub

    ''' <summary>
    ''' MoveResize 2 resizes using TCRdir; any other value moves by Diff.
    ''' </summary>
    Private Sub TempCanvasRM(Diff As Vector, MoveResize As Integer) 'RM=resize,move
        TemplateA = True : Dim LeftTM As Double = TCResize.GetValue(Canvas.LeftProperty)
        Dim TopTM As Double = TCResize.GetValue(Canvas.TopProperty)
        ' Ratio of the frame's new width to its old width, e.g. width 200 with Diff.X 50 gives
        ' 1.25.
        Dim WidthVal As Double = (TCResize.ActualWidth + Diff.X) / TCResize.ActualWidth
        Dim HeightVal As Double = (TCResize.ActualHeight + Diff.Y) / TCResize.ActualHeight
        For Each TempO As ObjectControl In TempObject.SelectedItems
            Dim TempOT As Object = TempCanvas.FindName(TempO.Type)
            If TempOT IsNot Nothing Then TempCanvasRMdo(Diff, TempOT, LeftTM, TopTM, WidthVal, HeightVal, MoveResize)
        Next
        ' The frame is processed after the objects, so every object is scaled against the frame's
        ' left, top and size as they were before this step.
        TempCanvasRMdo(Diff, TCResize, LeftTM, TopTM, WidthVal, HeightVal, MoveResize)
        TCResizeUpdateProp(TCResize.GetValue(Canvas.LeftProperty), TCResize.GetValue(Canvas.TopProperty), TCResize.Width, TCResize.Height, False)
    End Sub

    ''' <summary>
    ''' TCRdir grid: 1 top-left, 2 top, 3 top-right, 4 left, 6 right, 7 bottom-left, 8 bottom, 9
    ''' bottom-right; each edge is applied only if the frame stays wider or taller than 3 pixels.
    ''' </summary>
    Private Sub TempCanvasRMdo(Diff As Vector, Obj As Object, LP As Double, TP As Double, AVx As Double, AVy As Double, MoveResize As Integer) 'AV = applying value
        Dim grw As Double = -1 : Dim grh As Double = -1
        Select Case MoveResize
            Case 2
                ' For left-edge drags a positive Diff shrinks the frame. With frame left 100 and
                ' width 200, an object at left 150 gets MLeft 0.75, so Diff.X 20 moves it 15, and
                ' AVx 1.1 makes its width times 0.9, e.g. 80 becomes 72.
                If (TCRdir = 1 Or TCRdir = 4 Or TCRdir = 7) And TCResize.ActualWidth - Diff.X > 3 Then
                    Dim MLeft As Double = 1 - ((Obj.GetValue(Canvas.LeftProperty) - LP) / TCResize.ActualWidth)
                    Obj.SetValue(Canvas.LeftProperty, Obj.GetValue(Canvas.LeftProperty) + (MLeft * Diff.X))
                    grw = Obj.Width
                    Obj.Width = Obj.Width - (Obj.Width * (AVx - 1))
                End If
                ' For right-edge drags the offset from the frame's left is scaled, e.g. left 150,
                ' frame left 100 and AVx 1.1 give left 155 and width 80 becomes 88.
                If (TCRdir = 3 Or TCRdir = 6 Or TCRdir = 9) And TCResize.ActualWidth + Diff.X > 3 Then
                    Obj.SetValue(Canvas.LeftProperty, ((Obj.GetValue(Canvas.LeftProperty) - LP) * AVx) + LP)
                    grw = Obj.Width
                    Obj.Width = Obj.Width * AVx
                End If

                If TCRdir < 4 And TCResize.ActualHeight - Diff.Y > 3 Then
                    Dim MTop As Double = 1 - ((Obj.GetValue(Canvas.TopProperty) - TP) / TCResize.ActualHeight)
                    Obj.SetValue(Canvas.TopProperty, Obj.GetValue(Canvas.TopProperty) + (MTop * Diff.Y))
                    grh = Obj.Height
                    Obj.Height = Obj.Height - (Obj.Height * (AVy - 1))
                End If
                If TCRdir > 6 And TCResize.ActualHeight + Diff.Y > 3 Then
                    Obj.SetValue(Canvas.TopProperty, ((Obj.GetValue(Canvas.TopProperty) - TP) * AVy) + TP)
                    grh = Obj.Height
                    Obj.Height = Obj.Height * AVy
                End If
                ' grw and grh stay -1 unless an axis changed; they hold the old size used to keep
                ' star polygons square and to get the scale factor for group children.
                If grw > -1 Then
                    If Obj.GetType.ToString = "BraleTra.StarPolygon" Then Obj.Height = Obj.Width
                    If Obj.GetType.ToString = "System.Windows.Controls.Canvas" Then TempCanvasRMdoGroup(Obj, "Width", Obj.Width / grw)
                End If
                If grh > -1 Then
                    If Obj.GetType.ToString = "BraleTra.StarPolygon" Then Obj.Width = Obj.Height
                    If Obj.GetType.ToString = "System.Windows.Controls.Canvas" Then TempCanvasRMdoGroup(Obj, "Height", Obj.Height / grh) : Return
                End If
            ' Moving shifts the object by the full delta on both axes.
            Case Else
                Obj.SetValue(Canvas.LeftProperty, Obj.GetValue(Canvas.LeftProperty) + Diff.X)
                Obj.SetValue(Canvas.TopProperty, Obj.GetValue(Canvas.TopProperty) + Diff.Y)
        End Select
    End Sub

    ''' <summary>
    ''' Scales one axis of every child of a group canvas by AValue, including their offsets inside
    ''' the group, and recurses into nested groups; null children are skipped.
    ''' </summary>
    Private Sub TempCanvasRMdoGroup(GObj As Canvas, Prop As String, AValue As Double)
        For Each Obj In GObj.Children
            If Obj Is Nothing Then Continue For
            Select Case Prop
                Case "Width"
                    Obj.Width = Obj.Width * AValue : Obj.SetValue(Canvas.LeftProperty, Obj.GetValue(Canvas.LeftProperty) * AValue)
                    If Obj.GetType.ToString = "BraleTra.StarPolygon" Then Obj.Height = Obj.Width
                    If Obj.GetType.ToString = "System.Windows.Controls.Canvas" Then TempCanvasRMdoGroup(Obj, Prop, AValue)
                Case "Height"
                    Obj.Height = Obj.Height * AValue : Obj.SetValue(Canvas.TopProperty, Obj.GetValue(Canvas.TopProperty) * AValue)
                    If Obj.GetType.ToString = "BraleTra.StarPolygon" Then Obj.Width = Obj.Height
                    If Obj.GetType.ToString = "System.Windows.Controls.Canvas" Then TempCanvasRMdoGroup(Obj, Prop, AValue)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' A resize can start only while TCRsta is already 1, no object is waiting to be created and
    ''' something is selected; the start point and integer size are recorded.
    ''' </summary>
    Private Sub TCResize_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles TCResize.PreviewMouseLeftButtonDown
        If Not DisableControls Then
            If TempTB.Tag = "" And TCRsta = 1 And TempObject.SelectedItems.Count > 0 Then
                TCRsta = 2 : TCRpt = e.GetPosition(TempCanvas)
                TCRwd = Int(TCResize.Width) : TCRht = Int(TCResize.Height)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only while idle and while TempIsMain is hidden, the 8-pixel band the pointer is in sets the
    ''' cursor and TCRdir.
    ''' </summary>
    Private Sub TCResize_PreviewMouseMove(sender As Object, e As MouseEventArgs) Handles TCResize.PreviewMouseMove
        Dim p As Point = e.GetPosition(TCResize) : Dim cs As Long = 8
        If Not DisableControls Then
            If TCRsta = 0 And (TempIsMain.Visibility = Visibility.Visible) = False Then
                ' Later checks override earlier ones so corners win: at (195,4) on a 200x100 frame
                ' the code goes from 2 to 6 and ends as 3; in the interior nothing matches and the
                ' previous values stay.
                If p.X < cs Then TCRcr = Cursors.SizeWE : TCRdir = 4
                If p.Y < cs Then TCRcr = Cursors.SizeNS : TCRdir = 2
                If p.X > TCResize.Width - cs Then TCRcr = Cursors.SizeWE : TCRdir = 6
                If p.Y > TCResize.Height - cs Then TCRcr = Cursors.SizeNS : TCRdir = 8
                If p.X < cs And p.Y < cs Then TCRcr = Cursors.SizeNWSE : TCRdir = 1
                If p.X < cs And p.Y > TCResize.Height - cs Then TCRcr = Cursors.SizeNESW : TCRdir = 7
                If p.X > TCResize.Width - cs And p.Y < cs Then TCRcr = Cursors.SizeNESW : TCRdir = 3
                If p.X > TCResize.Width - cs And p.Y > TCResize.Height - cs Then TCRcr = Cursors.SizeNWSE : TCRdir = 9
                TCResize.Cursor = TCRcr
            End If
        End If
    End Sub
#End Region

End Class
