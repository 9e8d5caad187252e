' A WPF banner that scrolls its text across a canvas by animating the text box's Margin with a
' repeating ThicknessAnimation. Every setter that changes text size, direction or speed calls
' DoScroll. DoScroll re-centres the text, drops any running animation and, when Seconds is above
' zero, starts a new one from the current layout sizes. Edit switches between editable, still text
' and scrolling. SizeChanged restarts the scroll only while not editing.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class ScrollBanner
    ' UserControl ScrollBanner:
    ' Emula il comportamento di una banner scorrevole
    Private SecsV As Double = 0                                     ' Numero di secondi

    Public Property Direction() As String
        ' Direzione del banner
        Get
            Return (DirV)
        End Get
        Set(value As String)
            ' Matching is case-insensitive, so "down" becomes "Down"; any unrecognised value falls
            ' back to "Left".
            Select Case value.ToUpper
                Case "LEFT"
                    DirV = "Left"
                Case "RIGHT"
                    DirV = "Right"
                Case "UP"
                    DirV = "Up"
                Case "DOWN"
                    DirV = "Down"
                Case Else
                    DirV = "Left"
            End Select

            DoScroll()
        End Set
    End Property
    Private DirV As String = "Left"

    Public Property FontFamily() As FontFamily
        ' Famiglia
        Get
            Return (Txt.FontFamily)
        End Get
        Set(value As FontFamily)
            Txt.FontFamily = value
            DoScroll()
        End Set
    End Property

    Public Property FontSize() As Double
        ' Dimensione
        Get
            Return (Txt.FontSize)
        End Get
        Set(value As Double)
            Txt.FontSize = value
            DoScroll()
        End Set
    End Property

    Public Property FontStyle() As FontStyle
        ' Stile
        Get
            Return (Txt.FontStyle)
        End Get
        Set(value As FontStyle)
            Txt.FontStyle = value
            DoScroll()
        End Set
    End Property

    Public Property FontWeight() As FontWeight
        ' Spessore
        Get
            Return (Txt.FontWeight)
        End Get
        Set(value As FontWeight)
            Txt.FontWeight = value
            DoScroll()
        End Set
    End Property

    Public Property Foreground() As Brush
        ' Colore
        Get
            Return (Txt.Foreground)
        End Get
        Set(value As Brush)
            ' Unlike the font setters, there is no DoScroll here, because a colour change leaves
            ' the text's size and the animation endpoints unchanged.
            Txt.Foreground = value
        End Set
    End Property

    Public Property Name() As String
        ' Nome (riportato alla tela)
        Get
            Return (BannerC.Name)
        End Get
        Set(value As String)
            ' Reads and writes the canvas's Name rather than the control's own.
            BannerC.Name = value
        End Set
    End Property

    Public Property Seconds() As Double
        ' Numero di secondi
        Get
            Return (SecsV)
        End Get
        Set(value As Double)
            ' Zero or negative input is stored as 0, which makes DoScroll leave the text still.
            If value > 0 Then SecsV = value Else SecsV = 0
            DoScroll()
        End Set
    End Property

    Public Property Text() As String
        ' Testo
        Get
            Return (Txt.Text)
        End Get
        Set(value As String)
            Txt.Text = value
            DoScroll()
        End Set
    End Property

    Public Property Edit() As Boolean
        Get
            Return (EditV)
        End Get
        Set(value As Boolean)
            EditV = value
            If EditV Then
                ' Modalitå editabile
                Txt.SetValue(Canvas.TopProperty, (Banner.ActualHeight - Txt.ActualHeight) / 2)
                Txt.BeginAnimation(FrameworkElement.MarginProperty, Nothing)
                Txt.IsReadOnly = False
                Txt.Cursor = Nothing
            Else
                ' Modalitå scorrevole
                Txt.IsReadOnly = True
                Txt.Cursor = Cursors.Arrow
                DoScroll()
            End If
        End Set
    End Property
    Private EditV As Boolean = False

    Public Sub New()
        InitializeComponent()
        DoScroll()
    End Sub

    Private Sub DoScroll()
        ' Imposta lo scorrimento del Banner
        Dim TA As ThicknessAnimation = New ThicknessAnimation

        ' Centres vertically, for example a 40-high banner and 20-high text give a top of 10.
        ' Before layout both heights are 0, so SizeChanged repeats this once real sizes exist.
        Txt.SetValue(Canvas.TopProperty, (Banner.ActualHeight - Txt.ActualHeight) / 2)
        ' Clearing first means that with Seconds at 0 the text stops instead of keeping an old
        ' animation.
        Txt.BeginAnimation(FrameworkElement.MarginProperty, Nothing)
        If SecsV > 0 Then
            ' Imposta lo scorrimento continuo
            Select Case DirV
                Case "Left"
                    ' Verso sinistra
                    TA.From = New Thickness(Banner.ActualWidth, 0, 0, 0)
                    ' With a banner width of 300 and text width of 120, the margin runs from 300
                    ' to -120. The text enters at the right edge and leaves fully past the left, a
                    ' 420-unit pass.
                    TA.To = New Thickness(-Txt.ActualWidth, 0, 0, 0)
                Case "Right"
                    ' Verso destra
                    TA.From = New Thickness(-Txt.ActualWidth, 0, 0, 0)
                    TA.To = New Thickness(Banner.ActualWidth, 0, 0, 0)
                Case "Up"
                    ' Verso l'alto
                    TA.From = New Thickness(0, Banner.ActualHeight, 0, 0)
                    TA.To = New Thickness(0, -Txt.ActualHeight, 0, 0)
                Case "Down"
                    ' Verso il basso
                    TA.From = New Thickness(0, -Txt.ActualHeight, 0, 0)
                    TA.To = New Thickness(0, Banner.ActualHeight, 0, 0)
            End Select

            TA.RepeatBehavior = RepeatBehavior.Forever
            ' Seconds is the time for one full pass, so at 5 seconds longer text or a wider banner
            ' moves faster.
            TA.Duration = New Duration(TimeSpan.FromMilliseconds(SecsV * 1000))
            Txt.BeginAnimation(FrameworkElement.MarginProperty, TA)
        End If
    End Sub

    Private Sub Banner_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Endpoints depend on ActualWidth and ActualHeight, so a resize recomputes them. In edit
        ' mode the text is left untouched.
        If Not EditV Then DoScroll()
    End Sub

End Class
