''' <summary>
''' Wraps the inner element PictureImage in a control and passes Name, Source and Stretch straight
''' through to it. Reading or setting these properties acts directly on the inner element rather
''' than on fields of this class.
''' </summary>
Public Class PictureControl
    Private SourceU As System.Windows.Media.ImageSource = Nothing

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Gets and sets PictureImage's name, not this control's own.
    ''' </summary>
    Public Property Name() As String
        Get
            Return PictureImage.Name
        End Get
        Set(ByVal Value As String)
            PictureImage.Name = Value
        End Set
    End Property

    Public Property Source() As System.Windows.Media.ImageSource
        Get
            Return PictureImage.Source
        End Get
        Set(ByVal Value As System.Windows.Media.ImageSource)
            PictureImage.Source = Value
        End Set
    End Property

    Public Property Stretch() As System.Windows.Media.Stretch
        Get
            Return PictureImage.Stretch
        End Get
        Set(ByVal Value As System.Windows.Media.Stretch)
            PictureImage.Stretch = Value
        End Set
    End Property
End Class
