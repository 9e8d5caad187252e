' Runs a looping slide show over the children of SlideCanvas. Callers add named images or videos
' with Add, and then setting Source, Seconds or Transition rebuilds one Storyboard through
' SetupContent. Source is only split on "|" to count slots, each Seconds long. For each child,
' SetTransition adds an exit animation timed to end when that child's slot closes, and DoVideoMTL
' adds a MediaTimeline for each video. Every timeline targets a child by name, so children must be
' registered through Add before the storyboard is built, and Clear undoes that registration.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Shapes

Partial Public Class SlideShow
    ''' <summary>
    ''' The single storyboard that every SetupContent call rebuilds; it holds every transition and
    ''' video timeline and is set to repeat forever.
    ''' </summary>
    Dim SB As New Storyboard
    Dim sSource As String = ""
    Dim sStretch As String = "Fill"
    ''' <summary>
    ''' Slot length in seconds; slot p runs from (p-1)*iSeconds to p*iSeconds.
    ''' </summary>
    Dim iSeconds As Integer = 5
    ''' <summary>
    ''' Must match one of the names in SetTransition; any other string adds no animation at all.
    ''' </summary>
    Dim sTransition As String = "None"

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        SB.RepeatBehavior = RepeatBehavior.Forever
    End Sub

    ''' <summary>
    ''' Setting a transition always rebuilds the storyboard, even while Source is empty, in which
    ''' case Split yields one slot.
    ''' </summary>
    Public Property Transition() As String
        Get
            Transition = sTransition
        End Get
        Set(ByVal value As String)
            sTransition = value
            SetupContent()
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the name of the inner canvas, not of this control.
    ''' </summary>
    Public Property Name() As String
        Get
            Name = SlideCanvas.Name
        End Get
        Set(ByVal value As String)
            SlideCanvas.Name = value
        End Set
    End Property

    ''' <summary>
    ''' An empty string is stored without a rebuild; any other value rebuilds, and only the count of
    ''' its "|"-separated parts is used.
    ''' </summary>
    Public Property Source() As String
        Get
            Source = sSource
        End Get
        Set(ByVal value As String)
            sSource = value
            If sSource.Length > 0 Then SetupContent()
        End Set
    End Property

    ''' <summary>
    ''' RegisterName fails on a name that is already registered, so a repeated name is added to the
    ''' canvas but the first element keeps the registration.
    ''' </summary>
    Public Sub Add(ByVal Value As Object)
        SlideCanvas.Children.Add(Value)
        ' The storyboard finds its targets by name in this control's name scope.
        If FindName(Value.Name) Is Nothing Then RegisterName(Value.Name, Value)
    End Sub

    ''' <summary>
    ''' Children added straight through this collection skip RegisterName, so the storyboard cannot
    ''' target them.
    ''' </summary>
    Public ReadOnly Property Children() As System.Windows.Controls.UIElementCollection
        Get
            Children = SlideCanvas.Children
        End Get
    End Property

    ''' <summary>
    ''' Unregisters each child's name, releases image and video sources, deletes videos held under
    ''' the application's Temp folder, then empties the canvas; call it before reusing names with
    ''' Add.
    ''' </summary>
    Public Sub Clear()
        For Each c As Object In SlideCanvas.Children
            If FindName(c.Name) IsNot Nothing Then UnregisterName(c.Name)
            Select Case c.GetType.ToString
                Case "System.Windows.Controls.Image"
                    c.Source = Nothing
                Case "System.Windows.Controls.MediaElement"
                    'Code to delete temporary video file
                    If c.Source IsNot Nothing Then
                        ' The URI is kept because the element's Source is cleared next, and the
                        ' path is still needed to find the file.
                        Dim videoUri As Uri = c.Source 'Video location
                        c.Source = Nothing
                        ' Only files whose local path contains the application directory followed
                        ' by \Temp are deleted; other videos are left on disk.
                        If videoUri.LocalPath.Contains(My.Application.Info.DirectoryPath & "\Temp") Then
                            Dim fi As New System.IO.FileInfo(videoUri.LocalPath)
                            If fi.Exists Then
                                ' A failed delete is ignored so the remaining children are still
                                ' released and the canvas still cleared.
                                Try
                                    fi.Delete()
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End If
            End Select
        Next
        SlideCanvas.Children.Clear()
    End Sub

    ''' <summary>
    ''' A value of zero or less is stored without a rebuild, so the running storyboard keeps its old
    ''' timing.
    ''' </summary>
    Public Property Seconds() As Integer
        Get
            Seconds = iSeconds
        End Get
        Set(ByVal value As Integer)
            iSeconds = value
            If iSeconds > 0 Then SetupContent()
        End Set
    End Property

    Public Property Stretch As System.Windows.Media.Stretch
        Get
            ' sStretch holds a name ("Fill") or, once set, the value's number.
            Stretch = [Enum].Parse(GetType(System.Windows.Media.Stretch), sStretch)
        End Get
        Set(ByVal value As System.Windows.Media.Stretch)
            ' Enum.Parse in the getter accepts the number this assignment stores as readily as a
            ' name.
            sStretch = value
            ' Late bound, so every child needs a Stretch property; children added later do not get
            ' this value.
            For Each o As Object In SlideCanvas.Children
                o.Stretch = value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds from scratch: stop and clear the old storyboard, size it to c slots, add each
    ''' child's timelines, then begin. Example: Source "a|b|c" with iSeconds 5 gives c = 3 and a
    ''' 15-second cycle.
    ''' </summary>
    Private Sub SetupContent()
        Dim p As Integer = 0
        Dim CurrentVideo As String = ""
        Dim c As Integer = sSource.Split("|").Count
        ' The old storyboard is stopped and removed first, so its animations stop holding values
        ' on the children before the new ones are added.
        If SB.Children.Count > 0 Then
            If SB.GetCurrentState(Me) <> ClockState.Stopped Then
                SB.Stop(Me)
            End If
            SB.Remove()
            SB.Children.Clear()
            SB.Seek(System.TimeSpan.FromMilliseconds(0))
        End If
        SB.RepeatBehavior = RepeatBehavior.Forever
        ' The duration is the sum of all slots, so once the last slot ends, the repeat starts
        ' again from slot 1.
        SB.Duration = System.TimeSpan.FromSeconds(c * iSeconds)
        For p = 1 To c
            ' Example: with three children and c = 3, p = 1 and p = 2 use children 0 and 1, while
            ' p = 3 is skipped because 3 > 3 is false.
            If SlideCanvas.Children.Count > p Then 'Need to reduce by 1 to compensate for index above
                Dim o As Object = SlideCanvas.Children.Item(p - 1)
                If o IsNot Nothing Then
                    Select Case o.GetType.ToString
                        Case "System.Windows.Controls.Image"
                            ' The exit animation ends at p*iSeconds, the close of this child's
                            ' slot; with iSeconds 5, the child for p = 2 finishes at 10 s.
                            SetTransition(o.Name, p * iSeconds)
                        Case "System.Windows.Controls.MediaElement"
                            If p = 0 Then
                                CurrentVideo = o.Name 'No transitions for this video
                            End If

                            'Break out of sequence to play video and pause switcher timeline instead
                            SB.Children.Add(DoVideoMTL(o, (p - 1) * iSeconds, iSeconds)) 'Break out of sequence to play video and pause switcher timeline instead
                            ' A video gets the same exit transition as an image, after its
                            ' MediaTimeline covering the slot from (p-1)*iSeconds.
                            SetTransition(o.Name, p * iSeconds)
                    End Select
                End If
            End If
        Next

        If CurrentVideo <> "" Then
            SB.Children.Add(DoVideoMTL(SlideCanvas.Children(c), (p - 1) * iSeconds, iSeconds))
        End If

        ' Begun with isControllable True so the next rebuild can call GetCurrentState and Stop for
        ' this control.
        SB.Begin(Me, True)
    End Sub

    ''' <summary>
    ''' The timeline that plays a video child in its slot, from BeginSeconds for Seconds, targeted by
    ''' name like the transitions.
    ''' </summary>
    Private Function DoVideoMTL(ByVal Element As Object, ByVal BeginSeconds As Integer, ByVal Seconds As Integer) As MediaTimeline
        ' Element is late bound and needs a Uri Source and a Name registered through Add, because
        ' the timeline finds it by name.
        Dim vmt As New MediaTimeline(CType(Element.Source, System.Uri))
        vmt.BeginTime = System.TimeSpan.FromSeconds(BeginSeconds)
        vmt.Duration = New Duration(System.TimeSpan.FromSeconds(Seconds))
        Storyboard.SetTargetName(vmt, Element.Name)
        Return vmt
    End Function

    ''' <summary>
    ''' Adds the named child's exit animation to SB; Seconds is the end of its slot, and each case
    ''' sets BeginTime to Seconds minus e so the animation finishes exactly then.
    ''' </summary>
    Private Sub SetTransition(ByVal Name As String, ByVal Seconds As Integer)
        Dim e As New System.TimeSpan(0, 0, 0, 0, 500)
        Select Case sTransition
            Case "None", "Fade"
                ' None is a 1 ms fade, so the child vanishes at once; for example, Seconds 10
                ' starts it at 9.999 s.
                If sTransition = "None" Then e = New System.TimeSpan(0, 0, 0, 0, 1)
                Dim dblOut As New DoubleAnimation(1.0, 0, e)
                dblOut.BeginTime = System.TimeSpan.FromSeconds(Seconds) - e
                Storyboard.SetTargetName(dblOut, Name)
                Storyboard.SetTargetProperty(dblOut, New PropertyPath(Rectangle.OpacityProperty))
                SB.Children.Add(dblOut)
            Case "Scale Left/Top", "Scale Top", "Scale Right/Top", "Scale Left", "Scale Centre", "Scale Right", "Scale Left/Bottom", "Scale Bottom", "Scale Right/Bottom"
                Dim scaleX As New DoubleAnimation(1.0, 0, e)
                Dim scaleY As New DoubleAnimation(1.0, 0, e)
                ' The scale centre starts at the top-left corner; the cases below move it using
                ' this control's ActualWidth and ActualHeight as read now, so a later resize
                ' leaves it where it was.
                Dim st As New ScaleTransform(1, 1, 0, 0)
                Select Case sTransition
                    Case "Scale Top"
                        st.CenterX = ActualWidth / 2
                    Case "Scale Right/Top"
                        st.CenterX = ActualWidth
                    Case "Scale Left"
                        st.CenterY = ActualHeight / 2
                    Case "Scale Centre"
                        st.CenterX = ActualWidth / 2
                        st.CenterY = ActualHeight / 2
                    Case "Scale Right"
                        st.CenterX = ActualWidth
                        st.CenterY = ActualHeight / 2
                    Case "Scale Left/Bottom"
                        st.CenterY = ActualHeight
                    Case "Scale Bottom"
                        st.CenterX = ActualWidth / 2
                        st.CenterY = ActualHeight
                    Case "Scale Right/Bottom"
                        st.CenterX = ActualWidth
                        st.CenterY = ActualHeight
                End Select

                scaleX.BeginTime = System.TimeSpan.FromSeconds(Seconds) - e
                scaleY.BeginTime = System.TimeSpan.FromSeconds(Seconds) - e
                ' Replaces the child's RenderTransform so the ScaleTransform property paths below
                ' resolve; any transform it had before is discarded.
                Me.SlideCanvas.FindName(Name).RenderTransform = st
                Storyboard.SetTargetName(scaleX, Name)
                Storyboard.SetTargetName(scaleY, Name)
                Storyboard.SetTargetProperty(scaleX, New PropertyPath("(RenderTransform).(ScaleTransform.ScaleX)"))
                Storyboard.SetTargetProperty(scaleY, New PropertyPath("(RenderTransform).(ScaleTransform.ScaleY)"))
                SB.Children.Add(scaleX)
                SB.Children.Add(scaleY)
            ' This case animates only ScaleY, collapsing the height toward the control's centre.
            Case "Scale Horizontal"
                Dim scaleX As New DoubleAnimation(1.0, 0, e)
                Dim st As New ScaleTransform(1, 1, Me.ActualWidth / 2, Me.ActualHeight / 2)
                scaleX.BeginTime = System.TimeSpan.FromSeconds(Seconds) - e
                Me.SlideCanvas.FindName(Name).RenderTransform = st
                Storyboard.SetTargetName(scaleX, Name)
                Storyboard.SetTargetProperty(scaleX, New PropertyPath("(RenderTransform).(ScaleTransform.ScaleY)"))
                SB.Children.Add(scaleX)
            ' This case animates only ScaleX, collapsing the width toward the control's centre.
            Case "Scale Vertical"
                Dim scaleY As New DoubleAnimation(1.0, 0, e)
                Dim st As New ScaleTransform(1, 1, Me.ActualWidth / 2, Me.ActualHeight / 2)
                scaleY.BeginTime = System.TimeSpan.FromSeconds(Seconds) - e
                Me.SlideCanvas.FindName(Name).RenderTransform = st
                Storyboard.SetTargetName(scaleY, Name)
                Storyboard.SetTargetProperty(scaleY, New PropertyPath("(RenderTransform).(ScaleTransform.ScaleX)"))
                SB.Children.Add(scaleY)
            ' Slides move the child by animating its Margin from zero to an offset of this
            ' control's full width and/or height.
            Case "Slide Left/Top", "Slide Top", "Slide Right/Top", "Slide Left", "Slide Right", "Slide Left/Bottom", "Slide Bottom", "Slide Right/Bottom"
                Dim Slide As New System.Windows.Media.Animation.ThicknessAnimation
                Slide.BeginTime = System.TimeSpan.FromSeconds(Seconds) - e
                Slide.Duration = e

                Select Case sTransition
                    Case "Slide Left/Top"
                        Slide.From = New System.Windows.Thickness(0, 0, 0, 0)
                        ' Example: on an 800 by 600 control this moves the child 800 left and 600
                        ' up over 500 ms.
                        Slide.To = New System.Windows.Thickness(-Me.ActualWidth, -Me.ActualHeight, 0, 0)
                    Case "Slide Top"
                        Slide.From = New System.Windows.Thickness(0, 0, 0, 0)
                        Slide.To = New System.Windows.Thickness(0, -Me.ActualHeight, 0, 0)
                    Case "Slide Right/Top"
                        Slide.From = New System.Windows.Thickness(0, 0, 0, 0)
                        Slide.To = New System.Windows.Thickness(Me.ActualWidth, -Me.ActualHeight, 0, 0)
                    Case "Slide Left"
                        Slide.From = New System.Windows.Thickness(0, 0, 0, 0)
                        Slide.To = New System.Windows.Thickness(-Me.ActualWidth, 0, 0, 0)
                    Case "Slide Right"
                        Slide.From = New System.Windows.Thickness(0, 0, 0, 0)
                        Slide.To = New System.Windows.Thickness(Me.ActualWidth, 0, 0, 0)
                    Case "Slide Left/Bottom"
                        Slide.From = New System.Windows.Thickness(0, 0, 0, 0)
                        Slide.To = New System.Windows.Thickness(-Me.ActualWidth, Me.ActualHeight, 0, 0)
                    Case "Slide Bottom"
                        Slide.From = New System.Windows.Thickness(0, 0, 0, 0)
                        Slide.To = New System.Windows.Thickness(0, Me.ActualHeight, 0, 0)
                    Case "Slide Right/Bottom"
                        Slide.From = New System.Windows.Thickness(0, 0, 0, 0)
                        Slide.To = New System.Windows.Thickness(Me.ActualWidth, Me.ActualHeight, 0, 0)
                End Select

                Storyboard.SetTargetName(Slide, Name)
                ' Rectangle.MarginProperty is the FrameworkElement Margin property, so it applies
                ' to images and video elements alike.
                Storyboard.SetTargetProperty(Slide, New PropertyPath(Rectangle.MarginProperty))
                SB.Children.Add(Slide)
        End Select
    End Sub

End Class
