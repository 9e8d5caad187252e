' A WPF colour picker that edits one brush, held in the Colour element's Background, through four
' tabs of ColourControl: named swatches, custom ARGB sliders, a linear or radial gradient editor
' and an image brush editor. Setting BrushColour runs ColourSet, which reads the incoming brush's
' type and loads the matching tab's editors under the CancelUpdate guard. User edits go the other
' way, through ColourUpdate, GradColSet or ImageColSet, which build a new brush, store it in
' Colour.Background and raise UpdateColour. CancelUpdate is the shared state that stops
' programmatic slider, checkbox and list changes from feeding back as edits. The image tab picks
' files through a FileSearchWindow dialog, passing the filter and file name both ways through
' Application.Current.Properties.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Public Class ColourPickerControl
    ''' <summary>
    ''' Set while code fills sliders, lists and checkboxes itself, so their change handlers
    ''' (ColourUpdate, GColourUpdate, GradColSet and the image handlers) exit early instead of
    ''' treating the change as a user edit and raising UpdateColour. Every place that sets it True
    ''' sets it back to False at the end.
    ''' </summary>
    Dim CancelUpdate As Boolean = False
    ''' <summary>
    ''' True when the gradient tab builds a RadialGradientBrush; then the markers sit at fixed
    ''' positions and clicks on the preview are ignored. False builds a LinearGradientBrush from
    ''' GradLine's end points.
    ''' </summary>
    Dim GradIsRad As Boolean = False
    ''' <summary>
    ''' Keeps the MouseLeave handler from hiding the picker while the file dialog is open.
    ''' </summary>
    Dim DisableClose As Boolean = False
    ''' <summary>
    ''' One dialog instance, created with the control and reused by GetFile for every image file
    ''' choice.
    ''' </summary>
    Dim FSWin As New FileSearchWindow
    ''' <summary>
    ''' Stretch, tile mode and image location that ImageColSet reads when it rebuilds the image
    ''' brush; ImageSo is empty until an image brush is loaded or a file is chosen.
    ''' </summary>
    Dim ImageSt As System.Windows.Media.Stretch = System.Windows.Media.Stretch.None
    Dim ImageTi As System.Windows.Media.TileMode = System.Windows.Media.TileMode.None
    Dim ImageSo As String = ""
    ''' <summary>
    ''' Backing field of JustColour; when True, ColourSet replaces gradient and image brushes with
    ''' Transparent.
    ''' </summary>
    Dim JustColourChk As Boolean = False
    ''' <summary>
    ''' Raised after a user action changes Colour.Background. Assigning BrushColour does not raise
    ''' it, because ColourSet loads the editors under CancelUpdate and calls ImageColSet with False.
    ''' </summary>
    Public Event UpdateColour()
    ''' <summary>
    ''' The getter returns whatever brush Colour currently shows. The setter stores the brush first
    ''' and then calls ColourSet, which reads Colour.Background back, so this order matters.
    ''' </summary>
    Public Property BrushColour As System.Windows.Media.Brush
        Get
            Return Colour.Background
        End Get
        Set(value As System.Windows.Media.Brush)
            Colour.Background = value
            ColourSet()
        End Set
    End Property
    Public Property JustColour As Boolean
        Get
            Return JustColourChk
        End Get
        Set(value As Boolean)
            JustColourChk = value
            ' Hidden rather than Collapsed keeps the space of the gradient and image pickers, so
            ' the other picker buttons keep their layout. Setting this does not rerun ColourSet,
            ' so a gradient or image already shown stays until BrushColour is next assigned.
            If JustColourChk Then
                PickGradient.Visibility = Windows.Visibility.Hidden
                PickImage.Visibility = Windows.Visibility.Hidden
            Else
                PickGradient.Visibility = Windows.Visibility.Visible
                PickImage.Visibility = Windows.Visibility.Visible
            End If
        End Set
    End Property
    ''' <summary>
    ''' Each picker button switches ColourControl to its tab: 0 for named swatches, 1 for custom
    ''' sliders, 2 for gradient and 3 for image.
    ''' </summary>
    Private Sub PickSelect_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles PickSelect.PreviewMouseLeftButtonDown
        ColourControl.SelectedIndex = 0
    End Sub
    Private Sub PickCustom_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles PickCustom.MouseLeftButtonDown
        ColourControl.SelectedIndex = 1
    End Sub
    Private Sub PickGradient_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles PickGradient.MouseLeftButtonDown
        ColourControl.SelectedIndex = 2
        ' Rebuilds the gradient brush from the editor's current state so that Colour shows it as
        ' soon as the tab opens. GradColSet does nothing while CancelUpdate is set.
        GradColSet()
    End Sub
    Private Sub PickImage_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles PickImage.MouseLeftButtonDown
        ColourControl.SelectedIndex = 3
        ' True raises UpdateColour, because opening this tab counts as a user choice of the image
        ' brush, or of PickImage's own background if no file is set.
        ImageColSet(True)
    End Sub
    ''' <summary>
    ''' Builds one swatch per named brush, fills the image lists and sets slider defaults. All of
    ''' this runs with CancelUpdate set, so no handler fired by these assignments can overwrite
    ''' Colour or raise UpdateColour.
    ''' </summary>
    Public Sub New()
        ' ColourX and ColourY hold the top-left margin of the next swatch, starting one pixel in.
        Dim ColourX As Long = 1, ColourY As Long = 1
        Dim BrushConverter As New System.Windows.Media.BrushConverter
        CancelUpdate = True
        JustColourChk = False
        InitializeComponent()

        ' The selection outline stays collapsed until a swatch is clicked or ColourSet finds a
        ' matching swatch.
        SelectLB.Visibility = Windows.Visibility.Collapsed
        ' Reflection over the static properties of Brushes yields one property per named colour.
        ' Each name is turned back into a brush through BrushConverter, so the swatch and its
        ' tooltip share the same name.
        For Each C As System.Reflection.PropertyInfo In GetType(System.Windows.Media.Brushes).GetProperties
            Dim LB As New Label
            LB.HorizontalAlignment = Windows.HorizontalAlignment.Left
            LB.VerticalAlignment = Windows.VerticalAlignment.Top
            LB.BorderBrush = System.Windows.Media.Brushes.Black
            LB.BorderThickness = New System.Windows.Thickness(1)
            LB.Background = BrushConverter.ConvertFromString(C.Name)
            LB.ToolTip = C.Name
            LB.Width = 19
            LB.Height = 19
            LB.SetValue(Canvas.ZIndexProperty, 0)
            LB.Margin = New System.Windows.Thickness(ColourX, ColourY, 0, 0)
            ' Swatches are 19 wide but advance by 18, so the one-pixel borders of neighbours
            ' overlap. Starting at 1, positions run 1, 19 and so on up to 271. After the sixteenth
            ' swatch ColourX becomes 289, which exceeds 275, so the next swatch starts a new row
            ' 18 pixels lower at 1. Each row therefore holds sixteen swatches.
            ColourX = ColourX + (LB.Width - 1)
            If ColourX > 275 Then
                ColourY = ColourY + (LB.Height - 1)
                ColourX = 1
            End If

            SelectG.Children.Add(LB)
            ' Select_Click reads the clicked label's Margin and Background, so both must stay set
            ' as above.
            AddHandler LB.PreviewMouseLeftButtonDown, AddressOf Select_Click
        Next

        ' These values are set while CancelUpdate is True, so ColourUpdate ignores them.
        CustRed.Value = 0
        CustGreen.Value = 0
        CustBlue.Value = 0
        CustBlack.Value = 0

        ' ImageStretch_SelectionChanged matches these display strings literally and ColourSet
        ' writes them back, so renaming one needs the same change in both. Clipped stands for
        ' UniformToFill and Scale stands for Uniform.
        ImageStretch.Items.Add("None")
        ImageStretch.Items.Add("Clipped")
        ImageStretch.Items.Add("Fill")
        ImageStretch.Items.Add("Scale")
        ImageStretch.SelectedIndex = 0
        ' ImageTile_SelectionChanged and ColourSet also match these strings literally.
        ImageTile.Items.Add("None")
        ImageTile.Items.Add("Tile")
        ImageTile.Items.Add("Tile Flip X")
        ImageTile.Items.Add("Tile Flip Y")
        ImageTile.Items.Add("Tile Flip XY")
        ImageTile.SelectedIndex = 0
        ' Editing is live from here on.
        CancelUpdate = False
    End Sub
    ''' <summary>
    ''' Loads the editor for whatever brush is in Colour.Background, choosing by the runtime type
    ''' name. A brush of any other type leaves every tab as it was. It raises no UpdateColour, as it
    ''' only mirrors an existing brush.
    ''' </summary>
    Private Sub ColourSet()
        Dim BaseBrush As System.Windows.Media.Brush = Colour.Background
        Dim DoneColour As Boolean = False
        Dim CheckLabel As Label = Nothing
        Select Case BaseBrush.GetType().ToString
            Case "System.Windows.Media.SolidColorBrush"
                ' Matching uses ToString, which for a solid brush is its #AARRGGBB text, so the
                ' first swatch with the same colour and alpha is marked. When two named brushes
                ' share a colour, the earlier one in SelectG wins. With no match, the custom tab
                ' opens and the outline is hidden.
                For Each Lab As Label In SelectG.Children
                    If Lab.Background.ToString = BaseBrush.ToString Then
                        DoneColour = True
                        CheckLabel = Lab
                        Exit For
                    End If
                Next
                If DoneColour Then
                    ColourControl.SelectedIndex = 0
                    ' The outline sits one pixel up and left of the swatch so that it frames the
                    ' swatch's border.
                    SelectLB.Margin = New System.Windows.Thickness(CheckLabel.Margin.Left - 1, CheckLabel.Margin.Top - 1, 0, 0)
                    SelectLB.Visibility = Windows.Visibility.Visible
                Else
                    ColourControl.SelectedIndex = 1
                    SelectLB.Visibility = Windows.Visibility.Hidden
                End If
                ' Solid brushes always reach CustomSet, so the custom sliders follow even a named
                ' colour.
                CustomSet()
            Case "System.Windows.Media.LinearGradientBrush"
                ' When only plain colours are allowed, the gradient is swapped for Transparent and
                ' ColourSet runs again, this time taking the solid branch.
                If JustColourChk Then
                    Colour.Background = Windows.Media.Brushes.Transparent
                    ColourSet()
                    Exit Sub
                End If
                ColourControl.SelectedIndex = 2
                GradIsRad = False
                ' The guard is set before any editor is touched. Otherwise the checkbox, radio and
                ' slider changes below would call GradColSet or GColourUpdate and rebuild the
                ' brush partway through loading.
                CancelUpdate = True
                Dim LinearBrush As System.Windows.Media.LinearGradientBrush = BaseBrush
                ' Brush points are relative (0 to 1), while GradLine works on a 100-unit square. A
                ' StartPoint of (0.2, 0.5) puts the line's start at (20, 50) and the Start
                ' marker's margin at (23, 53).
                GradLine.X1 = LinearBrush.StartPoint.X * 100
                GradLine.Y1 = LinearBrush.StartPoint.Y * 100
                GradLine.X2 = LinearBrush.EndPoint.X * 100
                GradLine.Y2 = LinearBrush.EndPoint.Y * 100
                Start.Margin = New System.Windows.Thickness((LinearBrush.StartPoint.X * 100) + 3, (LinearBrush.StartPoint.Y * 100) + 3, 0, 0)
                EndPt.Margin = New System.Windows.Thickness((LinearBrush.EndPoint.X * 100) + 3, (LinearBrush.EndPoint.Y * 100) + 3, 0, 0)
                Dim BrushConverter As New System.Windows.Media.BrushConverter
                ' Checkboxes are cleared first, then set only for stops found at the middle
                ' offsets.
                Grad1CB.IsChecked = False
                Grad2CB.IsChecked = False
                Grad3CB.IsChecked = False
                ' Only stops at exactly 0, 0.25, 0.5, 0.75 and 1 map to editor markers. A stop at
                ' any other offset is not shown, and GradColSet leaves it out the next time it
                ' rebuilds the brush.
                For Each Stop1 As System.Windows.Media.GradientStop In LinearBrush.GradientStops
                    Select Case Stop1.Offset
                        Case 0
                            ' Color.ToString gives #AARRGGBB text, which BrushConverter turns back
                            ' into a solid brush for the marker fill.
                            Start.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                        Case 0.25
                            Grad1.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                            Grad1CB.IsChecked = True
                        Case 0.5
                            Grad2.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                            Grad2CB.IsChecked = True
                        Case 0.75
                            Grad3.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                            Grad3CB.IsChecked = True
                        Case 1
                            EndPt.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                    End Select
                Next
                ' Setting Tag directly as well covers the case where GradStartRB was already
                ' checked, since then no Checked event fires. The sliders then edit the Start
                ' marker.
                If GradStartRB IsNot Nothing Then
                    GradStartRB.IsChecked = True
                    GradStart.Tag = "Start"
                End If
                GradStart.Fill = Start.Fill
                GradEnd.Fill = EndPt.Fill
                ' The sliders take the colour of the first stop in the collection, with its alpha
                ' in GradTran.
                GradRed.Value = LinearBrush.GradientStops(0).Color.R
                GradGreen.Value = LinearBrush.GradientStops(0).Color.G
                GradBlue.Value = LinearBrush.GradientStops(0).Color.B
                GradTran.Value = LinearBrush.GradientStops(0).Color.A
                ' GradColour previews the loaded brush as it is, not a rebuilt copy.
                GradColour.Background = BaseBrush
                If Colour IsNot Nothing Then Colour.Background = BaseBrush
                CancelUpdate = False
            Case "System.Windows.Media.RadialGradientBrush"
                If JustColourChk Then
                    Colour.Background = Windows.Media.Brushes.Transparent
                    ColourSet()
                    Exit Sub
                End If
                ColourControl.SelectedIndex = 2
                GradIsRad = True
                CancelUpdate = True
                ' Radial brushes have no editable direction here, so the markers and line go to
                ' fixed positions: start at the centre (50, 50) and end at the right edge (100,
                ' 50). The marker margins are offset by 3, as in the linear case.
                Start.Margin = New System.Windows.Thickness(53, 53, 0, 0)
                EndPt.Margin = New System.Windows.Thickness(101, 53, 0, 0)
                GradLine.X1 = 50
                GradLine.Y1 = 50
                GradLine.X2 = 100
                GradLine.Y2 = 50
                ' The stop loop and slider loading below follow the linear branch. The radial
                ' brush's centre, origin and radii are not read.
                Dim RadialBrush As System.Windows.Media.RadialGradientBrush = BaseBrush
                Dim BrushConverter As New System.Windows.Media.BrushConverter
                Grad1CB.IsChecked = False
                Grad2CB.IsChecked = False
                Grad3CB.IsChecked = False
                For Each Stop1 As System.Windows.Media.GradientStop In RadialBrush.GradientStops
                    Select Case Stop1.Offset
                        Case 0
                            Start.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                        Case 0.25
                            Grad1.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                            Grad1CB.IsChecked = True
                        Case 0.5
                            Grad2.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                            Grad2CB.IsChecked = True
                        Case 0.75
                            Grad3.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                            Grad3CB.IsChecked = True
                        Case 1
                            EndPt.Fill = BrushConverter.ConvertFromString(Stop1.Color.ToString)
                    End Select
                Next
                If GradStartRB IsNot Nothing Then
                    GradStartRB.IsChecked = True
                    GradStart.Tag = "Start"
                End If
                GradStart.Fill = Start.Fill
                GradEnd.Fill = EndPt.Fill
                GradRed.Value = RadialBrush.GradientStops(0).Color.R
                GradGreen.Value = RadialBrush.GradientStops(0).Color.G
                GradBlue.Value = RadialBrush.GradientStops(0).Color.B
                GradTran.Value = RadialBrush.GradientStops(0).Color.A
                GradColour.Background = BaseBrush
                If Colour IsNot Nothing Then Colour.Background = BaseBrush
                CancelUpdate = False
            Case "System.Windows.Media.ImageBrush"
                ' As with gradients, JustColour turns the image brush into Transparent.
                If JustColourChk Then
                    Colour.Background = Windows.Media.Brushes.Transparent
                    ColourSet()
                    Exit Sub
                End If
                ColourControl.SelectedIndex = 3
                Dim ImgBrush As System.Windows.Media.ImageBrush = BaseBrush
                ' The text form of the image source is kept as the location that ImageColSet later
                ' loads through a Uri. GetFile also offers it as the starting file.
                ImageSo = ImgBrush.ImageSource.ToString
                CancelUpdate = True
                ' Stretch and tile mode are mapped back to the display strings of the two lists.
                ' Setting Text while CancelUpdate is True keeps their SelectionChanged handlers
                ' from rebuilding the brush.
                Select Case ImgBrush.Stretch.ToString
                    Case "Fill"
                        ImageSt = System.Windows.Media.Stretch.Fill
                        ImageStretch.Text = "Fill"
                    Case "UniformToFill"
                        ImageSt = System.Windows.Media.Stretch.UniformToFill
                        ImageStretch.Text = "Clipped"
                    Case "Uniform"
                        ImageSt = System.Windows.Media.Stretch.Uniform
                        ImageStretch.Text = "Scale"
                    Case Else
                        ImageSt = System.Windows.Media.Stretch.None
                        ImageStretch.Text = "None"
                End Select
                Select Case ImgBrush.TileMode.ToString
                    Case "Tile"
                        ImageTi = System.Windows.Media.TileMode.Tile
                        ImageTile.Text = "Tile"
                    Case "FlipX"
                        ImageTi = System.Windows.Media.TileMode.FlipX
                        ImageTile.Text = "Tile Flip X"
                    Case "FlipY"
                        ImageTi = System.Windows.Media.TileMode.FlipY
                        ImageTile.Text = "Tile Flip Y"
                    Case "FlipXY"
                        ImageTi = System.Windows.Media.TileMode.FlipXY
                        ImageTile.Text = "Tile Flip XY"
                    Case Else
                        ImageTi = System.Windows.Media.TileMode.None
                        ImageTile.Text = "None"
                End Select
                ' The tile counts are the inverse of the relative viewport size that ImageColSet
                ' writes. A viewport of 0.25 by 0.5 gives ImageX 4 and ImageY 2.
                ImageX.Value = 1 / ImgBrush.Viewport.Right
                ImageY.Value = 1 / ImgBrush.Viewport.Bottom
                ImageColour.Background = BaseBrush
                If Colour IsNot Nothing Then Colour.Background = ImageColour.Background
                CancelUpdate = False
                ' Rebuilds the brush from the loaded settings, decoding the image again at 150
                ' pixels wide. False means loading raises no UpdateColour.
                ImageColSet(False)
        End Select
    End Sub
    ''' <summary>
    ''' Shared handler for every swatch label. Because sender is typed Object, Margin and Background
    ''' are looked up late-bound on the label. It moves the outline onto the swatch, copies the
    ''' swatch's brush into Colour, notifies listeners and loads the custom sliders from the new
    ''' colour.
    ''' </summary>
    Private Sub Select_Click(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        SelectLB.Visibility = Windows.Visibility.Visible
        SelectLB.Margin = New System.Windows.Thickness(sender.Margin.Left - 1, sender.Margin.Top - 1, 0, 0)
        If Colour IsNot Nothing Then
            Colour.Background = sender.BackGround
            RaiseEvent UpdateColour()
            CustomSet()
        End If
    End Sub
    ''' <summary>
    ''' Each custom slider change goes through ColourUpdate, which ignores it while CancelUpdate is
    ''' set.
    ''' </summary>
    Private Sub CustRed_UpdateValue() Handles CustRed.UpdateValue
        ColourUpdate()
    End Sub
    Private Sub CustGreen_UpdateValue() Handles CustGreen.UpdateValue
        ColourUpdate()
    End Sub
    Private Sub CustBlue_UpdateValue() Handles CustBlue.UpdateValue
        ColourUpdate()
    End Sub
    Private Sub CustBlack_UpdateValue() Handles CustBlack.UpdateValue
        ColourUpdate()
    End Sub
    ''' <summary>
    ''' Loads the custom sliders from the solid colour in Colour by parsing its #AARRGGBB text. For
    ''' #FF336699, alpha (CustBlack) is 255, red 51, green 102 and blue 153. It runs under
    ''' CancelUpdate so the four assignments do not each rebuild the brush. It relies on that text
    ''' form and is only called once a solid brush is in place.
    ''' </summary>
    Private Sub CustomSet()
        CancelUpdate = True
        Dim ColourString As String = Colour.Background.ToString
        CustRed.Value = Convert.ToInt32(ColourString.Substring(3, 2), 16)
        CustGreen.Value = Convert.ToInt32(ColourString.Substring(5, 2), 16)
        CustBlue.Value = Convert.ToInt32(ColourString.Substring(7, 2), 16)
        CustBlack.Value = Convert.ToInt32(ColourString.Substring(1, 2), 16)
        CancelUpdate = False
    End Sub
    ''' <summary>
    ''' Builds a solid brush from the four custom sliders, using CustBlack as the alpha byte, and
    ''' raises UpdateColour. FromArgb takes bytes, so the slider values must stay within 0 to 255.
    ''' </summary>
    Private Sub ColourUpdate()
        If CancelUpdate Then Exit Sub
        Dim RedC As Long = CustRed.Value, GreenC As Long = CustGreen.Value, BlueC As Long = CustBlue.Value, BlackC As Long = CustBlack.Value
        If Colour IsNot Nothing Then
            Colour.Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(BlackC, RedC, GreenC, BlueC))
            RaiseEvent UpdateColour()
        End If
    End Sub
