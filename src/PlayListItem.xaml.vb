' Shows one player's status row. Setting the player date colours the PNo badge by its age. Setting
' either the player name or the customer name rebuilds the PNo and PNC texts from both values
' through SetPNC. State and screen count read and write the PState and SNo text blocks directly,
' while type, IP address and CID are only kept in fields.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Media
''' <summary>
''' Interaction logic for PlayListItem.xaml
''' </summary>
Public Class PlayListItem
    Inherits UserControl

    Private dPDate As Date = Nothing
    ''' <summary>
    ''' Both name fields start empty so that SetPNC can read their lengths before the other name has
    ''' been set.
    ''' </summary>
    Private sPName As String = ""
    Private sCName As String = ""
    Private iType As Integer
    Private sIPAddress As String
    Private iCID As Integer

    Public Sub New()
        ' This call is required by the design time designer.
        InitializeComponent()
    End Sub

    Property PlayerDate() As Date
        Get
            Return dPDate
        End Get
        Set(ByVal value As Date)
            dPDate = value
            If IsDate(dPDate) Then
                ' DateDiff counts whole minute boundaries from the player date to now, so a date
                ' in the future gives a negative count and falls in the lime band.
                Dim MinsDiff As Long = DateDiff(DateInterval.Minute, dPDate, Now)
                If MinsDiff < 6 Then
                    PNo.Background = Brushes.Lime
                Else
                    ' The bands are: under 6 minutes lime, 6 to 240 yellow, 241 to 1439 orange,
                    ' and 1440 (one day) or more red. For example, a date 300 minutes old gives
                    ' orange.
                    If MinsDiff >= 6 AndAlso MinsDiff <= 4 * 60 Then
                        PNo.Background = Brushes.Yellow
                    Else
                        If MinsDiff >= 4 * 60 + 1 AndAlso MinsDiff <= 23 * 60 + 59 Then
                            PNo.Background = Brushes.Orange
                        Else
                            If MinsDiff >= 24 * 60 Then
                                PNo.Background = Brushes.Red
                            End If
                        End If
                    End If
                End If
            Else
                PNo.Background = Brushes.DarkGray
            End If
        End Set
    End Property

    Property PlayerName() As String
        Get
            Return sPName
        End Get
        Set(ByVal value As String)
            sPName = value
            SetPNC()
        End Set
    End Property

    Property PlayerState() As String
        Get
            Return PState.Text
        End Get
        Set(ByVal value As String)
            PState.Text = value
        End Set
    End Property

    Property PlayerScreens() As Integer
        Get
            ' Val reads only the leading number in the text, so text that is not numeric returns
            ' 0.
            Return Val(SNo.Text)
        End Get
        Set(ByVal value As Integer)
            SNo.Text = value
        End Set
    End Property

    Property CustomerName() As String
        Get
            Return sCName
        End Get
        Set(ByVal value As String)
            sCName = value
            SetPNC()
        End Set
    End Property

    Private Sub SetPNC()
        Dim PlayerK As String = ""
        Dim CustObjs As String = ""

        ' Names of 7 characters or fewer leave both texts empty before the customer name is added.
        If sPName.Length > 7 Then
            ' A name like "B1234567 Lobby" (a B, any second character, then six digits) splits
            ' into PNo "B1234567" and remainder "Lobby", and with customer "Acme" PNC becomes
            ' "Lobby/Acme". Other long names show "(none)" and keep the whole name.
            If sPName.Substring(0, 1).ToUpper = "B" And IsNumeric(sPName.Substring(2, 6)) Then
                PlayerK = sPName.Substring(0, 8)
                CustObjs = sPName.Substring(8).Trim
            Else
                PlayerK = "(none)"
                CustObjs = sPName.Trim
            End If
        End If
        If sCName.Length > 0 Then
            If CustObjs.Length > 0 Then
                CustObjs += "/" + sCName.Trim
            Else
                CustObjs = sCName.Trim
            End If
        End If
        PNo.Text = PlayerK
        PNC.Text = CustObjs
    End Sub

    Property PlayerType() As Integer
        Get
            Return iType
        End Get
        Set(ByVal value As Integer)
            iType = value
        End Set
    End Property

    Property PlayerIPAddress() As String
        Get
            Return sIPAddress
        End Get
        Set(ByVal value As String)
            sIPAddress = value
        End Set
    End Property

    Property CID() As Integer
        Get
            Return iCID
        End Get
        Set(ByVal value As Integer)
            iCID = value
        End Set
    End Property

End Class
