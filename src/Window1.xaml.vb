' Part of the main window that drives the editor UI. ShowProp shows or hides each property-editor
' panel from a string of "1"/"0" flags. The STCombo family keeps a drop-down list of TextBar
' progress bars for background tasks, and mirrors one of them in the STCombo header. Video
' tooltips load their source on open and clear it on close. A database check reports connection
' failures. The Do* factory methods each build one canvas element, with Name and Uid set to the
' same value and its position set through Canvas.Left and Canvas.Top.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Windows.Markup.XamlReader
Imports System.Windows.Markup.XamlWriter
Imports System.Windows.Threading.Dispatcher
Imports Microsoft.Win32

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Each character position of STxt switches one panel, and only the exact character "1" makes
    ''' it visible. For example, a string starting "11000" shows the Name and Left panels and hides
    ''' Top, Width and Height. Characters 0 through 37 are read, so STxt must be at least 38
    ''' characters long or Substring throws ArgumentOutOfRangeException. ShowObject controls only
    ''' the outer MainG panel and does not override the individual flags.
    ''' </summary>
    Private Sub ShowProp(STxt As String, ShowObject As Boolean, ShowEffect As Boolean)
        If ShowObject Then
            MainG.Visibility = Visibility.Visible
        Else
            MainG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(0, 1) = "1" Then
            NameG.Visibility = Visibility.Visible
        Else
            NameG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(1, 1) = "1" Then
            LeftG.Visibility = Visibility.Visible
        Else
            LeftG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(2, 1) = "1" Then
            TopG.Visibility = Visibility.Visible
        Else
            TopG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(3, 1) = "1" Then
            WidthG.Visibility = Visibility.Visible
        Else
            WidthG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(4, 1) = "1" Then
            HeightG.Visibility = Visibility.Visible
        Else
            HeightG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(5, 1) = "1" Then
            OpacityG.Visibility = Visibility.Visible
        Else
            OpacityG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(6, 1) = "1" Then
            RotationG.Visibility = Visibility.Visible
        Else
            RotationG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(7, 1) = "1" Then
            BackColourG.Visibility = Visibility.Visible
        Else
            BackColourG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(8, 1) = "1" Then
            ForeColourG.Visibility = Visibility.Visible
        Else
            ForeColourG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(9, 1) = "1" Then
            SourceG.Visibility = Visibility.Visible
        Else
            SourceG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(10, 1) = "1" Then
            TextJustG.Visibility = Visibility.Visible
        Else
            TextJustG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(11, 1) = "1" Then
            FontFamilyG.Visibility = Visibility.Visible
        Else
            FontFamilyG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(12, 1) = "1" Then
            FontSizeG.Visibility = Visibility.Visible
        Else
            FontSizeG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(13, 1) = "1" Then
            FontStyleG.Visibility = Visibility.Visible
        Else
            FontStyleG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(14, 1) = "1" Then
            FontWeightG.Visibility = Visibility.Visible
        Else
            FontWeightG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(15, 1) = "1" Then
            SideG.Visibility = Visibility.Visible
        Else
            SideG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(16, 1) = "1" Then
            InnerG.Visibility = Visibility.Visible
        Else
            InnerG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(17, 1) = "1" Then
            BoxRXG.Visibility = Visibility.Visible
        Else
            BoxRXG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(18, 1) = "1" Then
            BoxRYG.Visibility = Visibility.Visible
        Else
            BoxRYG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(19, 1) = "1" Then
            StretchG.Visibility = Visibility.Visible
        Else
            StretchG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(20, 1) = "1" Then
            DirectionG.Visibility = Visibility.Visible
        Else
            DirectionG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(21, 1) = "1" Then
            SecondsG.Visibility = Visibility.Visible
        Else
            SecondsG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(22, 1) = "1" Then
            BorderColourG.Visibility = Visibility.Visible
        Else
            BorderColourG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(23, 1) = "1" Then
            BorderG.Visibility = Visibility.Visible
        Else
            BorderG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(25, 1) = "1" Then
            MirrorG.Visibility = Visibility.Visible
        Else
            MirrorG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(26, 1) = "1" Then
            TransG.Visibility = Visibility.Visible
        Else
            TransG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(27, 1) = "1" Then
            SelectGroupG.Visibility = Visibility.Visible
        Else
            SelectGroupG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(28, 1) = "1" Then
            SelectPriceG.Visibility = Visibility.Visible
        Else
            SelectPriceG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(29, 1) = "1" Then
            FilterItemG.Visibility = Visibility.Visible
        Else
            FilterItemG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(30, 1) = "1" Then
            ItemHeightG.Visibility = Visibility.Visible
        Else
            ItemHeightG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(31, 1) = "1" Then
            ItemLabelG.Visibility = Visibility.Visible
        Else
            ItemLabelG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(32, 1) = "1" Then
            ProductNameG.Visibility = Visibility.Visible
        Else
            ProductNameG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(33, 1) = "1" Then
            ProductPrice1G.Visibility = Visibility.Visible
        Else
            ProductPrice1G.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(34, 1) = "1" Then
            ProductPrice2G.Visibility = Visibility.Visible
        Else
            ProductPrice2G.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(35, 1) = "1" Then
            ProductPrice3G.Visibility = Visibility.Visible
        Else
            ProductPrice3G.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(36, 1) = "1" Then
            ProductDetailG.Visibility = Visibility.Visible
        Else
            ProductDetailG.Visibility = Visibility.Collapsed
        End If
        If STxt.Substring(37, 1) = "1" Then
            ProductImportG.Visibility = Visibility.Visible
        Else
            ProductImportG.Visibility = Visibility.Collapsed
        End If

        ' All effect panels follow the single ShowEffect flag and ignore STxt, so effect editors
        ' are shown or hidden as one group.
        If ShowEffect Then
            EffectG.Visibility = Visibility.Visible
        Else
            EffectG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectTypeG.Visibility = Visibility.Visible
        Else
            EffectTypeG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectPG.Visibility = Visibility.Visible
        Else
            EffectPG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectDelayG.Visibility = Visibility.Visible
        Else
            EffectDelayG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectDurationG.Visibility = Visibility.Visible
        Else
            EffectDurationG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectLoopG.Visibility = Visibility.Visible
        Else
            EffectLoopG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectReverseG.Visibility = Visibility.Visible
        Else
            EffectReverseG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectFromG.Visibility = Visibility.Visible
        Else
            EffectFromG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectToG.Visibility = Visibility.Visible
        Else
            EffectToG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectFromPointG.Visibility = Visibility.Visible
        Else
            EffectFromPointG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectToPointG.Visibility = Visibility.Visible
        Else
            EffectToPointG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectFromColourG.Visibility = Visibility.Visible
        Else
            EffectFromColourG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectToColourG.Visibility = Visibility.Visible
        Else
            EffectToColourG.Visibility = Visibility.Collapsed
        End If
        If ShowEffect Then
            EffectDirectionG.Visibility = Visibility.Visible
        Else
            EffectDirectionG.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Adds a progress bar for a background task, or renames the one that already has this Tag, so
    ''' each Tag keeps a single bar. Either way, the header then mirrors that bar, which makes the
    ''' task added or updated most recently the one on show.
    ''' </summary>
    Private Sub STComboAdd(Tag As String, Txt As String)
        Dim T As TextBar

        T = STComboFind(Tag)
        If T IsNot Nothing Then
            T.Text = Txt
        Else
            ' A new bar gets click and error handlers here, so selecting it updates the header and
            ' clicking its error marker opens the log popup.
            T = New TextBar(Tag, Txt, ToolTip)
            T.Height = 20
            AddHandler T.MouseLeftButtonDown, AddressOf STComboClick
            AddHandler T.ErrorClicked, AddressOf STComboShowErrLog
            STComboSP.Children.Add(T)
        End If

        ' The header copies state from T rather than from the arguments, so an existing bar brings
        ' its current value and error state along.
        STCombo.Tag = Tag
        STCombo.Text = Txt
        STCombo.Value = T.Value
        STCombo.ErrLog = T.ErrLog
        STCombo.IsError = T.IsError
        STComboToolTip()

    End Sub

    ''' <summary>
    ''' Runs when a bar in the drop-down is clicked. It copies that bar's state, including its
    ''' Foreground, into the header, then closes the list so the selection acts like a combo-box
    ''' pick.
    ''' </summary>
    Private Sub STComboClick(sender As Object, e As MouseButtonEventArgs)
        Dim TxtBar As TextBar

        ' sender is always a TextBar, because this handler is attached only in STComboAdd.
        TxtBar = sender
        STCombo.Tag = TxtBar.Tag
        STCombo.ErrLog = TxtBar.ErrLog
        STCombo.Text = TxtBar.Text
        STCombo.Value = TxtBar.Value
        STCombo.IsError = TxtBar.IsError
        STCombo.Foreground = TxtBar.Foreground
        STComboSPSV.Visibility = Visibility.Collapsed

    End Sub

    ''' <summary>
    ''' A bar flagged as an error is never removed here, so its log stays reachable from the list.
    ''' An unknown Tag changes nothing except a tooltip refresh.
    ''' </summary>
    Private Sub STComboRemove(Tag As String)
        Dim T As TextBar

        T = STComboFind(Tag)
        If T IsNot Nothing Then
            If T.IsError = False Then
                STComboSP.Children.Remove(T)
                ' The header is cleared only when the list becomes empty. Otherwise it keeps
                ' whatever it was showing, even if that was the bar just removed.
                If STComboSP.Children.Count = 0 Then
                    STCombo.Tag = ""
                    STCombo.Text = ""
                    STCombo.Value = 0
                    STCombo.ErrLog = ""
                End If
            End If
        End If

        STComboToolTip()

    End Sub

    ''' <summary>
    ''' Builds the header tooltip from the bars in the list, counting error bars apart from running
    ''' ones. For example, three bars with one in error give I = 2 and E = 1, so the text is "2
    ''' Background Tasks &amp; 1 Error". With two bars both in error, the text is "No Background
    ''' Tasks &amp; 2 Errors".
    ''' </summary>
    Private Sub STComboToolTip()
        Dim I As Integer
        Dim E As Integer
        Dim S As String
        Dim T As TextBar

        If STComboSP.Children.Count = 0 Then
            STCombo.ToolTip = "No Background Tasks"
            GoTo Xit
        Else
            I = STComboSP.Children.Count
            E = 0
            S = ""

            ' The loop types every child as a TextBar, so nothing else may be added to STComboSP.
            For Each T In STComboSP.Children
                If T.IsError = True Then
                    E += 1
                End If
            Next
        End If

        I -= E
        Select Case I
            Case 0
                S = "No Background Tasks"
            Case 1
                S = "1 Background Task"
            Case Is > 1
                S = I & " Background Tasks"
        End Select

        Select Case E
            Case 1
                S &= " & 1 Error"
            Case Is > 1
                S &= " & " & E & " Errors"
        End Select

        STCombo.ToolTip = S
Xit:
        DoEvents()

    End Sub

    ''' <summary>
    ''' Updates the bar for Tag and, if the header currently shows that Tag, the header too. An
    ''' unknown Tag does nothing. An empty Txt or ErrLog means "leave unchanged", but IsError is
    ''' always written, so a call that omits it clears an earlier error flag. The tooltip counts are
    ''' not refreshed here; only Add and Remove refresh them.
    ''' </summary>
    Private Sub STComboUpdate(Tag As String, Value As Long, Max As Long, Optional Txt As String = "", Optional ErrLog As String = "", Optional IsError As Boolean = False)
        Dim T As TextBar

        T = STComboFind(Tag)
        If T IsNot Nothing Then
            If Txt <> "" Then
                T.Text = Txt
            End If

            ' Value is turned into a percentage. For example, Value 25 and Max 200 give 12.5,
            ' which CInt rounds to even as 12. When Max is 0 there is no percentage, and the bar
            ' keeps its value.
            If Max <> 0 Then T.Value = CInt(Value / Max * 100)
            If ErrLog <> "" Then
                T.ErrLog = ErrLog
            End If

            T.IsError = IsError

            ' The header is touched only when it displays this task, so progress from other tasks
            ' does not overwrite what the user selected.
            If STCombo.Tag = Tag Then
                If Txt <> "" Then
                    STCombo.Text = Txt
                End If

                If Max <> 0 Then STCombo.Value = CInt(Value / Max * 100)
                If ErrLog <> "" Then
                    STCombo.ErrLog = ErrLog
                End If

                STCombo.IsError = IsError
            End If

            DoEvents()
        End If

    End Sub

    ''' <summary>
    ''' Steps the bar of a task with no known total, moving its value by 10 and wrapping to 0. For
    ''' example, 90 becomes 100, and then 100 becomes 0 because 110 is not below 101. The header
    ''' value is not changed.
    ''' </summary>
    Private Sub STComboWaiting(Tag As String)
        Dim T As TextBar

        T = STComboFind(Tag)
        If T IsNot Nothing Then
            If T.Value + 10 < 101 Then
                T.Value += 10
            Else
                T.Value = 0
            End If

            DoEvents()
        End If

    End Sub

    ''' <summary>
    ''' Linear search of the list by Tag that returns the first match, or Nothing. Callers depend on
    ''' Tags being unique, because later duplicates are never found.
    ''' </summary>
    Private Function STComboFind(Tag As String) As TextBar
        Dim T, Rtn As TextBar

        Rtn = Nothing
        For Each T In STComboSP.Children
            If T.Tag = Tag Then
                Rtn = T
                Exit For
            End If
        Next

        Return Rtn

    End Function

    ''' <summary>
    ''' Clicking the header opens or closes the drop-down list. Picking an item in STComboClick also
    ''' closes it.
    ''' </summary>
    Private Sub STCombo_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles STCombo.MouseLeftButtonDown
        If STComboSPSV.Visibility = Visibility.Visible Then
            STComboSPSV.Visibility = Visibility.Collapsed
        Else
            STComboSPSV.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Opens a new popup above the clicked bar showing its ErrLog, wrapped to 320 pixels. StaysOpen
    ''' False makes it close when the user clicks elsewhere, and each click builds a fresh popup.
    ''' </summary>
    Private Sub STComboShowErrLog(TxtBar As TextBar)
        Dim P As New Primitives.Popup
        Dim B As New Border
        Dim TX As New TextBlock

        P.AllowsTransparency = True
        P.PlacementTarget = TxtBar
        P.Placement = Primitives.PlacementMode.Top
        P.HorizontalOffset = 0
        P.VerticalOffset = 20
        P.StaysOpen = False
        P.Width = 320
        TX.Text = TxtBar.ErrLog
        TX.TextWrapping = TextWrapping.Wrap
        B.Background = System.Windows.Media.Brushes.White
        B.BorderThickness = New Thickness(1)
        B.BorderBrush = System.Windows.Media.Brushes.Silver
        B.CornerRadius = New CornerRadius(5)
        B.Padding = New Thickness(5)
        B.Child = TX
        P.Child = B
        P.IsOpen = True

    End Sub

    ''' <summary>
    ''' The tooltip content must be a VideoTT; sender is late bound, so any other shape fails into
    ''' the empty Catch and the tooltip opens unchanged.
    ''' </summary>
    Private Sub VideoTTOpen(sender As Object, e As ToolTipEventArgs)
        Dim T As VideoTT

        Try
            T = sender.ToolTip.Content
            ' When DoUri has no source ready yet, the tooltip shows "Loading ..." and starts the
            ' content worker if there is queued work and it is idle. A later open can then find
            ' the file.
            T.Source = DoUri(T.FileName, "Object", "Object", T)
            If T.Source Is Nothing Then
                T.Text = "Loading ..."
                ' And evaluates both sides, so ContListWorker must exist even when ContList is
                ' empty.
                If ContList.Count > 0 And ContListWorker.IsBusy = False Then
                    ContListStart()
                End If
            Else
                T.Text = ""
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Clears the source and text when the tooltip closes, so each open goes through VideoTTOpen
    ''' and DoUri again rather than reusing the last source.
    ''' </summary>
    Private Sub VideoTTClose(sender As Object, e As ToolTipEventArgs)
        Dim T As VideoTT

        Try
            T = sender.ToolTip.Content
            T.Source = Nothing
            T.Text = ""
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when the database connection fails and False when it opens, so the result means
    ''' "failed", not "connected". The connection is closed at once; this only tests that it can
    ''' open.
    ''' </summary>
    Private Function VPNTry() As Boolean

        Try
            MySqlConn.Open()
            VPNTry = False
            ' If Close throws after a successful open, the Catch still sets the result to True and
            ' records that message.
            MySqlConn.Close()

        Catch ex As Exception
            ' The exception text is kept in DbErrorMessage so callers can report why the
            ' connection failed.
            DbErrorMessage = ex.Message
            VPNTry = True
        End Try

    End Function

    ''' <summary>
    ''' Builds an arrow shape placed on a parent Canvas. ArrowL and TailW set the head length and
    ''' tail width inside the WidthV by Height box. The outline is turned off, so only FillV is
    ''' drawn.
    ''' </summary>
    Private Function DoArrow(Name As String, Left As Double, Top As Double, WidthV As Double, Height As Double, ArrowL As Double, TailW As Double, FillV As Brush) As ArrowControl

        DoArrow = New ArrowControl() With {.Name = Name, .Uid = Name}
        ' Canvas.Left and Canvas.Top take effect only once the element is a child of a Canvas; in
        ' any other panel they are ignored.
        DoArrow.SetValue(Canvas.LeftProperty, Left)
        DoArrow.SetValue(Canvas.TopProperty, Top)
        DoArrow.Width = WidthV
        DoArrow.Height = Height
        DoArrow.Fill = FillV
        DoArrow.ArrowLength = ArrowL
        DoArrow.TailWidth = TailW
        DoArrow.Stroke = Brushes.Transparent
        DoArrow.StrokeThickness = 0
    End Function

    ''' <summary>
    ''' Builds a scrolling text banner with a transparent background and no border, so only the text
    ''' in ForeColour shows over what lies beneath it. Width, Height and FontSize arrive as Long and
    ''' are widened to Double.
    ''' </summary>
    Private Function DoBanner(Name As String, Left As Double, Top As Double, Width As Long, Height As Long, Opacity As Double, ForeColour As Brush, FontName As String, FontSize As Long, Text As String) As ScrollBanner

        DoBanner = New ScrollBanner() With {.Name = Name, .Uid = Name}
        DoBanner.SetValue(Canvas.LeftProperty, Left)
        DoBanner.SetValue(Canvas.TopProperty, Top)
        DoBanner.Width = Width
        DoBanner.Height = Height
        DoBanner.HorizontalAlignment = HorizontalAlignment.Left
        DoBanner.VerticalAlignment = VerticalAlignment.Top
        ' FontName is turned into a FontFamily by name.
        DoBanner.FontFamily = New FontFamily(FontName)
        DoBanner.FontSize = FontSize
        DoBanner.Opacity = Opacity
        DoBanner.Text = Text
        DoBanner.Background = Brushes.Transparent
        DoBanner.Foreground = ForeColour
        DoBanner.BorderBrush = Brushes.Transparent
        DoBanner.BorderThickness = New Thickness(0)

    End Function

    ''' <summary>
    ''' Builds a filled rectangle with no outline, so its drawn size equals Width by Height exactly.
    ''' </summary>
    Private Function DoBox(Name As String, Left As Double, Top As Double, Width As Double, Height As Double, Opacity As Double, FillV As Brush) As Rectangle

        DoBox = New Rectangle() With {.Name = Name, .Uid = Name}
        DoBox.SetValue(Canvas.LeftProperty, Left)
        DoBox.SetValue(Canvas.TopProperty, Top)
        DoBox.Width = Width
        DoBox.Height = Height
        DoBox.HorizontalAlignment = HorizontalAlignment.Left
        DoBox.VerticalAlignment = VerticalAlignment.Top
        DoBox.Opacity = Opacity
        DoBox.Fill = FillV
        DoBox.Stroke = Brushes.Transparent
        DoBox.StrokeThickness = 0
    End Function

    ''' <summary>
    ''' Builds a filled ellipse with no outline that fits the Width by Height box at the given
    ''' canvas position.
    ''' </summary>
    Private Function DoEllipse(Name As String, Left As Double, Top As Double, Width As Double, Height As Double, Opacity As Double, FillV As Brush) As Ellipse

        DoEllipse = New Ellipse() With {.Name = Name, .Uid = Name}
        DoEllipse.SetValue(Canvas.LeftProperty, Left)
        DoEllipse.SetValue(Canvas.TopProperty, Top)
        DoEllipse.Width = Width
        DoEllipse.Height = Height
        DoEllipse.HorizontalAlignment = HorizontalAlignment.Left
        DoEllipse.VerticalAlignment = VerticalAlignment.Top
        DoEllipse.Opacity = Opacity
        DoEllipse.Fill = FillV
        DoEllipse.Stroke = Brushes.Transparent
        DoEllipse.StrokeThickness = 0
    End Function

    ''' <summary>
    ''' Builds a Canvas that acts as a container for grouped elements, with its own opacity applied
    ''' to all its children.
    ''' </summary>
    Private Function DoGroup(Name As String, Left As Double, Top As Double, WidthV As Double, Height As Double, Opacity As Double) As Canvas
        Dim CV As Canvas, LB As ListBox

        CV = New Canvas() With {.Name = Name, .Uid = Name}
        CV.SetValue(Canvas.LeftProperty, Left)
        CV.SetValue(Canvas.TopProperty, Top)
        CV.Width = WidthV
        CV.Height = Height
        CV.Opacity = Opacity
        CV.HorizontalAlignment = HorizontalAlignment.Left
        CV.VerticalAlignment = VerticalAlignment.Top
        ' A non-null background makes the whole group area hit-testable in WPF, so clicks on its
        ' empty parts reach the group. An alpha of 1 out of 255 keeps it almost invisible.
        CV.Background = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#01FFFFFF"), Color))
        ' Every group starts with one collapsed ListBox as its first child, so an empty group
        ' already has a Children.Count of 1. Code that walks a group's children must allow for it.
        LB = New ListBox
        LB.Visibility = Visibility.Collapsed
        CV.Children.Add(LB)
        Return CV

    End Function

    ''' <summary>
    ''' Builds a picture element and loads its image through DoUri. If DoUri returns Nothing, no
    ''' Source is set and the control stays blank at its given size.
    ''' </summary>
    Private Function DoPicture(Name As String, Left As Double, Top As Double, Width As Double, Height As Double, Opacity As Double, Picture As String) As PictureControl
        Dim Uri As Uri

        DoPicture = New PictureControl() With {.Name = Name, .Uid = Name}
        DoPicture.SetValue(Canvas.LeftProperty, Left)
        DoPicture.SetValue(Canvas.TopProperty, Top)
        DoPicture.Width = Width
        DoPicture.Height = Height
        DoPicture.HorizontalAlignment = HorizontalAlignment.Left
        DoPicture.VerticalAlignment = VerticalAlignment.Top
        DoPicture.Opacity = Opacity
        Uri = DoUri(Picture, Name, "image", Nothing)

        If Uri IsNot Nothing Then
            DoPicture.Source = GetBitMap(Uri)
        End If

    End Function

    ''' <summary>
    ''' Builds a product element with a fixed font of Arial at size 20, whatever the caller's
    ''' settings. Dropping onto it is disabled and it has no border. Only the colours, position,
    ''' size and opacity come from the arguments.
    ''' </summary>
    Private Function DoProduct(Name As String, Left As Double, Top As Double, Width As Long, Height As Long, Opacity As Double, BackColour As Brush, ForeColour As Brush) As Product

        DoProduct = New Product() With {.Name = Name, .Uid = Name}
        DoProduct.SetValue(Canvas.LeftProperty, Left)
        DoProduct.SetValue(Canvas.TopProperty, Top)
        DoProduct.Width = Width
        DoProduct.Height = Height
        DoProduct.HorizontalAlignment = HorizontalAlignment.Left
        DoProduct.VerticalAlignment = VerticalAlignment.Top
        DoProduct.FontFamily = New FontFamilyConverter().ConvertFromString("Arial")
        DoProduct.FontSize = 20
        DoProduct.Opacity = Opacity
        DoProduct.Background = BackColour
        DoProduct.Foreground = ForeColour
        DoProduct.AllowDrop = False
        DoProduct.BorderBrush = Brushes.Transparent
        DoProduct.BorderThickness = New Thickness(0)

    End Function

    ''' <summary>
    ''' Builds a star or polygon shape with no outline. SidesV sets the number of points, and InnerV
    ''' is passed to the shape's Inner property unchanged.
    ''' </summary>
    Private Function DoPolyStar(Name As String, Left As Double, Top As Double, WidthV As Double, Height As Double, SidesV As Long, InnerV As Double, FillV As Brush) As StarPolygon

        DoPolyStar = New StarPolygon() With {.Name = Name, .Uid = Name}
        DoPolyStar.SetValue(Canvas.LeftProperty, Left)
        DoPolyStar.SetValue(Canvas.TopProperty, Top)
        DoPolyStar.Width = WidthV
        DoPolyStar.Height = Height
        DoPolyStar.Fill = FillV
        DoPolyStar.Side = SidesV
        DoPolyStar.Inner = InnerV
        DoPolyStar.Stroke = Brushes.Transparent
        DoPolyStar.StrokeThickness = 0

    End Function

End Class
