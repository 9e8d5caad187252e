' Wraps three XAML elements as properties: the texts of two named text elements become Title and
' Desc, and one element's right margin becomes a horizontal arrow offset.
Imports System.Windows

Public Class Alert

    Public Property ArrowRight As Double
        Get
            Return Me.oArrow.Margin.Right
        End Get
        Set(value As Double)
            ' Replaces the whole margin, so left, top and bottom drop to zero.
            Me.oArrow.Margin = New Thickness(0, 0, value, 0)
        End Set
    End Property

    Public Property Desc As String
        Get
            Return Me.oDesc.Text
        End Get
        Set(value As String)
            Me.oDesc.Text = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return Me.oTitle.Text
        End Get
        Set(value As String)
            Me.oTitle.Text = value
        End Set
    End Property
End Class
