Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Item 0 is always the caption text and items 1 onward are Grids whose Tag holds the ID and whose
''' second child is the CheckBox; Filter depends on this layout.
''' </summary>
Public Class CheckCombo
    ' UserControl CheckCombo:
    ' Un combo che ha una o multiple caselle di controläo selezionabili
    Public Event UpdateCheck()                                      ' Evento scatenato quando l'utente inverte lo stato di una delle caselle di controläo

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Clear("")

    End Sub

    Public Sub Add(ID As Long, Text As String, Optional IsChecked As Boolean = False)
        ' Aggiunge una casella con l'opzione indicata
        Dim NewGrid As New Grid                                     ' Griglia che conterrà il controläo e la label
        ' The 22 left margin leaves room for the check box, which shares the same grid cell, so
        ' the text sits to its right.
        Dim NewText As New TextBlock With {.HorizontalAlignment = Windows.HorizontalAlignment.Left, .Margin = New Thickness(22, 0, 0, 0), .Padding = New Thickness(0, 2, 0, 0)}
        Dim NewCheck As New CheckBox With {.HorizontalAlignment = Windows.HorizontalAlignment.Stretch}

        NewGrid.Tag = ID
        NewText.Text = Text
        NewCheck.IsChecked = IsChecked
        AddHandler NewCheck.Click, AddressOf CheckClick

        NewGrid.Children.Add(NewText)
        ' Added after the text, so the check box is Children(1), the index Filter reads, and is
        ' drawn above the label.
        NewGrid.Children.Add(NewCheck)
        Main.Items.Add(NewGrid)

    End Sub

    Private Sub CheckClick(sender As Object, e As RoutedEventArgs)
        ' Scatena l'aggiornamento
        RaiseEvent UpdateCheck()

    End Sub

    Public Sub Clear(Text As String)
        ' Svuota il combo
        If Text.Length = 0 Then Text = "Check Items ..."

        Main.Items.Clear()
        Main.Items.Add(Text)
        Main.SelectedIndex = 0

    End Sub

    Public Property Filter() As String
        ' Restituisce o setta la stringa del filtro corrente o le selezioni
        Get
            Dim Ret As String = ""

            If Main.Items.Count > 1 Then
                For Y = 1 To Main.Items.Count - 1
                    ' IDs 3 and 7 checked give "#3#7"; nothing checked gives "".
                    If CType(CType(Main.Items(Y), Grid).Children(1), CheckBox).IsChecked Then Ret &= "#" & Main.Items(Y).Tag
                Next
            End If

            Return (Ret)
        End Get
        Set(value As String)
            If Main.Items.Count > 1 Then
                For Y = 1 To Main.Items.Count - 1
                    Dim MyBox As CheckBox = CType(CType(Main.Items(Y), Grid).Children(1), CheckBox)
                    ' The trailing "#" lets the last ID match and stops ID 3 matching "#37";
                    ' unlisted IDs are unchecked and unknown IDs are ignored.
                    If (value & "#").Contains("#" & Main.Items(Y).Tag & "#") Then MyBox.IsChecked = True Else MyBox.IsChecked = False
                Next
            End If
        End Set
    End Property

    Private Sub Main_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Main.SelectionChanged
        ' Controlla che venga sempre mostrata solo la prima voce ...
        Main.SelectedIndex = 0
    End Sub

End Class