#Region "For Gradients"
    ''' <summary>
    ''' For linear gradients, a click on the preview moves the start point when GradStartRB is
    ''' checked and the end point otherwise. GradLine gets the click position and the marker's
    ''' margin is offset from it by 2. GradColSet then divides by 100, so a click at (30, 80) gives
    ''' a relative point of (0.3, 0.8). Clicks are ignored for radial gradients.
    ''' </summary>
    Private Sub GradColour_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GradColour.PreviewMouseLeftButtonDown
        If Not GradIsRad Then
            If GradStartRB.IsChecked Then
                Start.Margin = New System.Windows.Thickness(e.GetPosition(GradColour).X + 2, e.GetPosition(GradColour).Y + 2, 0, 0)
                GradLine.X1 = e.GetPosition(GradColour).X
                GradLine.Y1 = e.GetPosition(GradColour).Y
            Else
                EndPt.Margin = New System.Windows.Thickness(e.GetPosition(GradColour).X + 2, e.GetPosition(GradColour).Y + 2, 0, 0)
                GradLine.X2 = e.GetPosition(GradColour).X
                GradLine.Y2 = e.GetPosition(GradColour).Y
            End If
            GradColSet()
        End If
    End Sub
    ''' <summary>
    ''' Gradient slider changes go to GColourUpdate, which recolours the marker named in
    ''' GradStart.Tag.
    ''' </summary>
    Private Sub GradRed_UpdateValue() Handles GradRed.UpdateValue
        GColourUpdate()
    End Sub
    Private Sub GradGreen_UpdateValue() Handles GradGreen.UpdateValue
        GColourUpdate()
    End Sub
    Private Sub GradBlue_UpdateValue() Handles GradBlue.UpdateValue
        GColourUpdate()
    End Sub
    Private Sub GradTran_UpdateValue() Handles GradTran.UpdateValue
        GColourUpdate()
    End Sub
    ''' <summary>
    ''' Preset directions each place both markers and the line ends in the 100-unit square, clear
    ''' radial mode and rebuild. Left to right runs from (0, 50) to (100, 50), and the marker
    ''' margins are those coordinates plus 3.
    ''' </summary>
    Private Sub GradLR_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GradLR.PreviewMouseDown
        Start.Margin = New System.Windows.Thickness(3, 53, 0, 0)
        EndPt.Margin = New System.Windows.Thickness(101, 53, 0, 0)
        GradLine.X1 = 0
        GradLine.Y1 = 50
        GradLine.X2 = 100
        GradLine.Y2 = 50
        GradIsRad = False
        GradColSet()
    End Sub
    ''' <summary>
    ''' Top to bottom, from (50, 0) to (50, 100).
    ''' </summary>
    Private Sub GradTB_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GradTB.PreviewMouseDown
        Start.Margin = New System.Windows.Thickness(53, 3, 0, 0)
        EndPt.Margin = New System.Windows.Thickness(53, 101, 0, 0)
        GradLine.X1 = 50
        GradLine.Y1 = 0
        GradLine.X2 = 50
        GradLine.Y2 = 100
        GradIsRad = False
        GradColSet()
    End Sub
    ''' <summary>
    ''' Diagonal from top left (0, 0) to bottom right (100, 100).
    ''' </summary>
    Private Sub GradLTBR_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GradLTBR.PreviewMouseDown
        Start.Margin = New System.Windows.Thickness(3, 3, 0, 0)
        EndPt.Margin = New System.Windows.Thickness(101, 101, 0, 0)
        GradLine.X1 = 0
        GradLine.Y1 = 0
        GradLine.X2 = 100
        GradLine.Y2 = 100
        GradIsRad = False
        GradColSet()
    End Sub
    ''' <summary>
    ''' Diagonal from bottom left (0, 100) to top right (100, 0).
    ''' </summary>
    Private Sub GradLBTR_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GradLBTR.PreviewMouseDown
        Start.Margin = New System.Windows.Thickness(3, 101, 0, 0)
        EndPt.Margin = New System.Windows.Thickness(101, 3, 0, 0)
        GradLine.X1 = 0
        GradLine.Y1 = 100
        GradLine.X2 = 100
        GradLine.Y2 = 0
        GradIsRad = False
        GradColSet()
    End Sub
    ''' <summary>
    ''' Switches to a radial brush. The marker positions only draw the editor, since GradColSet
    ''' ignores GradLine when GradIsRad is True.
    ''' </summary>
    Private Sub GradRad_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles GradRad.PreviewMouseDown
        Start.Margin = New System.Windows.Thickness(53, 53, 0, 0)
        EndPt.Margin = New System.Windows.Thickness(101, 53, 0, 0)
        GradLine.X1 = 50
        GradLine.Y1 = 50
        GradLine.X2 = 100
        GradLine.Y2 = 50
        GradIsRad = True
        GradColSet()
    End Sub
    ''' <summary>
    ''' Each stop radio records its stop in GradStart.Tag, which GColourUpdate reads, and loads that
    ''' marker's #AARRGGBB fill into the sliders. If the slider assignments trigger GColourUpdate,
    ''' each call uses the sliders as they stand at that moment. After the last assignment the
    ''' marker holds its original colour again.
    ''' </summary>
    Private Sub GradStartRB_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles GradStartRB.Checked
        GradStart.Tag = "Start"
        Dim ColourString As String = Start.Fill.ToString
        GradRed.Value = Convert.ToInt32(ColourString.Substring(3, 2), 16)
        GradGreen.Value = Convert.ToInt32(ColourString.Substring(5, 2), 16)
        GradBlue.Value = Convert.ToInt32(ColourString.Substring(7, 2), 16)
        GradTran.Value = Convert.ToInt32(ColourString.Substring(1, 2), 16)
    End Sub
    ''' <summary>
    ''' Same as the Start radio, for the stop at offset 0.25.
    ''' </summary>
    Private Sub Grad1RB_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad1RB.Checked
        GradStart.Tag = "1"
        Dim ColourString As String = Grad1.Fill.ToString
        GradRed.Value = Convert.ToInt32(ColourString.Substring(3, 2), 16)
        GradGreen.Value = Convert.ToInt32(ColourString.Substring(5, 2), 16)
        GradBlue.Value = Convert.ToInt32(ColourString.Substring(7, 2), 16)
        GradTran.Value = Convert.ToInt32(ColourString.Substring(1, 2), 16)
    End Sub
    ''' <summary>
    ''' Same, for the stop at offset 0.5.
    ''' </summary>
    Private Sub Grad2RB_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad2RB.Checked
        GradStart.Tag = "2"
        Dim ColourString As String = Grad2.Fill.ToString
        GradRed.Value = Convert.ToInt32(ColourString.Substring(3, 2), 16)
        GradGreen.Value = Convert.ToInt32(ColourString.Substring(5, 2), 16)
        GradBlue.Value = Convert.ToInt32(ColourString.Substring(7, 2), 16)
        GradTran.Value = Convert.ToInt32(ColourString.Substring(1, 2), 16)
    End Sub
    ''' <summary>
    ''' Same, for the stop at offset 0.75.
    ''' </summary>
    Private Sub Grad3RB_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad3RB.Checked
        GradStart.Tag = "3"
        Dim ColourString As String = Grad3.Fill.ToString
        GradRed.Value = Convert.ToInt32(ColourString.Substring(3, 2), 16)
        GradGreen.Value = Convert.ToInt32(ColourString.Substring(5, 2), 16)
        GradBlue.Value = Convert.ToInt32(ColourString.Substring(7, 2), 16)
        GradTran.Value = Convert.ToInt32(ColourString.Substring(1, 2), 16)
    End Sub
    ''' <summary>
    ''' Ticking or clearing a middle stop's checkbox adds or drops that stop (0.25 here) in the
    ''' rebuilt brush.
    ''' </summary>
    Private Sub Grad1CB_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad1CB.Checked
        GradColSet()
    End Sub
    Private Sub Grad1CB_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad1CB.Unchecked
        GradColSet()
    End Sub
    Private Sub Grad2CB_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad2CB.Checked
        GradColSet()
    End Sub
    Private Sub Grad2CB_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad2CB.Unchecked
        GradColSet()
    End Sub
    Private Sub Grad3CB_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad3CB.Checked
        GradColSet()
    End Sub
    Private Sub Grad3CB_Unchecked(sender As Object, e As System.Windows.RoutedEventArgs) Handles Grad3CB.Unchecked
        GradColSet()
    End Sub
    ''' <summary>
    ''' Same as the Start radio, for the stop at offset 1.
    ''' </summary>
    Private Sub GradEndRB_Checked(sender As Object, e As System.Windows.RoutedEventArgs) Handles GradEndRB.Checked
        GradStart.Tag = "End"
        Dim ColourString As String = EndPt.Fill.ToString
        GradRed.Value = Convert.ToInt32(ColourString.Substring(3, 2), 16)
        GradGreen.Value = Convert.ToInt32(ColourString.Substring(5, 2), 16)
        GradBlue.Value = Convert.ToInt32(ColourString.Substring(7, 2), 16)
        GradTran.Value = Convert.ToInt32(ColourString.Substring(1, 2), 16)
    End Sub
    ''' <summary>
    ''' Writes the slider colour, with GradTran as alpha, into the marker named by GradStart.Tag. It
    ''' then copies the start and end fills to the GradStart and GradEnd swatches and rebuilds the
    ''' brush. Any other Tag value changes no marker but still rebuilds.
    ''' </summary>
    Private Sub GColourUpdate()
        If CancelUpdate Then Exit Sub
        Select Case GradStart.Tag
            Case "Start"
                Start.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(GradTran.Value, GradRed.Value, GradGreen.Value, GradBlue.Value))
            Case "1"
                Grad1.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(GradTran.Value, GradRed.Value, GradGreen.Value, GradBlue.Value))
            Case "2"
                Grad2.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(GradTran.Value, GradRed.Value, GradGreen.Value, GradBlue.Value))
            Case "3"
                Grad3.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(GradTran.Value, GradRed.Value, GradGreen.Value, GradBlue.Value))
            Case "End"
                EndPt.Fill = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(GradTran.Value, GradRed.Value, GradGreen.Value, GradBlue.Value))
        End Select
        GradStart.Fill = Start.Fill
        GradEnd.Fill = EndPt.Fill
        GradColSet()
    End Sub
    ''' <summary>
    ''' Builds a new gradient brush from the marker fills, applies it to the preview and to Colour,
    ''' and raises UpdateColour. Stops always include offset 0 from Start and offset 1 from EndPt,
    ''' plus 0.25, 0.5 and 0.75 from Grad1 to Grad3 where their checkbox is ticked. With only Grad2
    ''' ticked, the brush has three stops at 0, 0.5 and 1. Each fill becomes a Color by passing its
    ''' text through ColorConverter.
    ''' </summary>
    Private Sub GradColSet()
        If CancelUpdate Then Exit Sub
        If GradIsRad Then
            Dim NewColour As New System.Windows.Media.RadialGradientBrush
            NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(Start.Fill.ToString), 0))
            If Grad1CB.IsChecked Then NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(Grad1.Fill.ToString), 0.25))
            If Grad2CB.IsChecked Then NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(Grad2.Fill.ToString), 0.5))
            If Grad3CB.IsChecked Then NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(Grad3.Fill.ToString), 0.75))
            NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(EndPt.Fill.ToString), 1))
            GradColour.Background = NewColour
            If Colour IsNot Nothing Then
                Colour.Background = NewColour
                RaiseEvent UpdateColour()
            End If
        Else
            ' For linear brushes, the start and end points are GradLine's ends scaled from the
            ' 100-unit square to the 0 to 1 relative range. For example, (0, 50) to (100, 50)
            ' becomes (0, 0.5) to (1, 0.5).
            Dim NewColour As New System.Windows.Media.LinearGradientBrush()
            NewColour.StartPoint = New System.Windows.Point(GradLine.X1 / 100, GradLine.Y1 / 100)
            NewColour.EndPoint = New System.Windows.Point(GradLine.X2 / 100, GradLine.Y2 / 100)
            NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(Start.Fill.ToString), 0))
            If Grad1CB.IsChecked Then NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(Grad1.Fill.ToString), 0.25))
            If Grad2CB.IsChecked Then NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(Grad2.Fill.ToString), 0.5))
            If Grad3CB.IsChecked Then NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(Grad3.Fill.ToString), 0.75))
            NewColour.GradientStops.Add(New System.Windows.Media.GradientStop(System.Windows.Media.ColorConverter.ConvertFromString(EndPt.Fill.ToString), 1))
            GradColour.Background = NewColour
            If Colour IsNot Nothing Then
                Colour.Background = NewColour
                RaiseEvent UpdateColour()
            End If
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Maps the chosen display string to a Stretch value and rebuilds the image brush, raising
    ''' UpdateColour. If nothing is selected, it resets the list to None and uses Stretch.None.
    ''' </summary>
    Private Sub ImageStretch_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ImageStretch.SelectionChanged
        If CancelUpdate Then Exit Sub

        If ImageStretch.SelectedItem IsNot Nothing Then
            Select Case ImageStretch.SelectedItem.ToString
                Case "None"
                    ImageSt = System.Windows.Media.Stretch.None
                Case "Clipped"
                    ImageSt = System.Windows.Media.Stretch.UniformToFill
                Case "Fill"
                    ImageSt = System.Windows.Media.Stretch.Fill
                Case "Scale"
                    ImageSt = System.Windows.Media.Stretch.Uniform
            End Select
        Else
            ImageStretch.SelectedIndex = 0
            ImageSt = System.Windows.Media.Stretch.None
        End If
        ImageColSet(True)
    End Sub
    ''' <summary>
    ''' Same mapping for tile modes. Any tile mode other than None makes ImageColSet apply the
    ''' ImageX/ImageY viewport.
    ''' </summary>
    Private Sub ImageTile_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles ImageTile.SelectionChanged
        If CancelUpdate Then Exit Sub

        If ImageTile.SelectedItem IsNot Nothing Then
            Select Case ImageTile.SelectedItem.ToString
                Case "None"
                    ImageTi = System.Windows.Media.TileMode.None
                Case "Tile"
                    ImageTi = System.Windows.Media.TileMode.Tile
                Case "Tile Flip X"
                    ImageTi = System.Windows.Media.TileMode.FlipX
                Case "Tile Flip Y"
                    ImageTi = System.Windows.Media.TileMode.FlipY
                Case "Tile Flip XY"
                    ImageTi = System.Windows.Media.TileMode.FlipXY
            End Select
        Else
            ImageTile.SelectedIndex = 0
            ImageTi = System.Windows.Media.TileMode.None
        End If
        ImageColSet(True)
    End Sub
    ''' <summary>
    ''' Tile counts only affect the brush when tiling is on, so changes made while TileMode is None
    ''' are ignored.
    ''' </summary>
    Private Sub ImageX_UpdateValue() Handles ImageX.UpdateValue
        If CancelUpdate OrElse ImageTi = Media.TileMode.None Then Exit Sub
        ImageColSet(True)
    End Sub
    Private Sub ImageY_UpdateValue() Handles ImageY.UpdateValue
        If CancelUpdate OrElse ImageTi = Media.TileMode.None Then Exit Sub
        ImageColSet(True)
    End Sub
    ''' <summary>
    ''' While the dialog is open, DisableClose stops MouseLeave from hiding the picker, and
    ''' ColourPicker is collapsed with Tag LOAD. Both are restored afterwards, and the brush is
    ''' rebuilt from whatever file name the dialog left.
    ''' </summary>
    Private Sub ImageFile_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ImageFile.Click
        DisableClose = True
        ColourPicker.Visibility = Windows.Visibility.Collapsed
        ColourPicker.Tag = "LOAD"
        ImageSo = GetFile("Image", "Select Image...", ImageSo)
        ColourPicker.Visibility = Windows.Visibility.Visible
        ColourPicker.Tag = ""
        DisableClose = False
        ImageColSet(True)
    End Sub
    Private Function GetFile(FilterType As String, AddCaption As String, StartFile As String) As String
        If StartFile = "" Then
            StartFile = Globals.LocalResourcePrefix & "\Logos\LorbeFen 2019 Logo Black.png"
        Else
            If StartFile.IndexOf("file") = 0 Then StartFile = StartFile.Substring(8)
            Dim FI As New System.IO.FileInfo(StartFile)
            StartFile = Globals.LocalResourcePrefix & "\" & FI.Directory.Name & "\" & FI.Name
        End If
        Application.Current.Properties("Filter") = FilterType
        Application.Current.Properties("FileName") = StartFile
        FSWin.Tag = "OPEN"
        ' A non-empty caption is added to the title after a dash.
        If AddCaption <> "" Then AddCaption = " - " & AddCaption
        FSWin.Title = "File Select/Search" & AddCaption
        FSWin.ShowDialog()
        GetFile = Application.Current.Properties("FileName")
    End Function
    ''' <summary>
    ''' Rebuilds the image brush from ImageSo, ImageSt, ImageTi and the tile sliders, or shows
    ''' PickImage's background when no image is set, and copies the result into Colour. DoEvent
    ''' decides whether UpdateColour is raised; ColourSet passes False because it only mirrors a
    ''' brush it was given.
    ''' </summary>
    Private Sub ImageColSet(ByVal DoEvent As Boolean)
        Dim NewColour As New System.Windows.Media.ImageBrush
        If ImageSo = "" Then
            ImageColour.Background = PickImage.Background
        Else
            NewColour.ViewboxUnits = Windows.Media.BrushMappingMode.RelativeToBoundingBox
            ' ImageSo must form an absolute Uri. Decoding at 150 pixels wide keeps the bitmap
            ' small for the preview, and freezing it makes it read-only so the brush can share it
            ' without change tracking.
            Dim bi3 As New System.Windows.Media.Imaging.BitmapImage
            bi3.BeginInit()
            bi3.CacheOption = Windows.Media.Imaging.BitmapCacheOption.Default
            bi3.DecodePixelWidth = 150
            bi3.UriSource = New Uri(ImageSo)
            bi3.EndInit()
            If bi3.CanFreeze Then bi3.Freeze()
            NewColour.ImageSource = bi3
            NewColour.Stretch = ImageSt
            NewColour.TileMode = ImageTi
            ' The viewport is the inverse of the tile counts. ImageX 4 and ImageY 2 give a tile
            ' 0.25 wide and 0.5 high relative to the filled area, so four tiles across and two
            ' down. With TileMode None the viewport keeps its default.
            If ImageTi <> System.Windows.Media.TileMode.None Then NewColour.Viewport = New System.Windows.Rect(0, 0, 1 / ImageX.Value, 1 / ImageY.Value)
            ImageColour.Background = NewColour
        End If
        If Colour IsNot Nothing Then
            Colour.Background = ImageColour.Background
            If DoEvent Then RaiseEvent UpdateColour()
        End If
    End Sub
    ''' <summary>
    ''' The picker hides itself when the mouse leaves, except while the file dialog is open.
    ''' </summary>
    Private Sub ColourPicker_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        If Not DisableClose Then ColourPicker.Visibility = Windows.Visibility.Hidden
    End Sub
End Class
