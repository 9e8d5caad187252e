''' <summary>
''' Draws a right-pointing arrow as a Polygon kept at child index 1 of AG, sized from AG's actual
''' width and height. The length, tail width and stroke thickness setters, the constructor and the
''' control's SizeChanged handler all call DoArrow, which removes the old polygon and adds a new
''' one. Fill and Stroke restyle the existing polygon in place. The private fields keep the values
''' between rebuilds, because each rebuild starts from a fresh Polygon.
''' </summary>
Public Class ArrowControl

    Private ArrowL As Double = 0
    Private TailW As Double = 0
    Private FillB As System.Windows.Media.Brush = Nothing
    Private SBrush As System.Windows.Media.Brush = Nothing
    Private SThick As Double = 0

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        DoArrow()

    End Sub

    Public Property ArrowLength As Double
        Get
            Return ArrowL
        End Get
        Set(value As Double)
            ArrowL = value
            DoArrow()
        End Set
    End Property
    Public Property Fill As System.Windows.Media.Brush
        Get
            Return FillB
        End Get
        Set(value As System.Windows.Media.Brush)
            FillB = value
            ' The guard skips the cast when no polygon exists yet, and FillB is still stored for
            ' the next rebuild.
            If AG.Children.Count > 1 Then
                CType(AG.Children(1), System.Windows.Shapes.Polygon).Fill = FillB
            End If
        End Set
    End Property
    Public Property TailWidth As Double
        Get
            Return TailW
        End Get
        Set(value As Double)
            TailW = value
            DoArrow()
        End Set
    End Property
    Public Property Stroke As System.Windows.Media.Brush
        Get
            Return SBrush
        End Get
        Set(value As System.Windows.Media.Brush)
            SBrush = value
            If AG.Children.Count > 1 Then
                CType(AG.Children(1), System.Windows.Shapes.Polygon).Stroke = SBrush
            End If
        End Set
    End Property
    Public Property StrokeThickness As Double
        Get
            Return SThick
        End Get
        Set(value As Double)
            SThick = value
            DoArrow()
        End Set
    End Property
    Private Sub DoArrow()

        ' First create the Polygon. The points are in
        ' the order of the sides.
        Dim the_points As New System.Windows.Media.PointCollection()

        ' Top edge of the tail band, which centres the band: a height of 40 and a tail width of 10
        ' give 15, so the tail spans y 15 to 25.
        Dim OffS As Double = (AG.ActualHeight - TailW) / 2


        If AG.Children.Count > 1 Then
            AG.Children.RemoveAt(1)
        End If

        ' The points run tip, upper barb, upper neck, two tail corners, lower neck and lower barb.
        ' Width 100, height 40, ArrowL 30 and SThick 2 give (98,20), (70,2), (70,15), (1,15),
        ' (1,25), (70,25) and (70,38).
        With the_points
            .Add(New System.Windows.Point(AG.ActualWidth - SThick, AG.ActualHeight / 2))
            .Add(New System.Windows.Point(AG.ActualWidth - ArrowL, SThick))
            .Add(New System.Windows.Point(AG.ActualWidth - ArrowL, OffS))
            .Add(New System.Windows.Point(SThick / 2, OffS))
            .Add(New System.Windows.Point(SThick / 2, OffS + TailW))
            .Add(New System.Windows.Point(AG.ActualWidth - ArrowL, OffS + TailW))
            .Add(New System.Windows.Point(AG.ActualWidth - ArrowL, AG.ActualHeight - SThick))
        End With


        Dim pg As New System.Windows.Shapes.Polygon
        If FillB Is Nothing Then
            pg.Fill = Nothing
        Else
            pg.Fill = FillB
        End If
        pg.Name = Arrow.Name
        pg.Stroke = SBrush
        pg.StrokeThickness = SThick
        pg.StrokeEndLineCap = Windows.Media.PenLineCap.Square
        pg.StrokeStartLineCap = Windows.Media.PenLineCap.Square
        pg.Points = the_points
        AG.Children.Add(pg)

    End Sub

    Private Sub Arrow_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        DoArrow()
    End Sub
End Class
