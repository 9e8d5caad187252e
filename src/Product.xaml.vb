' Keeps a panel (PList) of ProductItem controls in step with shared display settings and with one
' pipe-delimited layout string. Font and height setters store the value and copy it onto every
' existing child, while Add only creates a new item pre-set with the current values. Setting
' ItemLayout parses its tokens into per-field enabled/justify/offset state, a price level and a
' filter. SetItemLayout then rebuilds the string in a fixed order and pushes it to every child.
' The filter is a '#'-joined list of PDIDs that SetFilter uses to show or collapse each child.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

Partial Public Class Product
#Region "Variables"
    ''' <summary>
    ''' Only stored and returned through Group; nothing else in this class reads it.
    ''' </summary>
    Private lGroup As Long = 0
    Private dItemHeight As Double = 24
    Private sItemLayout As String = ""
    Private sSelect As String = "PDName"
    Private sFilter As String = ""
    ''' <summary>
    ''' A non-empty level is always written as a PL token by SetItemLayout, so the layout string
    ''' carries "PLDefault" until this is cleared.
    ''' </summary>
    Private sPriceLevel As String = "Default"

    ''' <summary>
    ''' Per-field state for the five layout columns: E turns a column on, J is a justification word
    ''' whose first letter goes into the token, and O is a numeric offset.
    ''' </summary>
    Private bProductNameE As Boolean = False
    Private bProductPrice1E As Boolean = False
    Private bProductPrice2E As Boolean = False
    Private bProductPrice3E As Boolean = False
    Private bProductDetailE As Boolean = False
    Private sProductNameJ As String = "Left"
    Private sProductPrice1J As String = "Left"
    Private sProductPrice2J As String = "Left"
    Private sProductPrice3J As String = "Left"
    Private sProductDetailJ As String = "Left"
    Private dProductNameO As Double = 0
    Private dProductPrice1O As Double = 0
    Private dProductPrice2O As Double = 0
    Private dProductPrice3O As Double = 0
    Private dProductDetailO As Double = 0

    ''' <summary>
    ''' Stays Nothing until the constructor sets it to Segoe UI.
    ''' </summary>
    Private ffFont As FontFamily = Nothing
    Private fsSize As Double = 16
    Private ftStyle As FontStyle = FontStyles.Normal
    Private fwWeight As FontWeight = FontWeights.Normal
    Private brForeground As System.Windows.Media.Brush = System.Windows.Media.Brushes.White
