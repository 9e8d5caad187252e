' Shows one editable list row: a name, a runtime, a transition chosen from a fixed list, and
' transition seconds, plus an ID and a template ID that are kept only in fields. The properties
' read and write the child controls directly, so their values always reflect what is on screen.
' Edits raise UpdateValue with a key of "Runtime", "Secs" or "Trans". Right-clicking one of those
' controls raises SetAll with the same key and that control's current value. The remove button and
' a double-click on the name raise events that carry this row.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class DigiTempListItem
    Private iID As Long = -1
    Private lTID As Long = 0


    ''' <summary>
    ''' Fills the transition list whose entries SetTrans and the Transition property compare against
    ''' by exact text.
    ''' </summary>
    Private Sub DigiTempListItem_Initialized1(sender As Object, e As EventArgs) Handles Me.Initialized
        Me.DTrans.Items.Add("None")
        Me.DTrans.Items.Add("Fade")
        Me.DTrans.Items.Add("Slide Down")
        Me.DTrans.Items.Add("Slide Left")
        Me.DTrans.Items.Add("Slide Right")
        Me.DTrans.Items.Add("Slide Up")
        Me.DTrans.Items.Add("Scale")
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.DName.Text = ""
        Me.iID = -1
        Me.DRuntime.Value = 15
        Me.DTrans.SelectedIndex = 0
        Me.DSecs.Value = 1
        Me.lTID = 0

    End Sub

    Public Sub New(ID As Integer, DigiName As String)

        ' This call is required by the designer.
        InitializeComponent()
        Me.DName.Text = DigiName
        Me.iID = ID
        Me.DRuntime.Value = 15
        Me.DTrans.SelectedIndex = 0
        Me.DSecs.Value = 1
        Me.lTID = 0

    End Sub

    ''' <summary>
    ''' Unlike the other constructors, chooses the transition by name through SetTrans instead of
    ''' selecting index 0.
    ''' </summary>
    Public Sub New(ID As Integer, DigiName As String, Runtime As Long, Transition As String, TranSecs As Long, TID As Long)

        ' This call is required by the designer.
        InitializeComponent()
        Me.DName.Text = DigiName
        Me.iID = ID
        Me.DRuntime.Value = Runtime
        Me.SetTrans(Transition)
        Me.DSecs.Value = TranSecs
        Me.lTID = TID

    End Sub

    Public Property ID As Long
        Get
            Return Me.iID
        End Get
        Set(value As Long)
            Me.iID = value
        End Set
    End Property

    Public Property DigiName As String
        Get
            Return Me.DName.Text
        End Get
        Set(value As String)
            Me.DName.Text = value
        End Set
    End Property

    Public Property Runtime As Long
        Get
            Return Me.DRuntime.Value
        End Get
        Set(value As Long)
            Me.DRuntime.Value = value
        End Set
    End Property


    Public Property TemplateId As Long
        Get
            Return Me.lTID
        End Get
        Set(value As Long)
            Me.lTID = value
        End Set
    End Property

    Public Property Transition As String
        Get
            Return Me.DTrans.Text
        End Get
        Set(value As String)
            Me.SetTrans(value)
        End Set
    End Property

    Public Property TransSecs As Long
        Get
            Return Me.DSecs.Value
        End Get
        Set(value As Long)
            Me.DSecs.Value = value
        End Set
    End Property

    ''' <summary>
    ''' Selects the first entry, in list order, whose text equals Trans; when nothing matches, the
    ''' selection is left unchanged.
    ''' </summary>
    Private Sub SetTrans(Trans As String)
        For i As Integer = 0 To Me.DTrans.Items.Count - 1 Step 1
            If Me.DTrans.Items(i) = Trans Then
                Me.DTrans.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub
    Private Sub RButt_Click(sender As Object, e As RoutedEventArgs) Handles RButt.Click
        RaiseEvent Remove_Click(Me)
    End Sub
    Public Event Remove_Click(Sender As DigiTempListItem)
    Public Event Name_DoubleClick(Sender As DigiTempListItem)


    Public Event SetAll(Type As String, Value As Object)
    Public Event UpdateValue(Type As String)

    Private Sub DRuntime_RightClick() Handles DRuntime.MouseRightButtonUp
        RaiseEvent SetAll("Runtime", Me.DRuntime.Value)
    End Sub

    ''' <summary>
    ''' Caps the transition seconds according to the runtime: 5–6 allows 2, 7–8 allows 3, 9–10
    ''' allows 4, and above 10 allows 5. For example, a runtime of 8 gives a maximum of 3. A runtime
    ''' below 5 leaves the previous maximum in place.
    ''' </summary>
    Private Sub DRuntime_UpdateValue() Handles DRuntime.UpdateValue
        Dim runtimeValue As Double = Me.DRuntime.Value

        If runtimeValue >= 5 AndAlso runtimeValue <= 6 Then
            Me.DSecs.Max = 2
        ElseIf runtimeValue >= 7 AndAlso runtimeValue <= 8 Then
            Me.DSecs.Max = 3
        ElseIf runtimeValue >= 9 AndAlso runtimeValue <= 10 Then
            Me.DSecs.Max = 4
        ElseIf runtimeValue > 10 Then
            Me.DSecs.Max = 5
        End If

        RaiseEvent UpdateValue("Runtime")
    End Sub

    Private Sub DSecs_RightClick() Handles DSecs.MouseRightButtonUp
        RaiseEvent SetAll("Secs", Me.DSecs.Value)
    End Sub
    Private Sub DSecs_UpdateValue() Handles DSecs.UpdateValue
        RaiseEvent UpdateValue("Secs")
    End Sub

    Private Sub DTrans_RightClick(sender As Object, e As MouseButtonEventArgs) Handles DTrans.MouseRightButtonUp
        RaiseEvent SetAll("Trans", Me.DTrans.Text)
    End Sub

    Private Sub DTrans_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DTrans.SelectionChanged
        RaiseEvent UpdateValue("Trans")
    End Sub

    ''' <summary>
    ''' Uses the Preview event, so it fires wherever the row is double-clicked. Only the horizontal
    ''' position is tested, so any point left of the name box's right edge counts.
    ''' </summary>
    Private Sub DigiTempListItem_PreviewMouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles Me.PreviewMouseDoubleClick
        If e.GetPosition(Me.DName).X < Me.DName.ActualWidth Then
            RaiseEvent Name_DoubleClick(Me)
        End If
    End Sub

    Public Event Transition_DoubleClick(Transition As String)
    Public Event TransSecs_DoubleClick(TransSecs As Long)
End Class
