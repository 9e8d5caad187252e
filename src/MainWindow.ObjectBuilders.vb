' Builds the WPF elements that the window places on a Canvas: a styled read-only rich text box, a
' slide show, a text block, a muted video and a web view. Each builder copies its name into both
' Name and Uid and sets the Canvas Left and Top attached properties. Each anchors the element
' top-left and returns it unparented. Builders with file or address arguments pass them to
' SwitcherAdd, DoUri and DoUriVideo, or straight to a Uri.
Imports Microsoft.Web.WebView2.Wpf
Imports Microsoft.Win32
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media


Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "MainW"
    ''' <summary>
    ''' Width and Height arrive as Long and widen to Double on assignment, so fractional sizes
    ''' cannot be passed to this builder.
    ''' </summary>
    Private Function DoRichTextBox(Name As String, Left As Double, Top As Double, Width As Long, Height As Long, Opacity As Double, BackColour As Brush, ForeColour As Brush, Text As String) As RichTextBox
        Dim StyleName As New RichTextBox With {
            .Name = Name,
            .Uid = Name
        }
        StyleName.SetValue(Canvas.LeftProperty, Left)
        StyleName.SetValue(Canvas.TopProperty, Top)
        StyleName.Width = Width
        StyleName.Height = Height
        StyleName.HorizontalAlignment = HorizontalAlignment.Left
        StyleName.VerticalAlignment = VerticalAlignment.Top
        StyleName.FontFamily = New FontFamilyConverter().ConvertFromString("Arial")
        StyleName.FontSize = 20
        StyleName.Opacity = Opacity
        StyleName.AppendText(Text)
        StyleName.Background = BackColour
        ' Selecting everything after AppendText lets the foreground brush reach the text just
        ' added; applying it before the text exists would leave that text in the default colour.
        StyleName.SelectAll()
        StyleName.Selection.ApplyPropertyValue(TextBlock.ForegroundProperty, ForeColour)
        StyleName.AcceptsTab = True
        StyleName.AllowDrop = False
        StyleName.BorderBrush = Brushes.Transparent
        StyleName.BorderThickness = New Thickness(0)
        StyleName.IsDocumentEnabled = False
        ' Read-only, a transparent selection brush and the arrow cursor together make the box
        ' behave like static text that still scrolls.
        StyleName.IsReadOnly = True
        StyleName.SelectionBrush = Brushes.Transparent
        StyleName.Cursor = Cursors.Arrow
        Return StyleName
    End Function

    Private Function DoSwitcher(Name As String, Left As Double, Top As Double, Width As Double, Height As Double, Opacity As Double, Files As String) As SlideShow
        Dim StyleName As New SlideShow With {
            .Name = Name,
            .Uid = Name
        }
        StyleName.SetValue(Canvas.LeftProperty, Left)
        StyleName.SetValue(Canvas.TopProperty, Top)
        StyleName.Width = Width
        StyleName.Height = Height
        StyleName.HorizontalAlignment = HorizontalAlignment.Left
        StyleName.VerticalAlignment = VerticalAlignment.Top
        StyleName.Opacity = Opacity
        ' SwitcherAdd runs with the requested size before Source is set, so anything it needs from
        ' the size is in place when the file list is assigned.
        SwitcherAdd(StyleName, Files, Width, Height)
        StyleName.Source = Files
        Return StyleName
    End Function

    Private Function DoTextBlock(Name As String, Left As Double, Top As Double, Width As Long, Height As Long, Opacity As Double, ForeColour As Brush, FontName As String, FontSize As Long, Text As String) As TextBlock
        Dim StyleName As New TextBlock With {
            .Name = Name,
            .Uid = Name
        }
        StyleName.SetValue(Canvas.LeftProperty, Left)
        StyleName.SetValue(Canvas.TopProperty, Top)
        StyleName.Width = Width
        StyleName.Height = Height
        StyleName.HorizontalAlignment = HorizontalAlignment.Left
        StyleName.VerticalAlignment = VerticalAlignment.Top
        ' The font name is passed through unchecked, so an unknown name simply yields whatever
        ' fallback the system renders.
        StyleName.FontFamily = New FontFamily(FontName)
        StyleName.FontSize = FontSize
        StyleName.Opacity = Opacity
        StyleName.Text = Text
        StyleName.Foreground = ForeColour
        Return StyleName
    End Function

    Private Function DoVideo(Name As String, Left As Double, Top As Double, Width As Double, Height As Double, Opacity As Double, Video As String) As MediaElement
        Dim StyleName As New MediaElement With {
            .Name = Name,
            .Uid = Name
        }
        StyleName.SetValue(Canvas.LeftProperty, Left)
        StyleName.SetValue(Canvas.TopProperty, Top)
        StyleName.Width = Width
        StyleName.Height = Height
        StyleName.HorizontalAlignment = HorizontalAlignment.Left
        StyleName.VerticalAlignment = VerticalAlignment.Top
        StyleName.Opacity = Opacity
        ' Play starts the video as soon as the element loads; Manual on unload leaves stopping and
        ' closing the media to other code.
        StyleName.LoadedBehavior = MediaState.Play
        StyleName.UnloadedBehavior = MediaState.Manual
        ' Fill stretches the frame to the given box, so the aspect ratio is not kept.
        StyleName.Stretch = Stretch.Fill
        StyleName.Volume = 0
        Dim VideoUri As Uri = DoUri(Video, Name, "video", Nothing)
        ' When DoUri yields Nothing, Source is left unset and the element is still returned,
        ' showing nothing.
        If VideoUri IsNot Nothing Then
            StyleName.Source = DoUriVideo(VideoUri.LocalPath)
        End If
        ' End of playback is handed to RepeatVideo, the only event wired here.
        AddHandler StyleName.MediaEnded, AddressOf RepeatVideo
        Return StyleName
    End Function

    Private Function DoWeb(Name As String, Left As Double, Top As Double, Width As Double, Height As Double, Opacity As Double, URLtxt As String) As Awesomium.Windows.Controls.WebControl
        Dim StyleName As New Awesomium.Windows.Controls.WebControl With {
            .Name = Name,
            .Uid = Name
        }
        StyleName.SetValue(Canvas.LeftProperty, Left)
        StyleName.SetValue(Canvas.TopProperty, Top)
        StyleName.Width = Width
        StyleName.Height = Height
        StyleName.HorizontalAlignment = HorizontalAlignment.Left
        StyleName.VerticalAlignment = VerticalAlignment.Top
        ' New Uri throws for a Nothing, empty or relative address, so URLtxt must be a complete
        ' absolute URL.
        StyleName.Source = New Uri(URLtxt)
        ' Not focusable, so keyboard focus stays with the surrounding window rather than the page.
        StyleName.Focusable = False
        Return StyleName
    End Function
#End Region


End Class