#End Region
    ''' <summary>
    ''' The returned item is not added to PList, so the caller must add it to Children. Until then,
    ''' later setter changes and SetFilter do not reach it, and it gets the stored layout without
    ''' the PF token that the ItemLayout getter adds.
    ''' </summary>
    Public Function Add() As ProductItem
        Dim p As New ProductItem() With {
            .Height = dItemHeight,
            .ItemLayout = sItemLayout,
            .FontFamily = ffFont,
            .FontSize = fsSize,
            .FontStyle = ftStyle,
            .FontWeight = fwWeight,
            .Foreground = brForeground
        }

        Return p
    End Function

    Public ReadOnly Property Children() As UIElementCollection
        Get
            Return PList.Children
        End Get
    End Property

    ''' <summary>
    ''' Setting the filter re-applies visibility at once. The getter returns the stored text, which
    ''' may be empty even when some items are visible.
    ''' </summary>
    Public Property Filter() As String
        Get
            Return sFilter
        End Get

        Set
            sFilter = Value
            SetFilter()
        End Set
    End Property

    Public Property FontFamily() As System.Windows.Media.FontFamily
        Get
            Return ffFont
        End Get
        Set(ByVal value As System.Windows.Media.FontFamily)
            ffFont = value
            ' The typed For Each casts every child to ProductItem, so any other element placed in
            ' PList makes these setters throw InvalidCastException.
            If PList.Children.Count > 0 Then
                For Each Item As ProductItem In PList.Children
                    Item.FontFamily = value
                Next
            End If
        End Set
    End Property

    Public Property FontSize() As Double
        Get
            Return fsSize
        End Get
        Set(ByVal value As Double)
            fsSize = value
            If PList.Children.Count > 0 Then
                For Each Item As ProductItem In PList.Children
                    Item.FontSize = value
                Next
            End If
        End Set
    End Property

    Public Property FontStyle() As FontStyle
        Get
            Return ftStyle
        End Get
        Set(ByVal value As FontStyle)
            ftStyle = value
            If PList.Children.Count > 0 Then
                For Each Item As ProductItem In PList.Children
                    Item.FontStyle = value
                Next
            End If
        End Set
    End Property

    Public Property FontWeight() As FontWeight
        Get
            Return fwWeight
        End Get
        Set(ByVal value As FontWeight)
            fwWeight = value
            If PList.Children.Count > 0 Then
                For Each Item As ProductItem In PList.Children
                    Item.FontWeight = value
                Next
            End If
        End Set
    End Property

    Public Property Foreground() As Brush
        Get
            Return brForeground
        End Get
        Set(ByVal value As Brush)
            brForeground = value
            If PList.Children.Count > 0 Then
                For Each Item As ProductItem In PList.Children
                    Item.Foreground = value
                Next
            End If
        End Set
    End Property

    Public Property Group() As Long
        Get
            Return lGroup
        End Get
        Set(ByVal value As Long)
            lGroup = value
        End Set
    End Property

    Public Property ItemHeight() As Double
        Get
            Return dItemHeight
        End Get
        Set(ByVal value As Double)
            dItemHeight = value

            If PList.Children.Count > 0 Then
                For Each Item As ProductItem In PList.Children
                    Item.Height = value
                Next
            End If
        End Set
    End Property

    Public Property ItemLayout() As String
        Get
            ' The PF token is normally missing because SetItemLayout never writes one, so it is
            ' added here. If no filter is set, one is built from the visible items. For example,
            ' with visible PDIDs 5 and 9 and stored "PT0L", the result is "PF#5#9|PT0L".
            If Not sItemLayout.StartsWith("PF") Then
                ' GetFilter also overwrites sFilter, so reading this property can change the
                ' stored filter.
                If sFilter.Length = 0 Then
                    Return "PF" & GetFilter() & "|" & sItemLayout
                Else
                    Return "PF" & sFilter & "|" & sItemLayout
                End If
            Else
                Return sItemLayout
            End If
        End Get
        Set(ByVal value As String)
            sItemLayout = value
            ' Parsing only switches fields on and overwrites their values. A field missing from
            ' the new string keeps whatever state it already had.
            If sItemLayout.Length > 0 Then

                For Each Entry As String In sItemLayout.Split("|")
                    ' The first two characters choose the token type. Unknown prefixes are
                    ' ignored.
                    Select Case Mid(Entry, 1, 2)
                        Case "PF" 'Products
                            ' Everything after "PF" is the filter, and it is applied right away.
                            sFilter = Entry.Substring(2)
                            SetFilter()
                        Case "PT" 'ProductName
                            bProductNameE = True
                            ' The last character is the justification letter. C gives Centre, R
                            ' gives Right, and anything else gives Left.
                            sProductNameJ = GetJustify(Entry.Last)
                            ' The characters between the two-letter code and the last letter are
                            ' turned into a Double by implicit conversion. For example, "PT12.5C"
                            ' gives offset 12.5 and Centre. A non-numeric middle part throws.
                            dProductNameO = Entry.Substring(2, Entry.Length - 3)
                        Case "P1" 'ProductPrice1
                            bProductPrice1E = True
                            sProductPrice1J = GetJustify(Entry.Last)
                            dProductPrice1O = Entry.Substring(2, Entry.Length - 3)
                        Case "P2" 'ProductPrice2
                            bProductPrice2E = True
                            sProductPrice2J = GetJustify(Entry.Last)
                            dProductPrice2O = Entry.Substring(2, Entry.Length - 3)
                        Case "P3" 'ProductPrice3
                            bProductPrice3E = True
                            sProductPrice3J = GetJustify(Entry.Last)
                            dProductPrice3O = Entry.Substring(2, Entry.Length - 3)
                        Case "PD" 'ProductDetail
                            bProductDetailE = True
                            sProductDetailJ = GetJustify(Entry.Last)
                            dProductDetailO = Entry.Substring(2, Entry.Length - 3)
                        Case "PL" 'ProductPriceLevel
                            ' Everything after "PL" is the price level name.
                            sPriceLevel = Entry.Substring(2)
                    End Select

                Next
            End If
            ' Runs even for an empty value. It rebuilds sItemLayout from the parsed state, which
            ' drops the PF token from the stored string, and sends the result to every child.
            SetItemLayout()
        End Set
    End Property

    Public Property PriceLevel() As String
        Get
            Return sPriceLevel
        End Get
        Set(ByVal value As String)
            ' Each layout-related setter below rebuilds the whole string and reassigns it to every
            ' child, so one change reformats all items immediately.
            sPriceLevel = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductNameE() As Boolean
        Get
            Return bProductNameE
        End Get
        Set(ByVal value As Boolean)
            bProductNameE = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductNameJ() As String
        Get
            Return sProductNameJ
        End Get
        Set(ByVal value As String)
            ' Only the first character is kept in the token, so "Centre" and "Center" both become
            ' C. An empty string would make SetItemLayout throw.
            sProductNameJ = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductNameO() As Double
        Get
            Return dProductNameO
        End Get
        Set(ByVal value As Double)
            dProductNameO = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice1E() As Boolean
        Get
            Return bProductPrice1E
        End Get
        Set(ByVal value As Boolean)
            bProductPrice1E = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice1J() As String
        Get
            Return sProductPrice1J
        End Get
        Set(ByVal value As String)
            sProductPrice1J = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice1O() As Double
        Get
            Return dProductPrice1O
        End Get
        Set(ByVal value As Double)
            dProductPrice1O = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice2E() As Boolean
        Get
            Return bProductPrice2E
        End Get
        Set(ByVal value As Boolean)
            bProductPrice2E = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice2J() As String
        Get
            Return sProductPrice2J
        End Get
        Set(ByVal value As String)
            sProductPrice2J = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice2O() As Double
        Get
            Return dProductPrice2O
        End Get
        Set(ByVal value As Double)
            dProductPrice2O = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice3E() As Boolean
        Get
            Return bProductPrice3E
        End Get
        Set(ByVal value As Boolean)
            bProductPrice3E = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice3J() As String
        Get
            Return sProductPrice3J
        End Get
        Set(ByVal value As String)
            sProductPrice3J = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductPrice3O() As Double
        Get
            Return dProductPrice3O
        End Get
        Set(ByVal value As Double)
            dProductPrice3O = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductDetailE() As Boolean
        Get
            Return bProductDetailE
        End Get
        Set(ByVal value As Boolean)
            bProductDetailE = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductDetailJ() As String
        Get
            Return sProductDetailJ
        End Get
        Set(ByVal value As String)
            sProductDetailJ = value
            SetItemLayout()
        End Set
    End Property

    Public Property ProductDetailO() As Double
        Get
            Return dProductDetailO
        End Get
        Set(ByVal value As Double)
            dProductDetailO = value
            SetItemLayout()
        End Set
    End Property

    ''' <summary>
    ''' Builds "#id#id…" with a leading '#' from the children that are currently Visible, and
    ''' returns an empty string when none are. The result also replaces the stored filter.
    ''' </summary>
    Private Function GetFilter() As String
        sFilter = ""

        For Each Item As ProductItem In PList.Children
            If Item.Visibility = Visibility.Visible Then
                sFilter &= "#" & Item.PDID
            End If
        Next

        Return sFilter
    End Function

    Private Function GetJustify(ByVal Check As String) As String
        ' Called with a Char from Entry.Last, which is widened to a one-letter string.
        Select Case Check
            Case "C"
                Return "Centre"
            Case "R"
                Return "Right"
            Case Else
                Return "Left"
        End Select
    End Function

    Private Sub SetFilter()
        For Each Item As ProductItem In PList.Children
            ' The trailing '#' lets the last ID match, and the '#' delimiters stop partial
            ' matches. For example, "#5#19" becomes "#5#19#", so item 19 finds "#19#" but item 1
            ' does not find "#1#". A filter must start with '#' for its first ID to match, and an
            ' empty filter collapses every item.
            If (sFilter & "#").Contains("#" & Item.PDID & "#") Then
                Item.Visibility = Visibility.Visible
            Else
                Item.Visibility = Visibility.Collapsed
            End If
        Next
    End Sub

    Private Sub SetItemLayout()
        ' Tokens are always written in the order PT, P1, P2, P3, PD, PL, each with a leading '|'
        ' that is stripped afterwards. For example, name on at offset 0 Left, price 1 on at offset
        ' 120 Right, and level "Default" give "PT0L|P1120R|PLDefault". The setter parses this back
        ' to the same values because each code is exactly two characters.
        sItemLayout = ""
        If bProductNameE = True Then
            sItemLayout &= "|PT" & dProductNameO & sProductNameJ.Substring(0, 1)
        End If
        If bProductPrice1E = True Then
            sItemLayout &= "|P1" & dProductPrice1O & sProductPrice1J.Substring(0, 1)
        End If
        If bProductPrice2E = True Then
            sItemLayout &= "|P2" & dProductPrice2O & sProductPrice2J.Substring(0, 1)
        End If
        If bProductPrice3E = True Then
            sItemLayout &= "|P3" & dProductPrice3O & sProductPrice3J.Substring(0, 1)
        End If
        If bProductDetailE = True Then
            sItemLayout &= "|PD" & dProductDetailO & sProductDetailJ.Substring(0, 1)
        End If
        ' An empty price level leaves out the PL token entirely.
        If Not sPriceLevel = "" Then
            sItemLayout &= "|PL" & sPriceLevel
        End If
        If sItemLayout.Length > 0 Then sItemLayout = sItemLayout.Substring(1)
        For Each i As ProductItem In PList.Children
            i.ItemLayout = sItemLayout
        Next
    End Sub

    ''' <summary>
    ''' InitializeComponent must run first so that PList exists before any property setter touches
    ''' its children.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ffFont = New System.Windows.Media.FontFamilyConverter().ConvertFromString("Segoe UI")
    End Sub
End Class
