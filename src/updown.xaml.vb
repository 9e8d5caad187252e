' Provides a spin box whose every displayed value passes through SVal, which clamps to Min and
' Max, stores the result in ValV and formats it; RVal parses the text back. MB and PB step by one
' per click, and holding either starts mTick, which repeats the step faster the longer it is held.
' Enter commits typed text, while losing focus discards an uncommitted edit. UpdateValue is raised
' after user-driven changes but not when properties are set in code.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Class NumericUpDown
    Public Event ResetValue()
    Public Event UpdateValue()

    ''' <summary>
    ''' First tick fires after 150 ms; mTick_Tick then shortens later ticks to 50 ms.
    ''' </summary>
    Private mTick As New Windows.Threading.DispatcherTimer
    Private PM As Integer = 0 'Posizione mouse UP/DOWN = -1 o UP/DOWN = 1
    ''' <summary>
    ''' ValV is always the clamped value, and Co counts ticks to scale the repeat step.
    ''' </summary>
    Private MinV As Double = 0, MaxV As Double = 100, SF As String = "", Co As Double = 0, ValV As Double = 0
    Private bFix As Boolean = False, sFormat As String = ""

    Public Sub New()
        InitializeComponent()

        AddHandler mTick.Tick, AddressOf mTick_Tick 'VB.NET non da la possibilità di creare i delegati con addressOf come vorremmo noi
        mTick.Interval = New TimeSpan(0, 0, 0, 0, 150)

        TB.Text = SVal(ValV)

        Dim bCM As New ContextMenu
        bCM.IsEnabled = False
        bCM.Visibility = Visibility.Collapsed
        TB.ContextMenu = bCM
    End Sub

    Private Sub MB_Click(sender As Object, e As RoutedEventArgs) Handles MB.Click
        ' A quick press stops mTick before its first tick, so only this single step applies.
        TB.Text = SVal(ValV - 1)
        RaiseEvent UpdateValue()
    End Sub

    Private Sub MB_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles MB.PreviewMouseLeftButtonDown
        PM = -1
        ' Starting at 8 means two ticks pass before the first repeat, giving a short delay before
        ' auto-repeat begins.
        Co = 8
        mTick.Start()
    End Sub

    Private Sub MB_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles MB.PreviewMouseLeftButtonUp
        mTick.Stop()
    End Sub

    Private Sub PB_Click(sender As Object, e As RoutedEventArgs) Handles PB.Click
        TB.Text = SVal(ValV + 1)
        RaiseEvent UpdateValue()
    End Sub

    Private Sub PB_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles PB.PreviewMouseLeftButtonDown
        PM = 1
        Co = 8
        mTick.Start()
    End Sub

    Private Sub PB_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles PB.PreviewMouseLeftButtonUp
        mTick.Stop()
    End Sub

    Private Sub mTick_Tick()
        mTick.Interval = New TimeSpan(0, 0, 0, 0, 50)
        Co += 1
        If Co >= 10 Then
            ' Step is Int(Co / 10), so ticks 10 to 19 move by 1 and ticks 20 to 29 by 2, e.g. Co
            ' 25 with PM -1 subtracts 2 per tick.
            TB.Text = SVal(ValV + PM * Int(Co / 10))
            RaiseEvent UpdateValue()
        End If
    End Sub

    Public Property Fix As Boolean
        Get
            Return bFix
        End Get
        Set(value As Boolean)
            bFix = value
            TB.Text = SVal(ValV)
        End Set
    End Property

    Public Property Format As String
        Get
            Return sFormat
        End Get
        Set(value As String)
            sFormat = value
            TB.Text = SVal(ValV)
        End Set
    End Property

    Public Property Max As Double
        Get
            Return MaxV
        End Get
        Set(value As Double)
            MaxV = value
            ' SVal clamps and also updates ValV, so lowering Max below the value pulls the value
            ' down with it.
            If ValV > MaxV Then TB.Text = SVal(MaxV)
        End Set
    End Property

    Public Property Min As Double
        Get
            Return MinV
        End Get
        Set(value As Double)
            MinV = value
            If ValV < MinV Then TB.Text = SVal(MinV)
        End Set
    End Property

    Public Property Sufix As String
        Get
            Return SF
        End Get
        Set(value As String)
            SF = value
            TB.Text = SVal(ValV)
        End Set
    End Property

    Public Property Value As Double
        Get
            Return ValV
        End Get
        Set(value As Double)
            ' Routed through SVal so out-of-range values are clamped; no UpdateValue is raised
            ' here.
            TB.Text = SVal(value)
        End Set
    End Property

    Private Sub TB_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles TB.PreviewKeyDown
        If e.Key = Key.Return Then
            ' Typed text is parsed, clamped and reformatted before listeners are told.
            TB.Text = SVal(RVal(TB.Text))
            RaiseEvent UpdateValue()
        End If
    End Sub

    Private Function RVal(Txt As String) As Double
        Select Case sFormat
            Case "t", "T" 'Tempo mm:ss
                Dim a() As String = Txt.Split(":")
                If a.Length > 1 Then
                    ' Only the last two colon-separated parts count, e.g. "2:05" gives 2 * 60 + 5
                    ' = 125, and text without a colon is read as seconds.
                    RVal = Val(a(a.Length - 2)) * 60 + Val(a(a.Length - 1))
                Else
                    RVal = Val(a(0))
                End If
            Case Else
                ' The suffix is stripped first; if current-culture parsing fails, Val reads any
                ' leading number and gives 0 for none.
                Dim s As String = Replace(Txt, SF, "")
                Dim d As Double
                If Double.TryParse(s, NumberStyles.Float, CultureInfo.CurrentCulture, d) Then
                    RVal = d
                Else
                    RVal = Val(s)
                End If
        End Select
    End Function

    Private Function SVal(iValue As Double) As String
        If iValue < MinV Then iValue = MinV
        If iValue > MaxV Then iValue = MaxV

        ' ValV is stored before Fix truncates, so with Fix on a value of 3.7 shows "3" while Value
        ' still returns 3.7.
        ValV = iValue
        If bFix Then
            iValue = Int(iValue)
        Else
            iValue = iValue
        End If

        Select Case sFormat
            Case ""
                SVal = iValue & SF
            Case "t", "T" 'Tempo mm:ss
                ' Seconds are shown as minutes and seconds, e.g. 125 becomes "02:05".
                SVal = Int(iValue / 60).ToString("00") & ":" & ((iValue Mod 60).ToString("00"))
            Case Else
                SVal = iValue.ToString(sFormat) & SF
        End Select
    End Function

    Private Sub UpDown_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
        TB.SelectAll()
    End Sub

    Private Sub UpDown_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
        ' Text edited without Enter is put back to the last committed value, without raising
        ' UpdateValue.
        If RVal(TB.Text) <> ValV Then TB.Text = SVal(ValV)
    End Sub

    Private Sub UpDown_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDoubleClick
        ' Leaves the tunnelling double-click unhandled so it still reaches TB's handler.
        e.Handled = False
    End Sub

    Private Sub TB_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles TB.PreviewMouseDoubleClick
        ' Only notifies; choosing the reset value is left to the subscriber.
        RaiseEvent ResetValue()
    End Sub
End Class
