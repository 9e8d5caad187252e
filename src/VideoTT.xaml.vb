' Shows a caption over a video that loops forever by rewinding when playback ends. IsPortrait
' switches the control between a 320x180 and a 180x320 box and rotates the video a quarter turn in
' portrait. Source and Text pass straight through to Video and Txt, while FileName is only stored.
Imports System.Windows
Imports System.Windows.Media

Partial Public Class VideoTT
    Public Sub New()

        ' La chiamata è richiesta da Progettazione.
        InitializeComponent()

        ' Aggiungere le eventuali istruzioni di inizializzazione dopo la chiamata a InitializeComponent().

    End Sub

    Private sFileName As String = ""
    Private bPortrait As Boolean = False

    Private Sub Video_MediaEnded(sender As Object, e As RoutedEventArgs) Handles Video.MediaEnded
        ' Rewinding to tick zero and playing again makes the clip loop.
        Video.Position = TimeSpan.FromTicks(0)
        Video.Play()
    End Sub

    Public Property FileName As String
        Get
            Return sFileName
        End Get
        Set(value As String)
            sFileName = value
        End Set
    End Property

    Public Property IsPortrait As Boolean
        Get
            Return bPortrait
        End Get
        Set(value As Boolean)
            bPortrait = value
            If bPortrait Then
                Me.Width = 180
                Me.Height = 320
                ' A layout transform is measured after rotation, so the rotated video takes the
                ' tall box's layout rather than overflowing it.
                Video.LayoutTransform = New RotateTransform(90, 90, 90)
            Else
                Me.Width = 320
                Me.Height = 180
                ' Removing the transform returns the video to its unrotated layout.
                Video.LayoutTransform = Nothing
            End If
        End Set
    End Property

    Public Property Source As System.Uri
        Get
            Return Video.Source
        End Get
        Set(value As System.Uri)
            Video.Source = value
        End Set
    End Property

    Public Property Text As String
        Get
            Return Txt.Text
        End Get
        Set(value As String)
            Txt.Text = value
        End Set
    End Property
End Class
