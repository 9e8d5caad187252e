' Draws a regular polygon or a star sized to the control's width, as the child at index 1 of
' PolygonCanvas. DoPolyStar replaces that child whenever Inner, Side, StrokeThickness or the
' control size changes, while Fill and Stroke only restyle the existing child. An Inner of zero
' gives a plain polygon, and any other value sets the diameter on which the star's inner corners
' lie.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Public Class StarPolygon
    Inherits UserControl
    Private Sides As Long = 3
    Private InnerV As Double = 0
    Private FillB As Brush = Nothing
    Private SBrush As Brush = Nothing
    Private SThick As Double = 0

    Public Sub New()

        InitializeComponent()
        ' At construction the control has not been laid out, so ActualWidth and the radius are
        ' zero, and the SizeChanged handler redraws once a size exists.
        DoPolyStar()
    End Sub

    Property Fill As Brush
        Get
            Return FillB
        End Get
        Set(ByVal value As Brush)
            FillB = value
            If PolygonCanvas.Children.Count > 1 Then
                CType(PolygonCanvas.Children(1), Shapes.Polygon).Fill = FillB
            End If
        End Set
    End Property

    Property Inner As Double
        Get
            Return InnerV
        End Get
        Set(ByVal value As Double)
            InnerV = value
            DoPolyStar()
        End Set
    End Property

    Property Side As Long
        Get
            Return Sides
        End Get
        Set(ByVal value As Long)
            Sides = value
            DoPolyStar()
        End Set
    End Property

    Property Stroke As Brush
        Get
            Return SBrush
        End Get
        Set(ByVal value As Brush)
            SBrush = value
            If PolygonCanvas.Children.Count > 1 Then
                CType(PolygonCanvas.Children(1), Shapes.Polygon).Stroke = SBrush
            End If
        End Set
    End Property

    Property StrokeThickness As Double
        Get
            Return SThick
        End Get
        Set(ByVal value As Double)
            SThick = value
            DoPolyStar()
        End Set
    End Property

    Private Sub DoPolyStar()
        Dim P As New PointCollection
        Dim a, x, y As Double
        Dim R As Double = PolyStar.ActualWidth / 2
        ' Both coordinates use X0, so the centre is (R, R), with R taken from half the width
        ' before any stroke inset.
        Dim X0 As Double = R
        Dim Y0 As Double = 0
        Dim InR As Double

        InR = InnerV / 2
        If PolygonCanvas.Children.Count > 1 Then
            PolygonCanvas.Children.RemoveAt(1)
        End If

        If InnerV = 0 Then
            If SThick > 0 Then
                R -= SThick
            End If

            ' For Sides = 3 the angles are 0, 120, 240 and 360, and the 360 point repeats the
            ' first one and is removed below. If rounding keeps the step from reaching 360, no
            ' extra point exists and nothing is removed.
            For a = 0 To 360 Step 360 / Sides
                x = X0 + R * Math.Cos(2 * Math.PI * a / 360)
                y = X0 + R * Math.Sin(2 * Math.PI * a / 360)
                P.Add(New Point(x, y))
            Next
            If Sides < P.Count Then
                P.RemoveAt(P.Count - 1)
            End If
        Else
            If SThick > 0 Then
                R -= SThick * 2
            End If

            ' Y0 is reused as the half-step angle that puts each inner point midway between two
            ' tips, for example 36 degrees when Sides = 5.
            Y0 = 360 / Sides / 2

            For a = 0 To 360 Step 360 / Sides
                x = X0 + R * Math.Cos(2 * Math.PI * a / 360)
                y = X0 + R * Math.Sin(2 * Math.PI * a / 360)
                P.Add(New Point(x, y))
                x = X0 + InR * Math.Cos(2 * Math.PI * (a + Y0) / 360)
                y = X0 + InR * Math.Sin(2 * Math.PI * (a + Y0) / 360)
                ' At a = 360 the inner angle passes 360 and is skipped, so five sides yield 11
                ' points and the trailing repeat of the first tip is trimmed to leave 10.
                If a + Y0 < 360 Then
                    P.Add(New Point(x, y))
                End If
            Next
            If Sides * 2 < P.Count Then
                P.RemoveAt(P.Count - 1)
            End If
        End If
        Dim PS As New Shapes.Polygon
        If FillB Is Nothing Then
            PS.Fill = Nothing
        Else
            PS.Fill = FillB
        End If

        PS.Name = PolyStar.Name
        PS.Stroke = SBrush
        PS.StrokeThickness = SThick
        PS.StrokeEndLineCap = PenLineCap.Square
        PS.StrokeStartLineCap = PenLineCap.Square
        PS.Points = P

        PolygonCanvas.Children.Add(PS)

    End Sub

    Private Sub PolyStar_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        DoPolyStar()
    End Sub
End Class
