' Hosts one status row: a caption in TB, a numeric value on PB with a percentage in PT, an error
' marker EI and a log line TL that briefly slides into view. Setting Log starts a 250 ms slide-in
' on TL, and when it completes MoveBack waits one second and slides TL back out. Foreground keeps
' the caller's brush in bPB, IsError overrides PB with red and shows EI, and clearing the error
' restores bPB. Clicking EI raises ErrorClicked with the row itself.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Class TextBar
    ''' <summary>
    ''' Passes the row that raised it, so one handler can serve many rows and read that row's
    ''' ErrLog.
    ''' </summary>
    Public Event ErrorClicked(Obj As TextBar)

    Private sErrLog As String = ""
    ''' <summary>
    ''' Remembered separately from PB.Foreground so it survives an error state and can be put back
    ''' when IsError is cleared.
    ''' </summary>
    Private bPB As Brush = Brushes.Blue
    Private bIsError As Boolean = False

    Public Sub New()
        InitializeComponent()

        ' Value is set after TB.Text because its setter reads the caption length to decide whether
        ' PT shows a percentage.
        Me.Tag = ""
        TB.Text = ""
        Me.Value = 0
    End Sub

    Public Sub New(TagTxt As String, Txt As String)
        InitializeComponent()

        Me.Tag = TagTxt
        TB.Text = Txt
        Me.Value = 0
    End Sub

    Public Sub New(TagTxt As String, Txt As String, ToolTipTxt As String)
        InitializeComponent()

        Me.Tag = TagTxt
        Me.ToolTip = ToolTipTxt
        TB.Text = Txt
        Me.Value = 0
    End Sub

    Public Property Log As String
        Get
            Return TL.Text
        End Get
        Set(value As String)
            Me.ToolTip = value
            TL.Text = value
            ' Each set builds a new animation, so the Completed handler is attached once per slide
            ' and does not pile up on a shared object.
            Dim MyAnimation As New ThicknessAnimation
            MyAnimation.Duration = TimeSpan.FromMilliseconds(250)
            MyAnimation.From = New Thickness(2, 20, 0, 0)
            MyAnimation.To = New Thickness(2, 0, 0, 0)
            AddHandler MyAnimation.Completed, AddressOf MoveBack
            TL.BeginAnimation(TL.MarginProperty, MyAnimation)
        End Set
    End Property

    Public Property Text As String
        Get
            Return TB.Text
        End Get
        Set(value As String)
            TB.Text = value
        End Set
    End Property

    Public Property Value As Integer
        Get
            Return PB.Value
        End Get
        Set(value As Integer)
            PB.Value = value
            ' The percentage only appears for captioned rows, e.g. Value 42 with caption "a" shows
            ' "42%", while an empty caption leaves PT blank.
            If TB.Text.Length > 0 Then
                PT.Text = value & "%"
            Else
                PT.Text = ""
            End If
        End Set
    End Property

    Public Overloads Property Foreground As Brush
        Get
            Return bPB
        End Get
        Set(value As Brush)
            ' Stored even during an error so that clearing IsError later applies the latest brush,
            ' not red.
            bPB = value
            If bIsError Then
                PB.Foreground = Brushes.Red
            Else
                PB.Foreground = bPB
            End If
        End Set
    End Property

    Public Property ErrLog As String
        Get
            Return sErrLog
        End Get
        Set(value As String)
            sErrLog = value
        End Set
    End Property

    Public Property IsError As Boolean
        Get
            Return bIsError
        End Get
        Set(value As Boolean)
            bIsError = value
            If bIsError Then
                ' Right margin grows from 30 to 44 to leave room for the now visible EI.
                TB.Margin = New Thickness(2, 0, 44, 0)
                EI.Visibility = Visibility.Visible
                PB.Foreground = Brushes.Red
            Else
                TB.Margin = New Thickness(2, 0, 30, 0)
                EI.Visibility = Visibility.Collapsed
                PB.Foreground = bPB
            End If
        End Set
    End Property

    Private Sub EI_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles EI.PreviewMouseLeftButtonDown
        RaiseEvent ErrorClicked(Me)
        ' Marking the press handled stops it from also acting as a click on the row behind.
        e.Handled = True
    End Sub

    Private Sub TextBar_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' Only rows with a caption get the hover highlight; MouseLeave clears it for all rows.
        If TB.Text.Length > 0 Then Me.Background = New SolidColorBrush(CType(ColorConverter.ConvertFromString("#FFE5F3FB"), Color))
    End Sub

    Private Sub TextBar_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Me.Background = Brushes.Transparent
    End Sub

    Private Sub MoveBack(sender As Object, e As EventArgs)
        Dim MyAnimation As New ThicknessAnimation
        MyAnimation.Duration = TimeSpan.FromMilliseconds(250)
        ' The one-second BeginTime keeps the log line in view before it slides from top margin 0
        ' back down to 20.
        MyAnimation.BeginTime = TimeSpan.FromSeconds(1)
        MyAnimation.From = New Thickness(2, 0, 0, 0)
        MyAnimation.To = New Thickness(2, 20, 0, 0)
        TL.BeginAnimation(TL.MarginProperty, MyAnimation)
    End Sub
End Class
