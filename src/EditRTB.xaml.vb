' A rich-text editing window that takes its starting document, colours and font list from
' Application.Current.Properties and writes the edited RTF and the chosen font names back there
' when it closes. Loaded fills the formatting dropdowns, loads the RTF and then syncs the
' dropdowns to the caret. Each dropdown handler applies its value to the selection, or to the
' whole document when nothing is selected. RTB_SelectionChanged pushes the selection's formatting
' back into the dropdowns. While it does, the shared CancelSub flag stops those same handlers from
' reapplying what they are only displaying.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

Public Class EditRTB

    ''' <summary>
    ''' True only while RTB_SelectionChanged is copying formatting into the dropdowns. Every
    ''' formatting handler does nothing while it is set.
    ''' </summary>
    Dim CancelSub As Boolean = False

    ''' <summary>
    ''' The getter reports the editor's rendered width, which need not equal the last value set.
    ''' Above 528 the window is widened to Value + 22, so 600 gives a width of 622. Otherwise the
    ''' right margin takes up the gap, so 400 gives margin (0, 48, 128, 0).
    ''' </summary>
    Public Property TextWidth() As Double
        Get
            Return RTB.ActualWidth
        End Get
        Set(ByVal Value As Double)
            If Value > 528 Then
                Me.Width = Value + 22
            Else
                RTB.Margin = New Thickness(0, 48, 528 - Value, 0)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Focus returns to the editor each time the window is activated, so typing goes straight into
    ''' the text.
    ''' </summary>
    Private Sub EditRTB_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        RTB.Focus()
    End Sub


    Private Sub EditRTB_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' The whole document is saved as RTF into a new stream and published under "RTBtxt", the
        ' same key Loaded reads. FontsNew goes under "RTBfonts" alongside it.
        Dim content As New TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
        Dim ms As New MemoryStream()
        content.Save(ms, DataFormats.Rtf)
        Application.Current.Properties("RTBtxt") = ms
        Application.Current.Properties("RTBfonts") = FontsNew
    End Sub

    Private Sub EditRTB_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RTB.SpellCheck.IsEnabled = True

        ' One TextBlock is built per public property of Brushes. Its background is the named
        ' colour, so ForeColourV works as a swatch list. ForeColourV_SelectionChanged and
        ' FindColour both rely on that Background brush.
        Dim brushConverter = New BrushConverter()
        Dim brushPropertyInfos As PropertyInfo() = GetType(Brushes).GetProperties()

        ' add color list to ForeColourV dropdown
        For Each brushPropertyInfo As PropertyInfo In brushPropertyInfos
            Dim itemText = New TextBlock()
            itemText.Height = 16
            itemText.Width = 120
            itemText.Padding = New Thickness(2)
            itemText.Text = brushPropertyInfo.Name
            ' These five dark swatches get white text so their names stay legible.
            If brushPropertyInfo.Name = "Black" Or
                brushPropertyInfo.Name = "DarkBlue" Or
                brushPropertyInfo.Name = "Indigo" Or
                brushPropertyInfo.Name = "MidnightBlue" Or
                brushPropertyInfo.Name = "Navy" Then
                itemText.Foreground = Brushes.White
            End If
            itemText.Background = brushConverter.ConvertFromString(brushPropertyInfo.Name)
            ForeColourV.Items.Add(itemText)
        Next

        ' add justification options 
        TextJustV.Items.Add("Left")
        TextJustV.Items.Add("Center")
        TextJustV.Items.Add("Right")
        TextJustV.Items.Add("Justify")

        ' add fonts to dropdown
        For Each thisFont As String In CType(Application.Current.Properties("Fonts"), List(Of String))
            ' A font name that FontFamilyConverter rejects is skipped, so the dropdown can hold
            ' fewer entries than the "Fonts" list.
            Try
                Dim itemText = New TextBlock()
                itemText.Text = thisFont
                itemText.FontFamily = New FontFamilyConverter().ConvertFromString(thisFont)
                itemText.FontSize = 14
                itemText.ToolTip = thisFont

                FontFamilyV.Items.Add(itemText)
            Catch ex As Exception
                ' Ignore the font
            End Try
        Next

        ' add font-style to dropdown 
        FontStyleV.Items.Add("Normal")
        FontStyleV.Items.Add("Italic")
        FontStyleV.Items.Add("Oblique")

        ' add font-weight to dropdown
        FontWeightV.Items.Add("Normal")
        FontWeightV.Items.Add("Bold")

        ' background, foreground and text
        RTB.Background = Application.Current.Properties("RTBbg")
        RTB.Foreground = Application.Current.Properties("RTBfg")

        Dim content As TextRange = New TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
        ' The RTF stream is loaded into the document only after the dropdowns are filled. That way
        ' the RTB_SelectionChanged call below can select matching entries.
        content.Load(CType(Application.Current.Properties("RTBtxt"), MemoryStream), DataFormats.Rtf)

        RTB_SelectionChanged(sender, e)

        ' FontsNew now refers to the list object stored under "RTBfonts", so names added later go
        ' into that same object.
        FontsNew = Application.Current.Properties("RTBfonts")
    End Sub

    Private Sub FontStyleV_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles FontStyleV.SelectionChanged
        If CancelSub = False Then
            If FontStyleV.SelectedIndex > -1 Then
                ' An empty selection (a bare caret) means the style is applied to the entire
                ' document rather than to nothing.
                If RTB.Selection.IsEmpty = True Then
                    Dim content As New TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
                    content.ApplyPropertyValue(TextElement.FontStyleProperty, New FontStyleConverter().ConvertFromString(FontStyleV.SelectedItem))
                Else
                    RTB.Selection.ApplyPropertyValue(TextElement.FontStyleProperty, New FontStyleConverter().ConvertFromString(FontStyleV.SelectedItem))
                End If
            End If

            RTB.Focus()
        End If
    End Sub


    Private Sub FontWeightV_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles FontWeightV.SelectionChanged
        If CancelSub = False Then
            If FontWeightV.SelectedIndex > -1 Then
                If RTB.Selection.IsEmpty = True Then
                    Dim content As New TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
                    content.ApplyPropertyValue(TextElement.FontWeightProperty, New FontWeightConverter().ConvertFromString(FontWeightV.SelectedItem))
                Else
                    RTB.Selection.ApplyPropertyValue(TextElement.FontWeightProperty, New FontWeightConverter().ConvertFromString(FontWeightV.SelectedItem))
                End If
            End If

            RTB.Focus()
        End If
    End Sub

    Dim FontsNew As New List(Of String)
    ''' <summary>
    ''' Besides applying the family, every pick is appended to FontsNew. Repeated picks of one font
    ''' add repeated names.
    ''' </summary>
    Private Sub FontFamilyV_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles FontFamilyV.SelectionChanged
        If CancelSub = False Then
            If FontFamilyV.SelectedIndex > -1 Then
                If RTB.Selection.IsEmpty = True Then
                    Dim content As New TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
                    content.ApplyPropertyValue(TextElement.FontFamilyProperty, New FontFamilyConverter().ConvertFromString(FontFamilyV.SelectedItem.FontFamily.ToString))
                Else
                    RTB.Selection.ApplyPropertyValue(TextElement.FontFamilyProperty, New FontFamilyConverter().ConvertFromString(FontFamilyV.SelectedItem.FontFamily.ToString))
                End If

                FontsNew.Add(FontFamilyV.SelectedItem.FontFamily.ToString)
            End If

            RTB.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the list handlers there is no index check: the spinner's current Value is always
    ''' applied. The empty-selection rule of the other handlers still holds.
    ''' </summary>
    Private Sub FontSizeVAction()
        If CancelSub = False Then
            If RTB.Selection.IsEmpty = True Then
                Dim content As New TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
                content.ApplyPropertyValue(TextElement.FontSizeProperty, FontSizeV.Value)
            Else
                RTB.Selection.ApplyPropertyValue(TextElement.FontSizeProperty, FontSizeV.Value)
            End If

            RTB.Focus()
        End If
    End Sub

    Private Sub FontSizeV_UpdateValue() Handles FontSizeV.UpdateValue
        FontSizeVAction()
    End Sub

    Private Sub ForeColourV_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles ForeColourV.SelectionChanged
        If CancelSub = False Then
            If ForeColourV.SelectedIndex > -1 Then
                Dim item As TextBlock = ForeColourV.SelectedItem
                If RTB.Selection.IsEmpty = True Then
                    Dim content As New TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
                    content.ApplyPropertyValue(TextElement.ForegroundProperty, item.Background)
                Else
                    RTB.Selection.ApplyPropertyValue(TextElement.ForegroundProperty, item.Background)
                End If
            End If

            RTB.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Returns True as soon as any typeface of the family throws while getting its glyph typeface.
    ''' It returns False when none throws, including a family with no typefaces.
    ''' </summary>
    Private Function IsSymbolFont(FF As FontFamily) As Boolean
        For Each typeface As Typeface In FF.GetTypefaces()
            Try
                Dim thisTypeface As Typeface = typeface
                Dim glyphTypeFace As New GlyphTypeface()

                thisTypeface.TryGetGlyphTypeface(glyphTypeFace)
            Catch ex As Exception
                Return True
            End Try
        Next

        Return False
    End Function


    Private Sub TextJustV_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles TextJustV.SelectionChanged
        If CancelSub = False Then
            If TextJustV.SelectedIndex > -1 Then
                If RTB.Selection.IsEmpty = True Then
                    Dim content As New TextRange(RTB.Document.ContentStart, RTB.Document.ContentEnd)
                    ' The stored item text picks the TextAlignment value. A string outside the
                    ' four cases applies nothing.
                    Select Case TextJustV.SelectedItem.ToString
                        Case "Left"
                            content.ApplyPropertyValue(Documents.FlowDocument.TextAlignmentProperty, TextAlignment.Left)
                        Case "Center"
                            content.ApplyPropertyValue(Documents.FlowDocument.TextAlignmentProperty, TextAlignment.Center)
                        Case "Right"
                            content.ApplyPropertyValue(Documents.FlowDocument.TextAlignmentProperty, TextAlignment.Right)
                        Case "Justify"
                            content.ApplyPropertyValue(Documents.FlowDocument.TextAlignmentProperty, TextAlignment.Justify)
                    End Select
                Else
                    Select Case TextJustV.SelectedItem.ToString
                        Case "Left"
                            RTB.Selection.ApplyPropertyValue(Documents.FlowDocument.TextAlignmentProperty, TextAlignment.Left)
                        Case "Center"
                            RTB.Selection.ApplyPropertyValue(Documents.FlowDocument.TextAlignmentProperty, TextAlignment.Center)
                        Case "Right"
                            RTB.Selection.ApplyPropertyValue(Documents.FlowDocument.TextAlignmentProperty, TextAlignment.Right)
                        Case "Justify"
                            RTB.Selection.ApplyPropertyValue(Documents.FlowDocument.TextAlignmentProperty, TextAlignment.Justify)
                    End Select
                End If
            End If

            RTB.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Runs on every caret move and once from Loaded. Setting Text, Value and SelectedIndex below
    ''' raises the dropdowns' own change events, and CancelSub turns those into no-ops.
    ''' </summary>
    Private Sub RTB_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles RTB.SelectionChanged
        Dim selectRange As TextRange = New TextRange(RTB.Selection.Start, RTB.Selection.End)
        CancelSub = True
        FontFamilyV.Text = selectRange.GetPropertyValue(Documents.FlowDocument.FontFamilyProperty).ToString
        ' The size passes through Val and a Long. A range with mixed sizes yields a non-numeric
        ' string, so Val gives 0. A fractional size such as 10.5 is rounded to a whole number.
        Dim fSize As Long = Val(selectRange.GetPropertyValue(Documents.FlowDocument.FontSizeProperty).ToString)
        FontSizeV.Value = fSize
        FontStyleV.Text = selectRange.GetPropertyValue(Documents.FlowDocument.FontStyleProperty).ToString
        FontWeightV.Text = selectRange.GetPropertyValue(Documents.FlowDocument.FontWeightProperty).ToString
        TextJustV.Text = selectRange.GetPropertyValue(Documents.FlowDocument.TextAlignmentProperty).ToString
        ' The selection's foreground brush is matched by its colour string against the swatches. A
        ' mixed or unmatched colour gives -1, which clears the ForeColourV selection.
        ForeColourV.SelectedIndex = FindColour(selectRange.GetPropertyValue(TextElement.ForegroundProperty).ToString)
        CancelSub = False
    End Sub

    ''' <summary>
    ''' Linear search comparing each swatch's Background.ToString (for example "#FF000000") with
    ''' ColTxt. Several named brushes share one colour, so the first swatch in list order wins.
    ''' Returns -1 for an empty string or no match.
    ''' </summary>
    Private Function FindColour(ColTxt As String) As Long
        Dim ColIndex As Long = -1
        Dim colCount As Long = 0

        If ColTxt = "" Then Return ColIndex

        For colCount = 0 To ForeColourV.Items.Count - 1
            If CType(ForeColourV.Items(colCount), TextBlock).Background.ToString = ColTxt Then
                ColIndex = colCount
                Exit For
            End If
        Next

        Return ColIndex
    End Function

    ''' <summary>
    ''' The CanUndo check makes the button a no-op when there is no undo history.
    ''' </summary>
    Private Sub Undo_Click(sender As Object, e As RoutedEventArgs) Handles Undo.Click
        If RTB.CanUndo = True Then
            RTB.Undo()
        End If
    End Sub

    Private Sub Redo_Click(sender As Object, e As RoutedEventArgs) Handles Redo.Click
        If RTB.CanRedo = True Then
            RTB.Redo()
        End If
    End Sub

    Private Sub ChangeBackground_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ChangeBackground.MouseLeftButtonDown
        ' Comparison is by colour string, so any solid brush whose colour equals a named one
        ' counts as that colour. Each click steps Black → Red → Green → Blue → White → Gray →
        ' Black. Any other background, for example one loaded from "RTBbg", restarts the cycle at
        ' Black.
        Select Case RTB.Background.ToString

            Case Brushes.Black.ToString
                RTB.Background = Brushes.Red

            Case Brushes.Red.ToString
                RTB.Background = Brushes.Green

            Case Brushes.Green.ToString
                RTB.Background = Brushes.Blue

            Case Brushes.Blue.ToString
                RTB.Background = Brushes.White

            Case Brushes.White.ToString
                RTB.Background = Brushes.Gray

            Case Brushes.Gray.ToString
                RTB.Background = Brushes.Black

            Case Else
                RTB.Background = Brushes.Black

        End Select
    End Sub
End Class
