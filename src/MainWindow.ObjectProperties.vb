' Applies files delivered by a background worker to elements on TempCanvas, and handles
' property-panel edits for the selected object. Each progress report from ContListWorker carries a
' ContClass. Its handler finds the named element and swaps in its image, video, object source or
' brush file, then refreshes the "CL" progress entry and clears CLWait. The position, size,
' opacity, rotation and mirror handlers act on CurrentSelection and on the ObjectControl selected
' in TempObject; opacity and rotation go through SetProp when several items are selected. The
' colour buttons fill Application.Current.Properties, place the TempPU popup near the button and
' preload TempCP with the current brush.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Declarations"
#End Region

    ''' <summary>
    ''' A Status of zero applies nothing but still refreshes the progress entry. Any exception is
    ''' swallowed, and CLWait is reset after every report either way.
    ''' </summary>
    Private Sub CL_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles ContListWorker.ProgressChanged
        Try
            Dim m As ContClass = CType(e.UserState, ContClass)
            If m.Status <> 0 Then
                Select Case m.Type.ToUpper
                    Case "IMAGE"
                        Dim OB As Object = TempCanvas.FindName(m.Name)
                        ' A SlideShow is matched by its full type name. Only children whose Tag
                        ' equals the delivered path get the new image, so every slide using that
                        ' file is refreshed.
                        If OB IsNot Nothing AndAlso OB.GetType.ToString = "BraleTra.SlideShow" Then
                            For Each SW In OB.Children
                                If SW.Tag = m.Path Then
                                    SW.Source = GetBitMap(New Uri(m.Path))
                                End If
                            Next
                        ElseIf OB IsNot Nothing Then
                            OB.Source = GetBitMap(New Uri(m.Path))
                        End If
                    ' Sender is the control that requested the item. Status 1 clears its Text and
                    ' loads Source from the path; any other nonzero status shows the path as text
                    ' instead.
                    Case "OBJECT"
                        If m.Sender IsNot Nothing Then
                            If m.Status = 1 Then
                                m.Sender.Text = ""
                                m.Sender.Source = New Uri(m.Path)
                            Else
                                m.Sender.Text = m.Path
                            End If
                        End If
                    Case "VIDEO"
                        Dim OB As Object = TempCanvas.FindName(m.Name)
                        If OB IsNot Nothing AndAlso OB.GetType.ToString = "BraleTra.SlideShow" Then
                            For Each SW In OB.Children
                                If SW.Tag = m.Path Then
                                    SW.Source = DoUriVideo(m.Path)
                                End If
                            Next
                        ElseIf OB IsNot Nothing Then
                            OB.Source = DoUriVideo(m.Path)
                        End If
                    ' Each brush case reads the current brush as pipe-separated text with
                    ' DBGetBrush, swaps its file part, then rebuilds a brush with DBSetBrush using
                    ' the same name and type.
                    Case Else
                        Select Case m.Type.ToUpper
                            Case "BACKGROUND"
                                ' An empty name targets the canvas background itself rather than a
                                ' named child.
                                If m.Name = "" Then
                                    TempCanvas.Background = DBSetBrush(BrushReplaceFile(DBGetBrush(TempCanvas.Background), m.Path), m.Name, m.Type)
                                Else
                                    Dim OB As Object = TempCanvas.FindName(m.Name)
                                    If OB IsNot Nothing Then
                                        OB.Background = DBSetBrush(BrushReplaceFile(DBGetBrush(OB.Background), m.Path), m.Name, m.Type)
                                    End If
                                End If
                            Case "BORDERBRUSH"
                                Dim OB As Object = TempCanvas.FindName(m.Name)
                                If OB IsNot Nothing Then
                                    OB.BorderBrush = DBSetBrush(BrushReplaceFile(DBGetBrush(OB.BorderBrush), m.Path), m.Name, m.Type)
                                End If
                            Case "FILL"
                                Dim OB As Object = TempCanvas.FindName(m.Name)
                                If OB IsNot Nothing Then
                                    OB.Fill = DBSetBrush(BrushReplaceFile(DBGetBrush(OB.Fill), m.Path), m.Name, m.Type)
                                End If
                            Case "FOREGROUND"
                                Dim OB As Object = TempCanvas.FindName(m.Name)
                                If OB IsNot Nothing Then
                                    OB.Foreground = DBSetBrush(BrushReplaceFile(DBGetBrush(OB.Foreground), m.Path), m.Name, m.Type)
                                End If
                            Case "STROKE"
                                Dim OB As Object = TempCanvas.FindName(m.Name)
                                If OB IsNot Nothing Then
                                    OB.Stroke = DBSetBrush(BrushReplaceFile(DBGetBrush(OB.Stroke), m.Path), m.Name, m.Type)
                                End If
                        End Select
                End Select
            End If
            ' Shows done items as ContListCount minus the items still queued; e.g. 10 queued in
            ' total with 3 left reports 7 of 10.
            STComboUpdate("CL", ContListCount - ContList.Count, ContListCount, "", "", False)
        Catch ex As Exception
        End Try
        CLWait = 0
    End Sub

    Private Function BrushReplaceFile(BTxt As String, NFile As String) As String
        Dim BTArr() As String = BTxt.Split("|"c)
        Return BTArr(0) & "|" & BTArr(1) & "|" & BTArr(2) & "|" & BTArr(3) & "|" & New Uri(NFile).ToString
    End Function

    ''' <summary>
    ''' Removes the "CL" progress entry once the worker has completed.
    ''' </summary>
    Private Sub ContListEnd(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        STComboRemove("CL")
    End Sub

    ''' <summary>
    ''' Publishes host, customer folder, temp path and LREncrypt through application properties for
    ''' the picker. It then opens the popup 200 px left of the button, clamped to the left edge.
    ''' </summary>
    Private Sub BackgroundV_Click(sender As Object, e As RoutedEventArgs) Handles BackgroundV.Click
        Application.Current.Properties("Path") = Globals.DbHost
        Application.Current.Properties("Customer") = CustomerFolder
        Application.Current.Properties("TempPath") = TempPath.FullName
        Application.Current.Properties("LREncrypt") = LREncrypt
        TempCP.JustColour = False
        Dim pnt As Point = BackgroundV.TransformToVisual(BDMain).Transform(New Point(0, 0))
        TempPUX = pnt.X - 200
        If TempPUX < 0 Then
            TempPUX = 0
        End If
        TempPUY = pnt.Y
        ' The popup Tag names which property the picker is editing.
        TempPU.Tag = "Background"
        TempCP.Visibility = Windows.Visibility.Visible
        TempPU.IsOpen = True
        TempCP.BrushColour = TempCanvas.Background
    End Sub
    ''' <summary>
    ''' Only Enter commits the typed name; other keys leave the stored name unchanged.
    ''' </summary>
    Private Sub NameV_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles NameV.PreviewKeyUp
        If e.Key = Key.Enter Then
            NameUpdate(NameV.Text)
            TemplateA = True
        End If
    End Sub

    ''' <summary>
    ''' TempDisable stays True for the whole update. The update needs both a canvas selection and a
    ''' list selection. Backslashes are stripped, a blank name falls back to the item's Type, and
    ''' other names are trimmed and cut to 50 characters.
    ''' </summary>
    Private Sub NameUpdate(NTxt As String)
        TempDisable = True
        If CurrentSelection IsNot Nothing And TempObject.SelectedItem IsNot Nothing Then
            If NTxt.Contains("\") Then
                NTxt = NTxt.Replace("\", "")
            End If
            Dim myItem As ObjectControl = TempObject.SelectedItem
            Dim myIndex As Long = TempObject.SelectedIndex
            If NTxt.Trim = "" Then
                myItem.ObjName = myItem.Type
            Else
                myItem.ObjName = Mid(NTxt.Trim, 1, 50)
            End If
            ' Removing and reinserting the same item at its index makes the list show the new
            ' name; the index is then reselected.
            TempObject.Items.RemoveAt(myIndex)
            TempObject.Items.Insert(myIndex, myItem)
            TempObject.SelectedIndex = myIndex

            ' Writes the normalised name back, so " A\B " in the box becomes "AB".
            If NameV.Text <> myItem.ObjName Then
                NameV.Text = myItem.ObjName
            End If
        End If
        TempDisable = False
    End Sub

    ''' <summary>
    ''' The difference between Value and Tag is passed as the horizontal offset with mode 3; e.g.
    ''' Value 120 and Tag 100 give the vector (20, 0).
    ''' </summary>
    Private Sub LeftV_UpdateValue() Handles LeftV.UpdateValue
        If TempObject.SelectedItems.Count > 0 Then
            TempCanvasRM(New Vector(LeftV.Value - LeftV.Tag, 0), 3)
        End If
    End Sub

    ''' <summary>
    ''' Same as LeftV, but the Value minus Tag difference becomes a vertical offset.
    ''' </summary>
    Private Sub TopV_UpdateValue() Handles TopV.UpdateValue
        If TempObject.SelectedItems.Count > 0 Then
            TempCanvasRM(New Vector(0, TopV.Value - TopV.Tag), 3)
        End If
    End Sub

    ''' <summary>
    ''' TCRdir 6 is set before the mode 2 resize call, and the bounds are recomputed afterwards.
    ''' </summary>
    Private Sub WidthV_UpdateValue() Handles WidthV.UpdateValue
        If TempObject.SelectedItems.Count > 0 Then
            TCRdir = 6
            TempCanvasRM(New Vector(WidthV.Value - WidthV.Tag, 0), 2)
            TCResizeGetBounds()
        End If
    End Sub

    ''' <summary>
    ''' Same as WidthV but vertical, using TCRdir 8.
    ''' </summary>
    Private Sub HeightV_UpdateValue() Handles HeightV.UpdateValue
        If TempObject.SelectedItems.Count > 0 Then
            TCRdir = 8
            TempCanvasRM(New Vector(0, HeightV.Value - HeightV.Tag), 2)
            TCResizeGetBounds()
        End If
    End Sub

    ''' <summary>
    ''' The slider runs 0 to 100 and is stored as 0 to 1, so 75 becomes 0.75. Objects with a Fade
    ''' effect keep their displayed opacity, and only the stored Opaque value changes. With several
    ''' items selected, SetProp applies the value as Transparency.
    ''' </summary>
    Private Sub OpacityV_UpdateValue() Handles OpacityV.UpdateValue
        TemplateA = True
        If CurrentSelection IsNot Nothing Then
            If TempObject.SelectedItem.EffectType <> "Fade" Then
                CurrentSelection.Opacity = OpacityV.Value / 100
            End If
            TempObject.SelectedItem.Opaque = OpacityV.Value / 100
        End If
        If TempObject.SelectedItems.Count > 1 Then
            SetProp("Transparency", OpacityV.Value / 100)
        End If
    End Sub

    ''' <summary>
    ''' Stores the angle, rebuilds the render transform about the element's centre (Width/2,
    ''' Height/2) together with the mirror setting, and refreshes the bounds. Any effect other than
    ''' None is then redrawn so it follows the new orientation.
    ''' </summary>
    Private Sub RotationV_UpdateValue() Handles RotationV.UpdateValue
        TemplateA = True
        If CurrentSelection IsNot Nothing Then
            TempObject.SelectedItem.Rotation = RotationV.Value
            CurrentSelection.RenderTransform = GetRender(TempObject.SelectedItem.Rotation, TempObject.SelectedItem.Mirror, CurrentSelection.Width / 2, CurrentSelection.Height / 2)
            TCResizeGetBounds()
            If TempObject.SelectedItem.EffectType <> "None" Then
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
        If TempObject.SelectedItems.Count > 1 Then
            SetProp("Rotation", RotationV.Value)
        End If
    End Sub

    Private Sub MirrorHV_Click(sender As Object, e As RoutedEventArgs) Handles MirrorHV.Click
        MirrorV_Click()
    End Sub

    Private Sub MirrorVV_Click(sender As Object, e As RoutedEventArgs) Handles MirrorVV.Click
        MirrorV_Click()
    End Sub

    ''' <summary>
    ''' Both mirror buttons come here. GetBit combines the two checkbox states into one Mirror
    ''' value, and the transform is rebuilt with the current rotation.
    ''' </summary>
    Private Sub MirrorV_Click()
        If CurrentSelection IsNot Nothing Then
            TemplateA = True
            TempObject.SelectedItem.Mirror = GetBit(MirrorHV.IsChecked.Value, MirrorVV.IsChecked.Value)
            CurrentSelection.RenderTransform = GetRender(TempObject.SelectedItem.Rotation, TempObject.SelectedItem.Mirror, CurrentSelection.Width / 2, CurrentSelection.Height / 2)
            If TempObject.SelectedItem.EffectType <> "None" Then
                EffectUpdate(CurrentSelection, TempObject.SelectedItem)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The popup opens 165 px left of the button, clamped at 0. Its top is pulled up so its 205 px
    ''' height stays within WinH; e.g. WinH 800 and Y 700 give a top of 595.
    ''' </summary>
    Private Sub BackColourV_Click(sender As Object, e As RoutedEventArgs) Handles BackColourV.Click
        If CurrentSelection IsNot Nothing Then
            Application.Current.Properties("Path") = Globals.DbHost
            Application.Current.Properties("Customer") = CustomerFolder
            Application.Current.Properties("TempPath") = TempPath.FullName
            Application.Current.Properties("LREncrypt") = LREncrypt
            TempCP.JustColour = False
            Dim pnt As Point = BackColourV.TransformToVisual(BDMain).Transform(New Point(0, 0))
            TempPUX = pnt.X - 165
            If TempPUX < 0 Then
                TempPUX = 0
            End If
            TempPUY = pnt.Y
            If pnt.Y + 205 > WinH Then
                TempPUY = WinH - 205
            End If
            TempPU.Tag = "BackColour"
            TempCP.Visibility = Windows.Visibility.Visible
            TempPU.IsOpen = True
            ' A missing background, or a Canvas background of #01FFFFFF, is shown in the picker as
            ' Transparent.
            If CurrentSelection.Background Is Nothing Then
                TempCP.BrushColour = System.Windows.Media.Brushes.Transparent
            ElseIf CurrentSelection.GetType.ToString = "System.Windows.Controls.Canvas" Then
                If CurrentSelection.Background.ToString = "#01FFFFFF" Then
                    TempCP.BrushColour = System.Windows.Media.Brushes.Transparent
                Else
                    TempCP.BrushColour = CurrentSelection.Background
                End If
            Else
                TempCP.BrushColour = CurrentSelection.Background
            End If
        End If
    End Sub

    ''' <summary>
    ''' While rich text is being edited (RTBObj set), the picker is limited to plain colours and
    ''' reads the foreground of the text selection.
    ''' </summary>
    Private Sub ForeColourV_Click(sender As Object, e As RoutedEventArgs) Handles ForeColourV.Click
        If CurrentSelection IsNot Nothing Then
            Application.Current.Properties("Path") = Globals.DbHost
            Application.Current.Properties("Customer") = CustomerFolder
            Application.Current.Properties("TempPath") = TempPath.FullName
            Application.Current.Properties("LREncrypt") = LREncrypt
            If RTBObj Is Nothing Then
                TempCP.JustColour = False
            Else
                TempCP.JustColour = True
            End If
            Dim pnt As Point = ForeColourV.TransformToVisual(BDMain).Transform(New Point(0, 0))
            TempPUX = pnt.X - 165
            If TempPUX < 0 Then
                TempPUX = 0
            End If
            TempPUY = pnt.Y
            If pnt.Y + 205 > WinH Then
                TempPUY = WinH - 205
            End If
            TempPU.Tag = "ForeColour"
            TempCP.Visibility = Windows.Visibility.Visible
            TempPU.IsOpen = True
            If RTBObj Is Nothing Then
                Select Case CurrentSelection.GetType.ToString
                    ' Shapes, stars and arrows are coloured through Fill; all other elements
                    ' through ForeGround.
                    Case "System.Windows.Shapes.Rectangle", "System.Windows.Shapes.Ellipse", "BraleTra.StarPolygon", "BraleTra.ArrowControl"
                        If CurrentSelection.Fill Is Nothing Then
                            TempCP.BrushColour = System.Windows.Media.Brushes.Transparent
                        Else
                            TempCP.BrushColour = CurrentSelection.Fill
                        End If
                    Case Else
                        If CurrentSelection.ForeGround Is Nothing Then
                            TempCP.BrushColour = System.Windows.Media.Brushes.Transparent
                        Else
                            TempCP.BrushColour = CurrentSelection.ForeGround
                        End If
                End Select
            Else
                Dim MSel As New TextRange(RTBObj.Selection.Start, RTBObj.Selection.End)
                ' A selection with mixed colours yields a non-brush value from GetPropertyValue,
                ' which is shown as Transparent.
                If MSel.GetPropertyValue(TextElement.ForegroundProperty).GetType.ToString.Contains("Brush") Then
                    TempCP.BrushColour = MSel.GetPropertyValue(TextElement.ForegroundProperty)
                Else
                    TempCP.BrushColour = System.Windows.Media.Brushes.Transparent
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The source change itself is handled entirely by SourceVChange.
    ''' </summary>
    Private Sub SourceV_Click(sender As Object, e As RoutedEventArgs) Handles SourceV.Click
        SourceVChange()
    End Sub

End Class
