' Provides a horizontal value slider built from a track (Back), a draggable thumb (Pick) and a
' text box (Text) that mirror one another. Mouse input goes through SetVal, which turns the
' pointer's x position into a value. Typed text and the Value property go through SetPick, which
' clamps a value and moves the thumb. Both write the text box with CancelSub set, so its
' SelectionChanged handler does not feed the change back in.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ValueSlider
    Inherits UserControl
    Public Event UpdateValue()
    Public Property BackColour As Brush
        Get
            Return Back.Fill
        End Get
        Set(value As Brush)
            Back.Fill = value
        End Set
    End Property
    Public Property BorderColour As Brush
        Get
            Return Back.Stroke
        End Get
        Set(value As Brush)
            Back.Stroke = value
            Pick.Stroke = value
        End Set
    End Property
    Public Property ForeColour As Brush
        Get
            Return Pick.Fill
        End Get
        Set(value As Brush)
            Pick.Fill = value
        End Set
    End Property
    Public Property TextColour As Brush
        Get
            Return Text.Foreground
        End Get
        Set(value As Brush)
            Text.Foreground = value
        End Set
    End Property
    ''' <summary>
    ''' Backing fields; the setters and SetPick keep ValV between MinV and MaxV.
    ''' </summary>
    Private MinV As Double = 0
    Private MaxV As Double = 100
    Private SF As String = ""
    Private ValV As Double = 0
    Public Property Min As Double
        Get
            Return MinV
        End Get
        Set(value As Double)
            MinV = value
            ' Only the stored value is clamped here; the thumb and text stay put until the next
            ' SetPick.
            If ValV < MinV Then ValV = MinV
        End Set
    End Property
    Public Property Max As Double
        Get
            Return MaxV
        End Get
        Set(value As Double)
            MaxV = value
            If ValV > MaxV Then ValV = MaxV
        End Set
    End Property
    Public Property Value As Double
        Get
            Return ValV
        End Get
        Set(value As Double)
            Text.Text = CStr(value)
            SetPick(value)
        End Set
    End Property
    Private Sub Pick_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Pick.PreviewMouseLeftButtonDown
        ' Capture keeps move and up events coming to the thumb while the pointer is dragged off
        ' it.
        Mouse.Capture(Pick)
    End Sub
    Private Sub Pick_PreviewMouseMove(sender As Object, e As Input.MouseEventArgs) Handles Pick.PreviewMouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            SetVal(e.GetPosition(Back))
        End If
    End Sub
    Private Sub Pick_PreviewMouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles Pick.PreviewMouseLeftButtonUp
        Mouse.Capture(Nothing)
    End Sub
    Private Sub SetVal(point As Point)
        ' The usable track is Slider.Width - 50 pixels; with width 250, range 0..100 and pointer x
        ' 109.5, xLoc is 100 and the value is Int(0.5 * 100) = 50.
        Dim xLoc As Double = point.X - 9.5
        If xLoc < 1 Then xLoc = 1
        If xLoc > Slider.Width - 50 Then xLoc = Slider.Width - 50
        Pick.Margin = New Thickness(xLoc, 1, 0, 0)
        ValV = MinV + Int(((MaxV - MinV) / (Slider.Width - 50)) * xLoc)
        If ValV > MaxV Then ValV = MaxV
        ' At the left stop the value is forced to MinV, since the formula can exceed MinV when the
        ' range is wider than the track.
        If xLoc = 1 Then ValV = MinV
        ' Keeps Text_SelectionChanged from calling SetPick while the text is written.
        CancelSub = True
        Text.Text = CStr(ValV)
        CancelSub = False
        RaiseEvent UpdateValue()
    End Sub
    Private Sub SetPick(iValue As Double)
        ValV = iValue
        If ValV < MinV Then ValV = MinV
        If ValV > MaxV Then ValV = MaxV
        CancelSub = True
        Text.Text = CStr(ValV)
        Text.SelectionStart = Text.Text.Length
        CancelSub = False
        ' Inverse of SetVal's mapping: value 50 on range 0..100 with a 200-pixel track gives xLoc
        ' 100.
        Dim xLoc As Double = ((Slider.Width - 50) / (MaxV - MinV)) * (ValV - MinV)
        If xLoc > Back.Width - 20 Then xLoc = Slider.Width - 50
        If xLoc < 1 Then xLoc = 1
        If xLoc > 0 Then Pick.Margin = New Thickness(xLoc, 1, 0, 0)
    End Sub
    Private CancelSub As Boolean = False
    Public Sub New()
        InitializeComponent()
        CancelSub = True
        Text.Text = CStr(ValV)
        CancelSub = False
    End Sub
    Private Sub Slider_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        SetPick(ValV)
    End Sub
    Private Sub Back_PreviewMouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Back.PreviewMouseLeftButtonDown
        SetVal(e.GetPosition(Back))
    End Sub
    Private Sub Text_SelectionChanged(sender As Object, e As Windows.RoutedEventArgs) Handles Text.SelectionChanged
        If CancelSub Then Exit Sub
        ' Val reads the leading number of the text, so text without one becomes 0 and SetPick then
        ' clamps it.
        SetPick(Val(Text.Text))
        RaiseEvent UpdateValue()
    End Sub
End Class
