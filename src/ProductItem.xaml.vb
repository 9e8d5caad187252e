' Shows one product entry as a user control that switches between an edit form and a display
' layout driven by ItemLayout. Setting AllowEdit to True gives every direct TextBox child of Main
' a fixed, bordered editing style and shows the group list, sold-out box and drag handle. Setting
' it back to False saves the edited prices and calls LayoutUpdate, which collapses everything and
' then shows only the boxes named in the layout string. Each price's real value lives in its
' TextBox's Tag, while its Text may show the sold-out label in display mode. Focus, selection,
' click and Tab handlers turn activity in the children into the Selected, UnSelected, Changed and
' NextItem events for the host.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Lógica de interacción para ProductItem.xaml
''' </summary>
Partial Public Class ProductItem
    Inherits UserControl


    ''' <summary>
    ''' Raised by every SelectionChanged handler and by the sold-out click. TextBox.SelectionChanged
    ''' also fires when the caret moves, so Changed can arrive without any text being edited.
    ''' </summary>
    Event Changed()
    ''' <summary>
    ''' Raised with Me only when tbDetail loses keyboard focus after a Tab key press.
    ''' </summary>
    Event NextItem(ProdItemNextItem As Object)
    ''' <summary>
    ''' Raised with Me whenever any child gains focus.
    ''' </summary>
    Event Selected(PI As ProductItem)
    ''' <summary>
    ''' Raised whenever any child loses focus, so moving focus between two parts of the same item
    ''' raises UnSelected and then Selected.
    ''' </summary>
    Event UnSelected()

    ''' <summary>
    ''' False at start, so a new item is in display mode.
    ''' </summary>
    Private bAllowEdit As Boolean = False
    ''' <summary>
    ''' The font fields hold the display style. While editing they are only stored, and LayoutUpdate
    ''' applies them to the visible boxes afterwards.
    ''' </summary>
    Private ffFont As FontFamily = Nothing
    Private fsSize As Double = 16
    Private ftStyle As FontStyle = FontStyles.Normal
    ''' <summary>
    ''' Holds Key.Tab from the moment Tab is pressed in tbDetail until tbDetail next loses keyboard
    ''' focus.
    ''' </summary>
    Private LastKey As Key = Key.None
    Private fwWeight As FontWeight = FontWeights.Normal
    ''' <summary>
    ''' Starts at -1 and is only stored and returned by PDID.
    ''' </summary>
    Private lPDID As Long = -1
    ''' <summary>
    ''' Applied only by the Foreground setter, never by LayoutUpdate.
    ''' </summary>
    Private brForeground As Brush = Brushes.White
    ''' <summary>
    ''' Empty, so the LayoutUpdate call in the constructor leaves every part collapsed until
    ''' ItemLayout is set.
    ''' </summary>
    Private sItemLayout As String = ""

    ''' <summary>
    ''' InitializeComponent has to run before LayoutUpdate, because LayoutUpdate works on the named
    ''' child controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ffFont = New FontFamilyConverter().ConvertFromString("Segoe UI")
        LayoutUpdate()
    End Sub

    ''' <summary>
    ''' Items added here should be ListClass objects, since SetPGID casts every item in clGroup to
    ''' ListClass.
    ''' </summary>
    Public Sub Add(LC As ListClass)
        clGroup.Items.Add(LC)
    End Sub
    ''' <summary>
    ''' Focuses Main first, then makes the named element the focused element of Main's focus scope.
    ''' FindName returns Nothing for an unknown name.
    ''' </summary>
    Public Sub SetFocus(ControlName As String)
        Main.Focus()

        Dim O As Object = Main.FindName(ControlName)

        FocusManager.SetFocusedElement(Main, O)
    End Sub
    ''' <summary>
    ''' Selects the first item whose ID equals PGID. If nothing matches, the current selection
    ''' stays. An item that is not a ListClass makes the For Each cast throw.
    ''' </summary>
    Public Sub SetPGID(PGID As Long)
        If clGroup.Items.Count > 0 Then
            For Each I As ListClass In clGroup.Items
                If I.ID = PGID Then
                    clGroup.SelectedItem = I
                    Exit For
                End If
            Next
        End If
    End Sub

#Region "Properties"
    Public Property AllowEdit As Boolean
        Get
            Return bAllowEdit
        End Get
        Set(value As Boolean)
            ' The price copying below depends on the previous mode. Without this check, setting
            ' True twice would overwrite typed prices with the stale Tag values.
            Dim WasEdit As Boolean = bAllowEdit
            bAllowEdit = value

            If bAllowEdit = True Then
                ' Display mode may show the sold-out label, so the boxes get the real prices back
                ' from Tag.
                If Not WasEdit Then
                    tbPrice1.Text = tbPrice1.Tag
                    tbPrice2.Text = tbPrice2.Tag
                    tbPrice3.Text = tbPrice3.Tag
                End If
                Dim TB As TextBox
                ' Only direct children of Main are visited, and only those whose runtime type name
                ' is exactly TextBox. A subclass of TextBox would not match.
                For Each O As UIElement In Main.Children
                    Select Case O.GetType.ToString
                        Case "System.Windows.Controls.TextBox"
                            TB = CType(O, TextBox)
                            TB.Background = Brushes.White

                            TB.BorderThickness = New Thickness(1)
                            TB.FontFamily = New FontFamilyConverter().ConvertFromString("Segoe UI")
                            TB.FontSize = 12
                            TB.Height = 25
                            TB.FontStyle = FontStyles.Normal
                            TB.FontWeight = FontWeights.Normal
                            TB.IsReadOnly = False
                            TB.Padding = New Thickness(2)

                            Select Case TB.Name
                                Case "tbTitle"
                                    TB.HorizontalAlignment = HorizontalAlignment.Stretch
                                    TB.Margin = New Thickness(0, 0, 434, 0)
                                Case "tbPrice1"
                                    ' Each price box is 60 wide, with right margins of 170, 108
                                    ' and 46. That leaves a 2-unit gap between neighbouring boxes
                                    ' (170 - 108 - 60 = 2).
                                    TB.Width = 60
                                    TB.HorizontalAlignment = HorizontalAlignment.Right
                                    TB.HorizontalContentAlignment = HorizontalAlignment.Right
                                    TB.Margin = New Thickness(0, 0, 170, 0)
                                Case "tbPrice2"
                                    TB.Width = 60
                                    TB.HorizontalAlignment = HorizontalAlignment.Right
                                    TB.HorizontalContentAlignment = HorizontalAlignment.Right
                                    TB.Margin = New Thickness(0, 0, 108, 0)
                                Case "tbPrice3"
                                    TB.Width = 60
                                    TB.HorizontalAlignment = HorizontalAlignment.Right
                                    TB.HorizontalContentAlignment = HorizontalAlignment.Right
                                    TB.Margin = New Thickness(0, 0, 46, 0)
                                Case "tbDetail"
                                    TB.HorizontalAlignment = HorizontalAlignment.Stretch
                                    TB.Margin = New Thickness(0, 0, 26, 0)
                                    TB.Height = 46
                                    TB.VerticalScrollBarVisibility = ScrollBarVisibility.Auto
                            End Select
                            ' Every matched box is shown here, including ones the layout string
                            ' hides, so edit mode always shows every field.
                            TB.Visibility = Visibility.Visible
                    End Select
                Next

                ' These three controls are only ever made visible here. LayoutUpdate always
                ' collapses them.
                clGroup.Visibility = Visibility.Visible

                cbSoldOut.Visibility = Visibility.Visible
                gDrag.Visibility = Visibility.Visible
            Else
                ' The edited prices are kept in Tag, where display mode reads them.
                If WasEdit Then
                    tbPrice1.Tag = tbPrice1.Text
                    tbPrice2.Tag = tbPrice2.Text
                    tbPrice3.Tag = tbPrice3.Text
                    ' bAllowEdit is already False, so the SoldOut setter takes its display branch.
                    ' Because the box is checked, WasSoldOut is True there, so the prices just
                    ' saved to Tag are kept and only Text becomes the label.
                    If cbSoldOut.IsChecked = True Then SoldOut = True
                End If
                ' Restyles the boxes from the stored font fields and the layout string, but does
                ' not touch any Text.
                LayoutUpdate()
            End If
        End Set
    End Property
    Public Property Detail As String
        Get
            Return tbDetail.Text
        End Get
        Set(value As String)
            tbDetail.Text = value
        End Set
    End Property
    Public Property FontFamily As FontFamily
        Get
            Return ffFont
        End Get
        Set(value As FontFamily)
            ffFont = value

            ' While editing, the value is only stored in the field, and LayoutUpdate applies it
            ' when AllowEdit goes back to False. FontSize, FontStyle and FontWeight behave the
            ' same way.
            If bAllowEdit = False Then
                tbTitle.FontFamily = value
                tbPrice1.FontFamily = value
                tbPrice2.FontFamily = value
                tbPrice3.FontFamily = value
                tbDetail.FontFamily = value
            End If
        End Set
    End Property

    Public Property FontSize As Double
        Get
            Return fsSize
        End Get
        Set(value As Double)
            fsSize = value

            If bAllowEdit = False Then
                tbTitle.FontSize = value
                tbPrice1.FontSize = value
                tbPrice2.FontSize = value
                tbPrice3.FontSize = value
                tbDetail.FontSize = value
            End If
        End Set
    End Property

    Public Property FontStyle As FontStyle
        Get
            Return ftStyle
        End Get
        Set(value As FontStyle)
            ftStyle = value

            If bAllowEdit = False Then
                tbTitle.FontStyle = value
                tbPrice1.FontStyle = value
                tbPrice2.FontStyle = value
                tbPrice3.FontStyle = value
                tbDetail.FontStyle = value
            End If
        End Set
    End Property
    Public Property FontWeight As FontWeight
        Get
            Return fwWeight
        End Get
        Set(value As FontWeight)
            fwWeight = value

            If bAllowEdit = False Then
                tbTitle.FontWeight = value
                tbPrice1.FontWeight = value
                tbPrice2.FontWeight = value
                tbPrice3.FontWeight = value
                tbDetail.FontWeight = value
            End If
        End Set
    End Property
    Public Property Foreground As Brush
        Get
            Return brForeground
        End Get
        Set(value As Brush)
            brForeground = value

            ' Unlike the font values, a foreground set while editing is not applied later by
            ' AllowEdit or LayoutUpdate.
            If bAllowEdit = False Then
                tbTitle.Foreground = value
                tbPrice1.Foreground = value
                tbPrice2.Foreground = value
                tbPrice3.Foreground = value
                tbDetail.Foreground = value
            End If
        End Set
    End Property

    Public Property ItemLayout As String
        Get
            Return sItemLayout
        End Get
        Set(value As String)
            sItemLayout = value

            ' Runs whatever the mode. In edit mode this collapses the parts and applies the
            ' display styling while bAllowEdit stays True.
            LayoutUpdate()
        End Set
    End Property
    Public Property Price1 As String
        Get
            ' In edit mode Text holds the live typed value. In display mode Tag is read instead,
            ' because Text may hold the sold-out label.
            If AllowEdit = True Then
                Return tbPrice1.Text
            Else
                Return tbPrice1.Tag
            End If
        End Get
        Set(value As String)
            ' Tag is always updated, so the value survives the label. For example, while sold out
            ' in display mode, setting "3.50" leaves Text as "Sold out" with Tag "3.50", and
            ' clearing SoldOut then shows 3.50.
            tbPrice1.Tag = value

            If AllowEdit = True Then
                tbPrice1.Text = value
            Else
                If cbSoldOut.IsChecked <> True Then
                    tbPrice1.Text = value
                End If
            End If
        End Set
    End Property
    Public Property Price2 As String
        Get
            ' Same rule as Price1, for the second price box.
            If AllowEdit = True Then
                Return tbPrice2.Text
            Else
                Return tbPrice2.Tag
            End If
        End Get
        Set(value As String)
            tbPrice2.Tag = value

            If AllowEdit = True Then
                tbPrice2.Text = value
            Else
                If cbSoldOut.IsChecked <> True Then
                    tbPrice2.Text = value
                End If
            End If
        End Set
    End Property
    Public Property Price3 As String
        Get
            ' Same rule as Price1, for the third price box.
            If AllowEdit = True Then
                Return tbPrice3.Text
            Else
                Return tbPrice3.Tag
            End If
        End Get
        Set(value As String)
            tbPrice3.Tag = value

            If AllowEdit = True Then
                tbPrice3.Text = value
            Else
                If cbSoldOut.IsChecked <> True Then
                    tbPrice3.Text = value
                End If
            End If
        End Set
    End Property
    Public Property PDID As Long
        Get
            Return lPDID
        End Get
        Set(value As Long)
            lPDID = value
        End Set
    End Property
    Public Property Title As String
        Get
            Return tbTitle.Text
        End Get
        Set(value As String)
            tbTitle.Text = value
        End Set
    End Property
    ''' <summary>
    ''' Passes straight through to clGroup, where -1 means nothing is selected.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return clGroup.SelectedIndex
        End Get
        Set(value As Integer)
            clGroup.SelectedIndex = value
        End Set
    End Property
    Public Property SelectedItem As Object
        Get
            Return clGroup.SelectedItem
        End Get
        Set(value As Object)
            clGroup.SelectedItem = value
        End Set
    End Property
    Public Property SoldOut As Boolean
        Get
            ' IsChecked is a nullable Boolean and is converted to Boolean here.
            Return cbSoldOut.IsChecked
        End Get
        Set(value As Boolean)
            ' Needed so that a repeated True does not copy the "Sold out" label into Tag over the
            ' real prices.
            Dim WasSoldOut As Boolean = cbSoldOut.IsChecked
            cbSoldOut.IsChecked = value

            ' In edit mode only the checkbox changes. The prices are dealt with when AllowEdit
            ' goes back to False.
            If bAllowEdit = False Then
                If value = True Then
                    ' The shown prices are saved in Tag before being overwritten, unless the label
                    ' is already shown. Clearing SoldOut copies them back.
                    If Not WasSoldOut Then
                        tbPrice1.Tag = tbPrice1.Text
                        tbPrice2.Tag = tbPrice2.Text
                        tbPrice3.Tag = tbPrice3.Text
                    End If

                    tbPrice1.Text = "Sold out"
                    tbPrice2.Text = "Sold out"
                    tbPrice3.Text = "Sold out"
                Else
                    tbPrice1.Text = tbPrice1.Tag
                    tbPrice2.Text = tbPrice2.Tag
                    tbPrice3.Text = tbPrice3.Tag
                End If
            End If
        End Set
    End Property

#End Region

#Region "Functions"
    ''' <summary>
    ''' Each layout token is a two-letter part code, a numeric margin and an alignment letter. For
    ''' example, "P140R" right-aligns tbPrice1 40 from the right edge, and "PT10L" puts tbTitle 10
    ''' from the left edge. Each call starts from all parts collapsed.
    ''' </summary>
    Private Sub LayoutUpdate()
        tbTitle.Visibility = Visibility.Collapsed
        clGroup.Visibility = Visibility.Collapsed
        tbPrice1.Visibility = Visibility.Collapsed
        tbPrice2.Visibility = Visibility.Collapsed
        tbPrice3.Visibility = Visibility.Collapsed
        tbDetail.Visibility = Visibility.Collapsed
        cbSoldOut.Visibility = Visibility.Collapsed
        gDrag.Visibility = Visibility.Collapsed
        Dim TB As TextBox

        ' Splits on "|". Tokens of three characters or fewer are skipped, including the empty
        ' token produced by an empty string or a trailing separator.
        For Each S As String In sItemLayout.Split("|")
            If S.Length > 3 Then
                TB = Nothing
                Dim Alignment As TextAlignment = TextAlignment.Left
                ' A final C means centre, a final R means right, and any other final character
                ' means Left. That final character is always removed below, so "PT100" yields a
                ' margin of 10.
                If S.EndsWith("C") = True Then
                    Alignment = TextAlignment.Center
                End If

                If S.EndsWith("R") = True Then
                    Alignment = TextAlignment.Right
                End If

                S = S.Substring(0, S.Length - 1)

                ' An unknown two-letter code leaves TB as Nothing, and the token is ignored.
                Select Case S.Substring(0, 2)
                    Case "PT"
                        TB = Me.tbTitle
                    Case "P1"
                        TB = Me.tbPrice1
                    Case "P2"
                        TB = Me.tbPrice2
                    Case "P3"
                        TB = Me.tbPrice3
                    Case "PD"
                        TB = Me.tbDetail
                End Select

                If TB IsNot Nothing Then
                    TB.Background = Brushes.Transparent

                    TB.BorderThickness = New Thickness(0)
                    TB.FontFamily = ffFont
                    TB.FontSize = fsSize
                    TB.FontStyle = ftStyle
                    TB.FontWeight = fwWeight
                    ' NaN makes the box size to its content, undoing the fixed widths and heights
                    ' set in edit mode.
                    TB.Width = Double.NaN
                    TB.Height = Double.NaN
                    TB.TextAlignment = Alignment
                    TB.Padding = New Thickness(0)

                    If Alignment = TextAlignment.Right Then
                        TB.HorizontalAlignment = HorizontalAlignment.Right
                        ' Right-aligned parts are offset from the right edge, and all others from
                        ' the left. The text after the code must convert to a Double, or CType
                        ' throws.
                        TB.Margin = New Thickness(0, 0, CType(S.Substring(2), Double), 0)
                    Else
                        If Alignment = TextAlignment.Left Then
                            TB.HorizontalAlignment = HorizontalAlignment.Left
                        Else
                            TB.HorizontalAlignment = HorizontalAlignment.Center
                        End If
                        TB.Margin = New Thickness(CType(S.Substring(2), Double), 0, 0, 0)
                    End If

                    ' Text placement comes from TextAlignment above, so the content alignment set
                    ' for prices in edit mode is reset here.
                    TB.HorizontalContentAlignment = HorizontalAlignment.Left

                    TB.IsReadOnly = True
                    TB.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled

                    TB.Visibility = Visibility.Visible
                End If
            End If
        Next S
    End Sub
