' Stand-in for the Awesomium library (browser engine); written from its callers in src/ (DoWeb in MainWindow.ObjectBuilders.vb).
' No page is rendered: the control shows the address it holds.
Imports System.Windows.Controls

Namespace Windows.Controls
    Public Class WebControl
        Inherits ContentControl

        Private ReadOnly Address As New TextBlock
        Private _source As Uri

        Public Sub New()
            Content = Address
        End Sub

        Public Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                _source = value
                Address.Text = value.ToString()
            End Set
        End Property

        Public Sub LoadURL(url As String)
            Source = New Uri(url)
        End Sub

        ' Nothing to release.
        Public Sub Close()
        End Sub
    End Class
End Namespace
