Imports System.Windows
Imports System.Windows.Controls

Public Class InputList
    Private ReadOnly Hidden As New List(Of TextBlock)
    Public Sub Add(Text As String, HideItem As Boolean, Optional Bold As Boolean = False)
        Dim NewBlock As New TextBlock With {.HorizontalAlignment = Windows.HorizontalAlignment.Left, .Padding = New Thickness(0, 0, 0, 0)}
        If Bold Then NewBlock.FontWeight = FontWeights.Bold
        NewBlock.Text = Text
        If HideItem Then
            ' Check_Click uses this tag to tell hidden lines apart once they are in List.
            NewBlock.Tag = ("HIDDEN")
            Hidden.Add(NewBlock)
        Else
            List.Items.Add(NewBlock)
        End If

    End Sub


    Private Sub No_Click(sender As Object, e As RoutedEventArgs) Handles No.Click
        Application.Current.Properties("ListResult") = "NO"
        InputListMain.Close()
    End Sub

    Private Sub Yes_Click(sender As Object, e As RoutedEventArgs) Handles Yes.Click
        ' ListCheck is only written when the box is ticked, so otherwise it keeps whatever value
        ' it held before.
        If Check.IsChecked Then Application.Current.Properties("ListCheck") = "YES"
        Application.Current.Properties("ListResult") = "YES"
        InputListMain.Close()
    End Sub


    Private Sub Check_Click(sender As Object, e As RoutedEventArgs) Handles Check.Click
        If Check.IsChecked Then
            For Each Block In Hidden
                List.Items.Add(Block)
            Next
        Else
            ' Walks back from the end and stops at the first untagged line, which relies on hidden
            ' lines sitting after the visible ones, as they do when appended above.
            For ListID = List.Items.Count - 1 To 0 Step -1
                Dim Block = DirectCast(List.Items(ListID), TextBlock)
                If Block.Tag = "HIDDEN" Then
                    List.Items.Remove(Block)
                Else
                    Exit For
                End If
            Next
        End If
    End Sub
End Class