#End Region

#Region "GotFocus"

    ''' <summary>
    ''' Every GotFocus handler in this region raises Selected with the same control, whatever part
    ''' took focus.
    ''' </summary>
    Private Sub tbTitle_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbTitle.GotFocus
        RaiseEvent Selected(Me)
    End Sub
    Private Sub clGroup_GotFocus(sender As Object, e As RoutedEventArgs) Handles clGroup.GotFocus
        RaiseEvent Selected(Me)
    End Sub
    Private Sub tbPrice1_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbPrice1.GotFocus
        RaiseEvent Selected(Me)
    End Sub
    Private Sub tbPrice2_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbPrice2.GotFocus
        RaiseEvent Selected(Me)
    End Sub
    Private Sub tbPrice3_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbPrice3.GotFocus
        RaiseEvent Selected(Me)
    End Sub
    Private Sub cbSoldOut_GotFocus(sender As Object, e As RoutedEventArgs) Handles cbSoldOut.GotFocus
        RaiseEvent Selected(Me)
    End Sub
    Private Sub tbDetail_GotFocus(sender As Object, e As RoutedEventArgs) Handles tbDetail.GotFocus
        RaiseEvent Selected(Me)
    End Sub
#End Region
#Region "LostFocus"

    ''' <summary>
    ''' Every LostFocus handler in this region raises UnSelected, with no way to tell which part
    ''' lost focus.
    ''' </summary>
    Private Sub tbTitle_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbTitle.LostFocus
        RaiseEvent UnSelected()
    End Sub
    Private Sub clGroup_LostFocus(sender As Object, e As RoutedEventArgs) Handles clGroup.LostFocus
        RaiseEvent UnSelected()
    End Sub
    Private Sub tbPrice1_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbPrice1.LostFocus
        RaiseEvent UnSelected()
    End Sub
    Private Sub tbPrice2_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbPrice2.LostFocus
        RaiseEvent UnSelected()
    End Sub
    Private Sub tbPrice3_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbPrice3.LostFocus
        RaiseEvent UnSelected()
    End Sub
    Private Sub cbSoldOut_LostFocus(sender As Object, e As RoutedEventArgs) Handles cbSoldOut.LostFocus
        RaiseEvent UnSelected()
    End Sub
    Private Sub tbDetail_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbDetail.LostFocus
        RaiseEvent UnSelected()
    End Sub

