' Builds and starts WPF animations on elements looked up by name: bounce, colour change, fade,
' move, scale and spin. Each method shares the same timing inputs (a start delay and a duration in
' seconds, both turned into time spans by ReturnTimespan, a loop count where zero means repeat
' forever, and an auto-reverse flag), then builds an animation for one effect and starts it on a
' property or transform. Members are called on the Object returned by FindName through late
' binding, so one call works across unrelated element types. Calling BeginAnimation again on the
' same property replaces the animation already running there.
Imports System.IO.IsolatedStorage
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports Rectangle = System.Windows.Shapes.Rectangle
Imports Ellipse = System.Windows.Shapes.Ellipse
Imports Line = System.Windows.Shapes.Line
Imports System.Windows.Ink


Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Slides the element's margin from an offset back to zero with a bounce-out ease, so it lands
    ''' at its normal layout position.
    ''' </summary>
    Private Sub DoBounce(Name As String, Delay As Double, Secs As Double, LoopV As Long, Revs As Boolean, NoBs As Double, Bouncy As Double, FXv As Double, FYv As Double)
        ' Maps the caller's bounciness onto BounceEase.Bounciness, where a smaller result gives
        ' livelier bounces: 150 gives 3 - 1.5 = 1.5, 50 gives 12 - 5 = 7, and 100 gives 2.
        If Bouncy >= 100 Then
            Bouncy = 3 - (Bouncy / 100)
        Else
            Bouncy = 12 - (Bouncy / 10)
        End If
        Dim Animation = New ThicknessAnimation()
        ' A delay of zero or less leaves BeginTime at zero, so the animation starts at once.
        If Delay > 0 Then Animation.BeginTime = ReturnTimespan(Delay)
        Animation.Duration = ReturnTimespan(Secs)
        ' A loop count of zero repeats forever; any other value is an iteration count, and with
        ' auto-reverse each iteration also includes the return leg.
        If LoopV = 0 Then
            Animation.RepeatBehavior = RepeatBehavior.Forever
        Else
            Animation.RepeatBehavior = New RepeatBehavior(LoopV)
        End If
        Animation.AutoReverse = Revs
        ' Only the left and top margins move; right and bottom are fixed at zero at both ends of
        ' the animation.
        Animation.From = New Thickness(FXv, FYv, 0, 0)
        Animation.To = New Thickness(0, 0, 0, 0)
        Dim QuadraticEase = New BounceEase()
        QuadraticEase.Bounces = CInt(NoBs)
        QuadraticEase.Bounciness = Bouncy
        ' EaseOut puts the bounces at the end of the motion, as the element arrives at zero
        ' margin.
        QuadraticEase.EasingMode = EasingMode.EaseOut
        Animation.EasingFunction = QuadraticEase
        Tabs.FindName(Name).BeginAnimation(Rectangle.MarginProperty, Animation)
    End Sub
    ''' <summary>
    ''' Animates a fresh brush between two colours and assigns it to whichever colour property the
    ''' element's type uses.
    ''' </summary>
    Private Sub DoColour(Name As String, Delay As Double, Secs As Double, LoopV As Long, Revs As Boolean, FromB As Brush, ToB As Brush)
        ' The brush's text form is parsed back to a Color, which works for a solid brush whose
        ' ToString gives a colour string such as "#FFFF0000".
        Dim FromColor As Color = CType(ColorConverter.ConvertFromString(FromB.ToString()), Color)
        Dim ToColor As Color = CType(ColorConverter.ConvertFromString(ToB.ToString()), Color)
        Dim MySolidColorBrush = New SolidColorBrush()
        MySolidColorBrush.Color = FromColor
        ' Create an animation for the Color
        Dim ColorAnimation1 As ColorAnimation = New ColorAnimation(FromColor, ToColor, ReturnTimespan(Secs))
        If Delay > 0 Then
            ColorAnimation1.BeginTime = ReturnTimespan(Delay)
        End If
        If LoopV = 0 Then
            ColorAnimation1.RepeatBehavior = RepeatBehavior.Forever
        Else
            ColorAnimation1.RepeatBehavior = New RepeatBehavior(LoopV)
        End If
        ColorAnimation1.AutoReverse = Revs
        ' The animation is started on the new brush before the brush is assigned, so the brush
        ' keeps animating once an element uses it.
        MySolidColorBrush.BeginAnimation(SolidColorBrush.ColorProperty, ColorAnimation1)
        ' The runtime type name, taken from the element of that name in TempCanvas, picks the
        ' property: Fill for shapes and arrow controls, Foreground for text controls. Any other
        ' type leaves the element unchanged.
        Select Case TempCanvas.FindName(Name).GetType.ToString
            Case "System.Windows.Shapes.Rectangle"
                Tabs.FindName(Name).Fill = MySolidColorBrush
            Case "System.Windows.Shapes.Ellipse"
                Tabs.FindName(Name).Fill = MySolidColorBrush
            Case "BraleTra.StarPolygon"
                Tabs.FindName(Name).Fill = MySolidColorBrush
            Case "BraleTra.ArrowControl"
                Tabs.FindName(Name).Fill = MySolidColorBrush
            Case "BraleTra.ScrollBanner"
                Tabs.FindName(Name).ForeGround = MySolidColorBrush
            Case "System.Windows.Controls.RichTextBox"
                Tabs.FindName(Name).ForeGround = MySolidColorBrush
            Case "System.Windows.Controls.TextBlock"
                Tabs.FindName(Name).ForeGround = MySolidColorBrush
        End Select
    End Sub
    Private Sub DoFade(Name As String, Delay As Double, Secs As Double, LoopV As Long, Revs As Boolean, FromV As Double, ToV As Double)
        ' Percentages become opacity fractions, so 50 becomes 0.5; zero or negative values are
        ' left as they are.
        If FromV > 0 Then FromV = FromV / 100
        If ToV > 0 Then ToV = ToV / 100
        Dim Animation = New DoubleAnimation(FromV, ToV, ReturnTimespan(Secs))
        If Delay > 0 Then
            Animation.BeginTime = ReturnTimespan(Delay)
        End If
        If LoopV = 0 Then
            Animation.RepeatBehavior = RepeatBehavior.Forever
        Else
            Animation.RepeatBehavior = New RepeatBehavior(LoopV)
        End If
        Animation.AutoReverse = Revs
        Tabs.FindName(Name).BeginAnimation(Rectangle.OpacityProperty, Animation)
    End Sub
    ''' <summary>
    ''' Moves the element by animating its left and top margins from (FXv, FYv) to (TXv, TYv).
    ''' </summary>
    Private Sub DoMove(Name As String, Delay As Double, Secs As Double, LoopV As Long, Revs As Boolean, FXv As Double, FYv As Double, TXv As Double, TYv As Double)
        Dim Animation = New ThicknessAnimation()
        If Delay > 0 Then Animation.BeginTime = ReturnTimespan(Delay)
        Animation.Duration = ReturnTimespan(Secs)
        If LoopV = 0 Then
            Animation.RepeatBehavior = RepeatBehavior.Forever
        Else
            Animation.RepeatBehavior = New RepeatBehavior(LoopV)
        End If
        Animation.AutoReverse = Revs
        Animation.From = New Thickness(FXv, FYv, 0, 0)
        Animation.To = New Thickness(TXv, TYv, 0, 0)
        Tabs.FindName(Name).BeginAnimation(Rectangle.MarginProperty, Animation)
    End Sub
    ''' <summary>
    ''' Animates scale on the axes named by Direction about the point (Xv, Yv), with optional
    ''' mirroring and a fixed rotation.
    ''' </summary>
    Private Sub DoScale(Name As String, Delay As Double, Secs As Double, LoopV As Long, Revs As Boolean, FromV As Double, ToV As Double, Xv As Double, Yv As Double, Mirror As Integer, Direction As String, Rotation As Double)
        Dim AnimationX = New DoubleAnimation()
        Dim AnimationY = New DoubleAnimation()
        If FromV > 0 Then FromV = FromV / 100
        If ToV > 0 Then ToV = ToV / 100
        If Delay > 0 Then AnimationX.BeginTime = ReturnTimespan(Delay)
        AnimationX.Duration = ReturnTimespan(Secs)
        If LoopV = 0 Then
            AnimationX.RepeatBehavior = RepeatBehavior.Forever
        Else
            AnimationX.RepeatBehavior = New RepeatBehavior(LoopV)
        End If
        AnimationX.AutoReverse = Revs
        ' Mirror is a bit set: bit 1 flips X and bit 2 flips Y. For example, Mirror 3 with FromV
        ' 50 and ToV 100 runs both axes from -0.5 to -1.
        If (Mirror And 1) <> 0 Then
            AnimationX.From = -FromV
        Else
            AnimationX.From = FromV
        End If
        If (Mirror And 1) <> 0 Then
            AnimationX.To = -ToV
        Else
            AnimationX.To = ToV
        End If
        ' The Y animation copies X's timing so both axes stay in step.
        AnimationY.BeginTime = AnimationX.BeginTime
        AnimationY.Duration = AnimationX.Duration
        AnimationY.RepeatBehavior = AnimationX.RepeatBehavior
        AnimationY.AutoReverse = AnimationX.AutoReverse
        If (Mirror And 2) <> 0 Then
            AnimationY.From = -FromV
        Else
            AnimationY.From = FromV
        End If
        If (Mirror And 2) <> 0 Then
            AnimationY.To = -ToV
        Else
            AnimationY.To = ToV
        End If
        Dim MyTransformGroup = New TransformGroup()
        Dim ScX, ScY As Double
        ' Sets the starting scale: an animated axis starts at its From value, so it shows that
        ' size during the delay. An axis that is not animated is held at 1, or -1 when mirrored.
        ' Any other Direction animates nothing and only mirrors.
        Select Case Direction
            Case "Horizontal"
                ScX = AnimationX.From.Value
                If (Mirror And 2) <> 0 Then ScY = -1 Else ScY = 1
            Case "Vertical"
                If (Mirror And 1) <> 0 Then ScX = -1 Else ScX = 1
                ScY = AnimationY.From.Value
            Case "Both"
                ScX = AnimationX.From.Value
                ScY = AnimationY.From.Value
            Case Else
                If (Mirror And 1) <> 0 Then ScX = -1 Else ScX = 1
                If (Mirror And 2) <> 0 Then ScY = -1 Else ScY = 1
        End Select
        Dim MyScaleTransform = New ScaleTransform(ScX, ScY, Xv, Yv)
        MyTransformGroup.Children.Add(MyScaleTransform)
        ' The rotation is added after the scale, so it is applied to the already-scaled element.
        If Rotation <> 0 Then
            Dim MyRotate = New RotateTransform(Rotation, Xv, Yv)
            MyTransformGroup.Children.Add(MyRotate)
        End If
        ' The transform is assigned before the animations start, because they run on the
        ' ScaleTransform inside this group.
        Main.FindName(Name).RenderTransform = MyTransformGroup
        If (Direction = "Both") Or (Direction = "Horizontal") Then MyScaleTransform.BeginAnimation(ScaleTransform.ScaleXProperty, AnimationX)
        If (Direction = "Both") Or (Direction = "Vertical") Then MyScaleTransform.BeginAnimation(ScaleTransform.ScaleYProperty, AnimationY)

    End Sub
    ''' <summary>
    ''' Spins the element from FromV to ToV degrees about (Xv, Yv), optionally mirrored first.
    ''' </summary>
    Private Sub DoSpin(Name As String, Delay As Double, Secs As Double, LoopV As Long, Revs As Boolean, FromV As Double, ToV As Double, Xv As Double, Yv As Double, Mirror As Integer)
        Dim AnimationX = New DoubleAnimation()
        If Delay > 0 Then AnimationX.BeginTime = ReturnTimespan(Delay)
        AnimationX.Duration = ReturnTimespan(Secs)
        If LoopV = 0 Then
            AnimationX.RepeatBehavior = RepeatBehavior.Forever
        Else
            AnimationX.RepeatBehavior = New RepeatBehavior(LoopV)
        End If
        AnimationX.AutoReverse = Revs
        AnimationX.From = FromV
        AnimationX.To = ToV
        Dim MyTransformGroup = New TransformGroup()
        ' The rotation starts at FromV, so the element shows its starting angle before any delay
        ' runs out.
        Dim MyRotateTransform = New RotateTransform(FromV, Xv, Yv)
        ' When mirroring is requested, the scale goes into the group before the rotation, so the
        ' element is flipped first and then turned.
        If Mirror > 0 Then
            Dim ScX, ScY As Double
            If (Mirror And 1) <> 0 Then ScX = -1 Else ScX = 1
            If (Mirror And 2) <> 0 Then ScY = -1 Else ScY = 1
            Dim MyScaleTransform = New ScaleTransform(ScX, ScY, Xv, Yv)
            MyTransformGroup.Children.Add(MyScaleTransform)
        End If
        MyTransformGroup.Children.Add(MyRotateTransform)
        Tabs.FindName(Name).RenderTransform = MyTransformGroup
        MyRotateTransform.BeginAnimation(RotateTransform.AngleProperty, AnimationX)
    End Sub

End Class