#End Region
#Region "SelectionChanged"
    ''' <summary>
    ''' The SelectionChanged handlers for the text boxes and for clGroup all feed the single Changed
    ''' event.
    ''' </summary>
    Private Sub tbTitle_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles tbTitle.SelectionChanged
        RaiseEvent Changed()
    End Sub
    Private Sub tbGroup_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles clGroup.SelectionChanged
        RaiseEvent Changed()
    End Sub
    Private Sub tbPrice1_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles tbPrice1.SelectionChanged
        RaiseEvent Changed()
    End Sub
    Private Sub tbPrice2_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles tbPrice2.SelectionChanged
        RaiseEvent Changed()
    End Sub
    Private Sub tbPrice3_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles tbPrice3.SelectionChanged
        RaiseEvent Changed()
    End Sub
    Private Sub tbDetail_SelectionChanged(sender As Object, e As RoutedEventArgs) Handles tbDetail.SelectionChanged
        RaiseEvent Changed()
    End Sub
#End Region
#Region "Click"
    ''' <summary>
    ''' Click comes only from user interaction, so setting SoldOut in code does not raise Changed.
    ''' </summary>
    Private Sub cbSoldOut_Click(sender As Object, e As RoutedEventArgs) Handles cbSoldOut.Click
        RaiseEvent Changed()
    End Sub
#End Region

#Region "KeyUp"
    ''' <summary>
    ''' Despite its name, this handles PreviewKeyDown, so it sees Tab before tbDetail does. Only Tab
    ''' is recorded, and other keys never clear it.
    ''' </summary>
    Private Sub tbDetail_KeyUp(sender As Object, e As KeyEventArgs) Handles tbDetail.PreviewKeyDown
        If e.Key = Key.Tab Then
            LastKey = Key.Tab
        End If
    End Sub
    ''' <summary>
    ''' Clears the flag before raising NextItem, so one Tab produces at most one NextItem. The flag
    ''' is reset only when focus is lost after a Tab.
    ''' </summary>
    Private Sub tbDetail_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles tbDetail.LostKeyboardFocus
        If LastKey = Key.Tab Then
            LastKey = Key.None
            RaiseEvent NextItem(Me)
        End If
    End Sub

#End Region

End Class
